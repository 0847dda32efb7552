/*
 * Holds the donee data for a donation complement and turns it into a pipe-delimited chain. The int
 * constructor creates the database helper and loads the authorization number and date for one
 * issuer. The parameterless constructor, which XmlSerializer needs, loads nothing. The XML
 * attributes map the properties onto the Donatarias element of the donat namespace.
 */
using System;
using System.Xml.Serialization;
using DorvaTec.Tools;
using System.Data;
using System.Text.RegularExpressions;

namespace CFD
{
    [XmlType(Namespace = "http://www.sat.gob.mx/donat")]
    [XmlRoot(ElementName = "Donatarias", Namespace = "http://www.sat.gob.mx/donat", IsNullable = false)]
    public class ComplementoDonataria
    {
        /// <summary>
        /// Only the int constructor creates this helper, so ObtenerDatosComplementoDonataria needs
        /// an instance built with an issuer id.
        /// </summary>
        private Database db;

        private string _version = "1.1";
        /// <summary>
        /// Leyenda defaults to this fixed text and is serialized as an attribute, but ToString
        /// leaves it out of the chain.
        /// </summary>
        private string _leyenda = "Este comprobante ampara un donativo, el cual será destinado por la donataria a los fines propios de su objeto social. En el caso de que los bienes donados hayan sido deducidos previamente para los efectos del impuesto sobre la renta, este donativo no es deducible. La reproducción no autorizada de este comprobante constituye un delito en los términos de las disposiciones fiscales.";
        private string _NumeroAutorizacion;
        private DateTime _FechaAutorizacion;

        [XmlAttribute(AttributeName = "version")]
        public string Version 
        {
            get { return _version; }
            set { _version = value; }
        }        

        [XmlAttribute(AttributeName = "noAutorizacion")]
        public string NumeroAutorizacion
        {
            get { return _NumeroAutorizacion; }
            set { _NumeroAutorizacion = value; }
        }

        [XmlAttribute(AttributeName = "fechaAutorizacion")]
        public DateTime FechaAutorizacion
        {
            get { return _FechaAutorizacion; }
            set { _FechaAutorizacion = value; }
        }

        [XmlAttribute(AttributeName = "leyenda")]
        public string Leyenda
        {
            get { return _leyenda; }
            set { _leyenda = value; }
        }

        public ComplementoDonataria(){}

        public ComplementoDonataria(int intEmisorId)
        {
            this.db = new Database();

            ObtenerDatosComplementoDonataria(intEmisorId);
        }

        /// <summary>
        /// Reads the EmisorDonataria row for the issuer. With no row, both fields keep their
        /// earlier values; with several rows, only the first is used.
        /// </summary>
        public void ObtenerDatosComplementoDonataria(int intEmisorId)
        {
            DataTable dt = db.GetTable("SELECT * FROM EmisorDonataria WHERE fkEmisorId = " + intEmisorId.ToString());

            if (dt.Rows.Count > 0)
            {
                _NumeroAutorizacion = dt.Rows[0]["NoAutorizacion"].ToString();
                _FechaAutorizacion = Convert.ToDateTime(dt.Rows[0]["FechaAutorizacion"]);
                
            }
        }

        /// <summary>
        /// Cleans Version and NumeroAutorizacion, writes them back through the setters, and joins
        /// them with the date as |version|noAutorizacion|yyyy-MM-dd|. Pipes are removed so a value
        /// cannot add a field. Line breaks become spaces before Trim, so trailing ones vanish:
        /// "1.1|\r\n" becomes "1.1 " and then "1.1". A null NumeroAutorizacion throws.
        /// </summary>
        public override string ToString()
        {
            Version = Version.Replace("|", string.Empty);
            Version = Version.Replace(System.Environment.NewLine, " ");
            Version = Version.Trim();
            Version = Regex.Replace(Version, @"\s+", " ");

            NumeroAutorizacion = NumeroAutorizacion.Replace("|", string.Empty);
            NumeroAutorizacion = NumeroAutorizacion.Replace(System.Environment.NewLine, " ");
            NumeroAutorizacion = NumeroAutorizacion.Trim();
            NumeroAutorizacion = Regex.Replace(NumeroAutorizacion, @"\s+", " ");

            return "|" + Version + "|" + NumeroAutorizacion + "|" + FechaAutorizacion.ToString("yyyy-MM-dd") + "|";
        }

    }
}

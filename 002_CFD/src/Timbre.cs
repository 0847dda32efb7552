/*
 * Holds an invoice's fiscal stamp: version, UUID, stamping time, invoice seal, SAT certificate
 * number and SAT seal. It is filled either from procedure sp_Timbre for a stored invoice or from
 * the attributes of a stamp XML node. In both cases ObtenerCadenaTimbre then rebuilds CadenaTimbre
 * from those fields.
 */
using System;
using System.Data;
using DorvaTec.Tools;
using System.Xml;
using System.Collections;

namespace CFD
{
    public class Timbre
    {
        Database db;
            
        private String _version;
        private String _UUID;
        private DateTime _fechaTimbrado;
        private String _selloCFD;
        private String _noCertificadoSAT;
        private String _selloSat;
        private String _cadenaTimbre;

        public String version
        {
            get
            {
                return _version;
            }
            set
            {
                _version = value;
            }
        }
        
        public String UUID
        {
            get
            {
                return _UUID;
            }
            set
            {
                _UUID = value;
            }
        }

        public DateTime fechaTimbrado
        {
            get
            {
                return _fechaTimbrado;
            }
            set
            {
                _fechaTimbrado = value;
            }
        }

        /// <summary>
        /// Read-only text form of fechaTimbrado from Format.FormatFecha; Convert.ToDateTime returns
        /// the same DateTime it receives.
        /// </summary>
        public String strFechaTimbrado
        {
            get
            {
                return Format.FormatFecha(Convert.ToDateTime(_fechaTimbrado), FormatoFecha.HHMMDDTimeSignNoHour);
            }
        }

        public String selloCFD
        {
            get
            {
                return _selloCFD;
            }
            set
            {
                _selloCFD = value;
            }
        }

        public String noCertificadoSAT
        {
            get
            {
                return _noCertificadoSAT;
            }
            set
            {
                _noCertificadoSAT = value;
            }
        }

        public String selloSAT
        {
            get
            {
                return _selloSat;
            }
            set
            {
                _selloSat = value;
            }
        }

        public String CadenaTimbre {
            get
            {
                return _cadenaTimbre;
            }
            set {
                _cadenaTimbre = value;
            }
        }

        public Timbre(){ }

        /// <summary>
        /// Only this constructor creates db, so ObtenerDatosTimbre depends on it.
        /// </summary>
        public Timbre(int intComprobanteId) {
            db = new Database();
            ObtenerDatosTimbre(intComprobanteId);
                
        }

        public Timbre(XmlNode nodoTimbre) {
            XmlAttributeCollection attrTimbre;

            // When the node has children, attributes come from its first child. Either the stamp
            // element itself or a parent whose first child is the stamp can be passed.
            if (nodoTimbre.HasChildNodes)
                attrTimbre = nodoTimbre.FirstChild.Attributes;
            else
                attrTimbre =  nodoTimbre.Attributes;

            foreach (XmlAttribute attr in attrTimbre)
                {

                    // Names are compared in lower case, so 'UUID' and 'uuid' both match; other
                    // attributes are ignored.
                    switch (attr.Name.ToLower())
                    {
                        case "version":
                            _version = attr.Value;
                            break;

                        case "uuid":
                            _UUID = attr.Value;
                            break;

                        case "sellosat":
                            _selloSat = attr.Value;
                            break;

                        case "sellocfd":
                            _selloCFD = attr.Value;
                            break;

                        case "fechatimbrado":
                            // The 'T' between date and time is replaced by a space before parsing
                            // with the current culture.
                            _fechaTimbrado = Convert.ToDateTime(attr.Value.ToString().Replace("T", " "));
                            break;

                        case "nocertificadosat":
                            _noCertificadoSAT = attr.Value;
                            break;
                    }
                    // The chain is rebuilt after every attribute, so only the final rebuild
                    // reflects all of them.
                    ObtenerCadenaTimbre();
                }
        }

        public void ObtenerDatosTimbre(int comprobanteId) {
            DataTable dtTimbre;
            Hashtable hParams = new Hashtable();

            hParams.Add("@CfdId", comprobanteId.ToString());

            dtTimbre = db.GetProcedure("sp_Timbre", hParams);

            // With no row, every field keeps its previous value. The CadenaTimbre column is read
            // and then replaced by the rebuilt chain.
            if (dtTimbre.Rows.Count > 0){
                _version = dtTimbre.Rows[0]["version"].ToString();
                _UUID = dtTimbre.Rows[0]["UUID"].ToString();
                _fechaTimbrado = Convert.ToDateTime(dtTimbre.Rows[0]["fechaTimbrado"]);
                _selloCFD = dtTimbre.Rows[0]["selloCFD"].ToString();
                _noCertificadoSAT = dtTimbre.Rows[0]["noCertificadoSAT"].ToString();
                _selloSat = dtTimbre.Rows[0]["selloSat"].ToString();
                _cadenaTimbre = dtTimbre.Rows[0]["CadenaTimbre"].ToString();
                ObtenerCadenaTimbre();
            }
        }

        public String ObtenerCadenaTimbre()
        {
            // Joins version, UUID, stamping time, invoice seal and certificate number with '|',
            // with double bars at both ends; in the date format the T is a literal. With version
            // '1.0', UUID 'A', seal 'S' and certificate '9', the result is ||1.0|A|time|S|9||, and
            // a null field leaves its slot empty.
            _cadenaTimbre = String.Format("||{0}|{1}|{2:yyyy-MM-ddTHH:mm:ss}|{3}|{4}||", _version, _UUID, _fechaTimbrado,_selloCFD ,_noCertificadoSAT);
            return _cadenaTimbre;
        }
        
    }
}

using System;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    /// <summary>
    /// Permite ingresar el número del pedimento que ampara la importación del bien que se expresa en el 
    /// siguiente concepto.
    /// </summary>
    [XmlType("t_InformacionAduanera")]
    public class InformacionAduanera
    {
        private string numero;
        private DateTime fecha;
        private string aduana;

        /// <summary>
        /// Accesa al valor numérico del número de pedimento de importación.
        /// </summary>
        [XmlAttribute("numero")]
        public string Numero
        {
            get { return numero; }
            set { numero = value; }
        }

        /// <summary>
        /// Accesa a la fecha de expedición del pedimento aduanero que ampara la importación.
        /// </summary>
        [XmlAttribute("fecha", DataType = "date")]
        public DateTime Fecha
        {
            // DataType "date" writes only the date part. Any time of day is dropped on
            // serialization.
            get { return fecha; }
            set { fecha = value; }
        }

        /// <summary>
        /// Accesa a el nombre de la aduana que liberó este pedimento.
        /// </summary>
        [XmlAttribute("aduana")]
        public string Aduana
        {
            get { return aduana; }
            set { aduana = value; }
        }
    }
}

using System.Xml.Serialization;

namespace AdaptadorCFD
{
    /// <summary>
    /// Every member is written as an XML attribute. Tasa and Importe are decimals, so they are
    /// always written, as 0 when unset.
    /// </summary>
    public class ImpuestoLocal
    {
        /// <summary>
        /// Pequeña descripción del impuesto. (ej: isr, iva).
        /// </summary>
        [XmlAttribute("tipo")]
        public string Tipo
        {
            get; set;
        }

        /// <summary>
        /// Nombre del impuesto (ej: 5 al millar).
        /// </summary>
        [XmlAttribute("nombre")]
        public string Nombre
        {
            get; set;
        }

        /// <summary>
        /// Tasa del impuesto.
        /// </summary>
        [XmlAttribute("tasa")]
        public decimal Tasa
        {
            get; set;
        }

        /// <summary>
        /// Importe del impuesto.
        /// </summary>
        [XmlAttribute("importe")]
        public decimal Importe
        {
            get; set;
        }
    }
}

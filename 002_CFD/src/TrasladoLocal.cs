namespace CFD
{
    /// <summary>
    /// Clase que contiene la información de traslados locales.
    /// </summary>
    [System.Xml.Serialization.XmlType(Namespace = "http://www.sat.gob.mx/implocal")]
    [System.Xml.Serialization.XmlRoot(ElementName = "TrasladosLocales",
        Namespace = "http://www.sat.gob.mx/implocal", IsNullable = false)]
    public class TrasladoLocal
    {
        /// <summary>
        /// Obtiene o asigna el nombre del impuesto local.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "ImpLocTrasladado")]
        public string ImpuestoLocalTraslado { get; set; }

        /// <summary>
        /// Obtiene o asigna la tasa del traslado.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "TasadeTraslado")]
        public decimal TasaTraslado { get; set; }

        /// <summary>
        /// Obtiene o asigna el importen del traslado.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "Importe")]
        public decimal ImporteTraslado { get; set; }

        /// <summary>
        /// Same cleaning as RetencionLocal, and the name property is rewritten. Example: "ISH", 3,
        /// 30 gives "ISH|3.00|30.00|".
        /// </summary>
        public override string ToString()
        {
            this.ImpuestoLocalTraslado = this.ImpuestoLocalTraslado.Replace("|", string.Empty);
            this.ImpuestoLocalTraslado = this.ImpuestoLocalTraslado.Replace(System.Environment.NewLine, " ");
            this.ImpuestoLocalTraslado = this.ImpuestoLocalTraslado.Trim();
            this.ImpuestoLocalTraslado = System.Text.RegularExpressions.Regex.Replace(this.ImpuestoLocalTraslado, @"\s+", " ");
            string cadena = this.ImpuestoLocalTraslado + "|" + this.TasaTraslado.ToString("0.00") + "|" + this.ImporteTraslado.ToString("0.00") + "|";
            return cadena;
        }
    }
}

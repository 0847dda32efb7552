namespace CFD
{
    /// <summary>
    /// Clase que contiene la información de retenciones locales.
    /// </summary>
    [System.Xml.Serialization.XmlType(Namespace = "http://www.sat.gob.mx/implocal")]
    [System.Xml.Serialization.XmlRoot(ElementName = "RetencionesLocales",
        Namespace = "http://www.sat.gob.mx/implocal", IsNullable = false)]
    public class RetencionLocal
    {
        /// <summary>
        /// Obtiene o asigan el nombre del impuesto local.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "ImpLocRetenido")]
        public string ImpuestoLocalRetencion { get; set; }

        /// <summary>
        /// Obtiene o asigna la tasa de retención.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "TasadeRetencion")]
        public decimal TasaRetencion { get; set; }

        /// <summary>
        /// Obtiene o asigna el importe de la retención.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "Importe")]
        public decimal ImporteRetencion { get; set; }

        /// <summary>
        /// Mutates the tax name: removes pipes, turns newlines and whitespace runs into single
        /// spaces and trims. Example: name "ISH", rate 2, amount 20 gives "ISH|2.00|20.00|".
        /// </summary>
        public override string ToString()
        {
            // Throws when the name is null.
            this.ImpuestoLocalRetencion = this.ImpuestoLocalRetencion.Replace("|", string.Empty);
            this.ImpuestoLocalRetencion = this.ImpuestoLocalRetencion.Replace(System.Environment.NewLine, " ");
            this.ImpuestoLocalRetencion = this.ImpuestoLocalRetencion.Trim();
            this.ImpuestoLocalRetencion = System.Text.RegularExpressions.Regex.Replace(this.ImpuestoLocalRetencion, @"\s+", " ");
            string cadena = this.ImpuestoLocalRetencion + "|" + this.TasaRetencion.ToString("0.00") + "|" + this.ImporteRetencion.ToString("0.00") + "|";
            return cadena;
        }
    }
}

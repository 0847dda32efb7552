namespace CFD
{
    /// <summary>
    /// Clase que contiene la información de los impuestos locales.
    /// </summary>
    [System.Xml.Serialization.XmlType(Namespace = "http://www.sat.gob.mx/implocal")]
    [System.Xml.Serialization.XmlRoot(ElementName = "ImpuestosLocales",
        Namespace = "http://www.sat.gob.mx/implocal", IsNullable = false)]
    public class ImpuestoLocal
    {
        /// <summary>
        /// Visión del comprobante fiscal.
        /// </summary>
        private string _version = "1.0";

        /// <summary>
        /// Constructor por omisión.
        /// </summary>
        public ImpuestoLocal()
        {
            
        }

        /// <summary>
        /// Obtiene o asigna la visión de Impuesto local.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "version")]
        public string Version 
        {
            get
            {
                return this._version;
            }
            set 
            {
                this._version = value; 
            }
        }

        /// <summary>
        /// Obtiene o asigna el total de retenciones aplicadas.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "TotaldeRetenciones")]
        public decimal TotalRetenciones { get; set; }

        /// <summary>
        /// Obtiene o asigna el total de traslados aplicados.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute(AttributeName = "TotaldeTraslados")]
        public decimal TotalTraslados { get; set; }

        /// <summary>
        /// Obtiene o asigna la colección de retenciones.
        /// </summary>
        [System.Xml.Serialization.XmlElement(ElementName = "RetencionesLocales")]
        public RetencionLocal[] RetencionesLocales { get; set; }

        /// <summary>
        /// Obtiene o asigna la colección de traslados.
        /// </summary>
        [System.Xml.Serialization.XmlElement(ElementName = "TrasladosLocales")]
        public TrasladoLocal[] TrasladosLocales { get; set; }

        /// <summary>
        /// Cleans Version in place, so calling ToString changes the property. Example: version
        /// "1.0", retentions 10, transfers 0 gives "|1.0|10.00|0.00|" followed by each item.
        /// </summary>
        public override string ToString()
        {
            this.Version = this.Version.Replace("|", string.Empty);
            this.Version = this.Version.Replace(System.Environment.NewLine, " ");
            this.Version = this.Version.Trim(); 
            this.Version = System.Text.RegularExpressions.Regex.Replace(this.Version, @"\s+", " ");

            // Amounts use "0.00", which follows the current culture's decimal separator.
            string cadena = "|" + this.Version + "|" + this.TotalRetenciones.ToString("0.00") + "|" + this.TotalTraslados.ToString("0.00") + "|";
            // Throws if either array is null; an empty array simply adds nothing.
            if (this.RetencionesLocales.Length != 0)
            {
                foreach (RetencionLocal rl in this.RetencionesLocales)
                {
                    cadena += rl.ToString();
                }
            }
            if (this.TrasladosLocales.Length != 0)
            {
                foreach (TrasladoLocal tl in this.TrasladosLocales)
                {
                    cadena += tl.ToString();
                }
            }
            
            return cadena;
        }
    }
}

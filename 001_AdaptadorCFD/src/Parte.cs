using System.Xml.Serialization;

namespace AdaptadorCFD
{
    /// <summary>
    /// A sub-part of a line item. It is copied only as a whole object, by reference.
    /// </summary>
    public class Parte
    {
        private InformacionAduanera[] informacionAduanera;
        private decimal cantidad;
        private string unidad;
        private string noIdentificacion;
        private string descripcion;
        private decimal valorUnitario;
        private decimal importe;

        /// <summary>
        /// Esta ampliación al tipo de los conceptos, permite ingresar información aduanera de importación.
        /// </summary>
        [XmlElement("InformacionAduanera")]
        public InformacionAduanera[] InformacionAduanera
        {
            get { return informacionAduanera; }
            set { informacionAduanera = value; }
        }

        /// <summary>
        /// Accesa a la cantidad de unidades.
        /// </summary>
        [XmlAttribute("cantidad")]
        public decimal Cantidad
        {
            get { return cantidad; }
            set { cantidad = value; }
        }

        /// <summary>
        /// Obtiene o establece la unidad de medida asociada a la cantidad expresada en el concepto.
        /// </summary>
        [XmlAttribute("unidad")]
        public string Unidad
        {
            get { return unidad; }
            set { unidad = value; }
        }

        /// <summary>
        /// Obtiene o establece la identificación o número de serie de la parte que ampara el Cfdi.
        /// </summary>
        [XmlAttribute("noIdentificacion")]
        public string NoIdentificacion
        {
            get { return noIdentificacion; }
            set { noIdentificacion = value; }
        }

        /// <summary>
        /// Obtiene o establece la descripción con el valor capturado en la propiedad Descripcion.
        /// </summary>
        [XmlAttribute("descripcion")]
        public string Descripcion
        {
            get { return descripcion; }
            set { descripcion = value; }
        }

        /// <summary>
        /// Obtiene o establece el valor monetario unitario asociado a la parte. Por ejemplo para refacciones de 
        /// automóvil, en este atributo se deberá registrar el valor antes de impuestos de cada refacción.
        /// </summary>
        [XmlAttribute("valorUnitario")]
        public decimal ValorUnitario
        {
            get { return valorUnitario; }
            set { valorUnitario = value; }
        }

        /// <summary>
        /// Obtiene o establece el importe de la parte. El importe debe ser equivalente al resultado de multiplicar
        /// la cantidad de la unidad por el valor unitario expresado en el concepto.
        /// </summary>
        [XmlAttribute("importe")]
        public decimal Importe
        {
            // Importe is not computed from Cantidad and ValorUnitario here; the caller must set
            // it. For example, a Cantidad of 3 at a ValorUnitario of 10.50 gives an Importe of
            // 31.50.
            get { return importe; }
            set { importe = value; }
        }
    }
}

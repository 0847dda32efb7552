using System;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    /// <summary>
    /// Desglose de impuestos que le aplican.
    /// </summary>
    public class Impuestos
    {
        /// <summary>
        /// The totals default to 0 and are written as attributes even when there are no taxes.
        /// </summary>
        private decimal totalImpuestosRetenidos;
        private decimal totalImpuestosTrasladados;
        private ImpuestoRetencion[] retenciones;
        private ImpuestoTraslado[] traslados;

        /// <summary>
        /// Obtiene o establece la cantidad de impuestos retenidos.
        /// </summary>
        [XmlAttribute("totalImpuestosRetenidos")]
        public decimal TotalImpuestosRetenidos
        {
            get { return totalImpuestosRetenidos; }
            set { totalImpuestosRetenidos = value; }
        }

        /// <summary>
        /// Obtiene o establece la cantidad de impuestos trasladados.
        /// </summary>
        [XmlAttribute("totalImpuestosTrasladados")]
        public decimal TotalImpuestosTrasladados
        {
            get { return totalImpuestosTrasladados; }
            set { totalImpuestosTrasladados = value; }
        }

        /// <summary>
        /// Obtiene o establece los impuestos retenidos en el CFD.
        /// </summary>
        [XmlArrayItem("Retencion", IsNullable = false)]
        public ImpuestoRetencion[] Retenciones
        {
            get { return retenciones; }
            set { retenciones = value; }
        }

        /// <summary>
        /// Obtiene o establece los impuestos trasladados en el CFD.
        /// </summary>
        [XmlArrayItem("Traslado", IsNullable = false)]
        public ImpuestoTraslado[] Traslados
        {
            get { return traslados; }
            set { traslados = value; }
        }
    }

    /// <summary>
    /// Tipo que describe el desglose de un impuesto retenido.
    /// </summary>
    [Serializable]
    public class ImpuestoRetencion
    {
        /// <summary>
        /// The enum is written as its member name, or its XmlEnum name if one is set.
        /// </summary>
        private RetencionTipoImpuesto impuesto;
        private decimal importe;

        /// <summary>
        /// Obtiene o establece el tipo del impuesto retenido.
        /// </summary>
        [XmlAttribute("impuesto")]
        public RetencionTipoImpuesto Impuesto
        {
            get { return impuesto; }
            set { impuesto = value; }
        }

        /// <summary>
        /// Obtiene o establece el importe del impuesto.
        /// </summary>
        [XmlAttribute("importe")]
        public decimal Importe
        {
            get { return importe; }
            set { importe = value; }
        }
    }

    /// <summary>
    /// Tipo que describe el desglose de un impuesto traslado.
    /// </summary>
    [Serializable]
    public class ImpuestoTraslado
    {
        /// <summary>
        /// The enum is written as its member name, or its XmlEnum name if one is set.
        /// </summary>
        private TrasladoTipoImpuesto impuesto;
        private decimal tasa;
        private decimal importe;

        /// <summary>
        /// Obtiene o establece el tipo del impuesto trasladado.
        /// </summary>
        [XmlAttribute("impuesto")]
        public TrasladoTipoImpuesto Impuesto
        {
            get { return impuesto; }
            set { impuesto = value; }
        }

        /// <summary>
        /// Obtiene o establece la tasa del impuesto.
        /// </summary>
        [XmlAttribute("tasa")]
        public decimal Tasa
        {
            get { return tasa; }
            set { tasa = value; }
        }

        /// <summary>
        /// Obtiene o establece el importe del impuesto.
        /// </summary>
        [XmlAttribute("importe")]
        public decimal Importe
        {
            get { return importe; }
            set { importe = value; }
        }
    }
}

////////////////////////////////////////////////////////////////////////////////
// Módulo: Clase Impuestos
//
// Desripción: Contiene los datos de cada uno de los impuestos que aplican
// para el comprobante.
///////////////////////////////////////////////////////////////////////////////

namespace CFD
{
    /// <summary>
    /// The totals are read-only and start at "0.0000"; nothing in this class recalculates them from
    /// the tax array.
    /// </summary>
    public class Impuestos
    {
        /// <summary>
        /// Arreglo de datos de impuestos.
        /// </summary>
        private Impuesto[] _impuesto;

        /// <summary>
        /// Total de las retenciones aplicadas.
        /// </summary>
        private string _totalRetenciones = "0.0000";

        /// <summary>
        /// Total de los traslados aplicados.
        /// </summary>
        private string _totalTraslados = "0.0000";

        /// <summary>
        /// Versión del comprobante.
        /// </summary>
        private string _version = "1.0";

        /// <summary>
        /// Constructor por omisión.
        /// </summary>
        public Impuestos()
        {
        }

        /// <summary>
        /// Obtiene el total de las retenciones.
        /// </summary>
        public string TotalDeRetenciones
        {
            get
            {
                return _totalRetenciones;
            }
        }

        /// <summary>
        /// Obtiene el total de los traslados.
        /// </summary>
        public string TotalDeTraslados
        {
            get
            {
                return this._totalTraslados;
            }
        }

        /// <summary>
        /// Obtiene la versión del comprobante.
        /// </summary>
        public string Version
        {
            get
            {
                return _version;
            }
            set
            {
                this._version = value;
            }
        }

        /// <summary>
        /// Obtiene el arreglo de impuestos.
        /// </summary>
        public Impuesto[] ImpuestosCFD
        {
            get
            {
                return _impuesto;
            }
            set
            {
                _impuesto = value;
            }
        }

    } // fin de la clase Impuestos
}

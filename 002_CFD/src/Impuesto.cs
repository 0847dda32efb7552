////////////////////////////////////////////////////////////////////////////////
// Módulo: Clase Impuesto
//
// Desripción: Contiene los datos de cada uno de los impuestos que aplican
// para el comprobante.
///////////////////////////////////////////////////////////////////////////////

namespace CFD
{
    /// <summary>
    /// Rate and amount are plain strings; no parsing or format check is done here.
    /// </summary>
    public class Impuesto
    {
        /// <summary>
        /// Enumerador que determina si el impuesto e retención o traslado.
        /// </summary>
        private TipoImpuesto _tipo;
        private string _impuesto;
        private string _tasa;
        private string _importe;

        /// <summary>
        /// Obtiene o asigna el nombre del impuesto a aplicar.
        /// </summary>
        public string NombreImpuesto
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

        /// <summary>
        /// Obtiene o asigna la tasa del impuesto.
        /// </summary>
        public string Tasa
        {
            get
            {
                return _tasa;
            }
            set
            {
                _tasa = value;
            }
        }

        /// <summary>
        /// Obtiene o asigna el importe de la retención o traslado.
        /// </summary>
        public string Importe
        {
            get
            {
                return _importe;
            }
            set
            {
                this._importe = value;
            }
        }

        /// <summary>
        /// Obtiene o asigna el tipo de impuesto. Retención ó Traslado.
        /// </summary>
        public TipoImpuesto Tipo
        {
            get
            {
                return _tipo;
            }
            set
            {
                _tipo = value;
            }
        }
    }
}

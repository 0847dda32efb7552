/*
 * Holds one customs entry (document number, date and customs office) and turns it into a two-line
 * text for printing; the empty constructor leaves every field unset.
 */
using System;

namespace CFD
{
    public class InformacionAduanera
    {
        private String _numero;
        private DateTime _fecha;
        private String _aduana;

        public InformacionAduanera() {
        }

        public InformacionAduanera(String numero, DateTime fecha, String aduana)
        {
            _numero = numero;
            _fecha = fecha;
            _aduana = aduana;
        }

        public String Numero
        {
            get
            {
                return _numero;
            }
            set
            {
                _numero = value;
            }
        }

        public DateTime Fecha
        {
            get
            {
                return _fecha;
            }
            set
            {
                _fecha = value;
            }
        }

        public String Aduana
        {
            get
            {
                return _aduana;
            }
            set
            {
                _aduana = value;
            }
        }

        /// <summary>
        /// Returns an empty string when Numero is null or empty, so an entry without a number
        /// prints nothing even when office and date are set. Otherwise the date appears in the
        /// current culture's short date format.
        /// </summary>
        public override string ToString()
        {
            if (!String.IsNullOrEmpty(this.Numero))
            {
                return String.Format("Aduana: {0} \nFecha Importación: {1}   No. Documento: {2}", this.Aduana, this.Fecha.ToShortDateString(), this.Numero);
            }

            return String.Empty;
        }

    }
}

/*
 * Carries every validation message collected from a text invoice, so a caller receives all
 * problems in one exception instead of only the first.
 */
using System;
using System.Collections.Generic;

namespace AdaptadorCFD
{
    public class CFDTXTException : Exception
    {
        private List<string> errores;

        /// <summary>
        /// base() leaves the default exception message, so the details are available only through
        /// Errores.
        /// </summary>
        public CFDTXTException(List<string> _errores)
            : base()
        {
            this.errores = _errores;
        }

        public List<string> Errores
        {
            get { return errores; }
            set { errores = value; }
        }
    }
}

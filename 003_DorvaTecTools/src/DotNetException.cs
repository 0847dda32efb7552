using System;
using System.Diagnostics;

namespace DorvaTec.Tools
{
    /// <summary>
    /// Excepcion de DotNetTools. 
    /// </summary>
    public class DotNetException : ApplicationException
    {
        private string _message;

        /// <summary>
        /// Constructor de la clase
        /// </summary>
        /// <param name="message">Mensaje que se muestra al generar la excepcion</param>
        public DotNetException(string message) 
        {
            Trace.Write("DotNetException: " + message);
            _message = message; 
        }

        /// <summary>
        /// Sobreescribe la propiedad Message de ApplicationException
        /// </summary>
        public override string Message 
        {
            get { return _message; }
        }
    }
}

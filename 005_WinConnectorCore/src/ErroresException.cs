using System;
using System.Diagnostics;

namespace WinConnector.Core
{
    /// <summary>
    /// An error of the connector with its code, the file it concerns (if any) and the severity
    /// with which the service writes it to its log.
    /// </summary>
    public class ErroresException : Exception
    {
        public string Codigo { get; set; }
        public EventLogEntryType Severidad { get; set; }
        public string Archivo { get; private set; }

        public ErroresException(string mensaje, string archivo) : base(mensaje)
        {
            Archivo = archivo;
            Severidad = EventLogEntryType.Error;
        }

        /// <summary>
        /// The log entry: code, message and, when there is one, the file.
        /// </summary>
        public override string ToString()
        {
            string texto = "Código: " + Codigo + Environment.NewLine + "Mensaje: " + Message;
            return string.IsNullOrEmpty(Archivo) ? texto : texto + Environment.NewLine + "Archivo: " + Archivo;
        }
    }
}

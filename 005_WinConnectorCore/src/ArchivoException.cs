/*
 * Error for a file problem: the base gets the message and file, then code and Error severity are
 * set.
 */
using System.Diagnostics;

namespace WinConnector.Core
{
    public class ArchivoException  : ErroresException
    {
        public ArchivoException(string mensaje, string archivo, string codigo) : base(mensaje, archivo)
        {
            Codigo = codigo;
            Severidad = EventLogEntryType.Error;
        }
    }
}

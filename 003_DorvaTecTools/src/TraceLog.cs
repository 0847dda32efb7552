using System;
using System.Diagnostics;

namespace DorvaTec.Tools
{
    /// <summary>
    /// Writes a dated line to the application's trace listeners.
    /// </summary>
    public static class TraceLog
    {
        public static void Write(string mensaje)
        {
            Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " " + mensaje);
        }
    }
}

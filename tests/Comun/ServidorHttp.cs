/*
 * Test HTTP server built on HttpListener. It serves the Archivos dictionary on a free loopback
 * port from a single background thread until Dispose stops the listener.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;

namespace Tests.Comun
{
    /// <summary>
    /// Serves the given bytes at the given paths on 127.0.0.1; anything else gets 404.
    /// </summary>
    public sealed class ServidorHttp : IDisposable
    {
        private readonly HttpListener _escucha = new HttpListener();

        public Dictionary<string, byte[]> Archivos { get; } = new Dictionary<string, byte[]>();
        public string Direccion { get; }

        public ServidorHttp()
        {
            // The free port comes from the SMTP helper. The trailing slash is needed for a valid
            // HttpListener prefix.
            Direccion = $"http://127.0.0.1:{ServidorSmtp.PuertoLibre()}/";
            _escucha.Prefixes.Add(Direccion);
            _escucha.Start();
            // IsBackground keeps this thread from holding the test process open if Dispose never
            // runs.
            new Thread(Atender) { IsBackground = true }.Start();
        }

        private void Atender()
        {
            while (_escucha.IsListening)
            {
                HttpListenerContext contexto;
                // GetContext throws once Stop has been called, and returning here is the only way
                // the loop ends.
                try { contexto = _escucha.GetContext(); } catch (Exception) { return; }
                byte[] contenido;
                // The dictionary is locked because tests add files from their own thread while
                // this thread reads it.
                lock (Archivos)
                {
                    // Only the path is matched, so a query string does not change which file is
                    // served.
                    if (!Archivos.TryGetValue(contexto.Request.Url.AbsolutePath, out contenido)) contenido = null;
                }
                if (contenido == null)
                    contexto.Response.StatusCode = 404;
                else
                    contexto.Response.OutputStream.Write(contenido, 0, contenido.Length);
                contexto.Response.Close();
            }
        }

        public void Dispose()
        {
            _escucha.Stop();
        }
    }
}

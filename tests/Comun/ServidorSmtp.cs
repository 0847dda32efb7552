/*
 * Test SMTP server that runs aiosmtpd through python3 with the Mailbox handler. Every message it
 * receives is stored as a file in a Maildir under the temp folder. The constructor waits until the
 * port accepts connections, Mensajes reads the stored files, and Dispose ends the process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Tests.Comun
{
    /// <summary>
    /// Debian's aiosmtpd on 127.0.0.1, keeping every message it receives in a Maildir.
    /// </summary>
    public sealed class ServidorSmtp : IDisposable
    {
        private readonly Process _proceso;
        private readonly string _buzon = Path.Combine(Path.GetTempPath(), "smtp-" + Guid.NewGuid().ToString("N"));

        public int Puerto { get; }

        /// <summary>
        /// With no port given, a free one is taken from the operating system.
        /// </summary>
        public ServidorSmtp() : this(PuertoLibre()) { }

        public ServidorSmtp(int puerto)
        {
            Puerto = puerto;
            _proceso = Process.Start(new ProcessStartInfo("/usr/bin/python3",
                $"-m aiosmtpd -n -l 127.0.0.1:{puerto} -c aiosmtpd.handlers.Mailbox {_buzon}") { UseShellExecute = false });
            // Process.Start returns before the server is listening, so the constructor blocks
            // until a connection succeeds.
            EsperarPuerto(puerto);
        }

        /// <summary>
        /// The raw text of each message received so far, oldest first.
        /// </summary>
        public string[] Mensajes()
        {
            // The Mailbox handler puts delivered messages in the new subfolder of the Maildir.
            // Until the first delivery that folder may not exist, so an empty array is returned.
            string nuevos = Path.Combine(_buzon, "new");
            return Directory.Exists(nuevos)
                ? Directory.GetFiles(nuevos).Select(f => new FileInfo(f)).OrderBy(f => f.LastWriteTimeUtc).Select(f => File.ReadAllText(f.FullName)).ToArray()
                : new string[0];
        }

        public static int PuertoLibre()
        {
            // Binding to port 0 makes the operating system choose a free port. The listener is
            // stopped at once so the caller can bind that port.
            var escucha = new TcpListener(IPAddress.Loopback, 0);
            escucha.Start();
            int puerto = ((IPEndPoint)escucha.LocalEndpoint).Port;
            escucha.Stop();
            return puerto;
        }

        public static void EsperarPuerto(int puerto)
        {
            // Up to 100 tries with 100 ms between them gives roughly 10 seconds before the
            // TimeoutException.
            for (int intento = 0; intento < 100; intento++)
            {
                try
                {
                    // A successful connection is closed straight away. It only shows that
                    // something is listening.
                    using (new TcpClient("127.0.0.1", puerto)) return;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            throw new TimeoutException("Nothing listens on port " + puerto);
        }

        public void Dispose()
        {
            if (!_proceso.HasExited) _proceso.Kill();
            // WaitForExit makes sure the process has ended before the next test starts another
            // server.
            _proceso.WaitForExit();
        }
    }
}

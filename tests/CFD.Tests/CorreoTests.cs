/*
 * Sends an invoice email through Correo to a local aiosmtpd server and checks the raw message the
 * server stored. Three attachments are queued: one from a memory stream, one read from a folder by
 * file name, and one whose file does not exist. The test waits on the Maildir and on SendComplete,
 * then confirms the PDF file has been released.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using CFD;
using Tests.Comun;
using Xunit;

namespace CFD.Tests
{
    public class CorreoTests
    {
        [Fact]
        public void CorreoConSusAdjuntosLlega()
        {
            string carpeta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            File.WriteAllBytes(Path.Combine(carpeta, "A-15.pdf"), Encoding.ASCII.GetBytes("%PDF-1.4 factura"));
            using (var smtp = new ServidorSmtp())
            {
                var correo = new Correo("127.0.0.1", (ushort)smtp.Puerto, "facturas@example.com", "clave", false);
                correo.CorreosParaEnvio.Add("cliente@example.com");
                // A CONTENT entry gives the attachment straight from a stream, while FILE_PATH
                // plus FILE_NAME point to a file on disk.
                correo.ArchivosAdjuntos.Add(new Dictionary<string, object> { { "FILE_NAME", "A-15.xml" }, { "CONTENT", new MemoryStream(Encoding.UTF8.GetBytes("<cfdi:Comprobante/>")) } });
                correo.ArchivosAdjuntos.Add(new Dictionary<string, object> { { "FILE_NAME", "A-15.pdf" }, { "FILE_PATH", carpeta } });
                // falta.png is never written to the folder, and the assertion below shows a
                // missing file is left out of the message.
                correo.ArchivosAdjuntos.Add(new Dictionary<string, object> { { "FILE_NAME", "falta.png" }, { "FILE_PATH", carpeta } });
                correo.Asunto = "Factura A-15";
                correo.Mensaje = "Estimado Cliente Uno SA";

                var enviado = new ManualResetEventSlim();
                correo.SendComplete += (s, e) => enviado.Set();

                correo.EnviarMail(true);

                string recibido = null;
                // The server is polled up to 100 times, sleeping 100 ms after each try, which
                // gives about 10 seconds.
                for (int i = 0; i < 100 && recibido == null; i++, Thread.Sleep(100))
                    recibido = smtp.Mensajes().FirstOrDefault();
                Assert.NotNull(recibido);
                Assert.Contains("From: facturas@example.com", recibido);
                Assert.Contains("To: cliente@example.com", recibido);
                Assert.Contains("Subject: Factura A-15", recibido);
                Assert.Contains("A-15.xml", recibido);
                Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("%PDF-1.4 factura")), recibido);
                // The file attachment is sent as application/octet-stream. The header casing is
                // not fixed, so the match ignores case.
                Assert.Contains("content-type: application/octet-stream; name=A-15.pdf", recibido, StringComparison.OrdinalIgnoreCase);
                Assert.DoesNotContain("falta.png", recibido);
                Assert.True(enviado.Wait(10000));
                // Opening the PDF with FileShare.None throws an IOException if Correo still holds
                // the file open after sending.
                using (new FileStream(Path.Combine(carpeta, "A-15.pdf"), FileMode.Open, FileAccess.Read, FileShare.None)) { }
            }
        }
    }
}

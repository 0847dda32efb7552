/*
 * Covers the DorvaTec.Tools helpers: amounts and numbers written out in words, sending mail
 * through Mailer, downloading over HTTP into a folder, and reading resource strings. The mail
 * tests use the aiosmtpd helper, either on a free port or on the port set in App.config. The
 * download test uses the HTTP helper.
 */
using System;
using System.IO;
using System.Net.Mail;
using System.Text;
using DorvaTec.Tools;
using Tests.Comun;
using Xunit;

namespace DorvaTecTools.Tests
{
    public class HerramientasTests
    {
        [Fact]
        public void NumerosYMontosEnPalabras()
        {
            var num = new Num2Text();

            // MonedaAPalabras ends with the cents as a fraction over 100 followed by a space, with
            // no currency suffix after it.
            Assert.Equal("UN MIL DOSCIENTOS TREINTA Y CUATRO Pesos 56/100 ", num.MonedaAPalabras("1234.56", "Pesos"));
            // Exact millions add DE before the currency name, and one million uses the singular
            // MILLON.
            Assert.Equal("UN MILLON DE Pesos 00/100 ", num.MonedaAPalabras("1000000", "Pesos"));
            Assert.Equal("VEINTIUN MILLONES DE Pesos 00/100 ", num.MonedaAPalabras("21000000", "Pesos"));
            Assert.Equal("UN MIL MILLONES DE Pesos 00/100 ", num.MonedaAPalabras("1000000000", "Pesos"));
            // Thousands of millions are written as MIL MILLONES instead of a single word for the
            // billion.
            Assert.Equal("CINCO MIL MILLONES CIENTO VEINTITRES MIL", num.EnteroAPalabras("5000123000"));
            // When the integer part is zero, the words start with NO.
            Assert.Equal("NO Pesos 50/100 ", num.MonedaAPalabras("0.50", "Pesos"));
            Assert.Equal("ONE HUNDRED TWENTY 05/100 EE.UU.", num.CurrencyToWords("120.05"));
            Assert.Equal("VEINTIUN", num.EnteroAPalabras("21"));
            // A single decimal digit is read as tenths, so 12.5 gives 50/100.
            Assert.Equal("DOCE Pesos 50/100 ", num.MonedaAPalabras("12.5", "Pesos"));
            // Digits after the point are read one at a time, so .05 becomes CERO CINCO and .5
            // becomes CINCO.
            Assert.Equal("UN PUNTO CERO CINCO", num.RealAPalabras("1.05"));
            Assert.Equal("UN PUNTO CINCO", num.RealAPalabras("1.5"));
        }

        private static MailMessage Mensaje(string asunto)
        {
            var mensaje = new MailMessage("emisor@example.com", "cliente@example.com", asunto, "Adjunto su factura");
            mensaje.Attachments.Add(new Attachment(new MemoryStream(Encoding.UTF8.GetBytes("<Comprobante/>")), "factura.xml"));
            return mensaje;
        }

        [Fact]
        public void CorreoConAdjuntoLlegaAlServidor()
        {
            using (var smtp = new ServidorSmtp())
            {
                var mailer = new Mailer("127.0.0.1", (ushort)smtp.Puerto, "usuario", "clave", false);
                // Send is synchronous, so the message is expected in the Maildir right away
                // without polling.
                mailer.Send(Mensaje("Factura A-1"));

                string recibido = Assert.Single(smtp.Mensajes());
                Assert.Contains("Subject: Factura A-1", recibido);
                Assert.Contains("factura.xml", recibido);
                Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("<Comprobante/>")), recibido);

                var enviado = new System.Threading.ManualResetEventSlim();
                mailer.SendComplete += (s, e) => enviado.Set();
                // SendComplete is only subscribed before SendAsync, so only the asynchronous send
                // is waited on.
                mailer.SendAsync(Mensaje("Factura A-5"));
                Assert.True(enviado.Wait(10000));
            }
        }

        [Fact]
        public void CorreoConLaConfiguracionDeLaAplicacion()
        {
            // App.config names 127.0.0.1:2526 as SmtpServer and SmtpPort.
            using (var smtp = new ServidorSmtp(2526))
            {
                new Mailer().Send(Mensaje("Factura A-2"));

                Assert.Contains("Subject: Factura A-2", Assert.Single(smtp.Mensajes()));

                // Without credentials, and through SendMailAsync, the caller still hears of the end.
                var avisos = new System.Threading.CountdownEvent(2);
                var anonimo = new Mailer("", "");
                anonimo.SendComplete += (s, e) => avisos.Signal();
                anonimo.SendAsync(Mensaje("Factura A-3"));
                anonimo.SendMailAsync("emisor@example.com", "Factura A-4", "cliente@example.com", "Su factura", "usuario", "clave");
                Assert.True(avisos.Wait(10000));
            }
            // Asking Config for a key that does not exist gives null, not an exception.
            Assert.Null(new Config().Get("NoExiste"));
        }

        [Fact]
        public void DescargaUnArchivoEnUnaCarpeta()
        {
            string carpeta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            using (var http = new ServidorHttp())
            {
                http.Archivos["/docs/factura.xml"] = Encoding.UTF8.GetBytes("<Comprobante nombre=\"Compañía\" total=\"116.00\"/>");
                byte[] png = { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A, 0xFF, 0x00, 0xC3 };
                http.Archivos["/docs/cbb.png"] = png;

                Http.Download(http.Direccion + "docs/factura.xml", carpeta, out Exception error);
                // A path the server does not have gets a 404, which comes back through the out
                // parameter and not as a thrown exception.
                Http.Download(http.Direccion + "docs/falta.xml", carpeta, out Exception noEncontrado);
                // The error variable is reused here, so the assertion below only checks this last
                // download.
                Http.Download(http.Direccion + "docs/cbb.png", carpeta, out error);

                Assert.Null(error);
                Assert.Equal(http.Archivos["/docs/factura.xml"], File.ReadAllBytes(Path.Combine(carpeta, "factura.xml")));
                // The bytes on disk have to match the source exactly, so Download must copy the
                // response without changing it as text.
                Assert.Equal(png, File.ReadAllBytes(Path.Combine(carpeta, "cbb.png")));
                Assert.NotNull(noEncontrado);
                // A failed download must not leave an empty file behind.
                Assert.False(File.Exists(Path.Combine(carpeta, "falta.xml")));
            }
        }

        [Fact]
        public void TextosDeLosRecursosDeUnEnsamblado()
        {
            // The base name is the manifest name of an embedded resource in this test assembly.
            var textos = new Localization("DorvaTecTools.Tests.Textos", typeof(HerramientasTests).Assembly);

            Assert.Equal("Buenos días", textos.Get("Saludo"));
            Assert.Null(textos.Get("NoExiste"));
        }
    }
}

/*
 * Checks that Configuracion reads its settings from the registry, writes them back to the registry
 * or to an XML file, and validates them with numbered error codes. It also checks how it builds
 * file names for processed receipts. The registry is Mono's file-backed one, pointed at a private
 * temp folder by the static constructor. Each test first calls EscribirRegistro to lay down a
 * known set of values, then constructs Configuracion, which reads them. Sample receipts come from
 * the Datos folder beside the test binaries.
 */
using System;
using System.IO;
using System.Text;
using CFD;
using Microsoft.Win32;
using WinConnector.Core;
using Xunit;

// The tests share one registry and the static download queue.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WinConnectorCore.Tests
{
    public class ConfiguracionTests
    {
        /// <summary>
        /// Unique per run, so the tests never read or change a registry left behind by another run.
        /// </summary>
        private static readonly string Raiz = Path.Combine(Path.GetTempPath(), "registro-" + Guid.NewGuid().ToString("N"));

        static ConfiguracionTests()
        {
            // Set in the static constructor, which runs before EscribirRegistro or any test here,
            // so the variable is in place before this class first touches Registry.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Raiz);
        }

        /// <summary>
        /// Writes the settings file as the service finds it in the Mono registry, then drops what
        /// the registry holds in memory so that the next read comes from the file.
        /// </summary>
        public static void EscribirRegistro(string carpeta)
        {
            // Passing false makes the delete do nothing when the key is absent, as on the first
            // test of a run.
            Registry.LocalMachine.DeleteSubKeyTree(Configuracion.CLAVE_REGISTRO, false);
            string valores = Path.Combine(Raiz, "LocalMachine", "software", "cfdi 2.0");
            Directory.CreateDirectory(valores);
            var xml = new StringBuilder("<values>");
            // Each folder setting becomes a subfolder of carpeta named after the value; for
            // example "/srv/cfdi" gives "/srv/cfdi/Para procesar".
            foreach (string nombre in new[] { "Para procesar", "Erroneos", "Pendientes", "Para Cancelar", "Para Generar PDF", "Para Consultar", "XML", "PDF", "CBB", "Cancelados" })
                xml.AppendFormat("<value name=\"{0}\" type=\"string\">{1}</value>", nombre, Path.Combine(carpeta, nombre));
            xml.Append("<value name=\"Servicio\" type=\"string\">http://127.0.0.1:8095/Service1.svc</value>")
               .Append("<value name=\"Usuario\" type=\"string\">demo</value><value name=\"Contraseña\" type=\"string\">e201994dca9320fc94336603b1cfc970</value>")
               .Append("<value name=\"Crear PDF\" type=\"string\">True</value><value name=\"Tiempo Descarga\" type=\"string\">15</value>")
               .Append("<value name=\"Timeout Respuesta\" type=\"string\">2</value><value name=\"SMTP Enviar Email\" type=\"string\">False</value>")
               .Append("<value name=\"SMTP Contrasenia\" type=\"string\">" + Convert.ToBase64String(Encoding.UTF8.GetBytes("clave smtp")) + "</value>")
               .Append("<value name=\"SMTP Cuerpo Mensaje\" type=\"string\">Estimado #ReceptorNombre\r\nGracias</value>")
               .Append("</values>");
            File.WriteAllText(Path.Combine(valores, "values.xml"), xml.ToString());
        }

        private static string Dato(string nombre)
        {
            return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", nombre));
        }

        [Fact]
        public void SeLeeDelRegistroYSeVerifica()
        {
            EscribirRegistro("/srv/cfdi");

            var configuracion = new Configuracion();

            Assert.Equal(Path.Combine("/srv/cfdi", "Para procesar"), configuracion.CarpetaParaProcesar);
            Assert.Equal(Path.Combine("/srv/cfdi", "Para Generar PDF"), configuracion.CarpetaParaGenerarPDF);
            Assert.Equal("http://127.0.0.1:8095/Service1.svc", configuracion.DireccionServicio);
            Assert.True(configuracion.CrearPDF);
            // No "Crear CBB" value was written, so the property reads false; the unwritten
            // file-name format likewise falls back to the default constant.
            Assert.False(configuracion.CrearCBB);
            Assert.Equal(15, configuracion.TiempoDescarga);
            Assert.Equal("clave smtp", configuracion.SMTPContrasenia);
            Assert.Equal("Estimado #ReceptorNombre<br>Gracias", configuracion.SMTPCuerpoMensaje);
            Assert.Equal(Configuracion.FORMATO_NOMBRE_ARCHIVOS_POR_DEFECTO, configuracion.FormatoNombreArchivosProcesados);
            // A complete registry must pass validation without throwing.
            configuracion.VerificarConfiguracion();
        }

        [Fact]
        public void GuardarEnElRegistroYEnUnArchivo()
        {
            EscribirRegistro("/srv/cfdi");
            var configuracion = new Configuracion();
            configuracion.Usuario = "otro";
            configuracion.Contrasenia = "password";
            // CambiarContrasenia is set before saving, and the read-back password is then expected
            // to be the fixed hex value below instead of the plain "password".
            configuracion.CambiarContrasenia = true;
            configuracion.SMTPEnviarEmail = true;
            configuracion.SMTPHost = "127.0.0.1";
            configuracion.SMTPPuerto = "2525";
            configuracion.SMTPUsuario = "facturas@example.com";
            configuracion.FormatoNombreArchivosProcesados = "[@Serie]-[@Folio]";

            // Guardar with no argument writes to the registry, and the new Configuracion reads
            // those values back.
            configuracion.Guardar();
            var leida = new Configuracion();

            Assert.Equal("otro", leida.Usuario);
            Assert.Equal("5f4dcc3b5aa765d61d8327deb882cf99", leida.Contrasenia);
            Assert.True(leida.SMTPEnviarEmail);
            // This test never set the SMTP password, so it still decodes from the Base64 written
            // by EscribirRegistro.
            Assert.Equal("clave smtp", leida.SMTPContrasenia);
            Assert.Equal("[@Serie]-[@Folio]", leida.FormatoNombreArchivosProcesados);

            string archivo = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
            // Guardar(path) writes an XML file, and the Configuracion(path) constructor reads it
            // in place of the registry.
            leida.Guardar(archivo);
            var deArchivo = new Configuracion(archivo);
            Assert.Equal("otro", deArchivo.Usuario);
            Assert.Equal(leida.CarpetaErroneos, deArchivo.CarpetaErroneos);
            Assert.Equal("facturas@example.com", deArchivo.SMTPUsuario);
            Assert.Equal(leida.CarpetaXML, deArchivo.CarpetaXML);
            Assert.Equal(leida.CarpetaParaGenerarPDF, deArchivo.CarpetaParaGenerarPDF);
            Assert.Equal(15, deArchivo.TiempoDescarga);
            Assert.True(deArchivo.CrearPDF);
            Assert.True(deArchivo.SMTPEnviarEmail);

            // Saving the first instance again must keep the plain password out of the file, and
            // reloading yields the same hex value.
            configuracion.Guardar(archivo);
            Assert.DoesNotContain(">password<", File.ReadAllText(archivo));
            Assert.Equal("5f4dcc3b5aa765d61d8327deb882cf99", new Configuracion(archivo).Contrasenia);
            // When the target's parent folders don't exist, Guardar throws an IOException instead
            // of creating them.
            Assert.ThrowsAny<IOException>(() => leida.Guardar(Path.Combine(archivo + ".d", "no-existe", "config.xml")));
        }

        [Theory]
        [InlineData("carpeta", "702")]
        [InlineData("servicio", "706")]
        [InlineData("[@Serie]--[@Folio]", "710")]
        [InlineData("[@Serie]-[@Nada]", "711")]
        [InlineData("[@Folio]-[@Serie]-[@Folio]", "712")]
        [InlineData("timeout", "800")]
        [InlineData("smtp", "725")]
        public void ConfiguracionInvalidaDaSuCodigo(string cambio, string codigo)
        {
            EscribirRegistro("/srv/cfdi");
            var configuracion = new Configuracion();
            switch (cambio)
            {
                case "carpeta": configuracion.CarpetaParaProcesar = ""; break;
                case "servicio": configuracion.DireccionServicio = "127.0.0.1 servicio"; break;
                case "timeout": configuracion.TimeoutServicio = 0; break;
                case "smtp": configuracion.SMTPEnviarEmail = true; break;
                default: configuracion.FormatoNombreArchivosProcesados = cambio; break;
            }

            var error = Assert.Throws<ConectorException>(() => configuracion.VerificarConfiguracion());

            Assert.Equal(codigo, error.Codigo);
            // ToString puts the code on its own line, joined by Environment.NewLine, before the
            // message.
            Assert.StartsWith("Código: " + codigo + Environment.NewLine + "Mensaje: ", error.ToString());
        }

        [Fact]
        public void NombresDeArchivosProcesados()
        {
            EscribirRegistro("/srv/cfdi");
            var configuracion = new Configuracion();
            var cfdi32 = new Comprobante();
            // The 3.2 receipt is parsed into a Comprobante first, while the 3.3 overload takes the
            // XML text directly.
            cfdi32.ObtenerDatosComprobanteXML(Dato("cfdi32_timbrado.xml"));

            // The default format yields a folder, a literal backslash, then hyphen-joined parts
            // whose numbers carry no zero padding (5, not 05).
            Assert.Equal(@"AAA010101AAA\AAA010101AAA-F-1021-2017-5-4-13-7-9", configuracion.ObtenerNombreArchivoProcesado33(Dato("cfdi33_timbrado.xml")));
            Assert.Equal(@"AAA010101AAA\AAA010101AAA-B-77-2014-3-15-9-30-0", configuracion.ObtenerNombreArchivoProcesado(cfdi32));

            configuracion.FormatoNombreArchivosProcesados = "[@Receptor]_[@Tipo][@UUID]-[@NoComprobante]";
            // The custom format must pass validation before it is used.
            configuracion.VerificarConfiguracion();
            // The extra argument fills [@NoComprobante], and [@Tipo] gives "I" here but "FACTURA"
            // for the 3.2 receipt; with no number given, the 3.2 name ends in a bare hyphen.
            Assert.Equal("XAXX010101000_I5F2B8C1E-3D4A-4B6C-9E8F-0A1B2C3D4E5F-N-9", configuracion.ObtenerNombreArchivoProcesado33(Dato("cfdi33_timbrado.xml"), "N-9"));
            Assert.Equal("XAXX010101000_FACTURA9A8B7C6D-5E4F-4A3B-8C2D-1E0F9A8B7C6D-", configuracion.ObtenerNombreArchivoProcesado(cfdi32));
            // Passing the format string itself yields a name that ends in digits of no fixed
            // length, so only a pattern is checked.
            Assert.Matches("^AAA010102AA4_FACTURADD99BE35-E9AE-47F7-A712-21CFF77D8531-[0-9]+$", configuracion.ObtenerNombreArchivoProcesado(configuracion.FormatoNombreArchivosProcesados));
        }
    }
}

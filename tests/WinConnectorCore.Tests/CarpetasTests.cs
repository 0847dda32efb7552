/*
 * Exercises the folder-facing parts of WinConnector.Core against real temporary directories. It
 * covers listing emitter folders and their XML receipts, watching a folder for arriving files, the
 * download queue with its save and load cycle, and writing files into subfolders. Each test builds
 * its own fresh folder with CarpetaNueva, so no test sees another's files. The download test,
 * however, works on Descarga's static queue, which stays alive for the whole process.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Tests.Comun;
using WinConnector.Core;
using Xunit;

namespace WinConnectorCore.Tests
{
    public class CarpetasTests
    {
        /// <summary>
        /// Combines the temp path with a GUID in "N" format (32 hex digits, no dashes), so each
        /// call yields a distinct folder that already exists and is empty on return.
        /// </summary>
        private static string CarpetaNueva()
        {
            string carpeta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            return carpeta;
        }

        [Fact]
        public void CarpetasDeEmisoresYSusXmlDelMasNuevo()
        {
            string procesados = CarpetaNueva();
            Directory.CreateDirectory(Path.Combine(procesados, "AAA010101AAA"));
            Directory.CreateDirectory(Path.Combine(procesados, "CBB"));
            File.WriteAllText(Path.Combine(procesados, "AAA010101AAA", "viejo.xml"), "<a/>");
            // Waits over one second so viejo.xml and nuevo.xml get distinct write times, even on
            // file systems that store them at one-second resolution; the newest-first order
            // asserted below depends on that gap.
            Thread.Sleep(1100);
            File.WriteAllText(Path.Combine(procesados, "nuevo.xml"), "<a/>");
            File.WriteAllText(Path.Combine(procesados, "nuevo.pdf"), "%PDF");

            List<ArchivoCarpeta> carpetas = ArchivoCarpeta.ObtenerCarpetasEmisor(procesados);

            Assert.Equal(new[] { "Todos", "AAA010101AAA" }, carpetas.Select(c => c.Texto));
            Assert.Equal(new[] { "nuevo.xml", "viejo.xml" }, ArchivoCarpeta.ObtenerComprobantes(carpetas[0]).Select(c => c.Texto));
            Assert.Equal(new[] { "viejo.xml" }, ArchivoCarpeta.ObtenerComprobantes(carpetas[1]).Select(c => c.Texto));
            Assert.Empty(ArchivoCarpeta.ObtenerComprobantes(null));
        }

        [Fact]
        public void MonitoreoEntregaCadaArchivoYAvisaDelBloqueado()
        {
            string carpeta = CarpetaNueva();
            string fuera = CarpetaNueva();
            // A two-second limit keeps the wait on the locked file short enough for the polling
            // loops below.
            var monitoreo = new MonitoreoCarpeta(carpeta) { TiempoMaximoEsperaSegundos = 2 };
            var liberados = new List<string>();
            var errores = new List<object>();
            // Handlers run off the test thread, so both lists are locked; ArchivoLiberado carries
            // no argument, so the handler reads the file name from monitoreo.Archivo at the moment
            // it fires.
            monitoreo.ArchivoLiberado += () => { lock (liberados) liberados.Add(monitoreo.Archivo); };
            monitoreo.Error += e => { lock (errores) errores.Add(e); };
            monitoreo.IniciarMonitoreo();

            File.WriteAllText(Path.Combine(carpeta, "factura.txt"), "|EMISOR|");
            File.WriteAllText(Path.Combine(fuera, "movida.xml"), "<a/>");
            // Moving a file in, rather than creating it there, checks that files arriving by
            // rename are reported too.
            File.Move(Path.Combine(fuera, "movida.xml"), Path.Combine(carpeta, "movida.xml"));
            string bloqueado = Path.Combine(carpeta, "bloqueado.txt");
            // FileShare.None holds bloqueado.txt exclusively, so the monitor cannot open it; the
            // loop polls for up to 10 seconds (100 × 100 ms) until an error arrives, and the
            // stream closes only after that.
            using (var archivo = new FileStream(bloqueado, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                for (int i = 0; i < 100 && errores.Count == 0; i++) Thread.Sleep(100);
            }
            // Polls for up to 5 seconds (50 × 100 ms) until both freely written files have been
            // released.
            for (int i = 0; i < 50 && liberados.Count < 2; i++) Thread.Sleep(100);

            // Names are sorted because event order isn't fixed; bloqueado.txt is absent even
            // though its stream has closed by now.
            Assert.Equal(new[] { "factura.txt", "movida.xml" }, liberados.Select(Path.GetFileName).OrderBy(n => n));
            var error = Assert.IsType<ArchivoException>(Assert.Single(errores));
            // The exception's text names the full path after "Archivo: ".
            Assert.Contains("Archivo: " + bloqueado, error.ToString());
        }

        [Fact]
        public void ColaDeDescargasSeDescargaYSobreviveAlReinicio()
        {
            string carpeta = CarpetaNueva();
            using (var http = new ServidorHttp())
            {
                http.Archivos["/pdf/A-1"] = Encoding.ASCII.GetBytes("%PDF-1.4 A-1");
                // Only A-1 is served at this point, so A-2 fails and stays queued, which gives the
                // count of 1 below.
                Descarga.Agregar(http.Direccion + "pdf/A-1", Path.Combine(carpeta, "A-1.pdf"));
                Descarga.Agregar(http.Direccion + "pdf/A-2", Path.Combine(carpeta, "A-2.pdf"));

                Descarga.Descargar();

                Assert.Equal("%PDF-1.4 A-1", File.ReadAllText(Path.Combine(carpeta, "A-1.pdf")));
                Assert.False(File.Exists(Path.Combine(carpeta, "A-2.pdf")));
                Assert.Equal(1, Descarga.Contador());

                Descarga.Detener(true);
                Descarga.Guardar();
                Descarga.Agregar(http.Direccion + "pdf/A-3", Path.Combine(carpeta, "A-3.pdf"));
                // The count stays at 1 after A-3 was added, so Cargar leaves just the saved A-2
                // entry rather than adding to what was queued.
                Descarga.Cargar();
                Descarga.Detener(false);
                Assert.Equal(1, Descarga.Contador());

                http.Archivos["/pdf/A-2"] = Encoding.ASCII.GetBytes("%PDF-1.4 A-2");
                Descarga.Descargar();
                Assert.Equal("%PDF-1.4 A-2", File.ReadAllText(Path.Combine(carpeta, "A-2.pdf")));
                Assert.Equal(0, Descarga.Contador());
            }
        }

        [Fact]
        public void ArchivosEnSubcarpetas()
        {
            string carpeta = CarpetaNueva();

            // CrearArchivo creates the missing AAA010101AAA subfolder and returns the full path of
            // the written file.
            string xml = ManejoArchivo.CrearArchivo(carpeta, Path.Combine("AAA010101AAA", "A-1.xml"), "<a/>");
            // The image goes to carpeta with a .png extension added to the given name, holding
            // exactly the given bytes.
            ManejoArchivo.GenerarImagen(carpeta, "A-1", new byte[] { 0x89, 0x50, 0x4E, 0x47 });

            Assert.Equal("<a/>", File.ReadAllText(Path.Combine(carpeta, "AAA010101AAA", "A-1.xml")));
            Assert.Equal(Path.Combine(carpeta, "AAA010101AAA", "A-1.xml"), xml);
            Assert.Equal(4, File.ReadAllBytes(Path.Combine(carpeta, "A-1.png")).Length);
        }
    }
}

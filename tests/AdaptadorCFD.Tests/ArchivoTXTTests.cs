/*
 * Tests reading pipe-separated TXT invoices with ArchivoFactory.ObtenerArchivo, from a string or a
 * stream. They check the ComprobanteDotnetXML it yields, the CFDI that ConvertirCFDI makes from it
 * and its serialized XML, and how bad or short input is handled.
 */
using System.IO;
using System.Text;
using AdaptadorCFD;
using Xunit;

namespace AdaptadorCFD.Tests
{
    public class ArchivoTXTTests
    {
        /// <summary>
        /// Each constant is one CRLF-ended section line, starting with the section name between
        /// bars. Factura joins the emitter, the receiver, COMPROBANTE and one CONCEPTO. The line
        /// item is 2 × 500.00 = 1000.00 with IVA at 16, giving 160.00, so the COMPROBANTE's total
        /// is 1160.00.
        /// </summary>
        public const string Emisor = "|EMISOR|AAA010101AAA|Regimen General|\r\n";
        public const string Receptor = "|RECEPTOR|XAXX010101000|Cliente Uno SA|Reforma|10|2|Centro|Monterrey||Monterrey|Nuevo Leon|Mexico|64000|\r\n";
        public const string Concepto = "|CONCEPTO|2|PIEZA|SKU-1|Tornillo de acero|500.00|1000.00|IVA|16|160.00|||\r\n";
        public const string Factura = Emisor + Receptor +
            "|COMPROBANTE|3.2|A|10/05/2012 10:30:00|PAGO EN UNA SOLA EXHIBICION|1000.00|1160.00|EFECTIVO|INGRESO|USD|13.50||16||FAC-77||true|cliente@example.com|0|160.00|FACTURA|1234|\r\n" +
            Concepto;

        /// <summary>
        /// Serializes any comprobante through ArchivoXML.SerializarComprobante into a string, so
        /// tests can search the produced XML text.
        /// </summary>
        private static string CfdiXml(ComprobanteBase comprobante)
        {
            var salida = new StringWriter();
            new ArchivoXML { Comprobante = comprobante }.SerializarComprobante(salida);
            return salida.ToString();
        }

        [Fact]
        public void TxtSeConvierteEnCfdiXml()
        {
            // The TXT is read, converted to a CFDI and serialized. The last assertion reads that
            // XML back through the factory, so the output must also be accepted as a CFDI carrying
            // the same total.
            string xml = CfdiXml(ArchivoFactory.ObtenerArchivo(Factura).ConvertirCFDI());

            Assert.Contains("xmlns=\"http://www.sat.gob.mx/cfd/3\"", xml);
            Assert.Contains("<Emisor rfc=\"AAA010101AAA\"", xml);
            Assert.Contains("<Receptor rfc=\"XAXX010101000\" nombre=\"Cliente Uno SA\"", xml);
            // The TXT date 10/05/2012 comes out as 2012-05-10, so the first number is read as the
            // day.
            Assert.Contains("fecha=\"2012-05-10T10:30:00\"", xml);
            Assert.Contains("subTotal=\"1000.00\"", xml);
            Assert.Contains("total=\"1160.00\"", xml);
            Assert.Contains("totalImpuestosTrasladados=\"160.00\"", xml);
            Assert.Contains("descripcion=\"Tornillo de acero\" valorUnitario=\"500.00\" importe=\"1000.00\"", xml);
            Assert.Contains("<Traslado impuesto=\"IVA\" tasa=\"16\" importe=\"160.00\" />", xml);
            Assert.Equal(1160.00m, Assert.IsType<ComprobanteCFDI>(ArchivoFactory.ObtenerArchivo(xml).Comprobante).Total);
        }

        [Fact]
        public void TxtDesdeUnStream()
        {
            var datos = new MemoryStream(Encoding.UTF8.GetBytes(Factura));

            IArchivo archivo = ArchivoFactory.ObtenerArchivo(datos);

            var comprobante = Assert.IsType<ComprobanteDotnetXML>(archivo.Comprobante);
            Assert.Equal("FAC-77", comprobante.NoComprobante);
            Assert.Equal("cliente@example.com", comprobante.CorreoReceptor);
            Assert.Equal("1234", comprobante.NumeroCuentaPago);
        }

        [Fact]
        public void SeccionesQueEmpiezanLineaSinBarra()
        {
            // Replacing each CRLF-plus-bar drops the leading bar from every line but the first.
            // Parsing must still find all the sections.
            var comprobante = Assert.IsType<ComprobanteDotnetXML>(ArchivoFactory.ObtenerArchivo(Factura.Replace("\r\n|", "\r\n")).Comprobante);

            Assert.Equal("Cliente Uno SA", comprobante.Receptor.Nombre);
            Assert.Equal("FAC-77", comprobante.NoComprobante);
            Assert.Equal("Tornillo de acero", comprobante.Conceptos[0].Descripcion);
        }

        [Fact]
        public void TxtMalFormadoListaSusErrores()
        {
            // Three faults in one invoice: a malformed RFC, and the payment form and tax regime
            // emptied while the field count is kept. All three messages must appear, so reading
            // doesn't stop at the first error.
            string factura = Factura.Replace("AAA010101AAA", "NO-ES-RFC").Replace("|PAGO EN UNA SOLA EXHIBICION|", "||").Replace("|Regimen General|", "||");

            var archivo = Assert.IsType<ArchivoTXT>(ArchivoFactory.ObtenerArchivo(factura));

            Assert.Null(archivo.Comprobante);
            Assert.Contains("El RFC del emisor esta incorrecto", archivo.Errores);
            Assert.Contains("El comprobante no tiene forma de pago", archivo.Errores);
            Assert.Contains("El Regimen Fiscal el emisor no ha sido indicado.", archivo.Errores);
        }

        [Fact]
        public void SeccionComprobanteSinCamposFinales()
        {
            // Only the fields up to CorreoReceptor: the totals come from the line items.
            string factura = Emisor + Receptor +
                "|COMPROBANTE|3.2|A|10/05/2012|CONTADO|1000.00|1160.00|EFECTIVO|INGRESO|MXN|1||16||FAC-78||false||\r\n" + Concepto;

            var comprobante = (ComprobanteDotnetXML)ArchivoFactory.ObtenerArchivo(factura).Comprobante;

            Assert.Null(comprobante.NumeroCuentaPago);
            Assert.Equal(160.00m, comprobante.Impuestos.TotalImpuestosTrasladados);
        }

        [Fact]
        public void SoloTextoConBarrasEsTxt()
        {
            var txt = new ArchivoTXT();

            // An empty string isn't taken as TXT. The factory throws ArgumentException for text
            // that no reader recognizes.
            Assert.True(txt.EsTipoArchivo(Factura));
            Assert.False(txt.EsTipoArchivo(""));
            Assert.Throws<System.ArgumentException>(() => ArchivoFactory.ObtenerArchivo("texto sin formato"));
        }
    }
}

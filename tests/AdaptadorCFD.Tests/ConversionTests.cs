/*
 * Checks that the converters between the text, CFD, CFDI and DotnetXML invoice models carry
 * currency, exchange rate, the issuing branch, complements and taxes across each conversion. Each
 * test builds a source document, either pipe-separated text records or XML borrowed from the other
 * test classes, and loads it through ArchivoFactory.ObtenerArchivo. It then calls one Convertir
 * method and compares fields on the result. The last test writes a 3.0 DotnetXML invoice by two
 * paths, reads each one back, and confirms an invalid voucher type stops serialization.
 */
using System.IO;
using System.Linq;
using System.Xml;
using AdaptadorCFD;
using Xunit;

namespace AdaptadorCFD.Tests
{
    public class ConversionTests
    {
        // A donation with a branch, a local withholding and a school complement on its line item.
        private const string Donativo = ArchivoTXTTests.Emisor + ArchivoTXTTests.Receptor +
            "|COMPROBANTE|3.2|A|10/05/2012|CONTADO|1000.00|1160.00|EFECTIVO|INGRESO|USD|13.50||16||DON-1||false||0|160.00|DONATIVO||0101|2012-01-15|\r\n" +
            "|EXPEDIDOEN|T1|Tienda Uno|Hidalgo|5||Centro|||Monterrey|NL|Mexico|64000|\r\n" +
            "|CONCEPTO|1|SERVICIO||Colegiatura|1000.00|1000.00|IVA|16|160.00|||RETENCION|5 al millar|0.5||Juan Perez|PEPJ800101HDFRRN09|Primaria|RVOE1||\r\n";

        /// <summary>
        /// Single throws when there is no element with that name and also when there is more than
        /// one, so each lookup also asserts that the complement appears exactly once.
        /// </summary>
        private static XmlElement Elemento(Complemento complemento, string nombre)
        {
            return complemento.Any.Single(e => e.Name == nombre);
        }

        [Fact]
        public void DotnetXmlACfdiConservaMonedaExpedidoEnYComplementos()
        {
            // The text is parsed into a DotnetXML model and converted to CFDI in one chain, so
            // this test covers both the text reader and the converter.
            ComprobanteCFDI cfdi = ArchivoFactory.ObtenerArchivo(Donativo).ConvertirCFDI();

            Assert.Equal("USD", cfdi.Moneda);
            Assert.Equal("13.50", cfdi.TipoDeCambio);
            Assert.Equal("Hidalgo", cfdi.Emisor.ExpedidoEn.Calle);
            Assert.Equal("64000", cfdi.Emisor.ExpedidoEn.CodigoPostal);
            Assert.Equal("0101", Elemento(cfdi.Complemento, "donat:Donatarias").GetAttribute("noAutorizacion"));
            XmlElement locales = Elemento(cfdi.Complemento, "implocal:ImpuestosLocales");
            // The total of 5.00 is the 0.5 rate applied as a percentage to the 1000.00 line
            // amount: 1000.00 × 0.005 = 5.00.
            Assert.Equal("5.00", locales.GetAttribute("TotaldeRetenciones"));
            Assert.Equal("5 al millar", ((XmlElement)locales.FirstChild).GetAttribute("ImpLocRetenido"));
            // The school complement has to stay on its line item as the only item there, rather
            // than move to the voucher-level Complemento.
            var iedu = Assert.IsType<ComplementoConcepto>(Assert.Single(cfdi.Conceptos[0].Items));
            Assert.Equal("PEPJ800101HDFRRN09", iedu.Any[0].GetAttribute("CURP"));
        }

        [Fact]
        public void TxtACfdiDesglosaLosImpuestosDeSusConceptos()
        {
            string factura = ArchivoTXTTests.Emisor + ArchivoTXTTests.Receptor +
                "|COMPROBANTE|3.2|A|10/05/2012|CONTADO|2000.00|2060.00|EFECTIVO|INGRESO|MXN|1||16||FAC-79||false||\r\n" +
                "|CONCEPTO|1|PIEZA||Uno|500.00|500.00|IVA|16|80.00|||\r\n|CONCEPTO|1|PIEZA||Dos|500.00|500.00|IEPS|16|80.00|||\r\n" +
                "|CONCEPTO|1|SERVICIO||Tres|1000.00|1000.00||||ISR|100.00|TRASLADO|ISH|3||\r\n";

            ComprobanteCFDI cfdi = ArchivoFactory.ObtenerArchivo(factura).ConvertirCFDI();

            // The first two lines each carry a 16 percent transfer of 80.00 and keep their own tax
            // name, IVA and IEPS. The order in the expected array is the order of the lines. The
            // total 2060.00 equals 2000.00 + 160.00 - 100.00.
            Assert.Equal(new[] { "IVA 16 80.00", "IEPS 16 80.00" }, cfdi.Impuestos.Traslados.Select(t => t.Impuesto + " " + t.Tasa + " " + t.Importe));
            Assert.Equal("ISR 100.00", cfdi.Impuestos.Retenciones.Select(r => r.Impuesto + " " + r.Importe).Single());
            // ISH is a local tax on the third line, so it goes to the implocal complement and not
            // to the federal Traslados list.
            Assert.Equal("ISH", Elemento(cfdi.Complemento, "implocal:ImpuestosLocales")["implocal:TrasladosLocales"].GetAttribute("ImpLocTrasladado"));
        }

        [Fact]
        public void CfdYCfdiConservanMonedaYLugarDeExpedicion()
        {
            // Replace puts the extra attributes next to an attribute already in the shared sample.
            // If that text ever changes and the match fails, the string is left as it was and the
            // currency assertions fail.
            var cfd = new ArchivoXML { Comprobante = ArchivoFactory.ObtenerArchivo(
                ArchivoXMLTests.Cfd22.Replace("Moneda='MXN'", "Moneda='USD' TipoCambio='12.90' LugarExpedicion='Puebla, Puebla'")).Comprobante };
            var cfdi = new ArchivoXML { Comprobante = ArchivoFactory.ObtenerArchivo(
                ArchivoXMLTests.Cfdi32Timbrado.Replace("version='3.2'", "version='3.2' Moneda='EUR' TipoCambio='17.25'")).Comprobante };

            // The CFD source is used twice here, converted to CFDI and to DotnetXML, while the
            // CFDI source goes the other way, to CFD.
            ComprobanteCFDI aCfdi = cfd.ConvertirCFDI();
            ComprobanteDotnetXML aDotnet = cfd.ConvertirDotnetXML();
            ComprobanteCFD aCfd = cfdi.ConvertirCFD();

            Assert.Equal("USD 12.90 Puebla, Puebla", aCfdi.Moneda + " " + aCfdi.TipoDeCambio + " " + aCfdi.LugarExpedicion);
            Assert.Equal("USD 12.90", aDotnet.Moneda + " " + aDotnet.TipoDeCambio);
            // The CFD model names its exchange rate TipoCambio, while the CFDI and DotnetXML
            // models name it TipoDeCambio.
            Assert.Equal("EUR 17.25", aCfd.Moneda + " " + aCfd.TipoCambio);
        }

        [Fact]
        public void CfdiADotnetXmlConservaDonatariasYEducacion()
        {
            // The donation text is first converted to CFD, so the later DotnetXML conversion
            // starts from the complements CFD produced and not from the text.
            var archivo = new ArchivoXML { Comprobante = ArchivoFactory.ObtenerArchivo(Donativo).ConvertirCFD() };

            ComprobanteDotnetXML dotnet = archivo.ConvertirDotnetXML();

            Assert.Equal("0101", dotnet.Donatarias.NoAutorizacion);
            Assert.Equal("2012-01-15", dotnet.Donatarias.FechaAutorizacion);
            Assert.Equal("Hidalgo", dotnet.Emisor.ExpedidoEn.Calle);
            var iedu = Assert.IsType<ComplementoConceptoIedu>(Assert.Single(dotnet.Conceptos[0].Items));
            Assert.Equal("Juan Perez", iedu.NombreAlumno);
        }

        [Fact]
        public void DotnetXml30SeEscribeYSeLeeDeNuevo()
        {
            // The cast assumes the text sample loads as a DotnetXML voucher. Changing Version to
            // 3.0 is the only difference from the stored sample.
            var original = (ComprobanteDotnetXML)ArchivoFactory.ObtenerArchivo(ArchivoTXTTests.Factura).Comprobante;
            original.Version = "3.0";

            var escrito = new StringWriter();
            new ArchivoXML { Comprobante = original }.SerializarComprobante(escrito);

            // Serialize on the model and SerializarComprobante on the file wrapper have to produce
            // output that reads back the same way.
            foreach (string xml in new[] { original.Serialize(), escrito.ToString() })
            {
                var leido = Assert.IsType<ComprobanteDotnetXML>(ArchivoFactory.ObtenerArchivo(xml).Comprobante);
                // The namespace stays the 3-1 one even though Version is 3.0, and ObtenerArchivo
                // has to recognise the document as DotnetXML from it.
                Assert.Contains("xmlns=\"http://www.facturadorelectronico.com/xsd/3-1\"", xml);
                Assert.Equal("3.0", leido.Version);
                Assert.Equal("Cliente Uno SA", leido.Receptor.Nombre);
                Assert.Equal("Tornillo de acero", leido.Conceptos[0].Descripcion);
                Assert.Equal(160.00m, leido.Impuestos.TotalImpuestosTrasladados);
                Assert.Equal("USD", leido.Moneda);
            }
            // 42 is not a defined TipoDeComprobante member, and serializing the voucher with it
            // has to throw rather than write an unknown value.
            original.TipoDeComprobante = (TipoDeComprobante)42;
            Assert.Throws<System.InvalidOperationException>(() => original.Serialize());
        }
    }
}

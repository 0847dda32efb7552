/*
 * Exercises the Comprobante model of the CFD library. It loads stamped 3.2 and 3.3 CFDI files from
 * the Datos folder and reads concept details from the 3-2 DotnetXML schema. It builds a 3.2
 * invoice in code, turns it into XML, an original chain and an RSA seal, and checks that the same
 * seal comes out through the HSM path. It also covers decimal commas in the current culture and
 * how a bad or empty private key is rejected. The Factura helper is shared by the last three
 * tests, and each of those tests runs its own steps in order: XML, then chain, then seal.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using CFD;
using Xunit;

namespace CFD.Tests
{
    public class ComprobanteTests
    {
        private static string Dato(string nombre)
        {
            // The data files are read from a Datos folder beside the test assembly, so they have
            // to be copied to the build output.
            return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", nombre));
        }

        [Fact]
        public void CfdiTimbrado33SeCargaCompleto()
        {
            var cfdi = new Comprobante();

            cfdi.ObtenerDatosComprobanteXML(Dato("cfdi33_timbrado.xml"));

            Assert.Equal("AAA010101AAA", cfdi.DatosEmisor.RFC);
            Assert.Equal("Cliente Uno SA", cfdi.DatosReceptor.Nombre);
            Assert.Equal("F", cfdi.Serie);
            Assert.Equal(1021, cfdi.Folio);
            Assert.Equal(new DateTime(2017, 5, 4, 13, 7, 9), cfdi.Fecha);
            Assert.Equal(TipoCFD.INGRESO, cfdi.TipoDeComprobante);
            Assert.Equal("1160.00", cfdi.Total);
            // The UUID comes from the stamp complement, which shows that loading a 3.3 file also
            // fills TimbreFiscal.
            Assert.Equal("5f2b8c1e-3d4a-4b6c-9e8f-0a1b2c3d4e5f", cfdi.TimbreFiscal.UUID);
        }

        [Fact]
        public void CfdiTimbrado32SeCargaCompleto()
        {
            var cfdi = new Comprobante();

            cfdi.ObtenerDatosComprobanteXML(Dato("cfdi32_timbrado.xml"));

            Assert.Equal("AAA010101AAA", cfdi.DatosEmisor.RFC);
            Assert.Equal("Emisora Uno SA de CV", cfdi.DatosEmisor.Nombre);
            Assert.Equal("XAXX010101000", cfdi.DatosReceptor.RFC);
            Assert.Equal("Cliente Dos SA", cfdi.DatosReceptor.Nombre);
            Assert.Equal("06600", cfdi.DatosReceptor.CodigoPostal);
            Assert.Equal("B", cfdi.Serie);
            Assert.Equal(77, cfdi.Folio);
            Assert.Equal(new DateTime(2014, 3, 15, 9, 30, 0), cfdi.Fecha);
            Assert.Equal(TipoCFD.EGRESO, cfdi.TipoDeComprobante);
            Assert.Equal("9a8b7c6d-5e4f-4a3b-8c2d-1e0f9a8b7c6d", cfdi.TimbreFiscal.UUID);
            // The stamp time is read separately from the voucher date, which is 65 seconds
            // earlier.
            Assert.Equal(new DateTime(2014, 3, 15, 9, 31, 5), cfdi.TimbreFiscal.fechaTimbrado);
            Assert.Equal("80.00", cfdi.TotalImpuestosTrasladados);
            Impuesto traslado = Assert.Single(cfdi.Impuestos.ImpuestosCFD);
            Assert.Equal("IVA 16.00 80.00", traslado.NombreImpuesto + " " + traslado.Tasa + " " + traslado.Importe);

            // The voucher starts with an empty concept array instead of null, and only the loaded
            // XML fills it.
            var retenido = new Comprobante { ConceptosComprobante = new ConceptoComprobante[0] };
            // The Singleline option lets the regex match across line breaks, so the whole
            // complement, stamp included, is dropped. The two withholdings are inserted just
            // before Traslados.
            retenido.ObtenerDatosComprobanteXML(Regex.Replace(Dato("cfdi32_timbrado.xml"), "<cfdi:Complemento>.*</cfdi:Complemento>", "", RegexOptions.Singleline).Replace("<cfdi:Traslados>",
                "<cfdi:Retenciones><cfdi:Retencion impuesto=\"ISR\" importe=\"50.00\" /><cfdi:Retencion impuesto=\"IVA\" importe=\"53.33\" /></cfdi:Retenciones><cfdi:Traslados>"));
            Assert.True(retenido.CrearCadenaOriginalOld());
            // The withholdings have to appear in the old-style chain in document order, each as
            // tax name followed by amount.
            Assert.Contains("|ISR|50.00|IVA|53.33|", retenido.CadenaOriginal);
        }

        [Fact]
        public void ConceptoConAduanaEImpuestosLocales()
        {
            string xml = "<Comprobante xmlns='http://www.facturadorelectronico.com/xsd/3-2'><Conceptos>" +
                "<Concepto cantidad='1' descripcion='Motor' importe='1000' descripcionDetalles='Importado. '><InformacionAduanera numero='A-1' fecha='2012-05-10' aduana='Veracruz'/>" +
                "<ImpuestosLocales><ImpuestoLocalTrasladado nombre='ISH' Tasa='3'/></ImpuestosLocales></Concepto></Conceptos></Comprobante>";

            // The concept is read straight from the XML. The customs entry and the local ISH
            // transfer hang off it, not off the voucher.
            ConceptoComprobante concepto = Assert.Single(new ConceptoComprobante().ObtenerDatosConceptosXML(xml));

            Assert.Equal("A-1", concepto.InfoAduana.Numero);
            Assert.Equal("ISH", Assert.Single(concepto.ImpLocal.ImpuestosCFD).NombreImpuesto);
            string detalles = concepto.DescripcionDetalles;
            // The getter builds the details text by adding the customs office after the stored
            // text.
            Assert.StartsWith("Importado. Aduana: Veracruz", detalles);
            // Reading the property a second time has to give the same text, so the customs part
            // must not be added again on each read.
            Assert.Equal(detalles, concepto.DescripcionDetalles);
        }

        /// <summary>
        /// The invoice comes with its taxes already filled in, because CargarImpuestosComprobante
        /// runs after the concept and the totals are set. The key is kept in RSA XML form on the
        /// issuer, and ArchivoXslt points at the stylesheet in Datos.
        /// </summary>
        private static Comprobante Factura(string llavePrivada)
        {
            var emisor = new Emisor { RFC = "AAA010101AAA", Nombre = "Emisora Uno SA de CV", Calle = "Hidalgo", Municipio = "Monterrey", Estado = "Nuevo Leon", Pais = "Mexico", CodigoPostal = "64000", LlavePrivada = llavePrivada };
            var receptor = new Receptor { RFC = "XAXX010101000", Nombre = "Cliente Uno SA", Pais = "Mexico" };
            var concepto = new ConceptoComprobante { Cantidad = "2", Unidad = "PIEZA", Descripcion = "Tornillo de acero", ValorUnitario = "500.00", Importe = "1000.00", TrasladoImpuesto = "IVA", TrasladoTasa = "16.00", TrasladoImporte = "160.00", RetencionImporte = "0" };
            var cfdi = new Comprobante
            {
                Version = "3.2", Serie = "A", Folio = 15, Fecha = new DateTime(2012, 5, 10, 10, 30, 0), FormaDePago = "PAGO EN UNA SOLA EXHIBICION",
                Subtotal = "1000.00", Total = "1160.00", MetodoDePago = "EFECTIVO", TipoDeComprobante = TipoCFD.INGRESO, Moneda = "Pesos", TipoDeCambio = "1",
                TotalImpuestosTrasladados = "160.00", TotalImpuestosRetenidos = "0", DatosEmisor = emisor, DatosReceptor = receptor,
                ConceptosComprobante = new[] { concepto }, ArchivoXslt = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "cadenaoriginal.xslt")
            };
            cfdi.CargarImpuestosComprobante();
            return cfdi;
        }

        [Fact]
        public void FacturaConXmlCadenaOriginalSelloEImporteEnLetra()
        {
            // A new 2048-bit key is made for each run. ToXmlString(true) includes the private
            // parameters, which sealing needs.
            using (var rsa = new RSACryptoServiceProvider(2048))
            {
                Comprobante cfdi = Factura(rsa.ToXmlString(true));

                // The XML, the original chain and the seal are produced in this order. The seal
                // signs CadenaOriginal, so the chain has to exist before SellarComprobante runs.
                cfdi.xmlCFDI = new Xml().GenerarXml(cfdi);
                cfdi.CrearCadenaOriginal();
                cfdi.SellarComprobante();

                Assert.Contains("<cfdi:Receptor rfc=\"XAXX010101000\" nombre=\"Cliente Uno SA\">", cfdi.xmlCFDI);
                Assert.Contains("<cfdi:Traslado impuesto=\"IVA\" tasa=\"16.0000\" importe=\"160.0000\" />", cfdi.xmlCFDI);
                // Every amount comes out with four decimals, 1000.00 becomes 1000.0000, and the
                // chain is framed by double pipes at both ends.
                Assert.Equal("||3.2|2012-05-10T10:30:00|PAGO EN UNA SOLA EXHIBICION|1000.0000|1|Pesos|1160.0000|EFECTIVO|ingreso|Monterrey,Nuevo Leon,Mexico|" +
                    "AAA010101AAA|Emisora Uno SA de CV|Hidalgo|Monterrey|Nuevo Leon|Mexico|64000|XAXX010101000|Cliente Uno SA|Mexico|" +
                    "2|PIEZA|Tornillo de acero|500.0000|1000.0000|160.0000|IVA|16.0000|160.0000||", cfdi.CadenaOriginal);
                // The seal is checked with the same key as an SHA1 signature over the UTF-8 bytes
                // of the chain.
                Assert.True(rsa.VerifyData(Encoding.UTF8.GetBytes(cfdi.CadenaOriginal), "SHA1", Convert.FromBase64String(cfdi.SelloDigital)));
                Assert.Equal("UN MIL CIENTO SESENTA Pesos 00/100 M.N.", cfdi.ImporteEnLetra());
                cfdi.Descuento = "1000.00";
                cfdi.MotivoDescuento = "Pronto pago";
                // A discount only shows up in the XML, right after subTotal and together with its
                // reason, once Descuento is set.
                Assert.Contains("subTotal=\"1000.0000\" descuento=\"1000.0000\" motivoDescuento=\"Pronto pago\"", new Xml().GenerarXml(cfdi));

                string sello = cfdi.SelloDigital;
                // The HSM is given a user and password, and the same key is stored under the
                // issuer's RFC, which is where the HSM seal looks it up.
                HSM.HSM.Configurar("sellador", "secreto");
                HSM.HSM.GuardarLlave("AAA010101AAA", rsa.ToXmlString(true));
                cfdi.SellarComprobanteHSM("127.0.0.1", 30, "sellador", "secreto");
                // Signing with the same key and SHA1 gives identical bytes, so the HSM seal has to
                // equal the local one.
                Assert.Equal(sello, cfdi.SelloDigital);
                // A wrong password has to be refused with UnauthorizedAccessException instead of
                // producing a seal.
                Assert.Throws<UnauthorizedAccessException>(() => cfdi.SellarComprobanteHSM("127.0.0.1", 30, "sellador", "otra"));
            }
        }

        [Fact]
        public void XmlConComaDecimalEnLaConfiguracionRegional()
        {
            var cultura = System.Globalization.CultureInfo.CurrentCulture;
            // es-ES uses a comma as the decimal separator, so subtotal and total are written the
            // way a user in that culture would type them.
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("es-ES");
            try
            {
                Comprobante cfdi = Factura("");
                cfdi.Subtotal = "1000,00";
                cfdi.Total = "1160,00";

                string xml = new Xml().GenerarXml(cfdi);

                // Whatever the culture, the XML has to hold a point and four decimals: 1000,00
                // becomes 1000.0000.
                Assert.Contains("subTotal=\"1000.0000\"", xml);
                Assert.Contains("total=\"1160.0000\"", xml);
            }
            finally
            {
                // The culture is put back in finally so a failure here does not leave a comma
                // culture behind for other tests.
                System.Globalization.CultureInfo.CurrentCulture = cultura;
            }
        }

        [Fact]
        public void SelloConLlaveInvalidaSeRechaza()
        {
            // The key text is RSA XML with no key parameters inside, and a chain is set directly
            // so sealing gets as far as using the key.
            Comprobante cfdi = Factura("<RSAKeyValue>no es llave</RSAKeyValue>");
            cfdi.CadenaOriginal = "||3.2|A||";

            var error = Assert.Throws<Exception>(() => cfdi.SellarComprobante());
            // A key that cannot be loaded is reported with a message starting "Error al codificar
            // el digest".
            Assert.StartsWith("Error al codificar el digest", error.Message);
            cfdi.DatosEmisor.LlavePrivada = "";
            // An empty key is caught earlier and gets its own fixed message.
            Assert.Equal("La llave privada del emisor se encuentra vacía.", Assert.Throws<Exception>(() => cfdi.SellarComprobante()).Message);
        }
    }
}

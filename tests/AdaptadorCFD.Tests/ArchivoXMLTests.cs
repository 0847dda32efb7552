/*
 * Tests the XML readers behind ArchivoFactory.ObtenerArchivo on three formats built from one
 * shared body: CFD 2.2, a stamped CFDI 3.2, and the 3-2 format with its own namespace. They also
 * test that documents breaking their schema throw XmlSchemaValidationException.
 */
using System;
using System.IO;
using System.Text;
using System.Xml.Schema;
using AdaptadorCFD;
using Xunit;

namespace AdaptadorCFD.Tests
{
    public class ArchivoXMLTests
    {
        /// <summary>
        /// The unprefixed body that every test document embeds: emitter, receiver, one 100.00 line
        /// item and 16.00 of IVA, giving a total of 116.00.
        /// </summary>
        private const string Partes =
            "<Emisor rfc='AAA010101AAA' nombre='Emisora SA'><RegimenFiscal Regimen='General'/></Emisor>" +
            "<Receptor rfc='XAXX010101000' nombre='Cliente Uno SA'/>" +
            "<Conceptos><Concepto cantidad='1' descripcion='Servicio' valorUnitario='100.00' importe='100.00'/></Conceptos>" +
            "<Impuestos totalImpuestosTrasladados='16.00'><Traslados><Traslado impuesto='IVA' tasa='16' importe='16.00'/></Traslados></Impuestos>";

        /// <summary>
        /// CFD 2.2 lives in the cfd/2 namespace and carries noAprobacion and anoAprobacion. It is
        /// internal so other test classes can reuse it.
        /// </summary>
        internal const string Cfd22 =
            "<Comprobante xmlns='http://www.sat.gob.mx/cfd/2' version='2.2' serie='B' folio='15' fecha='2012-05-10T10:30:00' " +
            "noAprobacion='1' anoAprobacion='2012' formaDePago='CONTADO' subTotal='100.00' total='116.00' tipoDeComprobante='ingreso' Moneda='MXN'>" +
            Partes + "</Comprobante>";

        /// <summary>
        /// Replacing "&lt;" with "&lt;cfdi:" also turns closing tags into "&lt;cfdi:/", so the
        /// second Replace fixes them. For example, "&lt;/Emisor&gt;" becomes "&lt;cfdi:/Emisor&gt;"
        /// and then "&lt;/cfdi:Emisor&gt;". Self-closing tags end in "/&gt;" and are not touched.
        /// </summary>
        internal static readonly string Cfdi32Timbrado =
            "<cfdi:Comprobante xmlns:cfdi='http://www.sat.gob.mx/cfd/3' xmlns:tfd='http://www.sat.gob.mx/TimbreFiscalDigital' version='3.2' serie='C' folio='9' " +
            "fecha='2012-05-10T10:30:00' formaDePago='CONTADO' subTotal='100.00' total='116.00' tipoDeComprobante='ingreso'>" +
            Partes.Replace("<", "<cfdi:").Replace("<cfdi:/", "</cfdi:") +
            "<cfdi:Complemento><tfd:TimbreFiscalDigital version='1.0' UUID='6f1c2b3a-0d4e-4f5a-9b8c-7d6e5f4a3b2c' FechaTimbrado='2012-05-10T10:31:00' " +
            "selloCFD='abc' noCertificadoSAT='20001000000100005761' selloSAT='def'/></cfdi:Complemento></cfdi:Comprobante>";

        /// <summary>
        /// The 3-2 format replaces RegimenFiscal with ExpedidoEn and adds its own attributes, such
        /// as noComprobante, tipoCFD and enviarCorreo.
        /// </summary>
        private static readonly string DotnetXml32 =
            "<Comprobante xmlns='http://www.facturadorelectronico.com/xsd/3-2' version='3.2' serie='D' fecha='2012-05-10T10:30:00' " +
            "formaDePago='CONTADO' subTotal='100.00' total='116.00' tipoDeComprobante='ingreso' moneda='MXN' tipoCFD='factura' noComprobante='N-1' enviarCorreo='false'>" +
            Partes.Replace("<RegimenFiscal Regimen='General'/>", "<ExpedidoEn calle='Hidalgo' noTienda='T1'/>") + "</Comprobante>";

        [Fact]
        public void XmlCfdDesdeUnStream()
        {
            IArchivo archivo = ArchivoFactory.ObtenerArchivo(new MemoryStream(Encoding.UTF8.GetBytes(Cfd22)));

            var cfd = Assert.IsType<ComprobanteCFD>(archivo.Comprobante);
            Assert.Equal("15", cfd.Folio);
            Assert.Equal("AAA010101AAA", cfd.Emisor.RFC);
            Assert.Equal("Cliente Uno SA", cfd.Receptor.Nombre);
            Assert.Equal(116.00m, cfd.Total);
            Assert.Equal(16.00m, cfd.Impuestos.Traslados[0].Importe);
        }

        [Fact]
        public void XmlCfdiTimbradoConSuTimbre()
        {
            var cfdi = Assert.IsType<ComprobanteCFDI>(ArchivoFactory.ObtenerArchivo(Cfdi32Timbrado).Comprobante);

            Assert.Equal("9", cfdi.Folio);
            // The UUID attribute is read into a Guid, so it is compared as a Guid rather than as
            // text.
            Assert.Equal(new Guid("6f1c2b3a-0d4e-4f5a-9b8c-7d6e5f4a3b2c"), cfdi.TimbreFiscal.UUID);
            Assert.Equal("20001000000100005761", cfdi.TimbreFiscal.NoCertificadoSAT);
        }

        [Fact]
        public void XmlDotnetXml32()
        {
            var comprobante = Assert.IsType<ComprobanteDotnetXML>(ArchivoFactory.ObtenerArchivo(DotnetXml32).Comprobante);

            Assert.Equal("N-1", comprobante.NoComprobante);
            Assert.Equal("T1", comprobante.Emisor.ExpedidoEn.NoTienda);
            Assert.Equal("Servicio", comprobante.Conceptos[0].Descripcion);

            // ReadXml is called directly on a new ComprobanteDotnetXML, bypassing the factory. It
            // must fill the same emitter, receiver and line items.
            var leido = new ComprobanteDotnetXML();
            leido.ReadXml(System.Xml.XmlReader.Create(new StringReader(DotnetXml32)));
            Assert.Equal("AAA010101AAA", leido.Emisor.RFC);
            Assert.Equal("Cliente Uno SA", leido.Receptor.Nombre);
            Assert.Equal("Servicio", leido.Conceptos[0].Descripcion);
        }

        [Fact]
        public void XmlQueRompeSuEsquemaSeRechaza()
        {
            // Each case breaks the schema once: no total on CFD 2.2 or on CFDI 3.2, a receiver
            // with no rfc, and a 3-0 document holding an empty Concepto. Each must throw rather
            // than return a partial comprobante.
            Assert.Throws<XmlSchemaValidationException>(() => ArchivoFactory.ObtenerArchivo(Cfd22.Replace(" total='116.00'", "")));
            Assert.Throws<XmlSchemaValidationException>(() => ArchivoFactory.ObtenerArchivo(Cfdi32Timbrado.Replace(" total='116.00'", "")));
            Assert.Throws<XmlSchemaValidationException>(() => ArchivoFactory.ObtenerArchivo(DotnetXml32.Replace("<Receptor rfc='XAXX010101000'", "<Receptor")));
            Assert.Throws<XmlSchemaValidationException>(() => ArchivoFactory.ObtenerArchivo(
                DotnetXml32.Replace("xsd/3-2' version='3.2'", "xsd/3-1' version='3.0'").Replace("<Conceptos>", "<Conceptos><Concepto/>")));
        }
    }
}

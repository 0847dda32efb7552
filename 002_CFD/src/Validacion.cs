/*
 * Checks comprobante XML documents in two ways: against XSD schemas, and by verifying the emisor's
 * digital seal. The schema methods fill an XmlReaderSettings with schemas, taken either from
 * resources embedded in the assembly and chosen by document version or from .xsd files in a given
 * folder. They then read the whole document so that validation runs. A shared handler turns the
 * first schema error into an exception, so these methods return true or throw. The seal methods
 * load the certificate stored in the document, produce the original chain with an XSLT file, and
 * verify the sello attribute against that chain, overwriting the two private fields on each call.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Xml;
using DorvaTec.Tools;
using System.Reflection;

namespace CFD
{
    public class Validacion
    {
        //VARIABLES PRIVADAS
        private string _cadenaOriginal;
        private string _selloEmisor;
        


        // VALIDACIÓN DE Esquema GENERAL DE UN CFD
        public bool ValidacionEsquema(string strXmlCFDI, string strVersion)
        {
            try
            {
                // Schemas come from resources compiled into this assembly. If a listed name is not
                // embedded, GetManifestResourceStream returns null, the StreamReader constructor
                // throws, and the catch below rethrows the error.
                Assembly assembly = Assembly.GetExecutingAssembly();
                System.Collections.Generic.List<TextReader> strmXSD = new System.Collections.Generic.List<TextReader>();
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.ValidationType = ValidationType.Schema;
                // DTDs are ignored rather than processed, so a DOCTYPE in the input does not stop
                // the read.
                settings.DtdProcessing = DtdProcessing.Ignore;
                // Only the exact strings 2.0, 2.2, 3.0 and 3.2 select schemas; any other value,
                // null included, leaves the list empty.
                if (strVersion != null)
                {
                    switch (strVersion)
                    {
                    case "2.0":
                        // Se tienen que ordenar los schemas antes de hacer al validación del CFD, 
                        // empezando con los importados y terminando por el de tipos comunes.
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.cfdv2.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.ecc.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.Divisas.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.ecb.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.detallista.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.implocal.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.iedu.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.psgcfdsp.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_0.psgecfd.xsd")));

                        break;
                    case "2.2":
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.cfdv22.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.ecc.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.donat.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.Divisas.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.ecb.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.detallista.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.implocal.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.iedu.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.leyendasFisc.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.pfic.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.psgcfdsp.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.TuristaPasajeroExtranjero.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v2_2.ventavehiculos.xsd")));

                        break;
                    // The 3.x sets include TimbreFiscalDigital.xsd, which neither 2.x set lists.
                    case "3.0":
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.cfdiv3.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.ecc.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.donat.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.Divisas.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.ecb.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.detallista.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.implocal.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.iedu.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_0.TimbreFiscalDigital.xsd")));
                        break;
                    case "3.2":
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.cfdiv32.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.detallista.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.Divisas.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.donat11.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.ecb.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.ecc.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.iedu.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.implocal.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.leyendasFisc.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.pfic.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.terceros11.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.TimbreFiscalDigital.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.TuristaPasajeroExtranjero.xsd")));
                        strmXSD.Add(new System.IO.StreamReader(assembly.GetManifestResourceStream("CFD.XSD.v3_2.ventavehiculos.xsd")));
                        break;
                    }
                }

                // A version with no schemas of its own, or none, cannot be checked.
                if (strmXSD.Count == 0)
                    throw new Exception("No hay esquemas para la versión " + strVersion + " del comprobante.");

                // Passing null as the target namespace makes each schema use the targetNamespace
                // declared in its own file.
                foreach (TextReader t in strmXSD)
                {
                    XmlReader s1 = XmlReader.Create(t);
                    settings.Schemas.Add(null, s1);
                }

                // Errors are reported through this handler, which throws, so an invalid document
                // stops the read at its first error; warnings pass without effect.
                settings.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(validaciones_ValidationEventHandler);

                // Reading every node to the end is what drives validation; nothing from the
                // content is kept.
                XmlReader xrs = XmlReader.Create(new StringReader(strXmlCFDI), settings);

                while (xrs.Read()) { };

                // Reaching this line means the whole document passed. A failure never returns
                // false; it always leaves through the catch.
                return true;
            }
            catch (Exception xe)
            {
                // Any failure, from a missing resource to a schema error, is rethrown as a plain
                // Exception whose message joins the original message and its stack trace with a
                // space.
                throw new Exception(xe.Message + ' ' + xe.StackTrace);
            }
        }

        // VALIDACIÓN DE Esquema General de un CFDI
        public bool ValidacionEsquemaCFDI(string strRutaEsquemas, string strXmlCFDI)
        {
            try
            {
                // Unlike ValidacionEsquema, this method reads its schemas from four fixed file
                // names inside strRutaEsquemas, so the folder must hold all four; with
                // strRutaEsquemas set to esq, the first path is esq\EsquemaCFDI.xsd on Windows.
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.ValidationType = ValidationType.Schema;
                settings.DtdProcessing = DtdProcessing.Ignore;
                Assembly assembly = Assembly.GetExecutingAssembly();
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "EsquemaCFDI.xsd"));
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "donat.xsd"));
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "implocal.xsd"));
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "TimbreFiscalDigital.xsd"));

                settings.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(validaciones_ValidationEventHandler);
                XmlReader xrs = XmlReader.Create(new StringReader(strXmlCFDI), settings);
                while (xrs.Read()) { };

                return true;
            }
            catch (Exception xe)
            {
                // Only the message is kept when rethrowing; the stack trace is dropped, unlike
                // ValidacionEsquema.
                throw new Exception(xe.Message);
            }
        }

        public bool ValidacionEsquemaCFD(string strRutaEsquemas, string strXmlCFD)
        {
            try
            {
                // Same flow as ValidacionEsquemaCFDI, with CFD.xsd in place of EsquemaCFDI.xsd and
                // without TimbreFiscalDigital.xsd.
                XmlReaderSettings settings = new XmlReaderSettings();
                settings.ValidationType = ValidationType.Schema;
                settings.DtdProcessing = DtdProcessing.Ignore;
                Assembly assembly = Assembly.GetExecutingAssembly();
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "CFD.xsd"));
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "donat.xsd"));
                settings.Schemas.Add(null, Path.Combine(strRutaEsquemas, "implocal.xsd"));

                settings.ValidationEventHandler += new System.Xml.Schema.ValidationEventHandler(validaciones_ValidationEventHandler);
                
                XmlReader xrs = XmlReader.Create(new StringReader(strXmlCFD), settings);
                while (xrs.Read()) { };
                
                return true;
            }
            catch (Exception xe)
            {
                // The rethrown message is the text 301 followed directly by the original message,
                // with no separator.
                throw new Exception("301" + xe.Message);
            }
        }

        private void validaciones_ValidationEventHandler(object sender, System.Xml.Schema.ValidationEventArgs e)
        {
            // Events of Warning severity fall through without action. Only errors throw, and the
            // exception escapes from inside the Read loop of whichever method is validating.
            if (e.Severity == System.Xml.Schema.XmlSeverityType.Error)
            {
                throw new Exception(e.Message);
            }
        }

        // **VALIDAR SELLO CFD
        public bool ValidacionDeSelloCFD(XmlDocument xmlComprobante, string strRutaXslt)
        {
            // The element is looked up by the unprefixed name Comprobante, and the first match
            // supplies the Base64 certificate and, further down, the sello. A document that names
            // it cfdi:Comprobante does not match; with no match, indexing [0] yields null and the
            // attribute lookup throws, uncaught here.
            Certificado cer = new Certificado();
            cer.CargarCertificadoDesdeCadenaBase64(xmlComprobante.GetElementsByTagName("Comprobante")[0].Attributes["certificado"].Value);
            xslt xs = new xslt();
            // The original chain comes from applying the XSLT at strRutaXslt to the whole
            // document's XML.
            _cadenaOriginal = xs.GeneraCadena(xmlComprobante.OuterXml.ToString(), strRutaXslt);
            _selloEmisor = xmlComprobante.GetElementsByTagName("Comprobante")[0].Attributes["sello"].Value;

            // An empty chain means nothing can be checked, so the method returns false without
            // verifying.
            if (_cadenaOriginal != "")
            {
                char[] delimiterChars ={ '|' };
                // The hash follows the year in the first four characters of fecha:
                // 2010-12-31T23:59:59 gives 2010, which is below 2011, so MD5 is used, while
                // 2011-01-01T00:00:00 selects SHA-1.
                bool blnESello;
                // The year comes from the fecha attribute: the chain's fields shift when serie is absent.
                if (Convert.ToInt16(xmlComprobante.GetElementsByTagName("Comprobante")[0].Attributes["fecha"].Value.Substring(0, 4)) < 2011)
                    blnESello = cer.VerificarSelloComprobante(_cadenaOriginal, _selloEmisor, CryptoSysPKI.HashAlgorithm.Md5);
                else
                    blnESello = cer.VerificarSelloComprobante(_cadenaOriginal, _selloEmisor, CryptoSysPKI.HashAlgorithm.Sha1);

                return blnESello;
            }
            else
                return false;
        }

        public bool ValidacionDeSelloCFDI(XmlDocument xmlComprobante, string strRutaXslt)
        {
            // Same steps as ValidacionDeSelloCFD, but the element is found by the prefixed name
            // cfdi:Comprobante, and verification uses the overload that takes no hash algorithm,
            // with no choice based on the year.
            Certificado cer = new Certificado();
            cer.CargarCertificadoDesdeCadenaBase64(xmlComprobante.GetElementsByTagName("cfdi:Comprobante")[0].Attributes["certificado"].Value);
            xslt xs = new xslt();
            _cadenaOriginal = xs.GeneraCadena(xmlComprobante.OuterXml.ToString(), strRutaXslt);
            _selloEmisor = xmlComprobante.GetElementsByTagName("cfdi:Comprobante")[0].Attributes["sello"].Value;

            // The && short-circuits, so an empty chain returns false without calling the verifier.
            return _cadenaOriginal != "" && cer.VerificarSelloComprobante(_cadenaOriginal, _selloEmisor);
        }

    } // Fin Validacion
}// Fin namespace CFD

/*
 * Runs an XSLT stylesheet, loaded from a path on every call, over a CFDI document and returns the
 * output text.
 */
using System.IO;
using System.Xml;
using System.Xml.Xsl;

namespace CFD
{
    public class xslt
    {
        /// <summary>
        /// Transform with a string first argument reads that string as the input document's URI, so
        /// strXmlCFDI must be a path or URI, not markup.
        /// </summary>
        public string GeneraCadenaDesdeArchivo(string strXmlCFDI, string ArchivoXslt)
        {
            StringWriter TextoXslt;
            XslCompiledTransform transformador;

            TextoXslt = new StringWriter();
            transformador = new XslCompiledTransform();

            transformador.Load(ArchivoXslt);
            transformador.Transform(strXmlCFDI, null, TextoXslt);

            return TextoXslt.ToString();
        }

        public string GeneraCadena(XmlReader xrCFDI, string ArchivoXslt)
        {
            StringWriter TextoXslt;

            XslCompiledTransform transformador;

            TextoXslt = new StringWriter();
            transformador = new XslCompiledTransform();

            // The stylesheet is compiled again on every call; nothing is cached between calls.
            transformador.Load(ArchivoXslt);
            transformador.Transform(xrCFDI, null, TextoXslt);

            return TextoXslt.ToString();
        }

        public string GeneraCadena(string strXmlCfdi, string ArchivoXslt)
        {
            StringWriter TextoXslt;
            XmlReaderSettings settings;
            XmlReader xrCfdi;

            XslCompiledTransform transformador;

            //Obtenemos el XML en un lector que el método Transform necesita 
            settings = new XmlReaderSettings();
            // Wrapping the markup in a StringReader lets this overload take the XML text itself,
            // unlike GeneraCadenaDesdeArchivo.
            xrCfdi = XmlReader.Create(new StringReader(strXmlCfdi), settings);

            TextoXslt = new StringWriter();
            transformador = new XslCompiledTransform();

            transformador.Load(ArchivoXslt);
            transformador.Transform(xrCfdi, null, TextoXslt);

            return TextoXslt.ToString();
        }
    }
}

/*
 * Reads and writes invoices as XML. The content is tested against CFD, CFDI and DotnetXML in that
 * order, optionally validated, and deserialized into the first matching model. A DotnetXML root
 * whose version is 2.0 or 3.0 is loaded through ReadXml instead of XmlSerializer. Serialization
 * picks a serializer by the stored comprobante's exact type, and DotnetXML versions 2.0 and 3.0
 * use the overrides from SobrescriturasVersion31.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace AdaptadorCFD
{
    public class ArchivoXML : Archivo
    {
        /// <summary>
        /// Verifica si la cadena dada es de este tipo de archivo.
        /// </summary>
        /// <param name="datos">Una tira de datos.</param>
        /// <returns>Verdadero si es de tipo de archivo de este tipo.</returns>
        public override bool EsTipoArchivo(System.IO.TextReader datos)
        {
            // Any well-formed XML passes, whatever its root element, and any load error returns
            // false.
            XmlDocument docXML = new XmlDocument();
            try
            {
                docXML.Load(XmlReader.Create(datos));
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Deserializa una cadena en un comprobante fiscal.
        /// </summary>
        /// <param name="datos">Datos a deserializar.</param>
        public override void DeserializarComprobante(System.IO.TextReader datos)
        {
            DeserializarComprobante(datos, true);
        }

        /// <summary>
        /// Deserializa una cadena en un comprobante fiscal.
        /// </summary>
        /// <param name="datos">Datos a deserializar.</param>
        /// <param name="validar">Si se desea validar o no la cadena antes de deserializar.</param>
        public override void DeserializarComprobante(System.IO.TextReader datos, bool validar)
        {
            string cadenaLeida = datos.ReadToEnd();
            XmlDocument docXML = new XmlDocument();
            // With no resolver, LoadXml fetches no external DTDs or entities. Malformed input
            // throws XmlException here, before any type test.
            docXML.XmlResolver = null;
            docXML.LoadXml(cadenaLeida);
            // The first predicate that accepts the text wins, so reordering these tests changes
            // which model a document becomes.
            if (ComprobanteCFD.EsComprobanteCFD(cadenaLeida))
            {
                if (validar)
                {
                    ComprobanteCFD.ProbarCFDValido(cadenaLeida);
                }
                XmlSerializer serializador = new XmlSerializer(typeof(ComprobanteCFD));
                this.Comprobante = (ComprobanteCFD)serializador.Deserialize(new System.IO.StringReader(cadenaLeida));
                return;
            }
            else if (ComprobanteCFDI.EsComprobanteCFDI(cadenaLeida))
            {
                if (validar)
                {
                    ComprobanteCFDI.ProbarCFDIValido(cadenaLeida);
                }
                XmlSerializer serializador = new XmlSerializer(typeof(ComprobanteCFDI));
                this.Comprobante = (ComprobanteCFDI)serializador.Deserialize(new System.IO.StringReader(cadenaLeida));
                return;
            }
            else if (ComprobanteDotnetXML.EsComprobanteDotnetXML(cadenaLeida))
            {
                if (validar)
                {
                    ComprobanteDotnetXML.ProbarDotnetXMLValido(cadenaLeida);
                }
                // A root without a version attribute leaves "" and goes to XmlSerializer.
                // version="3.0" uses ReadXml, while version="1.0" uses XmlSerializer.
                string version = "";
                if (docXML.DocumentElement != null && docXML.DocumentElement.Attributes != null && docXML.DocumentElement.Attributes["version"] != null)
                {
                    version = docXML.DocumentElement.Attributes["version"].Value;
                }
                if (version != null)
                {
                    if (version == "2.0" || version == "3.0")
                    {
                        this.comprobante = new ComprobanteDotnetXML();
                        ((ComprobanteDotnetXML)this.comprobante).ReadXml(XmlReader.Create(new System.IO.StringReader(cadenaLeida)));
                        return;
                    }
                }
                XmlSerializer serializador = new XmlSerializer(typeof(ComprobanteDotnetXML));
                this.comprobante = (ComprobanteDotnetXML)serializador.Deserialize(new System.IO.StringReader(cadenaLeida));
                return;
            }
            else
            {
                throw new ArgumentException("Este archivo no contiene un comprobante o no esta correctamente formado");
            }
        }

        /// <summary>
        /// Serializa el comprobante que se encuentra en la propiedad Comprobante del archivo actual.
        /// </summary>
        /// <param name="escritor"></param>
        public override void SerializarComprobante(System.IO.TextWriter escritor)
        {
            XmlSerializer serializador;
            // Matched by exact type. A null Comprobante throws NullReferenceException, and any
            // other type gets the ArgumentException.
            if (Comprobante.GetType() == typeof(ComprobanteCFD))
            {
                serializador = new XmlSerializer(typeof(ComprobanteCFD));
            }
            else if (Comprobante.GetType() == typeof(ComprobanteCFDI))
            {
                serializador = new XmlSerializer(typeof(ComprobanteCFDI));
            }
            else if (Comprobante.GetType() == typeof(ComprobanteDotnetXML))
            {
                // Versions 2.0 and 3.0 are written in the 3-1 namespace they are read from.
                serializador = Comprobante.Version == "2.0" || Comprobante.Version == "3.0"
                    ? new XmlSerializer(typeof(ComprobanteDotnetXML), ComprobanteDotnetXML.SobrescriturasVersion31())
                    : new XmlSerializer(typeof(ComprobanteDotnetXML));
            }
            else
            {
                throw new ArgumentException("Este archivo no contiene un comprobante o no esta correctamente formado");
            }
            serializador.Serialize(escritor, comprobante);
        }
    }
}

/*
 * Maps a Comprobante root element onto the shared ComprobanteSAT model and adds approval number
 * and year plus Moneda and TipoCambio attributes. The static checks accept a string, Stream or
 * TextReader and narrow each one to a TextReader. That reader goes to the inherited
 * EsTipoComprobante, or to ProbarXMLValido with the embedded cfdv22.xsd schema. Serializar turns
 * the object back into XML text.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace AdaptadorCFD {
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/2")]
    [System.Xml.Serialization.XmlRootAttribute("Comprobante", Namespace="http://www.sat.gob.mx/cfd/2", IsNullable=false)]
    [Serializable]
    public class ComprobanteCFD : ComprobanteSAT {

        private string noAprobacion;

        private string anoAprobacion;

        public ComprobanteCFD() {
        }

        [System.Xml.Serialization.XmlAttribute("noAprobacion")]
        public string NoAprobacion {
            get {
                return this.noAprobacion;
            }
            set {
                this.noAprobacion = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("anoAprobacion")]
        public string AnoAprobacion {
            get {
                return this.anoAprobacion;
            }
            set {
                this.anoAprobacion = value;
            }
        }

        /// <summary>
        /// The string overload wraps the text in a StringReader and the Stream overload uses a
        /// StreamReader (UTF-8 unless a byte order mark says otherwise), so every input reaches the
        /// TextReader overload.
        /// </summary>
        public static bool EsComprobanteCFD(string datos) {
            return EsComprobanteCFD(new StringReader(datos));
        }

        public static bool EsComprobanteCFD(Stream datos) {
            return EsComprobanteCFD(new StreamReader(datos));
        }

        public static bool EsComprobanteCFD(TextReader datos) {
            return EsTipoComprobante(datos, typeof(ComprobanteCFD));
        }

        public static void ProbarCFDValido(string datos) {
            ProbarCFDValido(new StringReader(datos));
        }

        public static void ProbarCFDValido(Stream datos) {
            ProbarCFDValido(new StreamReader(datos));
        }

        public static void ProbarCFDValido(TextReader datos) {
            // GetManifestResourceStream returns null when the named resource is absent, and the
            // StreamReader constructor then throws ArgumentNullException before ProbarXMLValido
            // runs.
            ProbarXMLValido(datos, new StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream("AdaptadorCFD.Referencias.cfdv22.xsd")));
        }

        [System.Xml.Serialization.XmlAttribute("Moneda")]
        public string Moneda { get; set; }
        [System.Xml.Serialization.XmlAttribute("TipoCambio")]
        public string TipoCambio { get; set; }

        public string Serializar() {
            try {
                XmlSerializer x = new XmlSerializer(typeof(ComprobanteCFD), "http://www.sat.gob.mx/cfd/2");
                MemoryStream ms = new MemoryStream();
                // UTF8Encoding(false) writes no byte order mark, so the bytes decoded below begin
                // directly with the XML text instead of a BOM character.
                XmlTextWriter xw = new XmlTextWriter(ms, new UTF8Encoding(false));
                x.Serialize(xw, this);
                return Encoding.UTF8.GetString(ms.ToArray());
            } catch {
                return string.Empty;
            }
        }
    }
}

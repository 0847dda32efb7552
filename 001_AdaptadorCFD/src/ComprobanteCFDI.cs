/*
 * Maps a Comprobante root element in its own namespace onto the shared ComprobanteSAT model and
 * adds Moneda and TipoCambio attributes plus a read-only TimbreFiscal view of the complement. The
 * static EsComprobanteCFDI and ProbarCFDIValido overloads funnel string and Stream input into a
 * TextReader. They hand that reader to the inherited EsTipoComprobante with this type, or to
 * ProbarXMLValido with the embedded cfdv3.xsd schema.
 */
using System.IO;
using System.Reflection;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace AdaptadorCFD {
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    [System.Xml.Serialization.XmlRootAttribute("Comprobante", Namespace="http://www.sat.gob.mx/cfd/3", IsNullable=false)]
    public class ComprobanteCFDI : ComprobanteSAT {

        private string tipoDeCambio;

        private string moneda;

        public ComprobanteCFDI() {
        }

        /// <summary>
        /// The C# name is TipoDeCambio but the XML attribute is TipoCambio, the same attribute name
        /// ComprobanteCFD uses for its own TipoCambio property.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute("TipoCambio")]
        public string TipoDeCambio {
            get {
                return this.tipoDeCambio;
            }
            set {
                this.tipoDeCambio = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("Moneda")]
        public string Moneda {
            get {
                return this.moneda;
            }
            set {
                this.moneda = value;
            }
        }

        /// <summary>
        /// XmlIgnore keeps this out of serialization, so complement content is written only once,
        /// through Complemento. Each read builds a new ComplementoCFDI around Complemento.Any, and
        /// throws NullReferenceException if Complemento has been set to null.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public ComplementoCFDI TimbreFiscal {
            get {
                ComplementoCFDI comp = new ComplementoCFDI();
                comp.Any = this.Complemento.Any;
                return comp;
            }
        }

        public static bool EsComprobanteCFDI(string datos) {
            return EsComprobanteCFDI(new StringReader(datos));
        }

        public static bool EsComprobanteCFDI(Stream datos) {
            return EsComprobanteCFDI(new StreamReader(datos));
        }

        public static bool EsComprobanteCFDI(TextReader datos) {
            return EsTipoComprobante(datos, typeof(ComprobanteCFDI));
        }

        public static void ProbarCFDIValido(string datos) {
            ProbarCFDIValido(new StringReader(datos));
        }

        public static void ProbarCFDIValido(Stream datos) {
            ProbarCFDIValido(new StreamReader(datos));
        }

        /// <summary>
        /// Validates against the cfdv3.xsd resource embedded in this assembly, as ProbarCFDValido
        /// does with cfdv22.xsd.
        /// </summary>
        public static void ProbarCFDIValido(TextReader datos) {
            ProbarXMLValido(datos, new StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream("AdaptadorCFD.Referencias.cfdv3.xsd")));
        }
    }
}

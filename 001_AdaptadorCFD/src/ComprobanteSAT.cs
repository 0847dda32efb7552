/*
 * Abstract base for ComprobanteCFD and ComprobanteCFDI that holds what both kinds of Comprobante
 * share: issuer, receiver, line items, taxes, complement, addenda, and the folio, seal,
 * certificate and place-of-issue attributes. Each subclass adds its own root element and namespace
 * on top of these mappings, so one set of properties serves both. The constructor fills the
 * single-object members so they start non-null.
 */
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace AdaptadorCFD {
    public abstract class ComprobanteSAT : ComprobanteBase {
        private EmisorSAT emisor;
        private ReceptorSAT receptor;
        private ConceptoSAT[] conceptos;
        private Impuestos impuestos;

        private Complemento complemento;

        private Addenda addenda;

        private string folio;

        private string sello;

        private string noCertificado;

        private string certificado;

        [System.Xml.Serialization.XmlElement("Emisor")]
        public EmisorSAT Emisor {
            get {
                return this.emisor;
            }
            set {
                this.emisor = value;
            }
        }

        [System.Xml.Serialization.XmlElement("Receptor")]
        public ReceptorSAT Receptor {
            get {
                return this.receptor;
            }
            set {
                this.receptor = value;
            }
        }

        /// <summary>
        /// XmlArrayItem without XmlArray keeps the wrapper element name Conceptos, taken from the
        /// property name, with one Concepto element per entry. A null array, which is the starting
        /// value, writes no Conceptos element at all.
        /// </summary>
        [System.Xml.Serialization.XmlArrayItem("Concepto", IsNullable=false)]
        public ConceptoSAT[] Conceptos {
            get {
                return this.conceptos;
            }
            set {
                this.conceptos = value;
            }
        }

        [System.Xml.Serialization.XmlElement("Impuestos")]
        public Impuestos Impuestos {
            get {
                return this.impuestos;
            }
            set {
                this.impuestos = value;
            }
        }

        [System.Xml.Serialization.XmlElement("Complemento")]
        public Complemento Complemento {
            get {
                return this.complemento;
            }
            set {
                this.complemento = value;
            }
        }

        [System.Xml.Serialization.XmlElement("Addenda")]
        public Addenda Addenda {
            get {
                return this.addenda;
            }
            set {
                this.addenda = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("folio")]
        public string Folio {
            get {
                return this.folio;
            }
            set {
                this.folio = value;
            }
        }

        /// <summary>
        /// Sello, NoCertificado and Certificado are plain strings stored as given; nothing in this
        /// class computes the seal or checks it against the certificate.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute("sello")]
        public string Sello {
            get {
                return this.sello;
            }
            set {
                this.sello = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("noCertificado")]
        public string NoCertificado {
            get {
                return this.noCertificado;
            }
            set {
                this.noCertificado = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("certificado")]
        public string Certificado {
            get {
                return this.certificado;
            }
            set {
                this.certificado = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("LugarExpedicion")]
        public string LugarExpedicion { get; set; }

        /// <summary>
        /// Because these objects exist from construction, XmlSerializer writes Emisor, Receptor,
        /// Impuestos, Complemento and Addenda elements even when they are empty. On deserialization
        /// a missing element leaves the constructed default in place rather than null. Conceptos is
        /// not created here and stays null.
        /// </summary>
        public ComprobanteSAT() {
            this.Emisor = new EmisorSAT();
            this.Receptor = new ReceptorSAT();
            this.Impuestos = new Impuestos();
            this.Complemento = new Complemento();
            this.Addenda = new Addenda();
        }
    }
}

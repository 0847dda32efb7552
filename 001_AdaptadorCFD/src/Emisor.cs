/*
 * Models the issuer of a comprobante. The abstract Emisor holds RFC, name, fiscal address and
 * regime list, and EmisorSAT and EmisorDotnetXML each add an ExpedidoEn address of their own
 * location type. Regimen is XmlIgnore on the base, and each subclass overrides it with an
 * XmlElement mapping. The overrides forward get and set to the base auto-property, so both
 * subclasses share one storage.
 */
using System.Xml.Serialization;

namespace AdaptadorCFD {

    public abstract class Emisor {
        protected string rfc;
        protected string nombre;
        private UbicacionFiscal domicilioFiscal;
        
        [System.Xml.Serialization.XmlAttribute("rfc")]
        public string RFC {
            get {
                return this.rfc;
            }
            set {
                this.rfc = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttribute("nombre")]
        public string Nombre {
            get {
                return this.nombre;
            }
            set {
                this.nombre = value;
            }
        }
        
        [System.Xml.Serialization.XmlElement("DomicilioFiscal", IsNullable = false)]
        public UbicacionFiscal DomicilioFiscal {
            get {
                return this.domicilioFiscal;
            }
            set {
                this.domicilioFiscal = value;
            }
        }

        [System.Xml.Serialization.XmlIgnore]
        public virtual RegimenFiscal[] Regimen {
            get;
            set;
        }

        /// <summary>
        /// Creating DomicilioFiscal here means it is not null after construction, so its
        /// IsNullable=false element is still written, possibly empty, unless a caller sets it to
        /// null.
        /// </summary>
        public Emisor() {
            DomicilioFiscal = new UbicacionFiscal();
        }
    }

    [System.SerializableAttribute]
    public class EmisorDotnetXML : Emisor {
        private UbicacionDotnetXML expedidoEn;

        public EmisorDotnetXML() {
            ExpedidoEn = new UbicacionDotnetXML();
        }

        [System.Xml.Serialization.XmlElement("ExpedidoEn", IsNullable = false)]
        public UbicacionDotnetXML ExpedidoEn {
            get {
                return this.expedidoEn;
            }
            set {
                this.expedidoEn = value;
            }
        }

        /// <summary>
        /// XmlElement on an array writes one RegimenFiscal element per entry directly under the
        /// issuer with no wrapper element; a null Regimen, the starting value, writes none.
        /// </summary>
        [System.Xml.Serialization.XmlElement("RegimenFiscal", IsNullable = false)]
        public override RegimenFiscal[] Regimen {
            get {
                return base.Regimen;
            }
            set {
                base.Regimen = value;
            }
        }
    }

    [System.SerializableAttribute]
    public class EmisorSAT : Emisor {
        private Ubicacion expedidoEn;
        
        /// <summary>
        /// ExpedidoEn is created up front, so an EmisorSAT serializes an ExpedidoEn element even
        /// when none of its values were set.
        /// </summary>
        public EmisorSAT() {
            ExpedidoEn = new Ubicacion();
        }

        [System.Xml.Serialization.XmlElement("ExpedidoEn")]
        public Ubicacion ExpedidoEn {
            get {
                return this.expedidoEn;
            }
            set {
                this.expedidoEn = value;
            }
        }

        [System.Xml.Serialization.XmlElement("RegimenFiscal")]
        public override RegimenFiscal[] Regimen {
            get {
                return base.Regimen;
            }
            set {
                base.Regimen = value;
            }
        }
    }
}

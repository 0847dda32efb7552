/*
 * Models a comprobante line item. The abstract Concepto holds the amount-related attributes and an
 * internal items array, which ConceptoSAT and ConceptoDotnetXML each expose as Items with their
 * own allowed child element types. The same storage therefore serializes under different element
 * sets depending on the subclass. ConceptoDotnetXML adds per-item tax attributes, local taxes and
 * extra fields.
 */
using System;
using System.Xml.Serialization;

namespace AdaptadorCFD {
    public abstract class Concepto {
        /// <summary>
        /// XmlSerializer does not see internal fields, so this array reaches XML only through a
        /// subclass's Items property. It starts null, and then no item elements are written.
        /// </summary>
        internal object[] items;

        private decimal cantidad;

        private string unidad;

        private string noIdentificacion;
       
        private string descripcion;

        private decimal valorUnitario;

        /// <summary>
        /// Importe is stored independently of Cantidad and ValorUnitario and nothing here
        /// multiplies them. With Cantidad 2 and ValorUnitario 10.50, Importe stays 0 until a caller
        /// sets it, for example to 21.00.
        /// </summary>
        private decimal importe;

        /// <summary>
        /// These decimal attributes have no Specified companion, so they are always written and a
        /// default of 0 appears as "0". XmlConvert formatting keeps the decimal's scale, so 10.50m
        /// is written as 10.50.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute("cantidad")]
        public decimal Cantidad {
            get {
                return this.cantidad;
            }
            set {
                this.cantidad = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttribute("unidad")]
        public string Unidad {
            get {
                return this.unidad;
            }
            set {
                this.unidad = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("noIdentificacion")]
        public string NoIdentificacion {
            get {
                return this.noIdentificacion;
            }
            set {
                this.noIdentificacion = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttribute("descripcion")]
        public string Descripcion {
            get {
                return this.descripcion;
            }
            set {
                this.descripcion = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttribute("valorUnitario")]
        public decimal ValorUnitario {
            get {
                return this.valorUnitario;
            }
            set {
                this.valorUnitario = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttribute("importe")]
        public decimal Importe {
            get {
                return this.importe;
            }
            set {
                this.importe = value;
            }
        }
    }

    public class ConceptoDotnetXML : Concepto {
        private string impuestoTrasladadoConcepto;
        private decimal tasaImpuestoTrasladadoConcepto = 0;
        private decimal importeImpuestoTrasladadoConcepto = 0;
        private string impuestoRetenidoConcepto;
        private decimal importeImpuestoRetenidoConcepto = 0;
        private CamposAdicionales camposAdicionalesConcepto = null;

        /// <summary>
        /// Each entry's runtime type picks its element name, so a ComplementoConceptoIedu is
        /// written as Iedu. An object of an unlisted type makes serialization throw
        /// InvalidOperationException. When reading, each of these elements becomes an entry of its
        /// mapped type, in document order.
        /// </summary>
        [System.Xml.Serialization.XmlElement("CuentaPredial", typeof(CuentaPredial)),
        System.Xml.Serialization.XmlElement("InformacionAduanera", typeof(InformacionAduanera)),
        System.Xml.Serialization.XmlElement("Iedu", typeof(ComplementoConceptoIedu))]
        public object[] Items {
            get {
                return this.items;
            }
            set {
                this.items = value;
            }
        }
        /// <summary>
        /// A null array, which is the starting value, writes no ImpuestosLocales element.
        /// </summary>
        [System.Xml.Serialization.XmlArray(ElementName = "ImpuestosLocales", IsNullable = false),]
        public ImpuestoLocal[] ImpuestosLocales { get; set; }
        
        [System.Xml.Serialization.XmlAttribute("impuestoTrasladadoConcepto")]
        public string ImpuestoTrasladadoConcepto {
            get {
                return this.impuestoTrasladadoConcepto;
            }
            set {
                this.impuestoTrasladadoConcepto = value;
            }
        }

        /// <summary>
        /// Starting at 0, this rate and both tax amounts appear as 0 in the output for a concept
        /// with no tax set, while the string tax names are omitted as long as they are null.
        /// </summary>
        [System.Xml.Serialization.XmlAttribute("tasaImpuestoTrasladadoConcepto")]
        public decimal TasaImpuestoTrasladadoConcepto {
            get {
                return this.tasaImpuestoTrasladadoConcepto;
            }
            set {
                this.tasaImpuestoTrasladadoConcepto = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("importeImpuestoTrasladadoConcepto")]
        public decimal ImporteImpuestoTrasladadoConcepto {
            get {
                return this.importeImpuestoTrasladadoConcepto;
            }
            set {
                this.importeImpuestoTrasladadoConcepto = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("impuestoRetenidoConcepto")]
        public string ImpuestoRetenidoConcepto {
            get {
                return this.impuestoRetenidoConcepto;
            }
            set {
                this.impuestoRetenidoConcepto = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute("importeImpuestoRetenidoConcepto")]
        public decimal ImporteImpuestoRetenidoConcepto {
            get {
                return this.importeImpuestoRetenidoConcepto;
            }
            set {
                this.importeImpuestoRetenidoConcepto = value;
            }
        }

        [System.Xml.Serialization.XmlElement("CamposAdicionalesConcepto", IsNullable = false)]
        public CamposAdicionales CamposAdicionalesConcepto {
            get {
                return this.camposAdicionalesConcepto;
            }
            set {
                this.camposAdicionalesConcepto = value;
            }
        }
    }

    public class ConceptoSAT : Concepto {
        /// <summary>
        /// Reuses the inherited items storage with this class's allowed types. A
        /// ComplementoConceptoIedu entry, which ConceptoDotnetXML accepts, makes serializing a
        /// ConceptoSAT throw.
        /// </summary>
        [System.Xml.Serialization.XmlElement("ComplementoConcepto", typeof(ComplementoConcepto)),
        System.Xml.Serialization.XmlElement("CuentaPredial", typeof(CuentaPredial)),
        System.Xml.Serialization.XmlElement("InformacionAduanera", typeof(InformacionAduanera)),
        System.Xml.Serialization.XmlElement("Parte", typeof(Parte))]
        public object[] Items {
            get {
                return this.items;
            }
            set {
                this.items = value;
            }
        }
    }

    [Serializable]
    public class CuentaPredial {
        private string numero;

        [System.Xml.Serialization.XmlAttribute("numero")]
        public string Numero {
            get {
                return this.numero;
            }
            set {
                this.numero = value;
            }
        }
    }
}

/*
 * Maps a fiscal voucher (comprobante) to and from XML in the DotnetXML layout, and checks such XML
 * against schemas embedded in the assembly. Writing goes through XmlSerializer and the class's
 * attributes: Serialize keeps the 3-2 namespace for Version "3.2" or "2.2" and otherwise remaps
 * everything to the 3-1 namespace through SobrescriturasVersion31. Reading does not use the
 * serializer. ReadXml loads an XmlDocument and fills the object by hand in a fixed order: root
 * attributes first (which sets Version), then Emisor, Receptor, Conceptos, Impuestos and
 * Donatarias. Validation either starts from raw text, choosing a schema from the root's version
 * attribute (ProbarDotnetXMLValido), or from this object, serializing it first and choosing by
 * Version (ProbarXml); both hand the text and schema to the base class's ProbarXMLValido.
 */
using System;
using System.Linq;
using System.IO;
using System.Xml;
using System.Reflection;
using System.Xml.Serialization;
using System.Xml.Schema;

namespace AdaptadorCFD
{
    #region Clases de Dotnetxml

    #region Comprobante

    /// <summary>
    /// Comprobante fiscal digital con la estructura XML de DotnetXML.
    /// </summary>
    [Serializable]
    [System.Xml.Serialization.XmlType(AnonymousType = true, Namespace="http://www.facturadorelectronico.com/xsd/3-2")]
    [System.Xml.Serialization.XmlRootAttribute("Comprobante", Namespace="http://www.facturadorelectronico.com/xsd/3-2", IsNullable=false)]
    public class ComprobanteDotnetXML : ComprobanteBase
    {

        /// <summary>
        /// Backing field for Emisor. The constructor fills it with an empty EmisorDotnetXML, and
        /// LoadContribuyenteFromXml replaces it when an Emisor element is read.
        /// </summary>
        private EmisorDotnetXML emisorField;

        /// <summary>
        /// Backing field for Receptor. LoadContribuyenteFromXml writes this field directly rather
        /// than through the property, which has the same effect because the setter only stores the
        /// value.
        /// </summary>
        private ReceptorDotnetXML receptor;

        /// <summary>
        /// Stays null until set by a caller or by LoadConceptosFromXml, which replaces it with an
        /// array sized to the number of Concepto elements found.
        /// </summary>
        private ConceptoDotnetXML[] conceptosField;

        /// <summary>
        /// Created by the constructor. LoadImpuestosFromXml replaces it only when the document
        /// contains an Impuestos element.
        /// </summary>
        private Impuestos impuestosField;

        /// <summary>
        /// ReadXml never fills the addenda; it is only set by callers and written by the
        /// serializer.
        /// </summary>
        private Addenda addendaField;
        /// <summary>
        /// Like the addenda, ReadXml does not read the comprobante-level additional fields.
        /// </summary>
        private CamposAdicionales camposAdicionalesComprobanteField;

        /// <summary>
        /// Kept as text and written as the "moneda" attribute. No format check is done here.
        /// </summary>
        private string monedaField;

        /// <summary>
        /// The exchange rate is held as a string, so no number parsing happens on read or write.
        /// </summary>
        private string tipoDeCambioField;

        /// <summary>
        /// LoadComprobanteFromXml fills this with Enum.Parse, which matches member names
        /// case-sensitively and throws ArgumentException for a name that is not in
        /// ComprobanteTipoCFD.
        /// </summary>
        private ComprobanteTipoCFD tipoCFDField;

        private string noComprobanteField;

        private string observacionesField;

        /// <summary>
        /// Held as a string but serialized with DataType "integer", so it must contain integer text
        /// for serialization to succeed. The constructor starts it at "0".
        /// </summary>
        private string porcentajeIVAField;

        private string informacionExtraField;

        /// <summary>
        /// Defaults to false. When read from XML it goes through Boolean.Parse, which accepts only
        /// "true" or "false" (ignoring case) and throws FormatException otherwise.
        /// </summary>
        private bool enviarCorreoField;

        /// <summary>
        /// Written as the "correoReceptor" attribute. It is only copied to and from the document.
        /// </summary>
        private string correoReceptorField;

        /// <remarks/>
        public EmisorDotnetXML Emisor
        {
            // Unlike the other child elements, Emisor has no XmlElement attribute of its own. It
            // is also absent from the member list in SobrescriturasVersion31.
            get
            {
                return this.emisorField;
            }
            set
            {
                this.emisorField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.facturadorelectronico.com/xsd/3-2")]
        public ReceptorDotnetXML Receptor
        {
            get
            {
                return this.receptor;
            }
            set
            {
                this.receptor = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute("Concepto", IsNullable=false, Namespace="http://www.facturadorelectronico.com/xsd/3-2")]
        public ConceptoDotnetXML[] Conceptos
        {
            get
            {
                return this.conceptosField;
            }
            set
            {
                this.conceptosField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.facturadorelectronico.com/xsd/3-2")]
        public Impuestos Impuestos
        {
            get
            {
                return this.impuestosField;
            }
            set
            {
                this.impuestosField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Namespace="http://www.facturadorelectronico.com/xsd/3-2")]
        public Addenda Addenda
        {
            get
            {
                return this.addendaField;
            }
            set
            {
                this.addendaField = value;
            }
        }
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(
        Namespace = "http://www.facturadorelectronico.com/xsd/3-2")]
        public CamposAdicionales CamposAdicionalesComprobante
        {
            get
            {
                return this.camposAdicionalesComprobanteField;
            }
            set
            {
                this.camposAdicionalesComprobanteField = value;
            }
        }
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(
        Namespace = "http://www.facturadorelectronico.com/xsd/3-2")]
        public ComplementoDonatarias Donatarias
        {
            // Null unless a caller sets it or LoadDonatariasFromXml finds a Donatarias element.
            // XmlSerializer omits a null element member from its output.
            get;
            set;
        }
        [System.Xml.Serialization.XmlElementAttribute(
        Namespace = "http://www.facturadorelectronico.com/xsd/3-2", ElementName = "instEducativas")]
        public ComplementoConceptoIedu InstEducativas
        {
            // Serialized under the lower-case element name "instEducativas". An override replaces
            // every XML attribute of a member, so SobrescriturasVersion31 has to state that name
            // again.
            get;
            set;
        }

        /// <remarks/>
        public ComprobanteDotnetXML()
        {
            // Emisor, Receptor and Impuestos start non-null so callers can set their nested
            // properties right away. Conceptos, Addenda, the additional fields and both
            // complements start null.
            this.Emisor = new EmisorDotnetXML();
            this.Receptor = new ReceptorDotnetXML();
            this.Impuestos = new Impuestos();

            // Written to the field directly. The "0" keeps the integer-typed porcentajeIVA
            // attribute valid when no rate is set.
            this.porcentajeIVAField = "0";
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("moneda")]
        public string Moneda
        {
            get
            {
                return this.monedaField;
            }
            set
            {
                this.monedaField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("tipoDeCambio")]
        public string TipoDeCambio
        {
            get
            {
                return this.tipoDeCambioField;
            }
            set
            {
                this.tipoDeCambioField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("tipoCFD")]
        public ComprobanteTipoCFD TipoCFD
        {
            get
            {
                return this.tipoCFDField;
            }
            set
            {
                this.tipoCFDField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("noComprobante")]
        public string NoComprobante
        {
            get
            {
                return this.noComprobanteField;
            }
            set
            {
                this.noComprobanteField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("observaciones")]
        public string Observaciones
        {
            get
            {
                return this.observacionesField;
            }
            set
            {
                this.observacionesField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("porcentajeIVA", DataType = "integer")]
        public string PorcentajeIVA
        {
            get
            {
                return this.porcentajeIVAField;
            }
            set
            {
                this.porcentajeIVAField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("informacionExtra")]
        public string InformacionExtra
        {
            get
            {
                return this.informacionExtraField;
            }
            set
            {
                this.informacionExtraField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("enviarCorreo")]
        public bool EnviarCorreo
        {
            get
            {
                return this.enviarCorreoField;
            }
            set
            {
                this.enviarCorreoField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute("correoReceptor")]
        public string CorreoReceptor
        {
            get
            {
                return this.correoReceptorField;
            }
            set
            {
                this.correoReceptorField = value;
            }
        }

        /// <summary>
        /// Wraps the text in a StringReader and passes it to the TextReader overload. The type
        /// check itself is done in ComprobanteBase.EsTipoComprobante.
        /// </summary>
        public static bool EsComprobanteDotnetXML(string datos)
        {
            return ComprobanteDotnetXML.EsComprobanteDotnetXML(new StringReader(datos));
        }

        /// <summary>
        /// Wraps the stream in a StreamReader with its default encoding detection, then uses the
        /// TextReader overload.
        /// </summary>
        public static bool EsComprobanteDotnetXML(System.IO.Stream datos)
        {
            return ComprobanteDotnetXML.EsComprobanteDotnetXML(new StreamReader(datos));
        }

        /// <summary>
        /// Passes this class's type so the shared base check can compare the data against the
        /// ComprobanteDotnetXML layout.
        /// </summary>
        public static bool EsComprobanteDotnetXML(System.IO.TextReader datos)
        {
            return ComprobanteBase.EsTipoComprobante(datos, typeof(ComprobanteDotnetXML));
        }

        /// <summary>
        /// Text input: wraps it in a StringReader and forwards it to the TextReader overload, which
        /// does the work.
        /// </summary>
        public static void ProbarDotnetXMLValido(string datos)
        {
            ComprobanteDotnetXML.ProbarDotnetXMLValido(new System.IO.StringReader(datos));
        }

        /// <summary>
        /// Stream input: wraps it in a StreamReader and forwards it to the TextReader overload.
        /// </summary>
        public static void ProbarDotnetXMLValido(System.IO.Stream datos)
        {
            ComprobanteDotnetXML.ProbarDotnetXMLValido(new System.IO.StreamReader(datos));
        }

        /// <summary>
        /// Reads all of the reader's text and parses it. LoadXml throws XmlException on malformed
        /// XML. If the root has no version attribute, nothing is validated and the method returns
        /// normally.
        /// </summary>
        public static void ProbarDotnetXMLValido(System.IO.TextReader datos)
        {
            // This is the assembly that holds the embedded XSD resources.
            // GetManifestResourceStream returns null for an unknown name, and the StreamReader
            // constructor then throws ArgumentNullException.
            var assembly = System.Reflection.Assembly.GetExecutingAssembly();
            var xdoc = new XmlDocument();
            xdoc.LoadXml(datos.ReadToEnd());
            // Validation happens only when there is a root element that carries a version
            // attribute.
            if (xdoc.DocumentElement != null && (xdoc.DocumentElement.Attributes != null && xdoc.DocumentElement.Attributes["version"] != null))
            {
                // The root's version attribute is the only thing that decides which schema is
                // used.
                var version = xdoc.DocumentElement.Attributes["version"].Value;
                // "2.0" and "3.0" select the 3.1 schema; "2.2", "3.2" and any other value select
                // the 3.2 schema. For example, version="3.3" falls to the default and is checked
                // against CFDI-V3_2-DOTNET.xsd.
                switch (version)
                {
                    case "2.0":
                    case "3.0":
                        {
                            // version 3.1
                            ProbarXMLValido(
                                new StringReader(xdoc.OuterXml),
                                new StreamReader(
                                    assembly.GetManifestResourceStream(
                                        "AdaptadorCFD.Referencias.CFDI-V3_1-DOTNET.xsd")));
                            break;
                        }
                    case "2.2":
                    case "3.2":
                        {
                            // version 3.2
                            ProbarXMLValido(
                                new StringReader(xdoc.OuterXml),
                                new StreamReader(
                                    assembly.GetManifestResourceStream(
                                        "AdaptadorCFD.Referencias.CFDI-V3_2-DOTNET.xsd")));
                            break;
                        }
                    default:
                        {
                            // version 3.2
                            ProbarXMLValido(
                                new StringReader(xdoc.OuterXml),
                                new StreamReader(
                                    assembly.GetManifestResourceStream(
                                        "AdaptadorCFD.Referencias.CFDI-V3_2-DOTNET.xsd")));
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Returns the XML text for this object. The namespace layout depends on Version, so set
        /// Version before calling, for example through LoadComprobanteFromXml.
        /// </summary>
        public string Serialize()
        {
            string xmlResult;
            // Only "3.2" and "2.2" keep the 3-2 namespace from the class attributes. Any other
            // value, including null, gets the 3-1 overrides. For example, Version "3.0" produces a
            // Comprobante root in the 3-1 namespace.
            var serializador = (this.Version == "3.2" || this.Version == "2.2")
                         ? new XmlSerializer(typeof (ComprobanteDotnetXML))
                         : new XmlSerializer(typeof (ComprobanteDotnetXML), SobrescriturasVersion31());
            // Collects the encoded bytes so they can be decoded back into a string once writing is
            // finished.
            var mem_stream = new MemoryStream();
            // UTF8Encoding(false) writes no byte-order mark, so the decoded string does not start
            // with U+FEFF.
            XmlWriter writer = new XmlTextWriter(mem_stream, new System.Text.UTF8Encoding(false));
            // The try/finally closes the writer even when serialization throws.
            try
            {
                serializador.Serialize(writer, this);
            }
            finally
            {
                // Closing the writer flushes its buffered output into mem_stream. Without it,
                // ToArray could return truncated XML. MemoryStream.ToArray still works after the
                // stream has been closed.
                writer.Close();
            }
            // Decodes the bytes with the same UTF-8 encoding that was used to write them.
            xmlResult = System.Text.Encoding.UTF8.GetString(mem_stream.ToArray());

            return xmlResult;
        }

        /// <summary>
        /// Maps the root and every element of the comprobante to the 3-1 namespace, the layout
        /// of versions 2.0 and 3.0.
        /// </summary>
        internal static XmlAttributeOverrides SobrescriturasVersion31()
        {
            // Used for every override in this method, so the 3-1 layout differs from the 3-2 one
            // only in namespace, not in element names.
            const string ns31 = "http://www.facturadorelectronico.com/xsd/3-1";
            var sobrescrituras = new XmlAttributeOverrides();
            // Overrides both the root and the type mapping. The root element is still named
            // "Comprobante", but in the 3-1 namespace.
            sobrescrituras.Add(typeof(ComprobanteDotnetXML), new XmlAttributes()
            {
                XmlRoot = new XmlRootAttribute("Comprobante") { Namespace = ns31 },
                XmlType = new XmlTypeAttribute() { AnonymousType = true, Namespace = ns31 }
            });
            // Each listed member gets an XmlElementAttribute that sets only the namespace, so its
            // element name stays the member name, such as "Receptor" or "Impuestos".
            foreach (var miembro in new[] { "Receptor", "Impuestos", "Addenda", "CamposAdicionalesComprobante", "Donatarias" })
            {
                sobrescrituras.Add(typeof(ComprobanteDotnetXML), miembro, new XmlAttributes { XmlElements = { new XmlElementAttribute { Namespace = ns31 } } });
            }
            // The name "instEducativas" is repeated here because the override replaces the
            // member's original attribute, name included.
            sobrescrituras.Add(typeof(ComprobanteDotnetXML), "InstEducativas", new XmlAttributes { XmlElements = { new XmlElementAttribute("instEducativas") { Namespace = ns31 } } });
            // Conceptos is an array, so its item attribute is overridden instead: each item stays
            // a non-nullable "Concepto" element, now in the 3-1 namespace.
            sobrescrituras.Add(typeof(ComprobanteDotnetXML), "Conceptos", new XmlAttributes { XmlArrayItems = { new XmlArrayItemAttribute("Concepto") { Namespace = ns31, IsNullable = false } } });
            // A new overrides object is built on every call, and Serialize passes it to a new
            // XmlSerializer each time.
            return sobrescrituras;
        }

        /// <summary>
        /// Serializes this object and validates the result against the schema chosen by Version,
        /// using the same pairing as Serialize. A Version outside the four listed values, such as
        /// "3.3", is not validated at all, unlike ProbarDotnetXMLValido, which falls back to the
        /// 3.2 schema.
        /// </summary>
        public override void ProbarXml()
        {
            // Validation runs on the serialized text, so the namespace chosen by Serialize has to
            // match the schema picked below.
            var file = this.Serialize();

            var assembly = Assembly.GetExecutingAssembly();

            // "2.0" and "3.0" use the 3.1 schema; "2.2" and "3.2" use the 3.2 schema.
            switch (Version)
            {
                case "2.0":
                case "3.0":
                    {
                        ProbarXMLValido(new StringReader(file), new StreamReader(assembly.GetManifestResourceStream("AdaptadorCFD.Referencias.CFDI-V3_1-DOTNET.xsd")));
                        break;
                    }
                case "2.2":
                case "3.2":
                    {
                        ProbarXMLValido(new StringReader(file), new StreamReader(assembly.GetManifestResourceStream("AdaptadorCFD.Referencias.CFDI-V3_2-DOTNET.xsd")));
                        break;
                    }
                default:
                    {
                        // Any other Version leaves this case without validating and without
                        // throwing.
                        break;
                    }
            }
        }

        #region Lectura y escritura de xml

        /// <summary>
        /// Este método está reservado y no se debe usar.
        /// </summary>
        /// <returns>El objeto XmlSchema de clase que describe la representación XML del objeto producido por el método <see cref="System.Xml.Serialization.IXmlSerializable.ReadXml" /> y consumido por el método <see cref="System.Xml.Serialization.IXmlSerializable.WriteXml" />.</returns>
        public System.Xml.Schema.XmlSchema GetSchema()
        {
            // Returns null, which is the value IXmlSerializable-style GetSchema methods are
            // expected to return.
            return null;
        }


        /// <summary>
        /// Genera un objeto desde su representación XML.
        /// </summary>
        /// <param name="reader">El <see cref="System.Xml.XmlReader" /> del flujo del objeto que se va a deserializar.</param>
        public void ReadXml(XmlReader reader)
        {
            #region Convertir XmlReader a xml

            // The whole reader is loaded into a document first so that elements can be looked up
            // by name in any order.
            var data = new XmlDocument();
            // XmlDocument.Load consumes the reader and throws XmlException if the content is
            // malformed.
            data.Load(reader);

            #endregion
            // For a document with no root element, the object is left unchanged.
            if (data.DocumentElement != null)
            {
                // The elements are looked up in the root's namespace, 3-1 or 3-2.
                string namespaceCFDi = data.DocumentElement.NamespaceURI;
                // Root attributes are loaded first. Each later lookup uses GetElementsByTagName,
                // which searches all descendants, and takes the first match. When there is no
                // match the indexer returns null, the cast keeps it null, and every Load method
                // ignores null, so a missing Receptor leaves the constructor's empty one in place.
                LoadComprobanteFromXml(data);
                // Cargar Emisor
                // Cargar DomicilioFiscal
                // Cargar ExpedidoEn
                LoadContribuyenteFromXml((XmlElement)data.DocumentElement.GetElementsByTagName("Emisor", namespaceCFDi)[0]);
                // Cargar Receptor
                // Cargar Domicilio
                LoadContribuyenteFromXml((XmlElement) data.DocumentElement.GetElementsByTagName("Receptor", namespaceCFDi)[0]);

                // Cargar conceptos
                LoadConceptosFromXml(data.DocumentElement.GetElementsByTagName("Concepto", namespaceCFDi));

                // Cargar impuestos
                LoadImpuestosFromXml((XmlElement) data.DocumentElement.GetElementsByTagName("Impuestos")[0]);

                // Cargar donatarias
                LoadDonatariasFromXml((XmlElement) data.DocumentElement.GetElementsByTagName("Donatarias", namespaceCFDi)[0]);
            }
        }

        /// <summary>
        /// Convierte un objeto en su representación XML.
        /// </summary>
        /// <param name="writer">El <see cref="System.Xml.XmlWriter" /> al cual el objeto no se serializa.</param>
        public void WriteXml(XmlWriter writer)
        {
        }

        #endregion

        /// <summary>
        /// Carga el complemento de donatarias
        /// </summary>
        /// <param name="data"></param>
        public void LoadDonatariasFromXml(XmlElement data)
        {
            // A null element, which is what ReadXml passes when there is no Donatarias element,
            // leaves Donatarias untouched.
            if (data != null)
            {
                // An existing Donatarias object is reused, so attributes missing from this element
                // keep their earlier values.
                if (Donatarias == null)
                {
                    Donatarias = new ComplementoDonatarias();
                }
                foreach (XmlAttribute attr in data.Attributes)
                {
                    // Attribute names are matched by local name in lower case, so "noAutorizacion"
                    // and "NOAUTORIZACION" both match. Unknown attributes are ignored, and all
                    // values are stored as text.
                    switch (attr.LocalName.ToLower())
                    {
                        case "version":
                            Donatarias.Version = attr.Value;
                            break;
                        case "noautorizacion":
                            Donatarias.NoAutorizacion = attr.Value;
                            break;
                        case "fechaautorizacion":
                            Donatarias.FechaAutorizacion = attr.Value;
                            break;
                        case "leyenda":
                            Donatarias.Leyenda = attr.Value;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Carga comprobante desde doc xml. <see cref="XmlDocument"/>
        /// </summary>
        /// <param name="doc"><see cref="XmlDocument"/> </param>
        public void LoadComprobanteFromXml(XmlDocument doc)
        {
            // DocumentElement must not be null here; ReadXml checks this before calling.
            // Properties with no matching attribute keep their current values.
            if (doc.DocumentElement.Attributes != null && doc.DocumentElement.Attributes.Count > 0)
            {
                foreach (XmlAttribute attr in doc.DocumentElement.Attributes)
                {
                    // Matching is case-insensitive on the local name. Namespace declarations and
                    // any unlisted attributes match no case and are skipped.
                    switch (attr.LocalName.ToLower())
                    {
                        case "version":
                            // Version is set here, before anything else is loaded, and later
                            // decides Serialize's namespace and ProbarXml's schema.
                            Version = attr.Value;
                            break;
                        case "serie":
                            Serie = attr.Value;
                            break;
                        case "fecha":
                            // DateTime.Parse uses the current culture and throws FormatException
                            // on text it cannot read.
                            Fecha = DateTime.Parse(attr.Value);
                            break;
                        case "formadepago":
                            FormaDePago = attr.Value;
                            break;
                        case "condicionesdepago":
                            CondicionesDePago = attr.Value;
                            break;
                        case "subtotal":
                            // Convert.ToDecimal parses with the current culture, so the decimal
                            // separator it expects depends on that culture. Unparseable text
                            // throws FormatException.
                            SubTotal = Convert.ToDecimal(attr.Value);
                            break;
                        case "descuento":
                            Descuento = Convert.ToDecimal(attr.Value);
                            break;
                        case "motivodescuento":
                            MotivoDescuento = attr.Value;
                            break;
                        case "total":
                            Total = Convert.ToDecimal(attr.Value);
                            break;
                        case "metododepago":
                            MetodoDePago = attr.Value;
                            break;
                        case "tipodecomprobante":
                            // Enum.Parse is case-sensitive. It throws ArgumentException for an
                            // unknown name and also accepts numeric text.
                            TipoDeComprobante = (TipoDeComprobante)Enum.Parse(typeof(TipoDeComprobante), attr.Value);
                            break;
                        case "moneda":
                            Moneda = attr.Value;
                            break;
                        case "tipodecambio":
                            TipoDeCambio = attr.Value;
                            break;
                        case "tipocfd":
                            // Parsed the same way as TipoDeComprobante. An unknown tipoCFD aborts
                            // the whole load with an exception.
                            TipoCFD = (ComprobanteTipoCFD)Enum.Parse(typeof(ComprobanteTipoCFD), attr.Value);
                            break;
                        case "nocomprobante":
                            NoComprobante = attr.Value;
                            break;
                        case "observaciones":
                            Observaciones = attr.Value;
                            break;
                        case "porcentajeiva":
                            PorcentajeIVA = attr.Value;
                            break;
                        case "informacionextra":
                            InformacionExtra = attr.Value;
                            break;
                        case "enviarcorreo":
                            // Only "true" or "false", in any case, is accepted; "1" or "0" throws
                            // FormatException.
                            EnviarCorreo = Boolean.Parse(attr.Value);
                            break;
                        case "correoreceptor":
                            CorreoReceptor = attr.Value;
                            break;
                    }
                }
            }
        }

        // Elementos similares: Emisor y Receptor

        /// <summary>
        /// Carga los datos del contribuyente (Emisor/Receptor) desde un elemento. <see cref="XmlElement"/>
        /// </summary>
        /// <param name="data"><see cref="XmlElement"/></param>
        public void LoadContribuyenteFromXml(XmlElement data)
        {
            // ReadXml passes null when the element is missing, and then nothing changes.
            if (data != null)
            {
                // The element's local name decides whether Emisor or Receptor is rebuilt. For any
                // other name no object is replaced, but its child addresses are still processed
                // below.
                switch (data.LocalName.ToLower())
                {
                    case "emisor":
                        {
                            // A fresh Emisor replaces the current one, so earlier DomicilioFiscal
                            // and ExpedidoEn values are dropped before the children are read.
                            Emisor = new EmisorDotnetXML();
                            if (data.HasAttributes)
                            {
                                foreach (XmlAttribute attr in data.Attributes)
                                {
                                    // Only rfc and nombre are read from the emisor element itself;
                                    // other attributes are ignored.
                                    switch (attr.LocalName.ToLower())
                                    {
                                        case "rfc":
                                            Emisor.RFC = attr.Value;
                                            break;
                                        case "nombre":
                                            Emisor.Nombre = attr.Value;
                                            break;
                                    }
                                }
                            }
                            break;
                        }
                    case "receptor":
                        {
                            // Same as the Emisor branch, but it writes the backing field directly.
                            // Any earlier Domicilio is discarded.
                            receptor = new ReceptorDotnetXML();
                            if (data.HasAttributes)
                            {
                                foreach (XmlAttribute attr in data.Attributes)
                                {
                                    switch (attr.LocalName.ToLower())
                                    {
                                        case "rfc":
                                            Receptor.RFC = attr.Value;
                                            break;
                                        case "nombre":
                                            Receptor.Nombre = attr.Value;
                                            break;
                                    }
                                }
                            }
                            break;
                        }
                }

                // Only element children are visited, so text, comments and whitespace between them
                // are skipped.
                foreach (XmlElement node in data.ChildNodes.OfType<XmlElement>())
                {
                    // A child with no attributes is skipped entirely, so an empty DomicilioFiscal
                    // element creates no address object.
                    if (node.HasAttributes)
                    {
                        // Creates the address object for this child before its attributes are
                        // read, because the attribute cases below write into it. DomicilioFiscal
                        // and ExpedidoEn go to Emisor, Domicilio goes to receptor.
                        switch (node.LocalName.ToLower())
                        {
                            case "domiciliofiscal":
                                {
                                    Emisor.DomicilioFiscal = new UbicacionFiscal();
                                    break;
                                }
                            case "expedidoen":
                                {
                                    Emisor.ExpedidoEn = new UbicacionDotnetXML();
                                    break;
                                }
                            case "domicilio":
                                {
                                    receptor.Domicilio = new UbicacionReceptorGeneral();
                                    break;
                                }
                        }

                        // Each attribute is dispatched by its own name and then, through the inner
                        // switch, by the child's name to pick the target. For example, <Domicilio
                        // calle="X"/> under Receptor sets receptor.Domicilio.Calle to "X".
                        foreach (XmlAttribute attr in node.Attributes)
                        {
                            switch (attr.LocalName.ToLower())
                            {
                                case "calle":
                                    // Every address field repeats this three-way choice between
                                    // DomicilioFiscal, ExpedidoEn and Domicilio. A child with any
                                    // other name drops the value.
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Calle = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Calle = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Calle = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "noexterior":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.NoExterior = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.NoExterior = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.NoExterior = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "nointerior":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.NoInterior = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.NoInterior = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.NoInterior = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "colonia":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Colonia = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Colonia = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Colonia = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "localidad":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Localidad = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Localidad = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Localidad = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "referencia":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Referencia = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Referencia = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Referencia = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "municipio":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Municipio = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Municipio = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Municipio = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "estado":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Estado = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Estado = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Estado = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "pais":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.Pais = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.Pais = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.Pais = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                case "codigopostal":
                                    switch (node.LocalName.ToLower())
                                    {
                                        case "domiciliofiscal":
                                            {
                                                Emisor.DomicilioFiscal.CodigoPostal = attr.Value;
                                                break;
                                            }
                                        case "expedidoen":
                                            {
                                                Emisor.ExpedidoEn.CodigoPostal = attr.Value;
                                                break;
                                            }
                                        case "domicilio":
                                            {
                                                receptor.Domicilio.CodigoPostal = attr.Value;
                                                break;
                                            }
                                    }
                                    break;
                                // These two attributes go to Emisor.ExpedidoEn whichever child
                                // element carries them; there is no inner switch on the child's
                                // name.
                                case "notienda":
                                    Emisor.ExpedidoEn.NoTienda = attr.Value;
                                    break;
                                case "nombretienda":
                                    Emisor.ExpedidoEn.NombreTienda = attr.Value;
                                    break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Carga los conceptos de un comprobante.
        /// </summary>
        /// <param name="conceptos"><see cref="XmlNodeList"/></param>
        public void LoadConceptosFromXml(XmlNodeList conceptos)
        {
            // A null or empty list leaves Conceptos as it was, which is null unless it was set
            // earlier.
            if (conceptos != null && conceptos.Count > 0)
            {
                // One slot per Concepto element, in document order. Each slot is filled at the end
                // of its loop iteration.
                Conceptos = new ConceptoDotnetXML[conceptos.Count];
                for (int i = 0; i < conceptos.Count; i++)
                {
                    var concepto = new ConceptoDotnetXML();

                    #region Obtener los valores de atributos del concepto

                    // Attribute names are compared in lower case, unknown ones are ignored, and
                    // numeric values go through Convert.ToDecimal with the current culture.
                    if (conceptos[i].Attributes != null && conceptos[i].Attributes.Count > 0)
                    {
                        foreach (XmlAttribute attr in conceptos[i].Attributes)
                        {
                            switch (attr.LocalName.ToLower())
                            {
                                case "cantidad":
                                    concepto.Cantidad = Convert.ToDecimal(attr.Value);
                                    break;
                                case "unidad":
                                    concepto.Unidad = attr.Value;
                                    break;
                                case "noidentificacion":
                                    concepto.NoIdentificacion = attr.Value;
                                    break;
                                case "descripcion":
                                    concepto.Descripcion = attr.Value;
                                    break;
                                case "valorunitario":
                                    concepto.ValorUnitario = Convert.ToDecimal(attr.Value);
                                    break;
                                case "importe":
                                    concepto.Importe = Convert.ToDecimal(attr.Value);
                                    break;
                                case "impuestotrasladadoconcepto":
                                    concepto.ImpuestoTrasladadoConcepto = attr.Value;
                                    break;
                                case "tasaimpuestotrasladadoconcepto":
                                    concepto.TasaImpuestoTrasladadoConcepto = Convert.ToDecimal(attr.Value);
                                    break;
                                case "importeimpuestotrasladadoconcepto":
                                    concepto.ImporteImpuestoTrasladadoConcepto = Convert.ToDecimal(attr.Value);
                                    break;
                                case "impuestoretenidoconcepto":
                                    concepto.ImpuestoRetenidoConcepto = attr.Value;
                                    break;
                                case "importeimpuestoretenidoconcepto":
                                    concepto.ImporteImpuestoRetenidoConcepto = Convert.ToDecimal(attr.Value);
                                    break;
                            }
                        }
                    }

                    #endregion
                    
                    // Child elements become one of three things: extra items (customs information,
                    // property account), additional fields, or local taxes.
                    if (conceptos[i].ChildNodes != null)
                    {
                        // Grows by one element per accepted child through Array.Resize, which
                        // copies into a new array each time.
                        object[] itemsObj = new object[0];
                        foreach (XmlNode ichild in conceptos[i].ChildNodes)
                        {
                            // Posible información aduanera
                            // Posible cuenta predial
                            // Posible campos adicionales del concepto
                            // Posible impuestos locales

                            switch (ichild.LocalName.ToLower())
                            {
                                // The attribute lookups here are exact-case. A missing aduana or
                                // numero becomes an empty string, and a missing fecha becomes
                                // default(DateTime), 0001-01-01.
                                case "informacionaduanera":
                                    {
                                        Array.Resize(ref itemsObj, itemsObj.Length + 1);
                                        itemsObj[itemsObj.Length - 1] = new InformacionAduanera
                                                                            {
                                                                                Aduana = ichild.Attributes["aduana"] == null ? String.Empty : ichild.Attributes["aduana"].Value,
                                                                                Numero = ichild.Attributes["numero"] != null ? ichild.Attributes["numero"].Value : string.Empty,
                                                                                Fecha = ichild.Attributes["fecha"] == null ? new DateTime() : DateTime.Parse(ichild.Attributes["fecha"].Value)
                                                                            };
                                        break;
                                    }
                                case "cuentapredial":
                                    {
                                        // A cuentaPredial with no numero attribute is not added to
                                        // the items.
                                        if (ichild.Attributes != null && ichild.Attributes["numero"] != null)
                                        {
                                            var predial = new CuentaPredial
                                                              {
                                                                  Numero = ichild.Attributes["numero"].Value
                                                              };
                                            Array.Resize(ref itemsObj, itemsObj.Length + 1);
                                            itemsObj[itemsObj.Length - 1] = predial;
                                        }
                                        break;
                                    }
                                case "camposadicionalesconcepto":
                                    {
                                        // Takes only the children whose local name is
                                        // campoadicional, in any case.
                                        var dataNode = ichild.ChildNodes.Cast<XmlNode>().Where(itemChild => itemChild.LocalName.ToLower() == "campoadicional");
                                        var values = new CampoAdicional[0];
                                        foreach (XmlNode itemChild in dataNode)
                                        {
                                            // Both nombreDelCampo and valorDelCampo must be
                                            // present, spelled with exactly this case. For
                                            // example, two CampoAdicional children where one lacks
                                            // valorDelCampo give a one-element array.
                                            if (itemChild.Attributes!=null && itemChild.Attributes["nombreDelCampo"] != null && itemChild.Attributes["valorDelCampo"] != null)
                                            {
                                                Array.Resize(ref values, values.Length + 1);
                                                var item = new CampoAdicional
                                                               {
                                                                   NombreDelCampo =
                                                                       itemChild.Attributes["nombreDelCampo"].Value,
                                                                   ValorDelCampo =
                                                                       itemChild.Attributes["valorDelCampo"].Value
                                                               };
                                                values[values.Length - 1] = item;
                                            }
                                        }
                                        // CamposAdicionalesConcepto is set only when at least one
                                        // field was accepted; otherwise it keeps its default.
                                        if (values.Length > 0)
                                        {
                                            concepto.CamposAdicionalesConcepto = new CamposAdicionales();
                                            concepto.CamposAdicionalesConcepto.CampoAdicional = values;
                                        }
                                        break;
                                    }
                                // Local taxes are gathered from the impuestoLocal children,
                                // matched in any case, into their own array instead of the items
                                // array.
                                case "impuestoslocales":
                                    {
                                        var dataNode = ichild.ChildNodes.Cast<XmlNode>().Where(impto => impto.LocalName.ToLower() == "impuestolocal");
                                        var values = new ImpuestoLocal[0];
                                        foreach (XmlNode itemChild in dataNode)
                                        {
                                            // The presence check for tipo and importe is
                                            // exact-case, but the attribute loop below matches
                                            // names in any case.
                                            if (itemChild.Attributes != null && itemChild.Attributes["tipo"] != null && itemChild.Attributes["importe"] != null)
                                            {
                                                Array.Resize(ref values, values.Length + 1);
                                                var item = new ImpuestoLocal();
                                                foreach (XmlAttribute attr in itemChild.Attributes)
                                                {
                                                    switch (attr.LocalName.ToLower())
                                                    {
                                                        case "tipo":
                                                            item.Tipo = attr.Value;
                                                            break;
                                                        case "nombre":
                                                            item.Nombre = attr.Value;
                                                            break;
                                                        case "tasa":
                                                            item.Tasa = Convert.ToDecimal(attr.Value);
                                                            break;
                                                        case "importe":
                                                            item.Importe = Convert.ToDecimal(attr.Value);
                                                            break;
                                                    }
                                                }
                                                values[values.Length - 1] = item;

                                            }
                                        }
                                        // Assigned even when nothing qualified, so an
                                        // impuestosLocales element with no valid children leaves
                                        // an empty array rather than null.
                                        concepto.ImpuestosLocales = values;
                                        break;
                                    }
                            }

                            // This runs after every child, and Array.Resize creates a new array
                            // each time, so items ends up with everything gathered. A concepto
                            // with no child nodes never has items assigned.
                            concepto.items = itemsObj;
                        }
                    }

                    // Stores the finished concepto at the position of its element in the list.
                    Conceptos[i] = concepto;
                }
            }
        }

        /// <summary>
        /// Carga los impuestos a partir de un elemento.
        /// </summary>
        /// <param name="impuestos"><see cref="XmlElement"/> </param>
        public void LoadImpuestosFromXml(XmlElement impuestos)
        {
            // ReadXml passes null when no Impuestos element exists, which leaves the constructor's
            // Impuestos in place.
            if (impuestos != null)
            {
                // A fresh Impuestos replaces the current one, so totals and lists missing from
                // this element reset to their defaults.
                Impuestos = new Impuestos();
                if (impuestos.HasAttributes)
                {
                    // The total attributes are looked up by exact name and parsed with the current
                    // culture. A missing total keeps the default value.
                    if (impuestos.Attributes["totalImpuestosRetenidos"] != null)
                    {
                        Impuestos.TotalImpuestosRetenidos = Convert.ToDecimal(impuestos.Attributes["totalImpuestosRetenidos"].Value);
                    }
                    if (impuestos.Attributes["totalImpuestosTrasladados"] != null)
                    {
                        this.Impuestos.TotalImpuestosTrasladados = Convert.ToDecimal(impuestos.Attributes["totalImpuestosTrasladados"].Value);
                    }
                }

                // The lists start empty and grow by one for each Traslado or Retencion element.
                var traslados = new ImpuestoTraslado[0];
                var retenciones = new ImpuestoRetencion[0];

                if (impuestos.HasChildNodes)
                {
                    // GetElementsByTagName matches the qualified name at any depth under
                    // Impuestos.
                    var nodosTras = impuestos.GetElementsByTagName("Traslado");
                    foreach (XmlNode node in nodosTras)
                    {
                        // Every Traslado element is added, even with no attributes; missing
                        // attributes keep the defaults of ImpuestoTraslado.
                        var imptp = new ImpuestoTraslado();
                        if (node.Attributes != null && node.Attributes["impuesto"] != null)
                        {
                            // Enum.Parse is case-sensitive, so an impuesto value not named in
                            // TrasladoTipoImpuesto throws ArgumentException and stops the load.
                            imptp.Impuesto = (TrasladoTipoImpuesto)Enum.Parse(typeof(TrasladoTipoImpuesto), node.Attributes["impuesto"].Value);
                        }
                        if (node.Attributes != null && node.Attributes["tasa"] != null)
                        {
                            imptp.Tasa = Convert.ToDecimal(node.Attributes["tasa"].Value);
                        }
                        if (node.Attributes != null && node.Attributes["importe"] != null)
                        {
                            imptp.Importe = Convert.ToDecimal(node.Attributes["importe"].Value);
                        }
                        Array.Resize(ref traslados, traslados.Length + 1);
                        traslados[traslados.Length - 1] = imptp;
                    }

                    // Retencion elements are gathered the same way, but only the impuesto and
                    // importe attributes are read; there is no tasa.
                    var nodesRtn = impuestos.GetElementsByTagName("Retencion");
                    foreach (XmlNode node in nodesRtn)
                    {
                        var imrtn = new ImpuestoRetencion();
                        if (node.Attributes != null && node.Attributes["impuesto"] != null)
                        {
                            imrtn.Impuesto = (RetencionTipoImpuesto)Enum.Parse(typeof(RetencionTipoImpuesto), node.Attributes["impuesto"].Value);
                        }
                        if (node.Attributes != null && node.Attributes["importe"] != null)
                        {
                            imrtn.Importe = Convert.ToDecimal(node.Attributes["importe"].Value);
                        }
                        Array.Resize(ref retenciones, retenciones.Length + 1);
                        retenciones[retenciones.Length - 1] = imrtn;
                    }
                }
                // Retenciones is assigned only when at least one Retencion was found. For example,
                // one Traslado and no Retencion sets Traslados to one item and leaves Retenciones
                // as the new Impuestos object left it.
                if (retenciones!= null)
                {
                    if (retenciones.Length > 0)
                    {
                        this.Impuestos.Retenciones = retenciones;
                    }
                }
                // The same rule applies to traslados: the list is assigned only when it has at
                // least one item.
                if (traslados != null)
                {
                    if (traslados.Length > 0)
                    {
                        this.Impuestos.Traslados = traslados;
                    }
                }
            }
        }
    }
    
    #endregion

    #endregion
}

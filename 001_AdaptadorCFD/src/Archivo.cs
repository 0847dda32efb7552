/*
 * Holds one parsed invoice model and converts it among ComprobanteCFD, ComprobanteCFDI and
 * ComprobanteDotnetXML. Subclasses supply format detection, reading and writing, and the string
 * and Stream overloads here only wrap their input in a reader for them. ConvertirTipo builds an
 * empty target, and PasarDatosComprobante picks a branch by the exact runtime types of the target
 * and the source. A same-type request returns the stored object itself. CFD and CFDI exchange
 * fields directly, while pairs involving DotnetXML go through helpers that fill the target's own
 * Emisor, Receptor and Impuestos, rebuild line items and translate complements. Comprobante must
 * be set before any conversion.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml;

namespace AdaptadorCFD
{
    /// <summary>
    /// Clase que define un archivo a parsear.
    /// </summary>
    public abstract class Archivo : IArchivo
    {
        /// <summary>
        /// The source of every conversion helper below and the slot that subclasses fill when
        /// deserializing. It is null until then, and the helpers dereference it without checking.
        /// </summary>
        protected ComprobanteBase comprobante;

        /// <summary>
        /// Verifica si el archivo actual es de un tipo de archivo soportado.
        /// </summary>
        /// <param name="datos">Datos del archivo a verificar.</param>
        /// <returns>Booleano, true == es del tipo actual; false == no es del tipo.</returns>
        public abstract bool EsTipoArchivo(System.IO.TextReader datos);

        /// <summary>
        /// Deserializa los datos en un comprobante fiscal valido.
        /// </summary>
        /// <param name="datos">Los datos a deserializar.</param>
        public abstract void DeserializarComprobante(System.IO.TextReader datos);

        /// <summary>
        /// Deserializa en los datos en un comprobante fiscal valido.
        /// </summary>
        /// <param name="datos">Datos a deserializar.</param>
        /// <param name="validar">Si se desea validar o no los datos antes de deserializar.</param>
        public abstract void DeserializarComprobante(System.IO.TextReader datos, bool validar);

        /// <summary>
        /// Serializa el comprobante que se encuentra en la propiedad Comprobante del archivo actual.
        /// </summary>
        /// <param name="escritor">Un objeto escritor que sirva para escribir los datos serializados en algún sitio.</param>
        public abstract void SerializarComprobante(System.IO.TextWriter escritor);

        /// <summary>
        /// Obtiene o establece el objeto ComprobanteBase de este archivo.
        /// </summary>
        public ComprobanteBase Comprobante
        {
            get { return comprobante; }
            set { comprobante = value; }
        }

        /// <summary>
        /// Deserializa un archivo desde una cadena.
        /// </summary>
        /// <param name="datos">La cadena a deserializar.</param>
        public void DeserializarComprobante(string datos)
        {
            // Goes to the subclass's one-argument override, which in ArchivoXML and ArchivoTXT
            // deserializes with validation on.
            this.DeserializarComprobante(new StringReader(datos));
        }

        /// <summary>
        /// Convierte el comprobante de éste archivo en el tipo dado.
        /// </summary>
        /// <param name="tipo">El tipo de comprobante a convertir</param>
        public ComprobanteBase ConvertirTipo(Type tipo)
        {
            // Types are compared exactly, so a subclass or the abstract base falls to the
            // exception. Each branch passes its new object by ref because PasarDatosComprobante
            // may swap it for this.Comprobante. Converting a file that already holds a
            // ComprobanteCFDI to ComprobanteCFDI therefore returns that same stored object, and
            // the one created here is dropped.
            if (tipo == typeof(ComprobanteCFD))
            {
                ComprobanteBase cfd = new ComprobanteCFD();
                this.PasarDatosComprobante(ref cfd);
                return cfd;
            }
            else if (tipo == typeof(ComprobanteCFDI))
            {
                ComprobanteBase cfd = new ComprobanteCFDI();
                this.PasarDatosComprobante(ref cfd);

                return cfd;
            }
            else if (tipo == typeof(ComprobanteDotnetXML))
            {
                ComprobanteBase cfd = new ComprobanteDotnetXML();
                this.PasarDatosComprobante(ref cfd);
                return cfd;
            }
            else
            {
                throw new ArgumentException("No se puede convertir en otro tipo de objeto que no derive de ComprobanteBase");
            }
        }

        /// <summary>
        /// The outer test picks the target type and the inner test picks the source type, both by
        /// exact GetType. A source type that matches no inner branch returns the target with only
        /// its constructor defaults. A null Comprobante throws NullReferenceException at the first
        /// inner GetType.
        /// </summary>
        private void PasarDatosComprobante(ref ComprobanteBase nuevoComprobante)
        {
            if (nuevoComprobante.GetType() == typeof(ComprobanteCFD))
            {
                if (this.Comprobante.GetType() == typeof(ComprobanteCFD))
                {
                    // Same type on both sides: the caller receives the stored object, not a copy,
                    // so edits to the result also change this file's Comprobante.
                    nuevoComprobante = this.Comprobante;
                    return;
                }
                else if (this.Comprobante.GetType() == typeof(ComprobanteCFDI))
                {
                    // Both types derive from ComprobanteSAT, so the base fields, then the SAT
                    // fields, then the remaining members are assigned as objects without any
                    // rebuilding helper. The exchange rate is named TipoDeCambio on a CFDI and
                    // TipoCambio on a CFD.
                    this.PasarDatosBase(ref nuevoComprobante);
                    // The cast changes only the static type of the same reference, so
                    // PasarDatosComprobanteSAT writes its fields onto nuevoComprobante.
                    ComprobanteSAT cfd = (ComprobanteSAT)nuevoComprobante;
                    this.PasarDatosComprobanteSAT(ref cfd);
                    ((ComprobanteCFD)nuevoComprobante).Moneda = ((ComprobanteCFDI)this.Comprobante).Moneda;
                    ((ComprobanteCFD)nuevoComprobante).TipoCambio = ((ComprobanteCFDI)this.Comprobante).TipoDeCambio;
                    ((ComprobanteCFD)nuevoComprobante).Emisor = ((ComprobanteCFDI)this.Comprobante).Emisor;
                    ((ComprobanteCFD)nuevoComprobante).Receptor = ((ComprobanteCFDI)this.Comprobante).Receptor;
                    ((ComprobanteCFD)nuevoComprobante).Conceptos = ((ComprobanteCFDI)this.Comprobante).Conceptos;
                    ((ComprobanteCFD)nuevoComprobante).Impuestos = ((ComprobanteCFDI)this.Comprobante).Impuestos;
                    ((ComprobanteCFD)nuevoComprobante).Complemento = ((ComprobanteCFDI)this.Comprobante).Complemento;
                    ((ComprobanteCFD)nuevoComprobante).Addenda = ((ComprobanteCFDI)this.Comprobante).Addenda;
                    return;
                }
                else if (this.Comprobante.GetType() == typeof(ComprobanteDotnetXML))
                {
                    // From a DotnetXML source, certificate, seal, folio and place of issue are not
                    // carried. Only the base fields, the currency and the exchange rate are set
                    // before the helpers run.
                    this.PasarDatosBase(ref nuevoComprobante);
                    ((ComprobanteCFD)nuevoComprobante).Moneda = ((ComprobanteDotnetXML)this.Comprobante).Moneda;
                    ((ComprobanteCFD)nuevoComprobante).TipoCambio = ((ComprobanteDotnetXML)this.Comprobante).TipoDeCambio;
                    // The local holds the Emisor already inside the new target. PasarDatosEmisor
                    // writes into that object and never reassigns it, so the target must come with
                    // a non-null Emisor.
                    Emisor cfdEmisor = ((ComprobanteCFD)nuevoComprobante).Emisor;
                    this.PasarDatosEmisor(ref cfdEmisor);
                    Receptor cfdReceptor = ((ComprobanteCFD)nuevoComprobante).Receptor;
                    this.PasarDatosReceptor(ref cfdReceptor);
                    // The ComprobanteSAT cast throws for a DotnetXML source, and the catch then
                    // reads that type's own Conceptos.
                    Concepto[] conceptosArray;
                    try
                    {
                        conceptosArray = ((ComprobanteSAT)this.Comprobante).Conceptos;
                    }
                    catch (Exception)
                    {
                        conceptosArray = ((ComprobanteDotnetXML)this.Comprobante).Conceptos;
                    }
                    ((ComprobanteCFD)nuevoComprobante).Conceptos = new ConceptoSAT[conceptosArray.Length];
                    // A ConceptoSAT[] viewed as Concepto[] still rejects other element types at
                    // run time with ArrayTypeMismatchException. That is why the type argument
                    // passed next must match the array created above.
                    Concepto[] conceptos = ((ComprobanteCFD)nuevoComprobante).Conceptos;
                    this.PasarDatosConceptos(ref conceptos, typeof(ComprobanteCFD));
                    // Filled in place, like Emisor, including taxes gathered from the DotnetXML
                    // line items when the source lists none of its own.
                    Impuestos impuestos = ((ComprobanteCFD)nuevoComprobante).Impuestos;
                    this.PasarDatosImpuestos(ref impuestos);
                    ((ComprobanteCFD)nuevoComprobante).Addenda = ((ComprobanteDotnetXML)this.Comprobante).Addenda;
                    // The source is DotnetXML here, so this builds the SAT complement elements on
                    // the target.
                    this.PasarDatosComplementos(ref nuevoComprobante);
                    return;
                }
            }
            else if (nuevoComprobante.GetType() == typeof(ComprobanteCFDI))
            {
                if (this.Comprobante.GetType() == typeof(ComprobanteCFD))
                {
                    // Mirror of the CFDI-to-CFD branch: the base and SAT fields first, then direct
                    // member assignments, with the CFD TipoCambio stored into the CFDI
                    // TipoDeCambio.
                    this.PasarDatosBase(ref nuevoComprobante);
                    ComprobanteSAT cfdi = (ComprobanteSAT)nuevoComprobante;
                    this.PasarDatosComprobanteSAT(ref cfdi);
                    ((ComprobanteCFDI)nuevoComprobante).Moneda = ((ComprobanteCFD)this.Comprobante).Moneda;
                    ((ComprobanteCFDI)nuevoComprobante).TipoDeCambio = ((ComprobanteCFD)this.Comprobante).TipoCambio;
                    ((ComprobanteCFDI)nuevoComprobante).Emisor = ((ComprobanteCFD)this.Comprobante).Emisor;
                    ((ComprobanteCFDI)nuevoComprobante).Receptor = ((ComprobanteCFD)this.Comprobante).Receptor;
                    ((ComprobanteCFDI)nuevoComprobante).Conceptos = ((ComprobanteCFD)this.Comprobante).Conceptos;
                    ((ComprobanteCFDI)nuevoComprobante).Impuestos = ((ComprobanteCFD)this.Comprobante).Impuestos;
                    ((ComprobanteCFDI)nuevoComprobante).Complemento = ((ComprobanteCFD)this.Comprobante).Complemento;
                    ((ComprobanteCFDI)nuevoComprobante).Addenda = ((ComprobanteCFD)this.Comprobante).Addenda;
                    return;
                }
                else if (this.Comprobante.GetType() == typeof(ComprobanteCFDI))
                {
                    nuevoComprobante = this.Comprobante;
                    return;
                }
                else if (this.Comprobante.GetType() == typeof(ComprobanteDotnetXML))
                {
                    // Same sequence as the DotnetXML-to-CFD branch, ending with a ConceptoSAT
                    // array and SAT complement elements.
                    this.PasarDatosBase(ref nuevoComprobante);
                    ((ComprobanteCFDI)nuevoComprobante).Moneda = ((ComprobanteDotnetXML)this.Comprobante).Moneda;
                    ((ComprobanteCFDI)nuevoComprobante).TipoDeCambio = ((ComprobanteDotnetXML)this.Comprobante).TipoDeCambio;
                    Emisor cfdiEmisor = ((ComprobanteCFDI)nuevoComprobante).Emisor;
                    this.PasarDatosEmisor(ref cfdiEmisor);
                    Receptor cfdiReceptor = ((ComprobanteCFDI)nuevoComprobante).Receptor;
                    this.PasarDatosReceptor(ref cfdiReceptor);
                    Concepto[] conceptosArray;
                    try
                    {
                        conceptosArray = ((ComprobanteSAT)this.Comprobante).Conceptos;
                    }
                    catch (Exception)
                    {
                        conceptosArray = ((ComprobanteDotnetXML)this.Comprobante).Conceptos;
                    }
                    ((ComprobanteCFDI)nuevoComprobante).Conceptos = new ConceptoSAT[conceptosArray.Length];
                    Concepto[] conceptos = ((ComprobanteCFDI)nuevoComprobante).Conceptos;
                    this.PasarDatosConceptos(ref conceptos, typeof(ComprobanteCFDI));
                    Impuestos impuestos = ((ComprobanteCFDI)nuevoComprobante).Impuestos;
                    this.PasarDatosImpuestos(ref impuestos);
                    ((ComprobanteCFDI)nuevoComprobante).Addenda = ((ComprobanteDotnetXML)this.Comprobante).Addenda;
                    this.PasarDatosComplementos(ref nuevoComprobante);
                    return;
                }
            }
            else if (nuevoComprobante.GetType() == typeof(ComprobanteDotnetXML))
            {
                if (this.Comprobante.GetType() == typeof(ComprobanteCFD))
                {
                    // CFD to DotnetXML: of the Complemento only the donee complement is carried,
                    // as Donatarias.
                    this.PasarDatosBase(ref nuevoComprobante);
                    ((ComprobanteDotnetXML)nuevoComprobante).Moneda = ((ComprobanteCFD)this.Comprobante).Moneda;
                    ((ComprobanteDotnetXML)nuevoComprobante).TipoDeCambio = ((ComprobanteCFD)this.Comprobante).TipoCambio;
                    Emisor cfdiEmisor = ((ComprobanteDotnetXML)nuevoComprobante).Emisor;
                    this.PasarDatosEmisor(ref cfdiEmisor);
                    Receptor cfdiReceptor = ((ComprobanteDotnetXML)nuevoComprobante).Receptor;
                    this.PasarDatosReceptor(ref cfdiReceptor);
                    Concepto[] conceptosArray;
                    try
                    {
                        conceptosArray = ((ComprobanteSAT)this.Comprobante).Conceptos;
                    }
                    catch (Exception)
                    {
                        conceptosArray = ((ComprobanteDotnetXML)this.Comprobante).Conceptos;
                    }
                    ((ComprobanteDotnetXML)nuevoComprobante).Conceptos = new ConceptoDotnetXML[conceptosArray.Length];
                    Concepto[] conceptos = ((ComprobanteDotnetXML)nuevoComprobante).Conceptos;
                    this.PasarDatosConceptos(ref conceptos, typeof(ComprobanteDotnetXML));
                    Impuestos impuestos = ((ComprobanteDotnetXML)nuevoComprobante).Impuestos;
                    this.PasarDatosImpuestos(ref impuestos);
                    ((ComprobanteDotnetXML)nuevoComprobante).Addenda = ((ComprobanteCFD)this.Comprobante).Addenda;
                    // The source is a CFD here, so this reads a donat:Donatarias element into the
                    // target's Donatarias.
                    this.PasarDatosComplementos(ref nuevoComprobante);
                    return;
                }
                else if (this.Comprobante.GetType() == typeof(ComprobanteCFDI))
                {
                    // This branch also explicitly nulls the two DotnetXML-only fields.
                    this.PasarDatosBase(ref nuevoComprobante);
                    ((ComprobanteDotnetXML)nuevoComprobante).Moneda = ((ComprobanteCFDI)this.Comprobante).Moneda;
                    ((ComprobanteDotnetXML)nuevoComprobante).TipoDeCambio = ((ComprobanteCFDI)this.Comprobante).TipoDeCambio;
                    ((ComprobanteDotnetXML)nuevoComprobante).CamposAdicionalesComprobante = null;
                    ((ComprobanteDotnetXML)nuevoComprobante).NoComprobante = null;
                    Emisor cfdiEmisor = ((ComprobanteDotnetXML)nuevoComprobante).Emisor;
                    this.PasarDatosEmisor(ref cfdiEmisor);
                    Receptor cfdiReceptor = ((ComprobanteDotnetXML)nuevoComprobante).Receptor;
                    this.PasarDatosReceptor(ref cfdiReceptor);
                    Concepto[] conceptosArray;
                    try
                    {
                        conceptosArray = ((ComprobanteSAT)this.Comprobante).Conceptos;
                    }
                    catch (Exception)
                    {
                        conceptosArray = ((ComprobanteDotnetXML)this.Comprobante).Conceptos;
                    }
                    ((ComprobanteDotnetXML)nuevoComprobante).Conceptos = new ConceptoDotnetXML[conceptosArray.Length];
                    Concepto[] conceptos = ((ComprobanteDotnetXML)nuevoComprobante).Conceptos;
                    this.PasarDatosConceptos(ref conceptos, typeof(ComprobanteDotnetXML));
                    Impuestos impuestos = ((ComprobanteDotnetXML)nuevoComprobante).Impuestos;
                    this.PasarDatosImpuestos(ref impuestos);
                    ((ComprobanteDotnetXML)nuevoComprobante).Addenda = ((ComprobanteCFDI)this.Comprobante).Addenda;
                    this.PasarDatosComplementos(ref nuevoComprobante);
                    return;
                }
                else if (this.Comprobante.GetType() == typeof(ComprobanteDotnetXML))
                {
                    // Nothing follows in the method, so no return is needed.
                    nuevoComprobante = this.Comprobante;
                }
            }
        }

        /// <summary>
        /// From a CFD or CFDI, the donat:Donatarias element of the Complemento becomes Donatarias.
        /// From DotnetXML, Donatarias and the line items' local taxes become the donat:Donatarias
        /// and implocal:ImpuestosLocales elements of the Complemento.
        /// </summary>
        private void PasarDatosComplementos(ref ComprobanteBase nuevoComprobante)
        {
            // Callers use this only when exactly one side is DotnetXML. From DotnetXML the target
            // is CFD or CFDI; otherwise the target is the DotnetXML.
            if (this.Comprobante is ComprobanteDotnetXML)
            {
                PasarComplementosSAT((ComprobanteDotnetXML)this.Comprobante, (ComprobanteSAT)nuevoComprobante);
                return;
            }
            Complemento complemento;
            ComplementoDonatarias donatarias = null;
            complemento = ((ComprobanteSAT)this.Comprobante).Complemento;
            // Matches the qualified name, prefix included, and takes only the first such element.
            // A null Complemento or Any yields null.
            XmlElement donat = complemento == null || complemento.Any == null ? null : complemento.Any.FirstOrDefault(x => x.Name == "donat:Donatarias");
            if (donat != null)
            {
                donatarias = new ComplementoDonatarias();
                // XmlElement.GetAttribute returns an empty string for a missing attribute, so
                // absent values arrive as "" rather than null.
                donatarias.Version = donat.GetAttribute("version");
                donatarias.NoAutorizacion = donat.GetAttribute("noAutorizacion");
                donatarias.FechaAutorizacion = donat.GetAttribute("fechaAutorizacion");
                donatarias.Leyenda = donat.GetAttribute("leyenda");
            }
            // When no donee element exists, the target's Donatarias keeps whatever its constructor
            // gave it.
            if (donatarias != null)
            {
                ((ComprobanteDotnetXML)nuevoComprobante).Donatarias = donatarias;
            }
        }

        private static void PasarComplementosSAT(ComprobanteDotnetXML origen, ComprobanteSAT nuevoComprobante)
        {
            // Serves only as the factory and owner for the new elements, which are never appended
            // to it.
            XmlDocument doc = new XmlDocument();
            var elementos = new System.Collections.Generic.List<XmlElement>();
            if (origen.Donatarias != null)
            {
                // A null version becomes "1.1", and null or empty values for the other attributes
                // are dropped by CrearElemento.
                elementos.Add(CrearElemento(doc, "donat", "Donatarias", "http://www.sat.gob.mx/donat",
                    "version", origen.Donatarias.Version ?? "1.1", "noAutorizacion", origen.Donatarias.NoAutorizacion,
                    "fechaAutorizacion", origen.Donatarias.FechaAutorizacion, "leyenda", origen.Donatarias.Leyenda));
            }
            // A local tax whose type names a withholding goes to RetencionesLocales, any other to
            // TrasladosLocales.
            var locales = (origen.Conceptos ?? new ConceptoDotnetXML[0]).Where(c => c.ImpuestosLocales != null)
                .SelectMany(c => c.ImpuestosLocales).Where(i => i != null).ToList();
            if (locales.Count > 0)
            {
                // The test ignores case and treats a null Tipo as empty. "ret isr" and "RETENCION"
                // count as withholdings, while "iva" or null count as transfers.
                Func<ImpuestoLocal, bool> esRetencion = i => (i.Tipo ?? "").ToUpperInvariant().StartsWith("RET");
                // For locals (Tipo "RET", Importe 10.5), ("iva", 3.25) and (null, 1), the totals
                // are "10.50" and "4.25". Both use the "0.00" format in the current culture.
                XmlElement implocal = CrearElemento(doc, "implocal", "ImpuestosLocales", "http://www.sat.gob.mx/implocal", "version", "1.0",
                    "TotaldeRetenciones", locales.Where(esRetencion).Sum(i => i.Importe).ToString("0.00"),
                    "TotaldeTraslados", locales.Where(i => !esRetencion(i)).Sum(i => i.Importe).ToString("0.00"));
                foreach (ImpuestoLocal local in locales)
                {
                    // A withholding named "5 al millar" at rate 0.5 with amount 2 becomes a
                    // RetencionesLocales child carrying ImpLocRetenido="5 al millar",
                    // TasadeRetencion="0.50" and Importe="2.00". Tipo stands in when Nombre is
                    // null.
                    string tipo = esRetencion(local) ? "Retencion" : "Traslado";
                    implocal.AppendChild(CrearElemento(doc, "implocal", esRetencion(local) ? "RetencionesLocales" : "TrasladosLocales", "http://www.sat.gob.mx/implocal",
                        esRetencion(local) ? "ImpLocRetenido" : "ImpLocTrasladado", local.Nombre ?? local.Tipo,
                        "Tasade" + tipo, local.Tasa.ToString("0.00"), "Importe", local.Importe.ToString("0.00")));
                }
                elementos.Add(implocal);
            }
            // Runs on every call, so any complement the target held is replaced. Any is null when
            // neither donee data nor local taxes exist.
            nuevoComprobante.Complemento = new Complemento { Any = elementos.Count > 0 ? elementos.ToArray() : null };
        }

        /// <summary>
        /// An element of a complement, with the attributes given as name and value pairs; empty
        /// values are left out.
        /// </summary>
        private static XmlElement CrearElemento(XmlDocument doc, string prefijo, string nombre, string espacio, params string[] atributos)
        {
            XmlElement elemento = doc.CreateElement(prefijo, nombre, espacio);
            // Reads the arguments as name and value pairs. A trailing unpaired name is skipped by
            // the i + 1 bound. For ("version", "1.0", "leyenda", null), only version is set.
            for (int i = 0; i + 1 < atributos.Length; i += 2)
            {
                if (!string.IsNullOrEmpty(atributos[i + 1]))
                    elemento.SetAttribute(atributos[i], atributos[i + 1]);
            }
            return elemento;
        }

        /// <summary>
        /// Copies the header fields common to the three models and is called first by every
        /// cross-type branch, so later steps may overwrite nothing it sets.
        /// </summary>
        private void PasarDatosBase(ref ComprobanteBase nuevoComprobante)
        {
            nuevoComprobante.Version = this.Comprobante.Version;
            nuevoComprobante.CondicionesDePago = this.Comprobante.CondicionesDePago;
            nuevoComprobante.Descuento = this.Comprobante.Descuento;
            nuevoComprobante.Fecha = this.Comprobante.Fecha;
            nuevoComprobante.FormaDePago = this.Comprobante.FormaDePago;
            nuevoComprobante.MetodoDePago = this.Comprobante.MetodoDePago;
            nuevoComprobante.NumeroCuentaPago = comprobante.NumeroCuentaPago;
            nuevoComprobante.MotivoDescuento = this.Comprobante.MotivoDescuento;
            nuevoComprobante.Serie = this.Comprobante.Serie;
            nuevoComprobante.SubTotal = this.Comprobante.SubTotal;
            nuevoComprobante.TipoDeComprobante = this.Comprobante.TipoDeComprobante;
            nuevoComprobante.Total = this.Comprobante.Total;
        }

        /// <summary>
        /// Certificate, folio, seal, certificate number and place of issue. Both the source and the
        /// target must derive from ComprobanteSAT.
        /// </summary>
        private void PasarDatosComprobanteSAT(ref ComprobanteSAT nuevoComprobante)
        {
            nuevoComprobante.Certificado = ((ComprobanteSAT)this.Comprobante).Certificado;
            nuevoComprobante.Folio = ((ComprobanteSAT)this.Comprobante).Folio;
            nuevoComprobante.Sello = ((ComprobanteSAT)this.Comprobante).Sello;
            nuevoComprobante.NoCertificado = ((ComprobanteSAT)this.Comprobante).NoCertificado;
            nuevoComprobante.LugarExpedicion = ((ComprobanteSAT)this.Comprobante).LugarExpedicion;
        }

        /// <summary>
        /// Fills the target's existing Emisor in place. The source Emisor comes from the SAT cast
        /// or, when that cast throws, from the DotnetXML cast. Name, RFC, regime and
        /// DomicilioFiscal are assigned as they are.
        /// </summary>
        private void PasarDatosEmisor(ref Emisor emisor)
        {
            Emisor comprobanteEmisor;
            try
            {
                comprobanteEmisor = ((ComprobanteSAT)this.Comprobante).Emisor;
            }
            catch (Exception)
            {
                comprobanteEmisor = ((ComprobanteDotnetXML)this.Comprobante).Emisor;
            }
            emisor.DomicilioFiscal = comprobanteEmisor.DomicilioFiscal;
            emisor.Nombre = comprobanteEmisor.Nombre;
            emisor.RFC = comprobanteEmisor.RFC;
            emisor.Regimen = comprobanteEmisor.Regimen;
            // Reads ExpedidoEn from whichever Emisor subtype the source holds, viewed as the
            // common UbicacionFiscal base.
            UbicacionFiscal expedidoEn = comprobanteEmisor is EmisorSAT ? ((EmisorSAT)comprobanteEmisor).ExpedidoEn : (UbicacionFiscal)((EmisorDotnetXML)comprobanteEmisor).ExpedidoEn;
            // A fresh address of the target's own kind is built and filled, so a SAT emitter gets
            // an Ubicacion and a DotnetXML emitter gets an UbicacionDotnetXML. Null stays null.
            if (emisor is EmisorSAT)
                ((EmisorSAT)emisor).ExpedidoEn = expedidoEn == null ? null : CopiarUbicacion(expedidoEn, new Ubicacion());
            else
                ((EmisorDotnetXML)emisor).ExpedidoEn = expedidoEn == null ? null : CopiarUbicacion(expedidoEn, new UbicacionDotnetXML());
        }

        /// <summary>
        /// Copies name and RFC, then copies the source receptor's address fields into the address
        /// object the target receptor already holds.
        /// </summary>
        private void PasarDatosReceptor(ref Receptor receptor)
        {
            Receptor comprobanteReceptor;
            try
            {
                comprobanteReceptor = ((ComprobanteSAT)this.Comprobante).Receptor;
            }
            catch (Exception)
            {
                comprobanteReceptor = ((ComprobanteDotnetXML)this.Comprobante).Receptor;
            }
            receptor.Nombre = comprobanteReceptor.Nombre;
            receptor.RFC = comprobanteReceptor.RFC;

            // Sé que me tomé muchas libertades con el if...
            UbicacionFiscal domicilioReceptor;
            UbicacionFiscal domicilioComprobanteReceptor;
            // Compared by exact type: any receptor that is not exactly ReceptorSAT is handled as
            // ReceptorDotnetXML.
            if (receptor.GetType() == typeof(ReceptorSAT))
            {
                domicilioReceptor = ((ReceptorSAT)receptor).Domicilio;
                if (comprobanteReceptor.GetType() == typeof(ReceptorSAT))
                {
                    domicilioComprobanteReceptor = ((ReceptorSAT)comprobanteReceptor).Domicilio;
                }
                else
                {
                    domicilioComprobanteReceptor = ((ReceptorDotnetXML)comprobanteReceptor).Domicilio;
                }
            }
            else
            {
                domicilioReceptor = ((ReceptorDotnetXML)receptor).Domicilio;
                if (comprobanteReceptor.GetType() == typeof(ReceptorSAT))
                {
                    domicilioComprobanteReceptor = ((ReceptorSAT)comprobanteReceptor).Domicilio;
                }
                else
                {
                    domicilioComprobanteReceptor = ((ReceptorDotnetXML)comprobanteReceptor).Domicilio;
                }
            }
            // The destination is the Domicilio that the ReceptorSAT and ReceptorDotnetXML
            // constructors create. A null source Domicilio throws inside CopiarUbicacion.
            CopiarUbicacion(domicilioComprobanteReceptor, domicilioReceptor);
        }

        /// <summary>
        /// Copies the address fields into destino, which keeps its own concrete type.
        /// </summary>
        private static T CopiarUbicacion<T>(UbicacionFiscal origen, T destino) where T : UbicacionFiscal
        {
            // Only the ten address fields are copied. Returning destino lets PasarDatosEmisor
            // create and fill an address in one expression.
            destino.Calle = origen.Calle;
            destino.CodigoPostal = origen.CodigoPostal;
            destino.Colonia = origen.Colonia;
            destino.Estado = origen.Estado;
            destino.Localidad = origen.Localidad;
            destino.Municipio = origen.Municipio;
            destino.NoExterior = origen.NoExterior;
            destino.NoInterior = origen.NoInterior;
            destino.Pais = origen.Pais;
            destino.Referencia = origen.Referencia;
            return destino;
        }

        /// <summary>
        /// Fills each slot of the pre-sized target array with a new line item of the kind chosen by
        /// tipoComprobante. It copies the plain fields, then carries or translates each attached
        /// item.
        /// </summary>
        private void PasarDatosConceptos(ref Concepto[] concepto, Type tipoComprobante)
        {
            Concepto[] conceptosOrigen;
            try
            {
                conceptosOrigen = ((ComprobanteSAT)this.Comprobante).Conceptos;
            }
            catch (Exception)
            {
                conceptosOrigen = ((ComprobanteDotnetXML)this.Comprobante).Conceptos;
            }

            for (int i = 0; i < concepto.Length; i++)
            {
                if (tipoComprobante == typeof(ComprobanteCFD) || tipoComprobante == typeof(ComprobanteCFDI))
                {
                    concepto[i] = new ConceptoSAT();
                }
                else
                {
                    concepto[i] = new ConceptoDotnetXML();
                }
                concepto[i].Cantidad = conceptosOrigen[i].Cantidad;
                concepto[i].Descripcion = conceptosOrigen[i].Descripcion;
                concepto[i].Importe = conceptosOrigen[i].Importe;
                concepto[i].NoIdentificacion = conceptosOrigen[i].NoIdentificacion;
                concepto[i].Unidad = conceptosOrigen[i].Unidad;
                concepto[i].ValorUnitario = conceptosOrigen[i].ValorUnitario;
                // A null source items list gives an empty array. Each source item must be
                // non-null, because the checks below call GetType on it.
                concepto[i].items = new Object[conceptosOrigen[i].items == null ? 0 : conceptosOrigen[i].items.Length];
                for (int j = 0; j < concepto[i].items.Length; j++)
                {
                    // Customs data and property-tax accounts are placed in the new line item as
                    // the same objects.
                    if (conceptosOrigen[i].items[j].GetType() == typeof(InformacionAduanera) || conceptosOrigen[i].items[j].GetType() == typeof(CuentaPredial))
                    {
                        concepto[i].items[j] = conceptosOrigen[i].items[j];
                    }
                    // Only the first element of Any is checked, so Any must hold at least one
                    // element. Missing attributes come back as empty strings.
                    if (conceptosOrigen[i].items[j].GetType() == typeof(ComplementoConcepto) && ((ComplementoConcepto)conceptosOrigen[i].items[j]).Any[0].Name == "iedu:instEducativas")
                    {
                        ComplementoConceptoIedu ieduConcepto = new ComplementoConceptoIedu();
                        ieduConcepto.NombreAlumno = ((ComplementoConcepto)conceptosOrigen[i].items[j]).Any[0].GetAttribute("nombreAlumno");
                        ieduConcepto.Curp = ((ComplementoConcepto)conceptosOrigen[i].items[j]).Any[0].GetAttribute("CURP");
                        ieduConcepto.NivelEducativo = ((ComplementoConcepto)conceptosOrigen[i].items[j]).Any[0].GetAttribute("nivelEducativo");
                        ieduConcepto.AutRVOE = ((ComplementoConcepto)conceptosOrigen[i].items[j]).Any[0].GetAttribute("autRVOE");
                        ieduConcepto.RfcPago = ((ComplementoConcepto)conceptosOrigen[i].items[j]).Any[0].GetAttribute("rfcPago");
                        concepto[i].items[j] = ieduConcepto;
                    }
                    // Going the other way, the school complement becomes an iedu:instEducativas
                    // element inside a ComplementoConcepto.
                    ComplementoConceptoIedu iedu = conceptosOrigen[i].items[j] as ComplementoConceptoIedu;
                    // Runs only toward SAT line items. Any item that matches none of these cases
                    // leaves its slot null.
                    if (iedu != null && concepto[i] is ConceptoSAT)
                    {
                        // The element gets its own XmlDocument as owner, and a null Version
                        // becomes "1.0".
                        concepto[i].items[j] = new ComplementoConcepto { Any = new[] { CrearElemento(new XmlDocument(), "iedu", "instEducativas", "http://www.sat.gob.mx/iedu",
                            "version", iedu.Version ?? "1.0", "nombreAlumno", iedu.NombreAlumno, "CURP", iedu.Curp, "nivelEducativo", iedu.NivelEducativo,
                            "autRVOE", iedu.AutRVOE, "rfcPago", iedu.RfcPago) } };
                    }
                }
            }
        }

        /// <summary>
        /// Fills the target's existing Impuestos. It starts from the source's arrays and totals,
        /// then may replace empty arrays with taxes gathered from DotnetXML line items.
        /// </summary>
        private void PasarDatosImpuestos(ref Impuestos impuestos)
        {
            Impuestos comprobanteImpuestos;
            try
            {
                comprobanteImpuestos = ((ComprobanteSAT)this.Comprobante).Impuestos;
            }
            catch (Exception)
            {
                comprobanteImpuestos = ((ComprobanteDotnetXML)this.Comprobante).Impuestos;
            }
            impuestos.Retenciones = comprobanteImpuestos.Retenciones;
            impuestos.Traslados = comprobanteImpuestos.Traslados;
            // A DotnetXML invoice, as the TXT reader builds it, holds its taxes on each line item:
            // when it lists none of its own they are gathered here by tax (and rate).
            ComprobanteDotnetXML dotnet = this.Comprobante as ComprobanteDotnetXML;
            if (dotnet != null && dotnet.Conceptos != null)
            {
                // Transferred taxes are grouped by name and rate together. Two lines with the same
                // tax name and rate, one of 16 and one of 8, give one ImpuestoTraslado of 24. The
                // name must parse as a TrasladoTipoImpuesto member, or Enum.Parse throws.
                ImpuestoTraslado[] traslados = dotnet.Conceptos.Where(c => c.ImpuestoTrasladadoConcepto != null)
                    .GroupBy(c => new { c.ImpuestoTrasladadoConcepto, c.TasaImpuestoTrasladadoConcepto })
                    .Select(g => new ImpuestoTraslado { Impuesto = (TrasladoTipoImpuesto)Enum.Parse(typeof(TrasladoTipoImpuesto), g.Key.ImpuestoTrasladadoConcepto),
                        Tasa = g.Key.TasaImpuestoTrasladadoConcepto, Importe = g.Sum(c => c.ImporteImpuestoTrasladadoConcepto) }).ToArray();
                // Withheld taxes are grouped by name alone and summed. The name is parsed as a
                // RetencionTipoImpuesto.
                ImpuestoRetencion[] retenciones = dotnet.Conceptos.Where(c => c.ImpuestoRetenidoConcepto != null).GroupBy(c => c.ImpuestoRetenidoConcepto)
                    .Select(g => new ImpuestoRetencion { Impuesto = (RetencionTipoImpuesto)Enum.Parse(typeof(RetencionTipoImpuesto), g.Key),
                        Importe = g.Sum(c => c.ImporteImpuestoRetenidoConcepto) }).ToArray();
                // The gathered arrays are used only when the copied array is null or empty and
                // something was gathered.
                if ((impuestos.Traslados == null || impuestos.Traslados.Length == 0) && traslados.Length > 0)
                    impuestos.Traslados = traslados;
                if ((impuestos.Retenciones == null || impuestos.Retenciones.Length == 0) && retenciones.Length > 0)
                    impuestos.Retenciones = retenciones;
            }
            // The totals are taken from the source as they are, not recomputed from the gathered
            // arrays.
            impuestos.TotalImpuestosRetenidos = comprobanteImpuestos.TotalImpuestosRetenidos;
            impuestos.TotalImpuestosTrasladados = comprobanteImpuestos.TotalImpuestosTrasladados;
        }

        /// <summary>
        /// Convierte el comprobante de éste archivo en el mismo tipo que la referencia del <paramref name="archivo"/> dado.
        /// </summary>
        /// <param name="archivo">Un archivo IArchivo</param>
        public void ConvertirTipo(ref IArchivo archivo)
        {
            // The target type is read from the given file's current Comprobante, which must be
            // non-null. That comprobante is then replaced by the converted one.
            archivo.Comprobante = this.ConvertirTipo(archivo.Comprobante.GetType());
        }

        /// <summary>
        /// Deserializa los datos en un comprobante fiscal válido.
        /// </summary>
        /// <param name="datos">Los datos a deserializar.</param>
        public void DeserializarComprobante(Stream datos)
        {
            // StreamReader reads UTF-8 by default unless a byte order mark indicates another
            // encoding.
            this.DeserializarComprobante(new StreamReader(datos));
        }

        /// <summary>
        /// Verifica si la cadena dada es de este tipo de archivo.
        /// </summary>
        /// <param name="datos">Datos a verificar.</param>
        /// <returns>Verdadero si es de tipo de archivo de este tipo.</returns>
        public bool EsTipoArchivo(string datos)
        {
            return this.EsTipoArchivo(new StringReader(datos));
        }

        /// <summary>
        /// Verifica si la cadena dada es de este tipo de archivo.
        /// </summary>
        /// <param name="datos">Datos a verificar.</param>
        /// <returns>Verdadero si es de tipo de archivo de este tipo.</returns>
        public bool EsTipoArchivo(Stream datos)
        {
            return this.EsTipoArchivo(new StreamReader(datos));
        }

        /// <summary>
        /// Convierte el archivo actual en un comprobante de tipo CFD de .Net.
        /// </summary>
        /// <returns></returns>
        public ComprobanteDotnetXML ConvertirDotnetXML()
        {
            // The cast holds because ConvertirTipo returns an object of exactly the requested
            // type, either new or the stored one.
            return (ComprobanteDotnetXML)this.ConvertirTipo(typeof(ComprobanteDotnetXML));
        }

        /// <summary>
        /// Convierte el archivo actual en un comprobante de tipo CFD.
        /// </summary>
        /// <returns></returns>
        public ComprobanteCFD ConvertirCFD()
        {
            return (ComprobanteCFD)this.ConvertirTipo(typeof(ComprobanteCFD));
        }

        /// <summary>
        /// Convierte el archivo actual en un comprobante de tipo CFDI.
        /// </summary>
        /// <returns></returns>
        public ComprobanteCFDI ConvertirCFDI()
        {
            return (ComprobanteCFDI)this.ConvertirTipo(typeof(ComprobanteCFDI));
        }
    }
}

/*
 * Represents one fiscal invoice (CFD/CFDI) and moves it between three forms: rows in the database,
 * an XML document, and the pipe-separated original string that gets signed. The id constructor
 * loads every field from sp_CFD and related tables. ObtenerDatosComprobanteXML fills the same
 * private fields by sending each XML attribute through one switch. CrearComprobante writes a new
 * invoice with its receptor, concepts and local taxes. Folio assignment, XML generation,
 * original-string building, sealing with a key or an HSM, and saving the stamp are separate public
 * calls that a caller chains in order, and they pass data to each other through the shared private
 * fields and the db handle.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using System.Xml.Serialization;
using System.Collections.Specialized;
using DorvaTec.Tools;

namespace CFD
{
    /// <summary>
    /// Clase principal utilizada para crear un cfdi
    /// </summary>
    
    public class Comprobante
    {
        #region Atributos
        /// <summary>
        /// Shared database handle. The id constructor sets it, and most writing methods replace it
        /// with a new Database before use. The default constructor leaves it null, so
        /// CancelarComprobante, which uses it as it is, needs an earlier assignment.
        /// </summary>
        private Database db;
        
        /// <summary>
        /// Primary key of the Comprobante row. It comes from the id constructor, or from
        /// db.LastIdentity inside CrearComprobante, and every UPDATE by id reads it.
        /// </summary>
        private int _idComprobante;
        /// <summary>
        /// Id of the concept row most recently written by CrearComprobante, kept as text so the
        /// local-tax rows written next can reference it.
        /// </summary>
        private string _idConcepto;
        private int _idUsuario;
        private int _idEmisor;
        private string _version;
        private string _serie;
        /// <summary>
        /// Stays null until it is loaded from the database or XML, or assigned by AsignarFolio or
        /// ObtenerFolio. CrearComprobante writes a null folio as an empty string.
        /// </summary>
        private int? _folio;
        /// <summary>
        /// When this is null, CrearComprobante stores the current local time instead.
        /// </summary>
        private DateTime? _fecha;
        private string _selloDigital;
        private string _formaPago;
        private string _noCertificado;
        private string _certificado;
        private string _condicionesPago;
        private string _subtotal;
        private string _descuento;
        private string _motivoDescuento;
        private string _tipoCambio = "1";
        /// <summary>
        /// CrearComprobante replaces it with "Pesos" only when it is null or empty, so this default
        /// stays unless the database or XML overwrites it.
        /// </summary>
        private string _moneda = "Pesos M. N.";
        private string _total;
        /// <summary>
        /// Key of the series row. ObtenerFolio sets it and ActualizarFoliosSerie uses it, so the
        /// two must run in that order.
        /// </summary>
        private int _idSerie;
        private string _totalLetras;

        private string _metodoPago;
        /// <summary>
        /// Holds a TipoCFD value read from the XML type attribute or from the TipoCfd column. The
        /// old original string writes it in lower case.
        /// </summary>
        private TipoCFD _tipoComprobante;
        /// <summary>
        /// Input to both sealing methods. It is built by CrearCadenaOriginalOld or
        /// CrearCadenaOriginal, or read from a "cadena" attribute.
        /// </summary>
        private string _cadenaOriginal;
        private Emisor _emisor;
        private ExpedidoEn _expedidoEn;
        private Receptor _receptor;
        /// <summary>
        /// Total withholding text. CrearComprobante fills it from the summed concept retentions
        /// when the caller left it empty.
        /// </summary>
        private string _totalImpuestosRetenidos;
        /// <summary>
        /// Withheld IVA. It is set by the "IVA" case of the attribute switch, so the retention
        /// loader can fill it from an impuesto="IVA" node.
        /// </summary>
        private string _ivaRetenido;
        private string _isrRetenido;
        private string _totalImpuestosTrasladados;
        private Estatus _estatus;
        /// <summary>
        /// Despite the name, this holds a TipoComprobante, starting as FACTURA. It is stored as the
        /// integer fkTipoComprobanteId and decides whether a donation complement is loaded.
        /// </summary>
        private TipoComprobante _tipoCFD = TipoComprobante.FACTURA;
        /// <summary>
        /// Concept lines. CargarImpuestosComprobante, CrearComprobante and CrearCadenaOriginalOld
        /// loop over it without a null check, so it must be set before they run.
        /// </summary>
        private ConceptoComprobante[] _conceptos;
        private string _noComprobante;

        private string _comentarios;
        private int? _porcentajeIVA;

        /// <summary>
        /// The four original-folio fields start empty and are filled only when the loaded row has a
        /// FolioOriginal.
        /// </summary>
        private string _folioFiscalOrig = "";
        private string _serieFolioFiscalOrig = "";
        private string _FechaFolioFiscalOrig = "";
        private string _montoFolioFiscalOrig = "";
        /// <summary>
        /// Created up front so the tax loaders can read and replace ImpuestosCFD without checking
        /// the container for null.
        /// </summary>
        private Impuestos _impuestos = new Impuestos();
        private Impuestos _impLocal;
        /// <summary>
        /// Stamp data. It is read from a tfd:TimbreFiscalDigital node or loaded by id, and
        /// GuardarTimbre reads it.
        /// </summary>
        private Timbre _timbre;
        private bool _enviadoCorreo;
        private bool _pagado;
        private DateTime _fechaCancelacion;
        /// <summary>
        /// Complements (donation, local taxes). The Complemento property creates it on first access
        /// when it is null.
        /// </summary>
        private Complemento _complemento;
        /// <summary>
        /// CFDI XML text. GenerarXML produces it, or a caller assigns it through xmlCFDI.
        /// CrearCadenaOriginal and AgregarNodoAddenda read it.
        /// </summary>
        private string _xmlCFDI;
        /// <summary>
        /// Path of the XSLT sheet that CrearCadenaOriginal applies to _xmlCFDI.
        /// </summary>
        private string _archivoXslt;
        private Xml _Xml;
        /// <summary>
        /// Starts empty because the InformacionExtra getter calls Replace on it and would throw on
        /// null.
        /// </summary>
        private string _informacionExtra = "";
        private AddendaFE _addendaFE;
        /// <summary>
        /// Logo bytes. Loading stores an empty array when the column is NULL, so readers can check
        /// Length.
        /// </summary>
        private byte[] _imagenLogo;
        /// <summary>
        /// CrearComprobante stores it as the AddendaXml column. Because it starts empty, the column
        /// is written even when no addenda was set.
        /// </summary>
        private string _addendaXML = "";
        /// <summary>
        /// Addenda used by UpdateAddenda and AgregarNodoAddenda. Both dereference it, so it must be
        /// set first.
        /// </summary>
        private Addenda _addenda;
        //IEPS 
        string TasaIEPS;
        string ImporteIEPS;
    
        #endregion
        #region constructores
        /// <summary>
        /// Leaves every field at its default and db null. Use it to build a new invoice through
        /// properties before CrearComprobante, or to parse XML.
        /// </summary>
        public Comprobante()
        {

        }
        /// <summary>
        /// Loads the whole invoice immediately. If sp_CFD returns no row, the object stays mostly
        /// empty and no error is raised.
        /// </summary>
        public Comprobante(int id)
        {
            db = new Database();
            _idComprobante = id;
            CargarDatosComprobante();
        }
        #endregion
        #region Metodos
        /// <summary>
        /// Fills this object from CFDI XML text. Emisor and Receptor parse the root element on
        /// their own, the comprobante attributes go through AsignarDatosComprobanteXML, and then
        /// the complements, the pre-3.3 taxes and the addenda are read. XmlResolver is set to null
        /// so the document is parsed without fetching external resources.
        /// </summary>
        public void ObtenerDatosComprobanteXML(string cadenaXML)
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            xmlDoc.LoadXml(cadenaXML);
            // _expedidoEn must exist before the attribute pass, because the nombreTienda case
            // writes into it.
            _emisor = new Emisor();
            _receptor = new Receptor();
            _expedidoEn = new ExpedidoEn();
            // Both parties get the whole root element's XML, not a sub-node, and look up their own
            // elements inside it.
            _emisor.ObtenerDatosEmisorXML(xmlDoc.DocumentElement.OuterXml);
            _receptor.ObtenerDatosReceptorXML(xmlDoc.DocumentElement.OuterXml);
            // The comprobante's own attributes, then the stamp and the other complements.
            CargarDatosComprobanteXML(xmlDoc.SelectNodes("/*"));
            // Matches cfdi:Complemento at any depth by its prefixed name. When there are several,
            // each non-empty one builds a new Complemento that replaces the previous one.
            foreach (XmlNode complemento in xmlDoc.DocumentElement.GetElementsByTagName("cfdi:Complemento"))
            {
                CargarComplemento(complemento.ChildNodes);
            }
            // The taxes, whose loaders read the names of 3.2 and earlier, and the addenda.
            XmlElement impuestos = xmlDoc.DocumentElement["cfdi:Impuestos"];
            // The version check needs _version from the root attributes, so the attribute pass
            // above must run first.
            if (impuestos != null && _version != "3.3")
            {
                // SelectNodes(".") returns the Impuestos element itself, so its
                // totalImpuestosRetenidos and totalImpuestosTrasladados attributes go through the
                // same switch as the root's.
                CargarDatosComprobanteXML(impuestos.SelectNodes("."));
                if (impuestos["cfdi:Traslados"] != null)
                    CargarImpuestosTrasladadosComprobanteXML(impuestos["cfdi:Traslados"].ChildNodes);
                if (impuestos["cfdi:Retenciones"] != null)
                    CargarImpuestosRetenidosComprobanteXML(impuestos["cfdi:Retenciones"].ChildNodes);
            }
            // Only the first cfdi:Addenda found is examined; see CargarDatosAddendaXML.
            CargarDatosAddendaXML(xmlDoc.DocumentElement.GetElementsByTagName("cfdi:Addenda"));
        }
        /// <summary>
        /// Reads the stamp and known complements from a Complemento's child nodes. An empty list
        /// leaves _complemento untouched. When a kind appears more than once, the last one wins.
        /// </summary>
        private void CargarComplemento(XmlNodeList nodosComplemento)
        {
            if (nodosComplemento.Count > 0)
            {
                _complemento = new Complemento();
                for(int i=0; i < nodosComplemento.Count; i++)
                {
                    // The stamp name is compared case-sensitively, unlike the two complements
                    // below, which are matched by upper-casing both sides.
                    if (nodosComplemento[i].Name == "tfd:TimbreFiscalDigital")
                    {
                        _timbre = new Timbre(nodosComplemento[i]);
                    }
                }

                // Both sides are upper-cased so any letter case of the prefix and name matches.
                // The node's outer XML is then given to XmlSerializer.
                var donatorias = nodosComplemento.Cast<XmlNode>().Where(x => x.Name.ToUpper() == "donat:Donatarias".ToUpper()).ToList();

                foreach(XmlNode donatoria in donatorias)
                {
                    XmlSerializer x = new XmlSerializer(typeof(ComplementoDonataria));
                    this._complemento.Donatarias = (ComplementoDonataria)x.Deserialize(new StringReader(donatoria.OuterXml));
                }

                // Local taxes follow the same rule: matched ignoring case, deserialized from the
                // outer XML, and the last one kept.
                var impuestosLocales = nodosComplemento.Cast<XmlNode>().Where(x => x.Name.ToUpper() == "implocal:ImpuestosLocales".ToUpper()).ToList();

                foreach (XmlNode impuestolocal in impuestosLocales)
                {
                    XmlSerializer x = new XmlSerializer(typeof(ImpuestoLocal));
                    this._complemento.ImpuestosLocales = (ImpuestoLocal)x.Deserialize(new StringReader(impuestolocal.OuterXml));
                }
            }
            
        }
        /// <summary>
        /// Reads an AddendaFE from the first addenda element only. It looks at direct children
        /// named fe:AddendaFE in any letter case, and the last match wins. An empty list, or an
        /// addenda without children, leaves _addendaFE as it was.
        /// </summary>
        public void CargarDatosAddendaXML(XmlNodeList xmlNodoAddenda)
        {
            

            if (xmlNodoAddenda.Count == 0)
            {
                return;
            }

            if (xmlNodoAddenda.Item(0).HasChildNodes)
            {
                var addendafe = xmlNodoAddenda.Item(0).ChildNodes.Cast<XmlNode>().Where(x => x.Name.ToUpper() == "fe:AddendaFE".ToUpper()).ToList();
                foreach (XmlNode adda in addendafe)
                {
                    _addendaFE = new AddendaFE();
                    _addendaFE = AddendaFE.Deserialize(adda.OuterXml);
                }
                
            }
        }

        /// <summary>
        /// Builds transfer taxes from 3.2-style lowercase attributes impuesto, tasa and importe. A
        /// missing attribute makes Attributes[...] return null, and reading .Value then throws.
        /// </summary>
        private void CargarImpuestosTrasladadosComprobanteXML(XmlNodeList xmlNodos)
        {
            List<Impuesto> impuestosT = new List<Impuesto>();
            foreach (XmlNode xmlNodo in xmlNodos)
            {
                Impuesto impuestoT = new Impuesto();
                impuestoT.NombreImpuesto = xmlNodo.Attributes["impuesto"].Value;
                impuestoT.Tipo = TipoImpuesto.T;
                impuestoT.Tasa = xmlNodo.Attributes["tasa"].Value;
                impuestoT.Importe = xmlNodo.Attributes["importe"].Value;
                impuestosT.Add(impuestoT);
                impuestoT = null;
            }

            // When taxes already exist, the new transfers are placed before them. For example,
            // existing [R ISR] plus new [T IVA] becomes [T IVA, R ISR].
            if (_impuestos.ImpuestosCFD == null)
            {
                _impuestos.ImpuestosCFD = impuestosT.ToArray();
            }
            else
            {
                Impuesto[] impCFD = _impuestos.ImpuestosCFD;
                impuestosT.AddRange(impCFD.ToList());
                _impuestos.ImpuestosCFD = impuestosT.ToArray();
            }

        }
        /// <summary>
        /// Rebuilds _impuestos.ImpuestosCFD from the concept lines, adding entries per concept in
        /// the order IEPS, transfer, retention. Concept 1 with IVA and an ISR retention, then
        /// concept 2 with only IEPS, gives [T IVA, R ISR, T IEPS]. If no concept yields a tax, the
        /// existing array is kept, not cleared.
        /// </summary>
        public void CargarImpuestosComprobante()
        {
            List<Impuesto> impuestos = new List<Impuesto>();
            foreach (ConceptoComprobante cc in _conceptos)
            {
                // IEPS needs both its rate and its amount to be non-empty. The non-short-circuit &
                // evaluates both sides, which here has no side effects.
                if (!string.IsNullOrEmpty(cc.TasaIEPS) & !string.IsNullOrEmpty(cc.ImporteIEPS)) 
                {
                    Impuesto impTrasladoIEPS = new Impuesto();
                    impTrasladoIEPS.Tipo = TipoImpuesto.T;
                    impTrasladoIEPS.NombreImpuesto = "IEPS";
                    impTrasladoIEPS.Tasa = cc.TasaIEPS;
                    impTrasladoIEPS.Importe = cc.ImporteIEPS;
                    impuestos.Add(impTrasladoIEPS);
                }
                // A transfer is added whenever the rate is non-null, even when it is empty.
                if (cc.TrasladoTasa != null)
                {        
                    Impuesto impTraslado = new Impuesto();
                    impTraslado.Tipo = TipoImpuesto.T;
                    impTraslado.NombreImpuesto = cc.TrasladoImpuesto;
                    impTraslado.Tasa = cc.TrasladoTasa;
                    impTraslado.Importe = cc.TrasladoImporte;
                    impuestos.Add(impTraslado);
                
                }
                if (Convert.ToDouble(cc.RetencionImporte) != 0)
                {

                    Impuesto impRetencion = new Impuesto();
                    impRetencion.Tipo = TipoImpuesto.R;
                    impRetencion.NombreImpuesto = cc.RetencionImpuesto;
                    impRetencion.Importe = cc.RetencionImporte;
                    impuestos.Add(impRetencion);

                }
            }
            if (impuestos.Count > 0)
            {
                _impuestos.ImpuestosCFD = impuestos.ToArray();

            }
        }
        /// <summary>
        /// Walks the retention nodes recursively. Each leaf that has attributes passes its impuesto
        /// name as the tag and its importe as the value to AsignarDatosComprobanteXML. For example,
        /// impuesto="ISR" importe="100.00" sets _isrRetenido to "100.00". Tax names other than ISR
        /// and IVA match no case and are dropped.
        /// </summary>
        private void CargarImpuestosRetenidosComprobanteXML(XmlNodeList xmlNodos)
        {
            foreach (XmlNode xmlNodo in xmlNodos)
            {
                if (xmlNodo.HasChildNodes)
                {
                    CargarImpuestosRetenidosComprobanteXML(xmlNodo.ChildNodes);
                }
                else if (xmlNodo.Attributes.Count > 0)
                {
                    AsignarDatosComprobanteXML(xmlNodo.Attributes["impuesto"].Value, xmlNodo.Attributes["importe"].Value);
                }
            }
        }
        /// <summary>
        /// Sends every attribute of each node through the switch, including namespace declarations
        /// and schemaLocation. Names the switch does not know are ignored.
        /// </summary>
        private void CargarDatosComprobanteXML(XmlNodeList xmlNodos)
        {
            foreach (XmlNode xmlNodo in xmlNodos)
            {
                if (xmlNodo.Attributes.Count>0)
                {
                    foreach (XmlAttribute atributo in xmlNodo.Attributes)
                    {
                        AsignarDatosComprobanteXML(atributo.Name, atributo.Value);
                    }
                }
            }
        }
        /// <summary>
        /// Maps one XML attribute to its field. Most cases accept both the lowercase names of 3.2
        /// and earlier and the capitalized names of 3.3.
        /// </summary>
        private void AsignarDatosComprobanteXML(string strTag, string strValue)
        {
            // Trims the value and collapses each run of whitespace to one space. For example, "
            // Pago  en\n una " becomes "Pago en una".
            strValue = System.Text.RegularExpressions.Regex.Replace(strValue.Trim(), @"\s+", " ");
            switch (strTag)
            {
                case "version":
                case "Version":
                    _version = strValue;
                    break;
                case "serie":
                case "Serie":
                    _serie = strValue;
                    break;
                case "folio":
                case "Folio":
                    // The folio must be numeric. An alphanumeric folio makes Convert.ToInt32
                    // throw, which stops the whole load.
                    _folio = Convert.ToInt32(strValue);
                    break;
                case "fecha":
                case "Fecha":
                    // Replaces the ISO T separator with a space before Convert.ToDateTime, which
                    // uses the current culture.
                    _fecha = Convert.ToDateTime(strValue.Replace('T', ' '));
                    break;
                case "metodoDePago":
                case "MetodoPago":
                    _metodoPago = strValue;
                    break;
                case "NumCtaPago":
                    NumeroCuentaPago = strValue;
                    break;
                case "formaDePago":
                case "FormaPago":
                    _formaPago = strValue;
                    break;
                case "subTotal":
                case "SubTotal":
                    _subtotal = strValue;
                    break;
                case "total":
                case "Total":
                    _total = strValue;
                    break;
                case "tipoDeComprobante":
                    // Parses the 3.2 value by member name, ignoring case. A value with no matching
                    // TipoCFD member throws.
                    _tipoComprobante = (TipoCFD)Enum.Parse(typeof(TipoCFD), strValue, true);
                    break;
                // When no member matches, FirstOrDefault returns the enum's default instead of
                // throwing. If two members share the initial, declaration order decides.
                case "TipoDeComprobante":
                    // 3.3 gives the type as its initial: I, E or T (P and N have no TipoCFD).
                    _tipoComprobante = Enum.GetValues(typeof(TipoCFD)).Cast<TipoCFD>().FirstOrDefault(t => t.ToString().StartsWith(strValue, StringComparison.OrdinalIgnoreCase));
                    break;
                case "condicionesDePago":
                case "CondicionesDePago":
                    _condicionesPago = strValue;
                    break;
                case "descuento":
                case "Descuento":
                    _descuento = strValue;
                    break;
                case "motivoDescuento":
                    _motivoDescuento = strValue;
                    break;
                case "totalImpuestosRetenidos":
                    _totalImpuestosRetenidos = strValue;
                    break;
                case "totalImpuestosTrasladados":
                    _totalImpuestosTrasladados = strValue;
                    break;
                // Reached from the retention loader, where the tax name is the tag.
                case "ISR":
                    _isrRetenido = strValue;
                    break;
                case "IVA":
                    _ivaRetenido = strValue;
                    break;
                case "tipoCFD":
                    // Sets the TipoComprobante field from a non-standard tipoCFD attribute, by
                    // name and ignoring case.
                    _tipoCFD = (TipoComprobante)Enum.Parse(typeof(TipoComprobante), strValue, true);
                    break;
                case "TipoCambio":
                    _tipoCambio = strValue;
                    break;
                case "Moneda":
                    _moneda = strValue;
                    break;
                case "noComprobante":
                    _noComprobante = strValue;
                    break;
                case "sello":
                case "Sello":
                    _selloDigital = strValue;
                    break;
                case "noCertificado":
                case "NoCertificado":
                    _noCertificado = strValue;
                    break;
                case "certificado":
                case "Certificado":
                    _certificado = strValue;
                    break;
                case "condicionesPago":
                    _condicionesPago = strValue;
                    break;
                case "cadena":
                    _cadenaOriginal = strValue;
                    break;
                case "observaciones":
                    _comentarios = strValue;
                    break;
                case "porcentajeIVA":
                    // Non-numeric text throws here, as with the folio.
                    _porcentajeIVA = Convert.ToInt32(strValue);
                    break;
                case "nombreTienda":
                    // Writes into _expedidoEn, which ObtenerDatosComprobanteXML creates before
                    // this pass. Calling this without it throws.
                    _expedidoEn.NombreTienda = strValue;
                    break;
            }
        }
        /// <summary>
        /// Fills every field from the first row of sp_CFD for _idComprobante, then loads the issue
        /// place, concepts, taxes, stamp, complements, addenda data and local taxes. db must
        /// already be set, as the id constructor does.
        /// </summary>
        private void CargarDatosComprobante()
        {            
            Hashtable ht = new Hashtable();            
            ht.Add("@CfdId",_idComprobante.ToString());

            DataTable dt = db.GetProcedure("sp_CFD",ht);

            if (dt.Rows.Count > 0)
            {
                _version = dt.Rows[0]["Version"].ToString();
                _fecha = Convert.ToDateTime(dt.Rows[0]["Fecha"]);
                // A direct cast, so the Folio column must hold a non-null int. DBNull throws an
                // InvalidCastException.
                _folio = (int)dt.Rows[0]["Folio"];
                _serie = dt.Rows[0]["Serie"].ToString();                
                _selloDigital = dt.Rows[0]["SelloDigital"].ToString();
                _tipoCambio = dt.Rows[0]["TipoDeCambio"].ToString();
                _moneda = dt.Rows[0]["moneda"].ToString();
                _metodoPago = dt.Rows[0]["MetodoDePago"].ToString();
                NumeroCuentaPago = dt.Rows[0]["NumeroCuentaPago"].ToString();
                // Both type columns must parse: TipoCfd by name, ignoring case, and
                // fkTipoComprobanteId by unboxing an int straight into the enum.
                _tipoComprobante = (TipoCFD)Enum.Parse(typeof(TipoCFD), dt.Rows[0]["TipoCfd"].ToString(), true);                        
                _tipoCFD = (TipoComprobante)dt.Rows[0]["fkTipoComprobanteId"];
                _formaPago = dt.Rows[0]["FormaDePago"].ToString();
                _condicionesPago = dt.Rows[0]["CondicionesDePago"].ToString();
                _noCertificado = dt.Rows[0]["NoCertificado"].ToString();
                _certificado = dt.Rows[0]["Certificado"].ToString();              
                _subtotal = dt.Rows[0]["Subtotal"].ToString();
                _descuento = dt.Rows[0]["Descuento"].ToString();
                _motivoDescuento = dt.Rows[0]["MotivoDescuento"].ToString();
                _total = dt.Rows[0]["Total"].ToString();
                _informacionExtra = dt.Rows[0]["InformacionExtra"].ToString();
                // The status id is parsed as text. Enum.Parse accepts a numeric string, so "2"
                // becomes the member whose value is 2.
                _estatus = (Estatus)Enum.Parse(typeof(Estatus), dt.Rows[0]["fkEstatusId"].ToString(), true);
                // For an invoice that refers to an original one, reads that original's folio,
                // serie, date and total. Rows[0] assumes the referenced row exists.
                if (!String.IsNullOrEmpty(dt.Rows[0]["FolioOriginal"].ToString()))
                {
                    DataTable foliooriginal = db.GetTable("SELECT C.Fecha FechaFolioOrig, C.Total TotalFolioOrig, F.Serie SerieFolioOrig, F.Folio FolioOrig FROM Comprobante C " +
                        "INNER JOIN FolioCFD F ON pkComprobanteid=" + dt.Rows[0]["FolioOriginal"].ToString() + " AND C.fkFolioid=F.pkFolioCfdid");
                    _folioFiscalOrig = foliooriginal.Rows[0]["FolioOrig"].ToString();
                    _serieFolioFiscalOrig = foliooriginal.Rows[0]["SerieFolioOrig"].ToString();
                    _FechaFolioFiscalOrig = foliooriginal.Rows[0]["FechaFolioOrig"].ToString();
                    _montoFolioFiscalOrig = foliooriginal.Rows[0]["TotalFolioOrig"].ToString();
                }
                // A NULL logo becomes an empty array rather than null.
                if (dt.Rows[0]["ImagenLogo"].Equals(DBNull.Value))
                {
                    _imagenLogo = new byte[0];
                }
                else
                {
                    _imagenLogo = (byte[])dt.Rows[0]["ImagenLogo"];
                }
                
                // Must be set before the donation check below, which passes it to
                // ComplementoDonataria.
                _idEmisor = Convert.ToInt32(dt.Rows[0]["EmisorId"]);
                // Receptor and Emisor each read their own columns from the same table.
                _receptor = new Receptor(dt);
                _emisor = new Emisor(dt);
                _isrRetenido = dt.Rows[0]["RetencionISR"].ToString();
                _ivaRetenido = dt.Rows[0]["RetencionIVA"].ToString();
                _totalImpuestosRetenidos =  dt.Rows[0]["TotalImpuestosRetenidos"].ToString();
                _totalImpuestosTrasladados =  dt.Rows[0]["TotalImpuestosTrasladados"].ToString();

                _expedidoEn = new ExpedidoEn(_idComprobante.ToString());
                // Concepts must be loaded before CargarImpuestosComprobante, which loops over
                // them.
                _conceptos = new ConceptoComprobante().ObtenerDatosConceptosCFDI(_idComprobante.ToString());
                CargarImpuestosComprobante();
                _timbre = new Timbre(_idComprobante);
                _complemento = new Complemento();

                // The donation complement is built only for DONATIVO invoices, from the emisor's
                // data rather than from the row.
                if (_tipoCFD == TipoComprobante.DONATIVO)
                {
                    _complemento.Donatarias = new CFD.ComplementoDonataria(_idEmisor);
                }

                // AddendaFE is rebuilt from the row with its version fixed at "1.0", not read from
                // XML.
                _addendaFE = new AddendaFE();
                _addendaFE.version = "1.0";
                _addendaFE.tipoDeComprobante = dt.Rows[0]["TipoComprobante"].ToString();
                _addendaFE.informacionExtra = dt.Rows[0]["InformacionExtra"].ToString();
                _addendaFE.noComprobante = dt.Rows[0]["NoComprobante"].ToString();


                //impuestos locales
                dt = db.GetTable("SELECT * FROM comprobanteimpuestos WHERE fkconceptocomprobanteid in(SELECT pkconceptocomprobanteid FROM conceptoscomprobante WHERE fkcomprobanteid = " + _idComprobante.ToString() + ")");
                // The rows cover every concept of this invoice, and their amounts are summed by
                // tipo. For example, R 10.00, T 5.00 and T 2.50 give TotalRetenciones 10.00 and
                // TotalTraslados 7.50. The complement does not keep which concept each row
                // belonged to.
                if(dt.Rows.Count > 0)
                {
                    _complemento.ImpuestosLocales = new ImpuestoLocal();
                    // Field<decimal> throws if an importe is NULL.
                    decimal totalRetenido = dt.Select("tipo = 'R'").Sum(x => x.Field<decimal>("importe"));
                    decimal totalTrasladado = dt.Select("tipo = 'T'").Sum(x => x.Field<decimal>("importe"));
                    _complemento.ImpuestosLocales.TotalRetenciones = totalRetenido;
                    _complemento.ImpuestosLocales.TotalTraslados = totalTrasladado;
                    //retenciones
                    List<RetencionLocal> retenciones = new List<RetencionLocal>();
                    List<TrasladoLocal> traslados = new List<TrasladoLocal>();
                    // Each row keeps its own name, rate and amount, so the lists have one entry
                    // per stored row.
                    foreach (DataRow r in dt.Select("tipo = 'R'"))
                    {
                        RetencionLocal rl = new RetencionLocal();
                        rl.ImpuestoLocalRetencion = r.Field<string>("impuesto");
                        rl.TasaRetencion = r.Field<decimal>("tasa");
                        rl.ImporteRetencion = r.Field<decimal>("importe");
                        retenciones.Add(rl);
                    }
                    foreach (DataRow r in dt.Select("tipo = 'T'"))
                    {
                        TrasladoLocal rl = new TrasladoLocal();
                        rl.ImpuestoLocalTraslado = r.Field<string>("impuesto");
                        rl.TasaTraslado = r.Field<decimal>("tasa");
                        rl.ImporteTraslado = r.Field<decimal>("importe");
                        traslados.Add(rl);
                    }
                    _complemento.ImpuestosLocales.RetencionesLocales = retenciones.ToArray();
                    _complemento.ImpuestosLocales.TrasladosLocales = traslados.ToArray();
                }

            }
        }

        #region Crear comprobante
        /// <summary>
        /// Writes a new invoice and returns "1" on success. Otherwise it returns a validation
        /// message, or the exception's message and stack trace. The sequence is: folio row, find or
        /// insert the receptor, the comprobante row with copies of the parties' data, then each
        /// concept and its local taxes. After that it fills empty totals with computed sums. The
        /// catch only turns an exception into the returned text and undoes nothing already written.
        /// </summary>
        public string CrearComprobante()
        {
            DataTable dt;
            int folio;
            NameValueCollection nv;
            double monto;
            double retencion;
            double trasladoImporte;
            double totalCalculado;
            double trasladobases;
            double retencionBases;
            string resultado;

            try
            {
                // A null _conceptos throws here, and the catch turns it into the returned text.
                if (_conceptos.Count() == 0)
                {
                    return "El comprobante debe tener al menos un concepto.";
                }

                db = new Database();
          
                // The FolioCFD row's new id, read from LastIdentity right after, becomes the
                // comprobante's fkFolioId.
                nv = new NameValueCollection();
                nv.Add("CrBy", _idUsuario.ToString());
                nv.Add("fkEmisorId", _emisor.IDEmisor.ToString());
                nv.Add("Serie", _serie);
                nv.Add("Folio", _folio.ToString());
                db.QuickUpdate("FolioCFD", nv);
                folio = db.LastIdentity;
                //receptor
                SqlCommand cmd = new SqlCommand("SELECT * FROM Receptor WHERE UPPER(RFC) = UPPER(@rfc) " +
                    "AND UPPER(Nombre) = UPPER(@nombre) AND fkEmisorId = " + _emisor.IDEmisor.ToString());
                cmd.Parameters.AddWithValue("@rfc", _receptor.RFC);
                cmd.Parameters.AddWithValue("@nombre", _receptor.Nombre);
                dt = db.GetTable(cmd);
                if (dt.Rows.Count == 0)
                {
                    nv = new NameValueCollection();
                    nv.Add("CrBy", _idUsuario.ToString());
                    nv.Add("fkEmisorId", _emisor.IDEmisor.ToString());
                    nv.Add("RFC", _receptor.RFC);
                    nv.Add("Nombre", _receptor.Nombre);
                    nv.Add("Calle", _receptor.Calle);
                    nv.Add("NoExterior", _receptor.NoExterior);
                    nv.Add("NoInterior", _receptor.NoInterior);
                    nv.Add("Colonia", _receptor.Colonia);
                    nv.Add("Referencia", _receptor.Referencia);
                    nv.Add("Localidad", _receptor.Localidad);
                    nv.Add("Municipio", _receptor.Municipio);
                    nv.Add("Estado", _receptor.Estado);
                    nv.Add("Pais", _receptor.Pais);
                    nv.Add("CodigoPostal", _receptor.CodigoPostal);                    
                    db.QuickUpdate("Receptor", nv);
                    _receptor.IDReceptor = db.LastIdentity;
                }
                else
                {
                    _receptor.IDReceptor = Convert.ToInt32(dt.Rows[0]["pkReceptorId"]);
                }
                //Comprobante
                nv = new NameValueCollection();
                nv.Add("CrBy", _idUsuario.ToString());
                nv.Add("Version", _version);
                nv.Add("fkFolioId", folio.ToString());

                // The date is formatted day first, with a 24-hour clock.
                if (!_fecha.HasValue)
                {
                    nv.Add("Fecha", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"));
                }
                else
                {
                    nv.Add("Fecha", _fecha.Value.ToString("dd/MM/yyyy HH:mm:ss"));
                }

                // A null discount converts to 0, so no discount columns are written. An empty
                // string throws and is returned as text.
                if (Convert.ToDouble(_descuento) != 0.00)
                {
                    nv.Add("Descuento", _descuento);
                    nv.Add("MotivoDescuento", string.IsNullOrEmpty(_motivoDescuento) ? "" : _motivoDescuento);
                }
                // Resetting the field itself means later readers, such as ImporteEnLetra, also see
                // "1".
                if (_tipoCambio == null || _tipoCambio.ToString() == "")
                {
                    _tipoCambio = "1";
                }
                nv.Add("TipoCambio", _tipoCambio.ToString());
                if (_moneda == null || _moneda == "")
                {
                    _moneda = "Pesos";
                }
                nv.Add("Moneda", _moneda);
                nv.Add("FormaPago", _formaPago);
                // ToString on a null subtotal or total throws, so both must be non-null here. The
                // computed fallbacks at the end can only replace empty strings.
                nv.Add("Subtotal", _subtotal.ToString());
                nv.Add("Total", _total.ToString());
                nv.Add("MetodoPago", _metodoPago);

                if (!string.IsNullOrEmpty(NumeroCuentaPago))
                {
                    nv.Add("NumeroCuentaPago", NumeroCuentaPago);
                }

                // The enum is stored as its integer value.
                nv.Add("fkTipoComprobanteId", Convert.ToInt32(_tipoCFD).ToString());
                nv.Add("fkReceptorId", _receptor.IDReceptor.ToString());
                nv.Add("ReceptorRFC", _receptor.RFC);
                nv.Add("ReceptorNombre", _receptor.Nombre);
                nv.Add("ReceptorCalle", string.IsNullOrEmpty(_receptor.Calle) ? "" : _receptor.Calle);
                nv.Add("ReceptorNoExterior", string.IsNullOrEmpty(_receptor.NoExterior) ? "" : _receptor.NoExterior);
                nv.Add("ReceptorNoInterior", string.IsNullOrEmpty(_receptor.NoInterior) ? "" : _receptor.NoInterior);
                nv.Add("ReceptorColonia", string.IsNullOrEmpty(_receptor.Colonia) ? "" : _receptor.Colonia);
                nv.Add("ReceptorReferencia", string.IsNullOrEmpty(_receptor.Referencia) ? string.Empty : _receptor.Referencia);
                nv.Add("ReceptorLocalidad", string.IsNullOrEmpty(_receptor.Localidad) ? "" : _receptor.Localidad);
                nv.Add("ReceptorMunicipio", string.IsNullOrEmpty(_receptor.Municipio) ? "" : _receptor.Municipio);
                nv.Add("ReceptorEstado", string.IsNullOrEmpty(_receptor.Estado) ? "" : _receptor.Estado);
                nv.Add("ReceptorPais", string.IsNullOrEmpty(_receptor.Pais) ? "" : _receptor.Pais);
                nv.Add("ReceptorCP", string.IsNullOrEmpty(_receptor.CodigoPostal) ? "" : _receptor.CodigoPostal);
                nv.Add("ReceptorEmail", string.IsNullOrEmpty(EmailReceptor) ? "" : EmailReceptor);
                nv.Add("EmisorRFC", _emisor.RFC);
                nv.Add("EmisorNombre", _emisor.Nombre);

                // Only the first tax regime of the emisor is recorded.
                if (_emisor.Regimenes != null)
                {
                    if (_emisor.Regimenes.Length > 0)
                    {
                        nv.Add("fkEmisorRegimenId", _emisor.Regimenes[0].Id.ToString());
                    }
                }
                nv.Add("EmisorCalle", string.IsNullOrEmpty(_emisor.Calle) ? "" : _emisor.Calle);
                nv.Add("EmisorNoExterior", string.IsNullOrEmpty(_emisor.NoExterior) ? "" : _emisor.NoExterior);
                nv.Add("EmisorNoInterior", string.IsNullOrEmpty(_emisor.NoInterior) ? "" : _emisor.NoInterior);
                nv.Add("EmisorReferencia", string.IsNullOrEmpty(_emisor.Referencia) ? "" : _emisor.Referencia);
                nv.Add("EmisorColonia", string.IsNullOrEmpty(_emisor.Colonia) ? "" : _emisor.Colonia);
                nv.Add("EmisorLocalidad", string.IsNullOrEmpty(_emisor.Localidad) ? "" : _emisor.Localidad);
                nv.Add("EmisorMunicipio", string.IsNullOrEmpty(_emisor.Municipio) ? "" : _emisor.Municipio);
                nv.Add("EmisorEstado", string.IsNullOrEmpty(_emisor.Estado) ? "" : _emisor.Estado);
                nv.Add("EmisorPais", string.IsNullOrEmpty(_emisor.Pais) ? "" : _emisor.Pais);
                nv.Add("EmisorCP", string.IsNullOrEmpty(_emisor.CodigoPostal) ? "" : _emisor.CodigoPostal);
                //expedido en
                if (_expedidoEn != null)
                {                    
                    nv.Add("ExpedidoEnCalle", _expedidoEn.Calle);
                    nv.Add("ExpedidoEnNoExterior", _expedidoEn.NoExterior);
                    nv.Add("ExpedidoEnNoInterior", _expedidoEn.NoInterior);
                    nv.Add("ExpedidoEnColonia", _expedidoEn.Colonia);
                    nv.Add("ExpedidoEnLocalidad", _expedidoEn.Localidad);
                    nv.Add("ExpedidoEnReferencia", _expedidoEn.Referencia);
                    nv.Add("ExpedidoEnMunicipio", _expedidoEn.Municipio);
                    nv.Add("ExpedidoEnEstado", _expedidoEn.Estado);
                    nv.Add("ExpedidoEnPais", _expedidoEn.Pais);
                    nv.Add("ExpedidoEnCP", _expedidoEn.CodigoPostal);
                }

                nv.Add("TotalImpuestosRetenidos", string.IsNullOrEmpty(_totalImpuestosRetenidos) ? "" : _totalImpuestosRetenidos);
                // The IVA column and the TotalImpuestosTrasladados column below both receive the
                // same transferred-tax total.
                nv.Add("IVA", string.IsNullOrEmpty(TotalImpuestosTrasladados) ? "" : TotalImpuestosTrasladados);
                nv.Add("TotalImpuestosTrasladados", string.IsNullOrEmpty(_totalImpuestosTrasladados) ? "" : _totalImpuestosTrasladados);
                // Every new invoice starts as EMITIDO and not yet sent by mail.
                nv.Add("fkEstatusId", Convert.ToInt32(Estatus.EMITIDO).ToString());
                nv.Add("EnviadoCorreo", false.ToString());
                
                if (!string.IsNullOrEmpty(SelloDigital))
                {
                    nv.Add("sellodigital", SelloDigital);
                }
                if (!string.IsNullOrEmpty(Certificado))
                {
                    nv.Add("certificado", Certificado); 
                }
                // When no certificate number is known, "0" is stored.
                if (!string.IsNullOrEmpty(NoCertificado))
                {
                    nv.Add("nocertificado", NoCertificado);
                } 
                else
                {
                    nv.Add("NoCertificado", "0");
                }

                nv.Add("Comentarios", string.IsNullOrEmpty(_comentarios) ? "" : _comentarios);
                
                if (_ivaRetenido != null)
                {
                    nv.Add("RetencionIVA", _ivaRetenido.ToString());
                }
                if (_isrRetenido != null)
                {
                    nv.Add("RetencionISR", _isrRetenido.ToString());
                }
                if (_addendaXML != null)
                {
                    nv.Add("AddendaXml", _addendaXML.ToString());
                }
                if (_informacionExtra != null)
                {
                    nv.Add("InformacionExtra", _informacionExtra);
                }
                if (_noCertificado != null)
                {
                    nv.Add("nocomprobante", _noComprobante);
                }

                db.QuickUpdate("Comprobante", nv);

                // From here on, _idComprobante is the new row's id, and each concept row
                // references it.
                _idComprobante = db.LastIdentity;

                monto = 0.00d;
                retencion = 0.00d;
                totalCalculado = 0.00d;
                trasladoImporte = 0.00d;
                trasladobases = 0.00d;
                retencionBases = 0.00d;

                //conceptos
                foreach (ConceptoComprobante cc in _conceptos)
                {
                    nv = new NameValueCollection();
                    nv.Add("fkComprobanteId", _idComprobante.ToString());
                    nv.Add("Cantidad", cc.Cantidad.ToString());
                    if (cc.Unidad != null)
                    {
                        nv.Add("Unidad", cc.Unidad);
                    }
                    if (cc.NoIdentificacion != null)
                    {
                        nv.Add("NoIdentificacion", cc.NoIdentificacion);
                    }
                    nv.Add("Descripcion", cc.Descripcion);
                    nv.Add("DescripcionDetalles", "");
                    nv.Add("ValorUnitario", cc.ValorUnitario.ToString());
                    nv.Add("Importe", cc.Importe.ToString());
                    // Sum of concept amounts. It becomes the fallback subtotal and the base of the
                    // computed total.
                    monto = monto + Convert.ToDouble(cc.Importe);
                    if (!string.IsNullOrEmpty(cc.RetencionImpuesto))
                    {
                        nv.Add("RetencionImpuesto", cc.RetencionImpuesto);
                    }
                    // Any non-null retention amount is summed, so a null amount here is skipped,
                    // but a non-numeric one throws.
                    if (cc.RetencionImporte != null)
                    {
                        nv.Add("RetencionImporte", cc.RetencionImporte.ToString());
                        retencion = retencion + Convert.ToDouble(cc.RetencionImporte);
                    }
                    if (!string.IsNullOrEmpty(cc.TrasladoImpuesto))
                    {
                        nv.Add("TrasladoImpuesto", cc.TrasladoImpuesto);
                    }
                    if (cc.TrasladoTasa != null)
                    {
                        nv.Add("TrasladoTasa", cc.TrasladoTasa.ToString());
                    }
                    if (cc.TrasladoImporte != null)
                    {
                        nv.Add("TrasladoImporte", cc.TrasladoImporte.ToString());
                        trasladoImporte = trasladoImporte + Convert.ToDouble(cc.TrasladoImporte);
                    }
                    if (cc.InfoAduana != null)
                    {
                        nv.Add("InfoAduanaNumero", cc.InfoAduana.Numero);
                        nv.Add("InfoAduanaFecha", cc.InfoAduana.Fecha.ToString());
                        nv.Add("InfoAduanaAduana", cc.InfoAduana.Aduana);
                    }
                    db.QuickUpdate("ConceptosComprobante", nv);
                    // Captured right after the concept insert, because the local-tax inserts that
                    // follow change LastIdentity.
                    _idConcepto = db.LastIdentity.ToString();

                   //impuestos locales
                    if (cc != null)
                    {
                        if (cc.ImpLocales != null)
                        {
                            if (cc.ImpLocales.TrasladosLocales != null && cc.ImpLocales.TrasladosLocales.Length > 0)
                            {
                                foreach (TrasladoLocal locales in cc.ImpLocales.TrasladosLocales)
                                {
                                    nv = new NameValueCollection();
                                    nv.Add("fkConceptoComprobanteId", _idConcepto.ToString());
                                    nv.Add("impuesto", locales.ImpuestoLocalTraslado);
                                    nv.Add("tasa", locales.TasaTraslado.ToString());
                                    nv.Add("importe", locales.ImporteTraslado.ToString());
                                    nv.Add("tipo", "T");
                                    db.QuickUpdate("ComprobanteImpuestos", nv);
                                    // Despite its name, this adds up the local transfer amounts,
                                    // not their bases.
                                    trasladobases = trasladobases + Convert.ToDouble(locales.ImporteTraslado);
                                }
                            }

                            if (cc.ImpLocales.RetencionesLocales != null && cc.ImpLocales.RetencionesLocales.Length > 0)
                            {
                                foreach (RetencionLocal locales in cc.ImpLocales.RetencionesLocales)
                                {
                                    nv = new NameValueCollection();
                                    nv.Add("fkConceptoComprobanteId", _idConcepto.ToString());
                                    nv.Add("impuesto", locales.ImpuestoLocalRetencion);
                                    nv.Add("tasa", locales.TasaRetencion.ToString());
                                    nv.Add("importe", locales.ImporteRetencion.ToString());
                                    nv.Add("tipo", "R");
                                    db.QuickUpdate("ComprobanteImpuestos", nv);
                                    retencionBases = retencionBases + Convert.ToDouble(locales.ImporteRetencion);
                                }
                            }
                        }
                    }
                }

                // Example: amounts 1000 + 500 = 1500, IVA 240, ISR retention 100, local transfer
                // 30 and local retention 15 give 1500 - 100 + 240 + 30 - 15 = 1655.
                totalCalculado = monto - retencion + trasladoImporte + trasladobases - retencionBases;

                // The computed values fill only fields the caller left empty. They are assigned
                // after the row was written, so the stored row keeps the caller's values while
                // this object gets the computed ones.
                if (!string.IsNullOrEmpty(_totalImpuestosRetenidos))
                {
                    TotalImpuestosRetenidos = _totalImpuestosRetenidos;
                }
                else
                {
                    TotalImpuestosRetenidos = retencion.ToString();
                }
                if (!string.IsNullOrEmpty(_totalImpuestosTrasladados))
                {
                    TotalImpuestosTrasladados = _totalImpuestosTrasladados;
                }
                else
                {
                    TotalImpuestosTrasladados = trasladoImporte.ToString();
                }
                if (!string.IsNullOrEmpty(_subtotal))
                {
                    Subtotal = _subtotal;
                }
                else
                {
                    Subtotal = monto.ToString();
                }
                if (!string.IsNullOrEmpty(_total))
                {
                    Total = _total;
                }
                else
                {
                    Total = totalCalculado.ToString();
                }
                
                resultado =  "1";
            }
            catch (Exception ex) 
            {
                // Any exception, including database errors, comes back as text instead of being
                // thrown.
                resultado = ex.Message +" "+ex.StackTrace;
            }
           return resultado;
        }
        public void ImpuestosLocales(string idConcepto, ConceptoComprobante concepto)
        {

        }

        #region Metodos Refactorizados
        /// <summary>
        /// Sets the stored date to the database server's clock inside a transaction, then reads it
        /// back, so _fecha matches what was stored.
        /// </summary>
        public void UpdateHora()/*Debe ser invocado al mismo tiempo de la creacion*/
        {
            string str;
            str = "UPDATE Comprobante SET fecha = Getdate() WHERE pkComprobanteId = " + _idComprobante.ToString();
            db = new Database();
            db.BeginTransaction();
            db.ExecuteTransaction(str);
            db.Commit();
            _fecha = Convert.ToDateTime(db.GetOne("SELECT fecha FROM Comprobante WHERE pkComprobanteId = " + _idComprobante.ToString()));
        }
        /// <summary>
        /// Parameterized update of the seal. A null seal is stored as an empty string, while the
        /// field keeps the null. GetTable is used to run the UPDATE.
        /// </summary>
        public void UpdateSello(string selloDigital)
        {
            SqlCommand cmdSello = new SqlCommand("UPDATE Comprobante SET SelloDigital = @sello WHERE pkComprobanteId = @comprobante");
            cmdSello.Parameters.AddWithValue("@sello", selloDigital ?? "");
            cmdSello.Parameters.AddWithValue("@comprobante", _idComprobante);
            db = new Database();
            db.GetTable(cmdSello);
            _selloDigital = selloDigital;
        }

        /// <summary>
        /// Needs _addenda to be set. Its addendaId becomes the comprobante's fkAddendaId inside a
        /// transaction.
        /// </summary>
        public void UpdateAddenda()
        {
            string updateAddenda = "UPDATE Comprobante SET fkAddendaId = " + _addenda.addendaId.ToString() + " WHERE pkComprobanteId = " + _idComprobante.ToString();
            db = new Database();
            db.BeginTransaction();
            db.ExecuteTransaction(updateAddenda);
            db.Commit();
        }

        /// <summary>
        /// Returns true for the fixed RFC compared after upper-casing, without querying. Otherwise
        /// it returns true only when ListaCertificadosSAT has a row with this RFC (ignoring case),
        /// this serial number and Estado 'A'. A null rfc throws.
        /// </summary>
        public static bool VerificarCertificadoSAT(string rfc, string noSerie)
        {
            if (rfc.ToUpper() == "DEMO123456B10")
            {
                return true;
            }
            Database dbCertificados = new Database();
            SqlCommand cmd = new SqlCommand("SELECT * FROM ListaCertificadosSAT WHERE UPPER(RFC) = UPPER(@rfc) AND NoSerie = @noSerie AND Estado = 'A'");
            cmd.Parameters.AddWithValue("@rfc", rfc.ToUpper());
            cmd.Parameters.AddWithValue("@noSerie", noSerie);
            if (dbCertificados.GetTable(cmd).Rows.Count > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sets status 3 and the cancellation time from the server clock in one statement. It uses
        /// the existing db, which the id constructor or an earlier method must have set. It always
        /// returns true, so failures surface as exceptions. The _estatus field is not changed.
        /// </summary>
        public bool CancelarComprobante()
        {
            string cancelar = "UPDATE Comprobante set fkEstatusId =3,  FechaCancelacion = GETDATE() WHERE  pkComprobanteId = " + _idComprobante.ToString();
            db.BeginTransaction();
            db.ExecuteTransaction(cancelar);
            db.Commit();
            return true;
        }


        #endregion
        #endregion
        #endregion
        #region propiedades
        #region CFDI 3.0
        /// <summary>
        /// Read-only. It changes only through loading, or through CrearComprobante's new row id.
        /// </summary>
        public int IDComprobante 
        {
            get { return _idComprobante; }
        }
        /// <summary>
        /// Write-only user id. CrearComprobante records it as CrBy on every row it writes.
        /// </summary>
        public int Usuario
        {
            set { _idUsuario = value; }
        }
         #region Comprobante
        /// <summary>
        /// Obtiene o establece la version del documento xml.
        /// </summary>
        public string Version
        {
            get { return _version; }
            set { _version = value; }
        }
        /// <summary>
        /// Obtiene o establece el numero de serie del comprobante.
        /// </summary>
        public string Serie
        {
            get { return _serie; }
            set { _serie = value; }
        }
        public int? Folio
        {
            get { return _folio; }
            set { _folio = value; }
        }
        public DateTime? Fecha
        {
            get { return _fecha; }
            set { _fecha = value; }
        }
        /// <summary>
        /// A null date converts to DateTime.MinValue before formatting, so this never throws on a
        /// missing date.
        /// </summary>
        public string strFechaCompleta
        {
            get { return Format.FormatFecha(Convert.ToDateTime(_fecha), FormatoFecha.FechaCompleta); }
        }
        /// <summary>
        /// Obtiene o establece método de pago del comprobante fiscal.
        /// </summary>
        public string MetodoDePago
        {
            get { return _metodoPago; }
            set { _metodoPago = value; }
        }
        /// <summary>
        /// Filled from the NumCtaPago attribute or the NumeroCuentaPago column. CrearComprobante
        /// writes it only when it is non-empty.
        /// </summary>
        public string NumeroCuentaPago { get; set; }
        /// <summary>
        /// Tipo de comprobante. El comprobante expedido i proporcionado por el emisor.
        /// </summary>
        public TipoCFD TipoDeComprobante
        {
            get { return _tipoComprobante; }
            set { _tipoComprobante = value; }
        }
        /// <summary>
        /// Returns the name of the TipoComprobante value (_tipoCFD), not of TipoDeComprobante.
        /// </summary>
        public string strTipoDeComprobante
        {
            get { return Convert.ToString(_tipoCFD); }
        }
        /// <summary>
        /// Filled only when the loaded invoice refers to an original one; otherwise empty.
        /// </summary>
        public string FolioFiscalOrig
        {
            get { return _folioFiscalOrig; }
            set { _folioFiscalOrig = value; }
        }
        public string SerieFolioFiscalOrig
        {
            get { return _serieFolioFiscalOrig; }
            set { _serieFolioFiscalOrig = value; }
        }
        public string FechaFolioFiscalOrig
        {
            get { return _FechaFolioFiscalOrig; }
            set { _FechaFolioFiscalOrig = value; }
        }
        public string MontoFolioFiscalOrig
        {
            get { return _montoFolioFiscalOrig; }
            set { _montoFolioFiscalOrig = value; }
        }
        /// <summary>
        /// obtiene o establece la forma de pago del comprobante
        /// </summary>
        public string FormaDePago
        {
            get { return _formaPago; }
            set { _formaPago = value; }
        }
        /// <summary>
        /// Describe las condiciones de pago del comprobante fiscal.
        /// </summary>
        public string CondicionesPago
        {
            get { return _condicionesPago; }
            set { _condicionesPago = value; }
        }

        /// <summary>
        /// Obtiene o establece el subtotal
        /// </summary>
        public string Subtotal
        {
            get { return _subtotal; }
            set { _subtotal = value; }
        }
        /// <summary>
        /// Total as text. CrearComprobante replaces it with the computed sum only when it is empty.
        /// </summary>
        public string Total
        {
            get { return _total; }
            set { _total = value; }
        }
        public string MotivoDescuento
        {
            get { return _motivoDescuento; }
            set { _motivoDescuento = value; }
        }
        public string Descuento
        {
            get { return _descuento; }
            set { _descuento = value; }
        }
        #endregion
        #region Impuestos retenidos
        /// <summary>
        /// suma de todos los impuestos retenidos.
        /// </summary>
        public string TotalImpuestosRetenidos
        {
            // Replaced by the summed concept retentions in CrearComprobante when empty.
            get { return _totalImpuestosRetenidos; }
            set { _totalImpuestosRetenidos = value; }
        }
        public string TotalImpuestosTrasladados
        {
            get { return _totalImpuestosTrasladados; }
            set { _totalImpuestosTrasladados = value; }
        }
        #endregion
        #region Datos del Emisor
        /// <summary>
        /// Used only as the receptor e-mail copied into the comprobante row, written as "" when
        /// empty.
        /// </summary>
        public string EmailReceptor { get; set; }
        
        #endregion
        #endregion
        /// <summary>
        /// obtiene o establece los datos del emisor del comprobante.
        /// </summary>
        public Emisor DatosEmisor
        {
            get { return _emisor; }
            set { _emisor = value; }
        }
        /// <summary>
        /// obtiene o establece los datos del receptor del comprobante.
        /// </summary>
        public Receptor DatosReceptor
        {
            get { return _receptor; }
            set { _receptor = value; }
        }
        public ExpedidoEn DatosExpedidoEn
        {
            get { return _expedidoEn; }
            set { _expedidoEn = value; }
        }
        public ConceptoComprobante[] ConceptosComprobante
        {
            get { return _conceptos; }
            set { _conceptos = value; }
        }
        /// <summary>
        /// Read-only container whose ImpuestosCFD array is rebuilt by CargarImpuestosComprobante
        /// and the XML tax loader.
        /// </summary>
        public Impuestos Impuestos
        {
            get { return _impuestos; }
        }
        public Timbre TimbreFiscal
        {
            get { return _timbre; }
            set { _timbre = value; }
        }
        /// <summary>
        /// Read-only. Filled from the RetencionISR column or an "ISR" retention node.
        /// </summary>
        public string ISR
        {
            get { return _isrRetenido; }            
        }
        public string IVARetenido
        {
            get { return _ivaRetenido; }
        }

        /// <summary>
        /// Exposes _tipoCFD, whose type is TipoComprobante. The TipoCFD-typed value is
        /// TipoDeComprobante.
        /// </summary>
        public TipoComprobante TipoCFD
        {
            get { return _tipoCFD; }
            set { _tipoCFD = value; }
        }
        public string Moneda
        {
            get { return _moneda; }
            set { _moneda = value; }
        }
        public string TipoDeCambio
        {
            get { return _tipoCambio; }
            set { _tipoCambio = value; }
        }
        /// <summary>
        /// Tabs become three spaces and CRLF becomes Environment.NewLine. Setting null makes this
        /// getter throw.
        /// </summary>
        public string InformacionExtra
        {
            get { return _informacionExtra.Replace("\t", "   ").Replace("\r\n", Environment.NewLine); }
            set { _informacionExtra = value; }
        }
        
        public string NoComprobante
        {
            get { return _noComprobante; }
            set { _noComprobante = value; }
        }
        public string SelloDigital
        {
            get { return _selloDigital; }
            set { _selloDigital = value; }
        }
        public string NoCertificado
        {
            get { return _noCertificado; }
            set { _noCertificado = value; }
        }
        public string Certificado
        {
            get { return _certificado; }
            set { _certificado = value; }
        }
        /// <summary>
        /// Updates both certificate fields and writes them to the row with pkComprobanteId in the
        /// collection. A null argument throws at ToString after the fields have already changed.
        /// </summary>
        public void UpdateCertificado(string certificado, string noCertificado)
        {
            _noCertificado = noCertificado;
            _certificado = certificado;
            db = new Database();
            NameValueCollection nv = new NameValueCollection();
            nv.Add("pkComprobanteId", _idComprobante.ToString());
            nv.Add("NoCertificado", _noCertificado.ToString());
            nv.Add("Certificado", _certificado.ToString());
            db.QuickUpdate("Comprobante", nv);
        }
        public string CadenaOriginal
        {
            get { return _cadenaOriginal; }
            set { _cadenaOriginal = value; }
        }
        /// <summary>
        /// Regenerates the XML from the stored invoice by id. This must run before
        /// CrearCadenaOriginal and AgregarNodoAddenda, which read _xmlCFDI. It always returns true.
        /// </summary>
        public bool GenerarXML()
        {
            _Xml = new Xml();
            _xmlCFDI = _Xml.GenerarXml(_idComprobante);
            return true;
        }
        /// <summary>
        /// The flag chooses between regenerating from the database by id and writing the XML
        /// already in _xmlCFDI. The parameter's name hides the GenerarXML method inside this body.
        /// </summary>
        public bool GenerarArchivoXML(string strNombreArchivo, bool GenerarXML)
        {
            _Xml = new Xml();
            if (GenerarXML)
            {
                _Xml.GenerarArchivoXml(_idComprobante, strNombreArchivo, "");
            }
            else
            {
                _Xml.GenerarArchivoXml(_xmlCFDI, strNombreArchivo, "");
            }
            return true;
        }

        /// <summary>
        /// Builds the original string by hand in this order: version, date, type, optional payment
        /// terms, subtotal, non-zero discount, rate, currency, total, emisor, issue place,
        /// receptor, concepts, retentions, transfers, complements. It then normalizes separators
        /// and stores the result. Any exception returns false and leaves _cadenaOriginal unchanged.
        /// </summary>
        public bool CrearCadenaOriginalOld()
        {
            try
            {
                string cadenaOriginal = "||" + _version;
                // Writes the date as yyyy-MM-ddTHH:mm:ss. A null date leaves only "T".
                cadenaOriginal = cadenaOriginal + "|" + string.Format("{0:yyyy-MM-dd}{1}{2:HH:mm:ss}", _fecha, "T", _fecha)
                    + "|" + Convert.ToString(_tipoComprobante).ToLower(); 
                
                if (!string.IsNullOrEmpty(_formaPago))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _formaPago;
                }
                if (!string.IsNullOrEmpty(_condicionesPago))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _condicionesPago;
                }
                cadenaOriginal = cadenaOriginal + "|" + _subtotal.ToString();

                // A null discount converts to 0 and is left out. An empty one throws, so this
                // returns false.
                if (Convert.ToDouble(_descuento) != 0.00)
                {
                    cadenaOriginal = cadenaOriginal + "|" + _descuento.ToString();                    
                }
                cadenaOriginal = cadenaOriginal + "|" + _tipoCambio;
                cadenaOriginal = cadenaOriginal + "|" + _moneda;
                cadenaOriginal = cadenaOriginal + "|" + _total;
                //emisor
                cadenaOriginal = cadenaOriginal + "|" + _emisor.RFC + "|" + _emisor.Nombre + "|" + _emisor.Calle;
                if (!string.IsNullOrEmpty(_emisor.NoExterior))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _emisor.NoExterior;
                }
                if (!string.IsNullOrEmpty(_emisor.NoInterior))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _emisor.NoInterior;
                }                
                if (!string.IsNullOrEmpty(_emisor.Colonia))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _emisor.Colonia;
                }
                if (!string.IsNullOrEmpty(_emisor.Localidad))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _emisor.Localidad;
                }
                if (!string.IsNullOrEmpty(_emisor.Referencia))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _emisor.Referencia;
                }
                if (!string.IsNullOrEmpty(_emisor.Municipio))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _emisor.Municipio;
                }
                cadenaOriginal = cadenaOriginal + "|" + _emisor.Estado + "|" + _emisor.Pais + "|" +  _emisor.CodigoPostal;

                //expedido en
                if (!string.IsNullOrEmpty(_expedidoEn.Calle))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Calle;                   
                }
                if (!string.IsNullOrEmpty(_expedidoEn.NoExterior))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.NoExterior;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.NoInterior))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.NoInterior;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.Colonia))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Colonia;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.Localidad))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Localidad;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.Referencia))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Referencia;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.Municipio))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Municipio;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.Estado))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Estado;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.Pais))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.Pais;
                }
                if (!string.IsNullOrEmpty(_expedidoEn.CodigoPostal))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _expedidoEn.CodigoPostal;
                }
                //receptor
                cadenaOriginal = cadenaOriginal + "|" + _receptor.RFC + "|" + _receptor.Nombre;

                if (!string.IsNullOrEmpty(_receptor.Calle)) 
                { 
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Calle;
                }
                if (!string.IsNullOrEmpty(_receptor.NoExterior))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.NoExterior;
                }
                if (!string.IsNullOrEmpty(_receptor.NoInterior)) 
                { 
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.NoInterior;
                }
                if (!string.IsNullOrEmpty(_receptor.Colonia)) 
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Colonia;
                }
                if (!string.IsNullOrEmpty(_receptor.Localidad))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Localidad;
                }
                if (!string.IsNullOrEmpty(_receptor.Referencia))
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Referencia;
                }
                if (!string.IsNullOrEmpty(_receptor.Municipio)) 
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Municipio;
                }
                if (!string.IsNullOrEmpty(_receptor.Estado)) 
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Estado;
                }
                if (!string.IsNullOrEmpty(_receptor.Pais)) 
                { 
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.Pais;
                }
                if (!string.IsNullOrEmpty(_receptor.CodigoPostal)) 
                {
                    cadenaOriginal = cadenaOriginal + "|" + _receptor.CodigoPostal;
                }
                //conceptos
                foreach (ConceptoComprobante cc in _conceptos)
                {
                    cadenaOriginal = cadenaOriginal + "|" + cc.Cantidad;

                    if (!string.IsNullOrEmpty(cc.Unidad))
                    {
                        cadenaOriginal = cadenaOriginal + "|" + cc.Unidad; 
                    }
                    if (!string.IsNullOrEmpty(cc.NoIdentificacion))
                    {
                        cadenaOriginal = cadenaOriginal + "|" + cc.NoIdentificacion; 
                    }
                    cadenaOriginal = cadenaOriginal + "|" + cc.Descripcion;
                    cadenaOriginal = cadenaOriginal + "|" + cc.ValorUnitario;
                    cadenaOriginal = cadenaOriginal + "|" + cc.Importe;
                }
                //impuestos
                string impRetenidos = "";
                string impTraslados = "";

                // Uses the built tax list when it has entries. Otherwise it reads each concept's
                // own retention and transfer, skipping zero amounts.
                if (_impuestos.ImpuestosCFD != null && _impuestos.ImpuestosCFD.Length > 0)
                {
                    foreach (Impuesto impts in _impuestos.ImpuestosCFD)
                    {
                        if (impts.Tipo == TipoImpuesto.R)
                        {
                            impRetenidos = impRetenidos + "|" + impts.NombreImpuesto + "|" + impts.Importe;
                        }
                        if (impts.Tipo == TipoImpuesto.T)
                        {
                            impTraslados = impTraslados + "|" + impts.NombreImpuesto + "|" + impts.Tasa + "|" + impts.Importe;
                        }
                    }
                }
                else
                {
                    foreach (ConceptoComprobante cc in _conceptos)
                    {
                        // A null name is not equal to "" and passes. Only the amount test then
                        // filters it out.
                        if (cc.RetencionImpuesto != "" && Convert.ToDouble(cc.RetencionImporte) != 0.00)
                        {
                            impRetenidos = impRetenidos + "|" + cc.RetencionImpuesto + "|" + cc.RetencionImporte;
                        }

                        if (cc.TrasladoImpuesto != "" && Convert.ToDouble(cc.TrasladoImporte) != 0.00)
                        {
                            impTraslados = impTraslados + "|" + cc.TrasladoImpuesto + "|" + cc.TrasladoTasa + "|" + cc.TrasladoImporte;
                        }
                    }
                }
                // The ISR and IVA withheld on the invoice replace any per-tax retention text built
                // above; with both, IVA follows ISR.
                if (!string.IsNullOrEmpty(_isrRetenido))
                {
                    impRetenidos = "|ISR|" + _isrRetenido;
                }
                if (!string.IsNullOrEmpty(_ivaRetenido))
                {
                    impRetenidos = (string.IsNullOrEmpty(_isrRetenido) ? "" : impRetenidos) + "|IVA|" + _ivaRetenido;
                }

                // The totals are appended even when empty. Empty pieces vanish in the
                // normalization below.
                impRetenidos = impRetenidos + "|" + _totalImpuestosRetenidos;
                impTraslados = impTraslados + "|" + _totalImpuestosTrasladados;
                cadenaOriginal = cadenaOriginal + impRetenidos + impTraslados;

                // Each complement's ToString supplies its own segment. A null donation complement
                // adds nothing.
                if (_complemento != null)
                {
                    cadenaOriginal += _complemento.Donatarias?.ToString();
                    if(_complemento.ImpuestosLocales != null)
                    {
                        cadenaOriginal += _complemento.ImpuestosLocales.ToString();
                    }
                }

                // Normalization: strip spaces around pipes, collapse double spaces, collapse runs
                // of pipes, then wrap in "||". For example, "||3.2|  Calle 5 ||||" becomes
                // "|3.2|Calle 5|", and finally "||3.2|Calle 5||". An empty field leaves no trace
                // at all.
                cadenaOriginal = cadenaOriginal + "||";

                while (cadenaOriginal.Contains("| "))
                {
                    cadenaOriginal = cadenaOriginal.Replace("| ", "|");
                }
                while (cadenaOriginal.Contains(" |"))
                {
                    cadenaOriginal = cadenaOriginal.Replace(" |", "|");
                }
                while (cadenaOriginal.Contains("  "))
                {
                    cadenaOriginal = cadenaOriginal.Replace("  ", " ");
                }
                while (cadenaOriginal.Contains("||"))
                {
                    cadenaOriginal = cadenaOriginal.Replace("||", "|");
                }
                cadenaOriginal = "|" + cadenaOriginal + "|";
                _cadenaOriginal = cadenaOriginal;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
           
        }

        /// <summary>
        /// Builds the original string by applying the XSLT at _archivoXslt to _xmlCFDI, so both
        /// must be set first, usually after GenerarXML. It always returns true.
        /// </summary>
        public bool CrearCadenaOriginal()
        {
            xslt _xslt = new xslt();

            _cadenaOriginal = _xslt.GeneraCadena(_xmlCFDI, _archivoXslt);




            return true;
        }
        public string Observaciones
        {
            get { return _comentarios; }
            set { _comentarios = value; }
        }

        public string TotalLetras
        {
            get {return _totalLetras; } 
        }

        public int? PorcentajeIVA
        {
            get { return _porcentajeIVA; }
            set { _porcentajeIVA = value; }
        }

        public Estatus estatus
        {
            get { return _estatus; }
            set { _estatus = value; }
        }        
        /// <summary>
        /// Never returns null, because it creates an empty Complemento on first access.
        /// </summary>
        public Complemento Complemento
        {
            get {
                if(_complemento == null)
                {
                    _complemento = new Complemento();
                }
                return _complemento;  }
            set { _complemento = value; }
        }

        /// <summary>
        /// Read-only. It is only ever written out by CrearComprobante.
        /// </summary>
        public string AddendaXml
        {
            get { return _addendaXML; }
        }
        #endregion
        #region RefactorizacionCFD
        /// <summary>
        /// Asks sp_asigna_folio for the folio, then marks the invoice with status 2 and stamps the
        /// current time. Any failure returns false. In that case the status update may not have
        /// run.
        /// </summary>
        public bool AsignarFolio(int serieId)
        {
            try
            { 
                db = new Database();
                string idComprobante = _idComprobante.ToString();
                Hashtable ht = new Hashtable();
                ht.Add("@SerieId", serieId.ToString());
                ht.Add("@comprobanteId", idComprobante);
                // Reads the first row's folio column. No row, or a non-numeric value, throws and
                // ends in the false branch.
                _folio = Convert.ToInt32(db.GetProcedure("sp_asigna_folio", ht).Rows[0]["folio"].ToString());
                //actualizamos el estatus del comprobante
                NameValueCollection nv = new NameValueCollection();
                nv.Add("fkEstatusId", "2");
                // The stored date is overwritten with the current local time, formatted day first.
                nv.Add("Fecha", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"));
                nv.Add("pkComprobanteId", _idComprobante.ToString());
                db.QuickUpdate("Comprobante", nv);
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Actualiza el estatus del comprobante. 
        /// </summary>
        /// <param name="estatus">Indica el estado del comprobante.</param>
        public void CambiarEstatus(Estatus estatus)
        {
            // The local db hides the field, so the shared handle is left as it was. The enum is
            // written as its integer. _estatus is not updated.
            Database db = new Database();
            db.BeginTransaction();
            db.ExecuteTransaction("UPDATE Comprobante Set fkEstatusId =" + Convert.ToInt32(estatus).ToString() + " " +
                        "WHERE pkComprobanteId = " + _idComprobante.ToString());
            db.Commit();
        }

        /// <summary>
        /// Seals CadenaOriginal with the emisor's private key, which is held as an XML key string.
        /// The steps are: SHA-1 of the UTF-8 bytes, the digest encoded for an RSA signature, a raw
        /// private-key operation, and Base64 into SelloDigital. The original string must be built
        /// first; a null one throws in GetBytes. At each step the code treats an empty result array
        /// as failure and throws with its own message.
        /// </summary>
        public void SellarComprobante()
        {
            /* Get hash from string */
            byte[] digest = CryptoSysPKI.Hash.BytesFromBytes(System.Text.Encoding.UTF8.GetBytes(this.CadenaOriginal), CryptoSysPKI.HashAlgorithm.Sha1);
            if (digest.Length == 0)
            {
                throw new Exception("Error al obtener el digest de la cadena original del comprobante CFDI.");
            }

            if (string.IsNullOrEmpty(this.DatosEmisor.LlavePrivada))
                throw new Exception("La llave privada del emisor se encuentra vacía.");

            /* Encode the digest ready for signature */
            digest = CryptoSysPKI.Rsa.EncodeDigestForSignature(CryptoSysPKI.Rsa.KeyBytes(CryptoSysPKI.Rsa.FromXMLString(this.DatosEmisor.LlavePrivada, false)), digest, CryptoSysPKI.HashAlgorithm.Sha1);
            if (digest.Length == 0)
            {
                throw new Exception("Error al codificar el digest para sellar la cadena original. Verifique que la llave privada del emisor se encuentre en el formato correcto.");
            }

            /* Create the signature */
            digest = CryptoSysPKI.Rsa.RawPrivate(digest, CryptoSysPKI.Rsa.FromXMLString(this.DatosEmisor.LlavePrivada, false));
            if (digest.Length == 0)
            {
                throw new Exception("Error al sellar la cadena original del comprobante CFDI. Verifique que la llave privada del emisor se encuentre en el formato correcto.");
            }
            this.SelloDigital = Convert.ToBase64String(digest);
        }

        /// <summary>
        /// Authenticates to the HSM, then has it sign CadenaOriginal under the upper-cased emisor
        /// RFC and the "emisor" label. The returned text becomes SelloDigital, and failures surface
        /// as whatever the HSM client throws.
        /// </summary>
        public void SellarComprobanteHSM(string ip, int timeout, string usuario, string contrasenia)
        {
            HSM.HSM hsm = new HSM.HSM(ip, timeout);
            hsm.Autenticar(usuario, contrasenia);
            this.SelloDigital = hsm.SellarCadena(this.CadenaOriginal, this.DatosEmisor.RFC.ToUpper(), "emisor");

        }

        /// <summary>
        /// Asks the database function for the next folio for the trimmed serie, the type as an
        /// integer, and the emisor. A negative result means the serie is not registered for this
        /// emisor and throws. The same command, with its parameters, then finds the series key. The
        /// series counter is left alone; ActualizarFoliosSerie advances it later.
        /// </summary>
        public void ObtenerFolio()
        {
            db = new Database();

            SqlCommand cmdFolio = new SqlCommand();
            cmdFolio.CommandText = "select  dbo.ObtenerFolioSiguiente(@serie, @tipo, @emisor) [folio]";
            cmdFolio.Parameters.AddWithValue("serie", Serie.Trim());
            cmdFolio.Parameters.AddWithValue("tipo", Convert.ToInt32(TipoCFD));
            cmdFolio.Parameters.AddWithValue("emisor", DatosEmisor.IDEmisor);
            
            _folio = Convert.ToInt32(db.GetTable(cmdFolio).Rows[0]["folio"].ToString());

            if (_folio < 0)
                throw new Exception("La serie especificada en el comprobante " + this.Serie + " no se encuentra registrada dentro de las series del emisor.");

            cmdFolio.CommandText = "SELECT pkserieid, folioactual FROM series ";
            cmdFolio.CommandText += "WHERE fkemisorid = @emisor AND UPPER(serie) = UPPER(@serie) AND fktipocomprobanteid = @tipo";
            // Rows[0] throws if no series row matches. The serie comparison ignores case.
            _idSerie = db.GetTable(cmdFolio).Rows[0].Field<int>("pkserieid");

        }
        public string xmlCFDI
        {
            get { return _xmlCFDI; }
            set { _xmlCFDI = value; }
        }
        public string ArchivoXslt
        {
            get { return _archivoXslt; }
            set { _archivoXslt = value; }
           
        }
        /// <summary>
        /// Writes the stamp row using values from TimbreFiscal, which must already be set. The
        /// stamp's own original string is built with cadenaoriginaltimbre.xslt at the web
        /// application's root, so this needs a current HttpContext. The stamp date is stored day
        /// first.
        /// </summary>
        public void GuardarTimbre(string xmltimbre, string xmlTmbrado)
        {
            if (db == null)
            {
                db = new Database();
            }
            xslt cb = new xslt();
            NameValueCollection nv = new NameValueCollection();
            nv.Add("version", "1.0");
            nv.Add("fkcomprobanteid", this.IDComprobante.ToString());
            nv.Add("uuid", TimbreFiscal.UUID);
            nv.Add("fechatimbrado", Convert.ToDateTime(TimbreFiscal.fechaTimbrado).ToString("dd/MM/yyyy HH:mm:ss"));
            nv.Add("nocertificadosat", TimbreFiscal.noCertificadoSAT);
            nv.Add("sellosat", TimbreFiscal.selloSAT);
            nv.Add("cadenatimbre", cb.GeneraCadena(xmltimbre, Path.Combine(HttpContext.Current.Server.MapPath("~/"), "cadenaoriginaltimbre.xslt")));
            nv.Add("acuserecibo", xmltimbre);
            nv.Add("CFDI", xmlTmbrado);
            db.QuickUpdate("timbre", nv);
        }
        /// <summary>
        /// Writes the folio plus one as the series' current folio. For example, folio 41 stores 42.
        /// _idSerie must come from ObtenerFolio first.
        /// </summary>
        public void ActualizarFoliosSerie()
        {
            if (db == null)
            {
                db = new Database();
            }
            db.BeginTransaction();
            db.ExecuteTransaction("UPDATE series SET folioactual = " + (this.Folio + 1).ToString() + " WHERE pkserieid = " + _idSerie.ToString());
            db.Commit();
        }

        /// <summary>
        /// Stores ImagenCBB in the imagenqr column of this invoice, creating db if needed.
        /// </summary>
        public void GuardarImagenComprobante()
        {
            SqlCommand cmd = new SqlCommand();
            cmd.CommandText = "UPDATE comprobante SET imagenqr = @imagen WHERE pkcomprobanteid = @comprobante";
            cmd.Parameters.AddWithValue("imagen", this.ImagenCBB);
            cmd.Parameters.AddWithValue("comprobante", IDComprobante);

            if (db == null)
                db = new Database();
            db.GetTable(cmd);
        }

        public byte[] ImagenCBB { get; set; }

        public byte[] ImagenLogo
        {
            get { return _imagenLogo; }
            set { _imagenLogo = value; }
        }

        /// <summary>
        /// Builds a file name RFC_type_serie_folio_yyyymmdd from the stored invoice. For example,
        /// emisor ABC, type 1, serie A and folio 15 give "ABC_1_A_15_" followed by the date.
        /// Convert.ToInt32 rejects a non-numeric id with an exception.
        /// </summary>
        public string ObtenerNombreArchivo(string strId)
        {
            Database _db = new Database();
            string q = "SELECT UPPER(C.EmisorRFC) [Emisor], C.fkTipoComprobanteId, FCFD.Serie, FCFD.Folio ,CONVERT(VARCHAR, C.Fecha, 112) [Fecha] " +
                        " FROM Comprobante C " +
                        " INNER JOIN FolioCFD FCFD " +
                        " ON C.fkFolioId = FCFD.pkFolioCFDId " +
                        " WHERE C.pkComprobanteId = " + Convert.ToInt32(strId).ToString();
            System.Data.DataRowView row = _db.GetRowView(q);
            string strNombreArchivo = row["Emisor"].ToString() + "_";
            strNombreArchivo = strNombreArchivo + row["fkTipoComprobanteId"].ToString() + "_";

            // The literal serie "Sin Serie" is shortened to "SS".
            if (row["Serie"].ToString() == "Sin Serie")
            {
                strNombreArchivo = strNombreArchivo + "SS_";
            }
            else
            {
                strNombreArchivo = strNombreArchivo + row["Serie"].ToString() + "_";
            }

            strNombreArchivo = strNombreArchivo + row["Folio"].ToString() + "_";
            strNombreArchivo = strNombreArchivo + row["Fecha"].ToString();
            return strNombreArchivo;
        }



        public AddendaFE AddendaFE
        {
            get { return _addendaFE; }
            set { _addendaFE = value; }
        }
        public Addenda Addenda
        {
            get { return _addenda; } 
            set { _addenda = value; }
        }

        /// <summary>
        /// Converts the total to words in its currency. "M.N." is added only when the currency
        /// contains PESOS in any letter case and the rate is exactly 1. For example, "Pesos M. N."
        /// with rate "1" gets the suffix, while rate "18.5" does not. A non-numeric rate throws,
        /// because the non-short-circuit &amp; always parses it.
        /// </summary>
        public string ImporteEnLetra()
        {
            
            string p = new Num2Text().MonedaAPalabras(_total, _moneda);
            double dblTipoCambio = Convert.ToDouble(_tipoCambio);
            if (_moneda.ToUpper().Contains("PESOS") & dblTipoCambio == 1)
            {
                p = p + "M.N.";
            }

            return p;
        }

        /// <summary>
        /// Appends the addenda as the last child of the first cfdi:Comprobante element in _xmlCFDI,
        /// then writes the result back. Both _xmlCFDI and _addenda must be set.
        /// </summary>
        public void AgregarNodoAddenda()
        {
            XmlDocument _xmldoc = new XmlDocument();
            _xmldoc.XmlResolver = null;
            _xmldoc.LoadXml(_xmlCFDI);

            //Accedemos al nodo 
            XmlNode nodo = _xmldoc.GetElementsByTagName("cfdi:Comprobante")[0];

            // For a node whose name contains cfdi:ADO, two wrapper levels are skipped: the first
            // child of its first child is imported instead of the node itself.
            if (_addenda.nodoAddenda.Name.Contains("cfdi:ADO"))
            {
                // ImportNode with deep set to true copies the node and its subtree into this
                // document, since a node from another document cannot be appended directly.
                nodo.AppendChild(_xmldoc.ImportNode(_addenda.nodoAddenda.ChildNodes.Item(0).FirstChild, true));
            }
            else
            {
                nodo.AppendChild(_xmldoc.ImportNode(_addenda.nodoAddenda, true));
            }

            _xmlCFDI = _xmldoc.OuterXml;

        }
        #endregion
    }    
}

/*
 * Represents one invoice line item and builds arrays of line items either from an invoice's XML
 * text or from database rows of a stored invoice. ObtenerDatosConceptosXML walks each element
 * under Conceptos. It copies attributes into fields and turns InformacionAduanera and
 * ImpuestosLocales children into customs data and local taxes. ObtenerDatosConceptosCFDI runs one
 * detail procedure, then one IEDU query and one local-tax procedure per returned row, so it makes
 * three database calls per line item. Quantities and amounts are kept as text exactly as read;
 * only the local-tax amount in the XML path is computed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using DorvaTec.Tools;
using System.Data;
using System.Collections;
using System.Text.RegularExpressions;

namespace CFD
{
    public class ConceptoComprobante
    {
        #region "Declaración de Variables"
        private int _id;
        /// <summary>
        /// Quantities, prices and amounts stay as text in the form they were read from XML or the
        /// database, with no numeric checking on load.
        /// </summary>
        private string _cantidad;
        private string _unidad;
        private string _noIdentificacion;
        private string _descripcion;
        private string _descripcionDetalles;
        private string _valorUnitario;
        private string _importe;

        private string _retencionImpuesto;
        private string _retencionImporte;
        private string _trasladoImpuesto;
        private string _trasladoTasa;
        private string _trasladoImporte;

        private string _tasaIEPS;
        private string _importeIEPS;

        private InformacionAduanera _infoAduana;
        /// <summary>
        /// Holds this line's local taxes and stays null for a line that has none.
        /// </summary>
        private Impuestos _impLocal;

        private ImpuestoLocal _impLocales;

        private ComplementoIedu _infoIedu;
        #endregion
        /// <summary>
        /// ObtenerDatosConceptosCFDI assigns a new Database here on each call.
        /// </summary>
        private DorvaTec.Tools.Database db;

        public ConceptoComprobante()
        {

        }

        

        #region "Propiedades"
        public string Cantidad
        {
            get { return _cantidad; }
            set { _cantidad = value; }
        }

        public string Unidad
        {
            get { return _unidad; }
            set { _unidad = value; }
        }

        public string NoIdentificacion
        {
            get { return _noIdentificacion; }
            set { _noIdentificacion = value; }
        }

        public string Descripcion
        {
            get { return _descripcion; }
            set { _descripcion = value; }
        }

        public string DescripcionDetalles
        {
            get
            {
                if (_infoAduana != null)
                {
                    // The customs text follows the details on every read; it is not stored.
                    return _descripcionDetalles + _infoAduana.ToString();
                }

                return _descripcionDetalles; 
            }
            set { _descripcionDetalles = value; }
        }

        public string ValorUnitario
        {
            get { return _valorUnitario; }
            set 
            { 
                _valorUnitario = value;
                
            }
        }

        public string Importe
        {
            get { return _importe; }
            set { _importe = value; }
        }

        #region Impuestos

        public string RetencionImpuesto
        {
            get { return _retencionImpuesto; }
            set { _retencionImpuesto = value; }
        }

        public string RetencionImporte
        {
            get { return _retencionImporte; }
            set { _retencionImporte = value; }
        }

        public string TrasladoImpuesto
        {
            get { return _trasladoImpuesto; }
            set { _trasladoImpuesto = value; }
        }

        public string TrasladoTasa
        {
            get { return _trasladoTasa; }
            set { _trasladoTasa = value; }
        }

        public string TrasladoImporte
        {
            get { return _trasladoImporte; }
            set { _trasladoImporte = value; }
        }

        #endregion


        public InformacionAduanera InfoAduana
        {
            get { return _infoAduana; }
            set { _infoAduana = value; }
        }

        public Impuestos ImpLocal
        {
            get { return _impLocal; }
            set { _impLocal = value; }
        }

        public ImpuestoLocal ImpLocales
        {
            get { return _impLocales; }
            set { _impLocales = value; }
        }
        

        public ComplementoIedu InfoIedu
        {
            get { return _infoIedu; }
            set { _infoIedu = value; }
        }
        #endregion



        #region Complemento IEPS

        /// <summary>
        /// Obtiene o establece la propiedad tasa de ieps.
        /// </summary>
        public string TasaIEPS
        {
            get { return _tasaIEPS; }
            set { _tasaIEPS = value; }
        }

        /// <summary>
        /// Obtiene o establece la propiedad importe de ieps.
        /// </summary>
        public string ImporteIEPS
        {
            get { return _importeIEPS; }
            set { _importeIEPS = value; }
        }
        #endregion

        #region "XML"
        /// <summary>
        /// Parses cadenaXML and returns one ConceptoComprobante per element child of any Conceptos
        /// element in the root's namespace, in document order. An empty Conceptos yields an empty
        /// array, and invalid XML makes LoadXml throw.
        /// </summary>
        public ConceptoComprobante[] ObtenerDatosConceptosXML(string cadenaXML)
        {
            var conceptos = new List<ConceptoComprobante>();

            XmlDocument docConceptos = new XmlDocument();
            docConceptos.LoadXml(cadenaXML);

            XmlNamespaceManager nsmgr = new XmlNamespaceManager(docConceptos.NameTable);
            // The prefix c is bound to the root element's own namespace, so the XPath query
            // matches whatever namespace the document declares on its root.
            nsmgr.AddNamespace("c", docConceptos.DocumentElement.NamespaceURI);

            foreach (XmlNode node in docConceptos.DocumentElement.SelectNodes("//c:Conceptos/*", nsmgr))
            {                
                // Each element gets its own instance, so values from one line item never carry
                // into the next.
                var concepto = new ConceptoComprobante();

                foreach (XmlAttribute atributo in node.Attributes)
                {
                    // Runs of whitespace collapse to one space before the value is stored, e.g.
                    // "Caja  de\n 10" becomes "Caja de 10". Leading and trailing whitespace is not
                    // trimmed, and unknown attribute names fall through to default and are
                    // ignored.
                    atributo.Value = Regex.Replace(atributo.Value, @"\s+", " ");

                    switch (atributo.Name)
                    {
                        case "cantidad":
                            concepto._cantidad = atributo.Value;
                            break;
                        case "unidad":
                            concepto._unidad = atributo.Value;
                            break;
                        case "noIdentificacion":
                            concepto._noIdentificacion = atributo.Value;
                            break;
                        case "descripcion":
                            concepto._descripcion = atributo.Value;
                            break;
                        case "descripcionDetalles":
                            concepto.DescripcionDetalles = atributo.Value;
                            break;
                        case "valorUnitario":
                            concepto._valorUnitario = atributo.Value;
                            break;
                        case "importe":
                            concepto._importe = atributo.Value;
                            break;
                        case "impuestoTrasladadoConcepto":
                            concepto._trasladoImpuesto = atributo.Value;
                            break;
                        case "tasaImpuestoTrasladadoConcepto":
                            concepto._trasladoTasa = atributo.Value;
                            break;
                        case "importeImpuestoTrasladadoConcepto":
                            concepto._trasladoImporte = atributo.Value;
                            break;
                        case "impuestoRetenidoConcepto":
                            concepto._retencionImpuesto = atributo.Value;
                            break;
                        case "importeImpuestoRetenidoConcepto":
                            concepto._retencionImporte = atributo.Value;
                            break;
                        default:
                            break;
                    }
                }

                // Every child element is examined, so a line item keeps both its customs data
                // and its local taxes.
                foreach (XmlNode Hijo in node.ChildNodes)
                {
                    // LocalName ignores any prefix, while the ImpuestosLocales test below uses
                    // Name, which includes the prefix, so only an unprefixed ImpuestosLocales
                    // element matches.
                    if (Hijo.LocalName == "InformacionAduanera")
                    {
                        // The customs data belongs to the new line item only.
                        InformacionAduanera infoAduana = new InformacionAduanera();
                        // The numero, fecha and aduana attributes are all read directly, and
                        // Convert.ToDateTime parses fecha with the current culture.
                        infoAduana.Numero = Hijo.Attributes["numero"].Value;
                        infoAduana.Fecha = Convert.ToDateTime(Hijo.Attributes["fecha"].Value);
                        infoAduana.Aduana = Hijo.Attributes["aduana"].Value;

                        concepto.InfoAduana = infoAduana;
                    }
                    else if (Hijo.Name == "ImpuestosLocales")
                    {
                        var impLocales = new List<Impuesto>();

                        // An ImpuestosLocales element with no children leaves the line's ImpLocal
                        // untouched.
                        if (Hijo.HasChildNodes)
                        {
                            _impLocal = new Impuestos();

                            foreach (XmlNode nodo in Hijo.ChildNodes)
                            {
                                var impLocal = new Impuesto();

                                // The amount uses the line's importe, which the attribute loop
                                // above has already set, and the capital-T Tasa attribute. Importe
                                // "200" with Tasa "3" gives 200 * (3 / 100) = 6, stored as "6".
                                impLocal.Importe = (Convert.ToDouble(concepto.Importe) * (Convert.ToDouble(nodo.Attributes["Tasa"].Value) / 100)).ToString();

                                switch (nodo.Name)
                                {
                                    // Only these two element names set name, rate and type; the
                                    // amount above is computed for every child before this switch.
                                    case "ImpuestoLocalTrasladado":
                                        impLocal.NombreImpuesto = nodo.Attributes["nombre"].Value;
                                        impLocal.Tasa = nodo.Attributes["Tasa"].Value;
                                        impLocal.Tipo = TipoImpuesto.T;
                                        break;

                                    case "ImpuestoLocalRetenido":
                                        impLocal.NombreImpuesto = nodo.Attributes["nombre"].Value;
                                        impLocal.Tasa = nodo.Attributes["Tasa"].Value;
                                        impLocal.Tipo = TipoImpuesto.R;
                                        break;
                                }

                                impLocales.Add(impLocal);
                            }

                            // ImpLocal is created only when missing, and its array is then
                            // replaced by this element's taxes.
                            if (concepto.ImpLocal == null && impLocales.Count > 0)
                            {
                                concepto.ImpLocal = new Impuestos();
                            }

                            concepto.ImpLocal.ImpuestosCFD = impLocales.ToArray<Impuesto>();
                        }
                    }
                }

                conceptos.Add(concepto);
            }

            return conceptos.ToArray<ConceptoComprobante>();
        }
        #endregion

        #region "CFDI"
        /// <summary>
        /// Loads the line items of a stored invoice from sp_CFD_Detalle, one per row in the order
        /// returned, with database nulls becoming empty strings through ToString. For each row, it
        /// also reads ConceptoIEDU and sp_ImpuestosLocales by the row's ConceptoId.
        /// </summary>
        public ConceptoComprobante[] ObtenerDatosConceptosCFDI(string strComprobanteId)
        {
            db = new Database();

            Hashtable parametros = new Hashtable();
            parametros.Add("@CfdId", strComprobanteId);

            // @CfdId is passed as the string given, without conversion.
            DataTable dtDetalle = db.GetProcedure("sp_CFD_Detalle", parametros);

            List<ConceptoComprobante> conceptos = new List<ConceptoComprobante>();

            foreach (DataRow Dr in dtDetalle.Rows)
            {
                var concepto = new ConceptoComprobante();

                concepto._cantidad = Dr["Cantidad"].ToString();
                concepto._unidad = Dr["Unidad"].ToString();
                concepto._descripcion = Dr["Concepto"].ToString();
                concepto._descripcionDetalles = Dr["Detalles"].ToString();
                concepto._valorUnitario = Dr["PrecioUnitario"].ToString();                
                concepto._importe = Dr["Importe"].ToString();
                concepto._noIdentificacion = Dr["NoIdentificacion"].ToString();

                concepto._retencionImpuesto = Dr["RetencionImpuesto"].ToString();
                concepto._retencionImporte = Dr["RetencionImporte"].ToString();
                concepto._trasladoImpuesto = Dr["TrasladoImpuesto"].ToString();
                concepto._trasladoImporte = Dr["TrasladoImporte"].ToString();

                concepto._tasaIEPS = Dr["TasaIEPS"].ToString();
                concepto._importeIEPS = Dr["importeIEPS"].ToString();

                // TrasladoTasa is copied only when non-empty, so a missing rate leaves the field
                // null rather than empty.
                if (Dr["TrasladoTasa"].ToString() != "")
                {
                    concepto._trasladoTasa = Dr["TrasladoTasa"].ToString();
                }

                // Customs data is attached only when both the number and the customs office are
                // present; the date alone does not create it.
                if (!string.IsNullOrEmpty(Dr["InfoAduanaNumero"].ToString()) && !string.IsNullOrEmpty(Dr["InfoAduanaAduana"].ToString()))
                {
                    concepto.InfoAduana = new InformacionAduanera();

                    concepto.InfoAduana.Aduana = Dr["InfoAduanaAduana"].ToString();

                    // A null or unparsable date is caught here, and Fecha then keeps the value the
                    // new InformacionAduanera started with.
                    try
                    {
                        concepto.InfoAduana.Fecha = Convert.ToDateTime(Dr["InfoAduanaFecha"]);
                    }
                    catch { }

                    concepto.InfoAduana.Numero = Dr["InfoAduanaNumero"].ToString();
                }

                // ConceptoId is read as a 64-bit integer, so a null or non-numeric id throws
                // before this query runs.
                DataTable dt = db.GetTable("SELECT * FROM ConceptoIEDU WHERE fkConceptoComprobanteId = " + Convert.ToInt64(Dr["ConceptoId"]).ToString());

                if (dt.Rows.Count > 0)
                {
                    // Only the first IEDU row is used, for this line item alone.
                    ComplementoIedu infoIedu = new ComplementoIedu();

                    infoIedu.Version = dt.Rows[0]["Version"].ToString();
                    infoIedu.NombreAlumno = dt.Rows[0]["NombreAlumno"].ToString();
                    infoIedu.CURP = dt.Rows[0]["CURP"].ToString();
                    infoIedu.NivelEducativo = dt.Rows[0]["NivelEducativo"].ToString();
                    infoIedu.AutRVOE = dt.Rows[0]["autRVOE"].ToString();
                    infoIedu.RfcPago = dt.Rows[0]["rfcPago"].ToString();

                    concepto._infoIedu = infoIedu;
                }

                // A fresh Hashtable replaces the one used for sp_CFD_Detalle, so only @ConceptoId
                // is passed.
                parametros = new Hashtable();
                parametros.Add("@ConceptoId", Dr["ConceptoId"].ToString());

                DataTable dtImpuestos = db.GetProcedure("sp_ImpuestosLocales", parametros);

                if (dtImpuestos.Rows.Count > 0)
                {
                    var impLocales = new List<Impuesto>();

                    foreach (DataRow dr in dtImpuestos.Rows)
                    {
                        var impLocal = new Impuesto();

                        impLocal.NombreImpuesto = dr["ImpuestoLocalNombre"].ToString();
                        impLocal.Tasa = dr["ImpuestoLocalTasa"].ToString();
                        impLocal.Importe = dr["ImpuestoLocalImporte"].ToString();
                        // Only the exact value "R" marks a withheld tax; any other value,
                        // including empty, counts as transferred.
                        if (dr["ImpuestoLocalTipo"].ToString() == "R")
                        {
                            impLocal.Tipo = TipoImpuesto.R;
                        }
                        else
                        {
                            impLocal.Tipo = TipoImpuesto.T;
                        }
                        impLocales.Add(impLocal);
                    }

                    // ImpLocal is set only when the procedure returned rows; otherwise it stays
                    // null for this line.
                    concepto.ImpLocal = new Impuestos();
                    concepto.ImpLocal.ImpuestosCFD = impLocales.ToArray<Impuesto>();
                }

                conceptos.Add(concepto);
            }

            return conceptos.ToArray<ConceptoComprobante>();
        }
        #endregion
    }
}

/*
 * Reads every needed column of one invoice's AddendaTalvatec row and copies each one into its own
 * child element of FacturaTalvatec, in a fixed order, wrapped in Documento and cfdi:Addenda.
 * Unlike the other addenda builders, it reads no namespace from the Addenda table, and the inner
 * elements carry no namespace or prefix. The constructor does all the work, and nodoAddenda stays
 * null if no row is found.
 */
using System;

namespace CFD.Addendas
{
    /// <summary>
    /// Builds the cfdi:Addenda/Documento/FacturaTalvatec tree from the AddendaTalvatec row of one
    /// invoice.
    /// </summary>
    public class AddendaTalvatec
    {
        DorvaTec.Tools.Database _db;
        System.Xml.XmlNode _nodoAddenda;

        public System.Xml.XmlNode nodoAddenda { get { return _nodoAddenda; } set { _nodoAddenda = value; } }


        /// <summary>
        /// Version and document class are kept as numbers; every other value is kept as the
        /// column's text.
        /// </summary>
        int _versionAddenda;
        int _claseDocumento;
        string _noSociedad;
        string _noProveedor;
        string _noPedido;
        string _tipoMoneda;
        string _noEntradaSAP;
        string _noRemision;
        string _noSocioSAP;
        string _centroSAP;
        string _iniLiquidacion;
        string _finLiquidacion;
        string _retencion1;
        string _retencion2;
        string _correo;


        public AddendaTalvatec(int comprobanteId)
        {
            GenerarNodoXML(comprobanteId);
        }

        void GenerarNodoXML(int comprobanteId)
        {
            _db = new DorvaTec.Tools.Database();
            string sSQL = "SELECT * FROM AddendaTalvatec WHERE fkComprobante =" + comprobanteId.ToString();
            System.Data.DataRowView dr = _db.GetRowView(sSQL);
            if (dr == null) return;


            // Convert.ToInt16 parses the column text, so "2" gives 2. A NULL column, which reads
            // as empty text, or a value outside -32768..32767 throws and ends construction.
            _versionAddenda = Convert.ToInt16(dr["VersionAddenda"].ToString());
            _claseDocumento = Convert.ToInt16(dr["ClaseDocumento"].ToString());
            _noSociedad = dr["NoSociedad"].ToString();
            _noProveedor = dr["NoProveedor"].ToString();
            // Currency is read before the order number here but written after it, because element
            // order below is set only by the AppendChild sequence.
            _tipoMoneda = dr["TipoMoneda"].ToString();
            _noPedido = dr["NoPedido"].ToString();
            _noEntradaSAP = dr["NoEntradaSAP"].ToString();
            _noRemision = dr["NoRemision"].ToString();
            _noSocioSAP = dr["NosocioSAP"].ToString();
            _centroSAP = dr["CentroSAP"].ToString();
            _iniLiquidacion = dr["IniLiquidacion"].ToString();
            _finLiquidacion = dr["FinLiquidacion"].ToString();
            _retencion1 = dr["Retencion1"].ToString();
            _retencion2 = dr["Retencion2"].ToString();
            _correo = dr["CorreoElectronico"].ToString();



            // The document serves only as a factory for nodes; nodoAddenda is its cfdi:Addenda
            // element, which is never attached to the document.
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            System.Xml.XmlElement NodoAddenda = doc.CreateElement("cfdi", "Addenda", "http://www.sat.gob.mx/cfd/3");

            // Documento and FacturaTalvatec are created with no namespace, so they serialize
            // unprefixed under the cfdi element.
            System.Xml.XmlElement NodoDocumento = doc.CreateElement("Documento");

            System.Xml.XmlElement NodoFactura = doc.CreateElement("FacturaTalvatec");

            System.Xml.XmlElement noVersAdd = doc.CreateElement("noVersAdd");
            // Each value is set as text, so '<' or '&' in it is escaped, not read as markup.
            noVersAdd.InnerText = _versionAddenda.ToString();
            NodoFactura.AppendChild(noVersAdd);

            // Element names differ from column names; for example, ClaseDocumento becomes claseDoc
            // and CentroSAP becomes centroCostos.
            System.Xml.XmlElement claseDoc = doc.CreateElement("claseDoc");
            claseDoc.InnerText = _claseDocumento.ToString();
            NodoFactura.AppendChild(claseDoc);

            System.Xml.XmlElement NodoSociedad = doc.CreateElement("noSociedad");
            // ToString on these strings returns the same value, and after the row read none of
            // them is null.
            NodoSociedad.InnerText = _noSociedad.ToString();
            NodoFactura.AppendChild(NodoSociedad);

            System.Xml.XmlElement NodoProveedor = doc.CreateElement("noProveedor");
            NodoProveedor.InnerText = _noProveedor.ToString();
            NodoFactura.AppendChild(NodoProveedor);

            System.Xml.XmlElement NodoPedido = doc.CreateElement("noPedido");
            NodoPedido.InnerText = _noPedido.ToString();
            NodoFactura.AppendChild(NodoPedido);

            System.Xml.XmlElement NodoMoneda = doc.CreateElement("moneda");
            NodoMoneda.InnerText = _tipoMoneda.ToString();
            NodoFactura.AppendChild(NodoMoneda);

            System.Xml.XmlElement NodoEntrada = doc.CreateElement("noEntrada");
            NodoEntrada.InnerText = _noEntradaSAP.ToString();
            NodoFactura.AppendChild(NodoEntrada);

            System.Xml.XmlElement NodoRemision = doc.CreateElement("noRemision");
            NodoRemision.InnerText = _noRemision.ToString();
            NodoFactura.AppendChild(NodoRemision);

            System.Xml.XmlElement NodoSocio = doc.CreateElement("noSocio");
            NodoSocio.InnerText = _noSocioSAP.ToString();
            NodoFactura.AppendChild(NodoSocio);

            System.Xml.XmlElement NodoCentroCostos = doc.CreateElement("centroCostos");
            NodoCentroCostos.InnerText = _centroSAP.ToString();
            NodoFactura.AppendChild(NodoCentroCostos);

            // iniPerLiq and finPerLiq receive the column text unchanged, with no format applied
            // here.
            System.Xml.XmlElement NodoIniLiquidacion = doc.CreateElement("iniPerLiq");
            NodoIniLiquidacion.InnerText = _iniLiquidacion.ToString();
            NodoFactura.AppendChild(NodoIniLiquidacion);

            System.Xml.XmlElement NodoFinLiquidacion = doc.CreateElement("finPerLiq");
            NodoFinLiquidacion.InnerText = _finLiquidacion.ToString();
            NodoFactura.AppendChild(NodoFinLiquidacion);

            System.Xml.XmlElement NodoRetencion1 = doc.CreateElement("retencion1");
            NodoRetencion1.InnerText = _retencion1.ToString();
            NodoFactura.AppendChild(NodoRetencion1);

            System.Xml.XmlElement NodoRetencion2 = doc.CreateElement("retencion2");
            NodoRetencion2.InnerText = _retencion2.ToString();
            NodoFactura.AppendChild(NodoRetencion2);

            System.Xml.XmlElement NodoCorreo = doc.CreateElement("email");
            NodoCorreo.InnerText = _correo.ToString();
            NodoFactura.AppendChild(NodoCorreo);




            // The nesting is Addenda, then Documento, then FacturaTalvatec, whose fifteen children
            // appear in the order they were appended above.
            NodoDocumento.AppendChild(NodoFactura);
            NodoAddenda.AppendChild(NodoDocumento);

            _nodoAddenda = NodoAddenda;

        }
    }

}

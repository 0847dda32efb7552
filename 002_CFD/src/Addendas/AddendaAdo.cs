/*
 * Two classes build an XML addenda node from one invoice's AddendaADO row, and callers read it
 * through nodoAddenda once the constructor returns. Each class reads the order type and number,
 * then a namespace and schema location from the Addenda table, and builds the elements in a
 * throwaway XmlDocument. AddendaAdoProveedorEko wraps them directly in cfdi:Addenda.
 * AddendaAdoProveedores nests a second Addenda inside an ADO element and cleans its markup as
 * text. If either query returns no row, nodoAddenda stays null.
 */
using System;

namespace CFD.Addendas{
    public class AddendaAdoProveedorEko
    {
        DorvaTec.Tools.Database _db;
        System.Xml.XmlNode _nodoAddenda;
        /// <summary>
        /// An empty prefix makes proveedor and addenda unprefixed, so they fall under the default
        /// namespace declared on their parent.
        /// </summary>
        public const string NAMESPACE_PREFIX = "";
        public System.Xml.XmlNode nodoAddenda { get { return _nodoAddenda; } set { _nodoAddenda = value; } }
        string _tipoAddenda;
        string _NumPedido;

        string _NameSpace;
        string _SchemaLocation;
        /// <summary>
        /// All the work happens here; the node is built, or left null, by the time construction
        /// ends.
        /// </summary>
        public AddendaAdoProveedorEko(int comprobanteId)
        {
            GenerarNodoXML(comprobanteId);
        }

        void GenerarNodoXML(int comprobanteId)
        {
            _db = new DorvaTec.Tools.Database();
            string sSQL = "SELECT TipoAddenda, NumPedido FROM AddendaADO WHERE fkComprobante =" + comprobanteId.ToString();
            System.Data.DataRowView dr = _db.GetRowView(sSQL);
            if (dr == null)
                return;

            _tipoAddenda = dr["TipoAddenda"].ToString();
            _NumPedido = dr["NumPedido"].ToString();

            // The enum member is converted to its number to select the Addenda row; for example, a
            // member with value 3 gives WHERE A.pkAddenda =3.
            sSQL = "SELECT NameSpace, SchemaLocation FROM Addenda A  WHERE A.pkAddenda =" + Convert.ToInt16(Addenda.AddendasNombre.ADO_ProveedorEko).ToString();
            dr = _db.GetRowView(sSQL);
            if (dr == null) return;
            _NameSpace = dr["NameSpace"].ToString();
            _SchemaLocation = dr["SchemaLocation"].ToString();

            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();

            System.Xml.XmlElement addendaADO = doc.CreateElement("cfdi", "Addenda", "http://www.sat.gob.mx/cfd/3");

            // Declaring the addenda namespace as the default lets the children created in that
            // namespace serialize without their own xmlns.
            addendaADO.SetAttribute("xmlns", _NameSpace);

            // schemaLocation goes in the XML Schema instance namespace, and its value is a
            // namespace and a schema location separated by one space.
            addendaADO.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", _NameSpace + " " + _SchemaLocation);


            System.Xml.XmlElement NodoProveedorAddenda = doc.CreateElement(NAMESPACE_PREFIX, "proveedor", _NameSpace);

            NodoProveedorAddenda.SetAttribute("tipoAddenda", _tipoAddenda);

            addendaADO.AppendChild(NodoProveedorAddenda);

            System.Xml.XmlElement Ado = doc.CreateElement(NAMESPACE_PREFIX, "addenda", _NameSpace);
            Ado.SetAttribute("valor", _NumPedido);
            addendaADO.AppendChild(Ado);

            _nodoAddenda = addendaADO;
        }

    }
}

namespace CFD.Addendas{
    public class AddendaAdoProveedores
    {
        DorvaTec.Tools.Database _db;
        System.Xml.XmlNode _nodoAddenda;
        public const string NAMESPACE_PREFIX = "cfdi";
        public System.Xml.XmlNode nodoAddenda { get { return _nodoAddenda; } set { _nodoAddenda = value; } }
        string _tipoAddenda;
        string _NumPedido;

        string _NameSpace;
        string _SchemaLocation;
        public AddendaAdoProveedores(int comprobanteId)
        {
            GenerarNodoXML(comprobanteId);
        }

        void GenerarNodoXML(int comprobanteId)
        {
            _db = new DorvaTec.Tools.Database();
            string sSQL = "SELECT TipoAddenda, NumPedido FROM AddendaADO WHERE fkComprobante =" + comprobanteId.ToString();
            System.Data.DataRowView dr = _db.GetRowView(sSQL);
            if (dr == null)
                return;

            _tipoAddenda = dr["TipoAddenda"].ToString();
            _NumPedido = dr["NumPedido"].ToString();

            // This class always reads the Addenda row with key 1.
            sSQL = "SELECT NameSpace, SchemaLocation FROM Addenda A  WHERE A.pkAddenda =1";
            dr = _db.GetRowView(sSQL);
            if (dr == null) return;
            _NameSpace = dr["NameSpace"].ToString();
            _SchemaLocation = dr["SchemaLocation"].ToString();

            // The ADO root gets this fixed cfdi namespace and schema pair, while the inner Addenda
            // gets the pair read from the table.
            string schemaLocattion = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv32.xsd";

            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            System.Xml.XmlElement addendaADO = doc.CreateElement(NAMESPACE_PREFIX, "ADO", "http://www.sat.gob.mx/cfd/3");
            addendaADO.SetAttribute("xmlns:cfdi", "http://www.sat.gob.mx/cfd/3");

            addendaADO.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", schemaLocattion);

            // The cfdi prefix bound to _NameSpace makes this element serialize with its own
            // xmlns:cfdi declaration for _NameSpace, which the first Replace below removes.
            System.Xml.XmlElement NodoAddenda = doc.CreateElement(NAMESPACE_PREFIX, "Addenda", _NameSpace);

            NodoAddenda.SetAttribute("xmlns", _NameSpace);
            NodoAddenda.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance");

            NodoAddenda.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", _NameSpace + " " + _SchemaLocation);

            // proveedor and addenda have no namespace, so under the parent's default xmlns they
            // serialize with xmlns="", which the second Replace strips so that they fall into
            // _NameSpace.
            System.Xml.XmlElement NodoProveedorAddenda = doc.CreateElement("proveedor");
            NodoProveedorAddenda.SetAttribute("tipoAddenda", _tipoAddenda);
            NodoAddenda.AppendChild(NodoProveedorAddenda);

            System.Xml.XmlElement Ado = doc.CreateElement("addenda");
            Ado.SetAttribute("valor", _NumPedido);
            NodoAddenda.AppendChild(Ado);

            addendaADO.AppendChild(NodoAddenda);
            
            // Both removals are plain text matches, so they depend on the exact attribute text
            // that OuterXml emits.
            String nuevoXML = addendaADO.OuterXml.Replace("xmlns:cfdi=\"" + _NameSpace + "\"", "");
            doc.LoadXml(nuevoXML.Replace("xmlns=\"\"",""));
            // Re-parsing through doc and assigning the reparsed root's InnerXml replaces the
            // children with the cleaned markup; this must run after all AppendChild calls.
            addendaADO.InnerXml = doc.DocumentElement.InnerXml;

            _nodoAddenda = addendaADO;
        }
    }

}

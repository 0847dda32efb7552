/*
 * All data go into attributes of the single AP element, and namespace and schema come from the
 * Addenda row chosen by an enum member. Everything runs from the constructor, and callers read
 * nodoAddenda afterward. It stays null when either query finds no row.
 */
using System;
using System.Xml.Serialization;

namespace CFD.Addendas{
    /// <summary>
    /// Builds cfdi:Addenda with a single MELVONOR:AP element that holds everything as attributes,
    /// taken from the AddendaMelvonor row.
    /// </summary>
    public class AddendaMelvonor
    {
        DorvaTec.Tools.Database _db;
        System.Xml.XmlNode _nodoAddenda;
        public const string NAMESPACE_PREFIX = "MELVONOR";
        public System.Xml.XmlNode nodoAddenda { get { return _nodoAddenda; } set { _nodoAddenda = value; } }

        string _PONumber;
        string _LegalEntityName;
        string _CustomerCode;
        string _Currency;
        string _ExchangeRate;
        string _InternalInvoiceNumber;
        string _Email;


        string _NameSpace;
        string _SchemaLocation;
        public AddendaMelvonor(int comprobanteId)
        {
            GenerarNodoXML(comprobanteId);
        }



        void GenerarNodoXML(int comprobanteId)
        {
            _db = new DorvaTec.Tools.Database();
            string sSQL = "SELECT * FROM AddendaMelvonor WHERE fkComprobante =" + comprobanteId.ToString();
            System.Data.DataRowView dr = _db.GetRowView(sSQL);
            if (dr == null) return;

            // A NULL column reads as DBNull, whose ToString is an empty string, so after this
            // block every field is non-null.
            _PONumber = dr["PONumber"].ToString();
            _LegalEntityName = dr["LegalEntityName"].ToString();
            _CustomerCode = dr["CustomerCode"].ToString();
            _Currency = dr["Currency"].ToString();
            _ExchangeRate = dr["ExchangeRate"].ToString();
            _InternalInvoiceNumber = dr["InternalInvoiceNumber"].ToString();
            _Email = dr["Email"].ToString();

            // The enum member is converted to its number, which is the key of the Addenda row read
            // here.
            sSQL = "SELECT NameSpace, SchemaLocation FROM Addenda A  WHERE A.pkAddenda =" + Convert.ToInt16(Addenda.AddendasNombre.Melvonor_Adicionales).ToString();
            dr = _db.GetRowView(sSQL);
            if (dr == null) return;
            _NameSpace = dr["NameSpace"].ToString();
            _SchemaLocation = dr["SchemaLocation"].ToString();


            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            System.Xml.XmlElement NodoAddenda = doc.CreateElement("cfdi", "Addenda", "http://www.sat.gob.mx/cfd/3");

            // AP belongs to _NameSpace under the MELVONOR prefix, while its parent keeps the cfdi
            // prefix.
            System.Xml.XmlElement NodoAP = doc.CreateElement(NAMESPACE_PREFIX, "AP", _NameSpace);

            // The value pairs the namespace with the schema file, separated by one space.
            NodoAP.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", _NameSpace + " " + _SchemaLocation);

            // PONumber, CustomerCode and InternalInvoiceNumber are left out when empty. email,
            // LegalEntityName, Currency and ExchangeRate are always written, as empty attributes
            // if the column was NULL. For example, a NULL CustomerCode reads as "" and produces no
            // CustomerCode attribute.
            if (!string.IsNullOrEmpty(_PONumber))
            {
                NodoAP.SetAttribute("PONumber", _PONumber);
            }
            NodoAP.SetAttribute("email", _Email);
            NodoAP.SetAttribute("LegalEntityName", _LegalEntityName);
            if (!string.IsNullOrEmpty(_CustomerCode))
            {
                NodoAP.SetAttribute("CustomerCode", _CustomerCode);
            }
            NodoAP.SetAttribute("Currency", _Currency);
            NodoAP.SetAttribute("ExchangeRate", _ExchangeRate);
            if (!string.IsNullOrEmpty(_InternalInvoiceNumber))
            {
                NodoAP.SetAttribute("InternalInvoiceNumber", _InternalInvoiceNumber);
            }

            // Declares the MELVONOR prefix explicitly on AP, with the same namespace that
            // CreateElement already bound to it.
            NodoAP.SetAttribute("xmlns:MELVONOR", _NameSpace);
            NodoAddenda.AppendChild(NodoAP);
            _nodoAddenda = NodoAddenda;
        }
        

    }

}

using System;
using System.Data.SqlClient;
using System.Xml;
using CFD.Addendas;

namespace CFD
{
    /// <summary>
    /// Builds the customer-specific addenda XML node of one invoice, chosen by the fkAddendaId
    /// stored on its Comprobante row.
    /// </summary>
    public class Addenda
    {
        /// <summary>
        /// These numbers are the fkAddendaId values stored with invoices. Renumbering a member
        /// points existing invoices at another builder.
        /// </summary>
        public enum AddendasNombre
        {
            /// <summary>
            /// Addenda ADO de Proveedores (aún no colocar en el catálogo): para solicitados de contra recibos e impresión de timbre en papel
            /// </summary>
            ADO_Proveedores = 1,
            /// <summary>
            /// Addenda ADO de Proveedor por items or renglon (aun no colocar en el catálogo): Para solicitados de códigos de barra estandar y confrontas de ordenes de compra vs cfdi's de lado de proveedores.
            /// </summary>
            ADO_ProveedorEko = 2,
            /// <summary>
            /// Empaque
            /// </summary>
            Talvatec_Empaque = 3,
            /// <summary>
            /// Melvonor (Adicionales)
            /// </summary>
            Melvonor_Adicionales = 4
        }

        private System.Xml.XmlNode _nodoAddenda;
        private int _addendaId;
        private AddendasNombre _addendaNombre;
        private int _comprobanteId;

        private DorvaTec.Tools.Database _db;

        public System.Xml.XmlNode nodoAddenda
        {
            get
            {
                return _nodoAddenda;
            }
            set
            {
                _nodoAddenda = value;
            }
        }

        public int addendaId
        {
            get
            {
                return _addendaId;
            }
            set
            {
                _addendaId = value;
                // Enum.ToObject does not check the value. An id with no member, such as 7, still
                // converts, and GeneraNodoAddenda then builds nothing.
                _addendaNombre = (AddendasNombre)Enum.ToObject(typeof(AddendasNombre), _addendaId);
            }
        }

        public Addenda()
        {
        }

        public Addenda(int comprobanteId)
        {
            _comprobanteId = comprobanteId;
            _db = new DorvaTec.Tools.Database();

            string strSQL = "SELECT TOP 1 fkAddendaId FROM Comprobante WHERE pkComprobanteId =" + comprobanteId;
            string result = _db.GetOne(strSQL);

            // An empty result means the invoice has no addenda, and nodoAddenda stays null.
            // Convert.ToInt16 throws OverflowException above 32767.
            if(result != "")
            {
                this.addendaId = Convert.ToInt16(result);
                GeneraNodoAddenda();
            }
        }

        /// <summary>
        /// Always returns true, even when no builder matched. Callers must test nodoAddenda for
        /// null. After the parameterless constructor, _comprobanteId is 0 and _addendaNombre is 0,
        /// which has no member, so nothing is built until addendaId is set.
        /// </summary>
        public bool GeneraNodoAddenda()
        {
            AddendaAdoProveedores addendaAdoProveedores;
            AddendaAdoProveedorEko addendaAdoProveedorEko;
            AddendaTalvatec addendaTalvatecEmpaque;
            AddendaMelvonor addendaMelvonor;

            switch (_addendaNombre)
            {
                case AddendasNombre.ADO_Proveedores:
                    addendaAdoProveedores = new AddendaAdoProveedores(_comprobanteId);
                    _nodoAddenda = addendaAdoProveedores.nodoAddenda;
                    break;
                case AddendasNombre.ADO_ProveedorEko:
                    addendaAdoProveedorEko = new AddendaAdoProveedorEko(_comprobanteId);
                    _nodoAddenda = addendaAdoProveedorEko.nodoAddenda;
                    break;
                case AddendasNombre.Talvatec_Empaque:
                    addendaTalvatecEmpaque = new AddendaTalvatec(_comprobanteId);
                    _nodoAddenda = addendaTalvatecEmpaque.nodoAddenda;
                    break;
                case AddendasNombre.Melvonor_Adicionales:
                    addendaMelvonor = new AddendaMelvonor(_comprobanteId);
                    _nodoAddenda = addendaMelvonor.nodoAddenda;
                    break;
                // Leaves nodoAddenda as it was.
                default:
                    break;
            }

            return true;
        }
    }
}

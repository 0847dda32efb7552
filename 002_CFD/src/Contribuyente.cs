/*
 * Base class for an invoice party that keeps its tax id, name, address and e-mail as text and
 * fills them from CFD or CFDI XML. Subclasses implement Agregar and Eliminar and can use
 * EliminarRenglon to remove their rows by _id. CargarDatosXML walks the party and address elements
 * recursively and passes every attribute to AsignarDatosXML. AsignarDatosXML cleans the value and
 * picks the field by attribute name, so a later attribute of the same name overwrites an earlier
 * one.
 */
using System;
using System.Xml;
using System.Text.RegularExpressions;

namespace CFD
{  
    public abstract class Contribuyente
    {
        #region "Declaración de Variables"
        /// <summary>
        /// This is the key value that EliminarRenglon matches, so a subclass must set it before
        /// deleting.
        /// </summary>
        protected int _id;
        protected string _rfc;
        protected string _nombre;
        protected string _calle;
        protected string _noExterior;
        protected string _noInterior;
        protected string _colonia;
        protected string _localidad;
        protected string _referencia;
        protected string _municipio;
        protected string _estado;
        protected string _pais;
        protected string _codigoPostal;
        protected string _email;
        #endregion

        /// <summary>
        /// Subclasses decide how a party is stored and removed; the base class only supplies
        /// EliminarRenglon for the delete side.
        /// </summary>
        public abstract void Agregar();
        public abstract void Eliminar();

        /// <summary>
        /// Deletes the row whose key column llave holds this party's id from tabla.
        /// </summary>
        protected void EliminarRenglon(DorvaTec.Tools.Database db, string tabla, string llave)
        {
            // The id is bound as @id, while the table and column names are placed into the text as
            // the caller gives them.
            System.Data.SqlClient.SqlCommand comando = new System.Data.SqlClient.SqlCommand("SELECT * FROM " + tabla + " WHERE " + llave + " = @id");
            comando.Parameters.AddWithValue("@id", _id);
            System.Data.DataTable renglones = db.GetTable(comando);
            // Each loaded row is marked deleted in the DataTable, and db.UpdateTable then receives
            // the table with those marks. With no match, the table is empty and nothing is marked.
            foreach (System.Data.DataRow renglon in renglones.Rows)
            {
                renglon.Delete();
            }
            db.UpdateTable(renglones);
        }

        public Contribuyente()
        {
        }

        #region "Propiedades"
        public string RFC
        {
            get { return _rfc; }
            set { _rfc = value; }
        }

        public string Nombre
        {
            get { return _nombre; }
            set { _nombre = value; }
        }

        public string Calle
        {
            get { return _calle; }
            set { _calle = value; }
        }

        public string NoInterior
        {
            get { return _noInterior; }
            set { _noInterior = value; }
        }

        public string NoExterior
        {
            get { return _noExterior; }
            set { _noExterior = value; }
        }

        public string Colonia
        {
            get { return _colonia; }
            set { _colonia = value; }
        }

        public string Localidad
        {
            get { return _localidad; }
            set { _localidad = value; }
        }

        public string Referencia
        {
            get { return _referencia; }
            set { _referencia = value; }
        }

        public string Municipio
        {
            get { return _municipio; }
            set { _municipio = value; }
        }

        public string Estado
        {
            get { return _estado; }
            set { _estado = value; }
        }

        public string Pais
        {
            get { return _pais; }
            set { _pais = value; }
        }

        public string CodigoPostal
        {
            get { return _codigoPostal; }
            set { _codigoPostal = value; }
        }

        public string EMail
        {
            get { return _email; }
            set { _email = value; }
        }
        #endregion

        /// <summary>
        /// Recurses into every child of a matching node, so a DomicilioFiscal or Domicilio inside
        /// Emisor or Receptor is read in the same pass. Any other element is skipped along with
        /// everything under it. The cfdi: prefix is removed wherever it appears, so prefixed and
        /// unprefixed names match alike.
        /// </summary>
        protected void CargarDatosXML(XmlNodeList xmlNodos)
        {
            foreach(XmlNode node in xmlNodos)
            {
                switch (node.Name.Replace("cfdi:", ""))
                {
                    case "Emisor":
                    case "DomicilioFiscal":
                    case "Receptor":
                    case "Domicilio":
                        if (node.Attributes.Count > 0)
                        {
                            foreach (XmlAttribute atributo in node.Attributes)
                            {
                                AsignarDatosXML(atributo.Name, atributo.Value);
                            }
                        }
                        if (node.HasChildNodes)
                        {
                            CargarDatosXML(node.ChildNodes);
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Maps one XML attribute onto a field: "Rfc" and "Nombre" (3.3) or "rfc" and "nombre" (3.2),
        /// and the address attributes in lower case. Unknown names are ignored.
        /// </summary>
        protected void AsignarDatosXML(string strTag, string strValue)
        {
            // Trims the value, then collapses inner whitespace runs to one space: "  Calle  Uno\n
            // 5 " becomes "Calle Uno 5". A null value throws at Trim. Matching on strTag is
            // case-sensitive, so only the listed spellings are recognized.
            strValue = Regex.Replace(strValue.Trim(), @"\s+", " ");

            switch (strTag)
            {
                case "Rfc":
                case "rfc":
                    _rfc = strValue;
                    break;
                case "Nombre":
                case "nombre":
                    _nombre = strValue;
                    break;
                case "calle":
                    // After cleaning, strValue is never null, so an empty value stores the empty
                    // string here and in the other address fields checked the same way.
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _calle = "";                        
                    }
                    else
                    {
                        _calle = strValue;
                    }
                    break;
                // noInterior and referencia are stored as cleaned, with no empty check.
                case "noInterior":
                    _noInterior = strValue;
                    break;
                case "noExterior":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _noExterior = "";                        
                    }
                    else
                    {
                        _noExterior = strValue;
                    }
                    break;
                case "colonia":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _colonia = "";                        
                    }
                    else
                    {
                        _colonia = strValue;
                    }
                    break;
                case "localidad":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _localidad = "";                        
                    }
                    else
                    {
                        _localidad = strValue;
                    }
                    break;
                case "municipio":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _municipio = "";                        
                    }
                    else
                    {
                        _municipio = strValue;
                    }
                    break;
                case "estado":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _estado = "";
                    }
                    else
                    {
                        _estado = strValue;
                    }
                    break;
                case "pais":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _pais = "";                        
                    }
                    else
                    {
                        _pais = strValue;
                    }
                    break;
                case "referencia":
                    _referencia = strValue;
                    break;
                // An empty postal code is stored as "00000" rather than as an empty string.
                case "codigoPostal":
                    if (string.IsNullOrEmpty(strValue))
                    {
                        _codigoPostal = "00000";                        
                    }
                    else
                    {
                        _codigoPostal = strValue;
                    }
                    break;
                default:
                    break;
            }
        }
    }
}

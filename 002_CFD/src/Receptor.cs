/*
 * Represents an issuer's customer (receiver), built on the Contribuyente base fields. It can be
 * filled from the Receptor table (by id, by RFC within an issuer, or by RFC alone), from the
 * sp_CFD result for a stored invoice, or from the cfdi:Receptor node of an invoice XML.
 * ExisteReceptor records whether the last load found data; Agregar sets it true and Eliminar sets
 * it false. CrearReceptor inserts the current fields as a new row and keeps the generated id. Its
 * two-argument form can first copy the address from an Emisor record.
 */
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using DorvaTec.Tools;
using System.Xml;

namespace CFD
{
    public class Receptor : Contribuyente
    {
        Database db;

        string _contacto;
        string _addenda;
        /// <summary>
        /// 0 means an RFC lookup is not limited to one issuer.
        /// </summary>
        int _emisorId = 0;
        bool _existeReceptor = false;

        public Receptor() { }

        /// <summary>
        /// With no issuer, the RFC is matched case-insensitively across all issuers and the first
        /// row is used.
        /// </summary>
        public Receptor(string strRFC)
        {
            db = new Database();
            _id = 0;
            _rfc = strRFC;
            ObtenerDatosReceptor();
        }

        public Receptor(string strRFC, int fkEmisorId)
        {
            db = new Database();
            _id = 0;
            _emisorId = fkEmisorId;
            _rfc = strRFC;
            ObtenerDatosReceptor();
        }

        /// <summary>
        /// _rfc is emptied so the id alone decides the query.
        /// </summary>
        public Receptor(int intReceptorId)
        {
            db = new Database();
            _id = intReceptorId;
            _emisorId = 0;
            _rfc = "";
            ObtenerDatosReceptor();
        }

        /// <summary>
        /// Keeps the given receiver id and leaves the issuer at 0. Address fields come from the
        /// procedure's Receptor-prefixed columns.
        /// </summary>
        public Receptor(int intReceptorId, int intComprobanteId)
        {
            db = new Database();
            _id = intReceptorId;
            ObtenerDatosReceptorCFDI(intComprobanteId);
        }

        public Receptor(DataTable dbTable)
        {
            CargarDatosReceptor(dbTable);
        }

        /// <summary>
        /// GetElementsByTagName matches the qualified name, so the node is found only under the
        /// exact prefix cfdi; all matches go to CargarDatosXML.
        /// </summary>
        public void ObtenerDatosReceptorXML(string cadenaXML)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(cadenaXML);
            XmlNodeList nodoReceptor = doc.DocumentElement.GetElementsByTagName("cfdi:Receptor");

            CargarDatosXML(nodoReceptor);
        }

        private void ObtenerDatosReceptor()
        {
            // Nothing is queried when neither an id nor an RFC is set, and ExisteReceptor keeps
            // its previous value. An id above 0 takes precedence. Otherwise the RFC is matched
            // exactly within the issuer when _emisorId is set, or case-insensitively over all
            // issuers.
            if (_id > 0 || _rfc != "")
            {
                DataTable dtReceptor;
                if (_id > 0)
                {
                    dtReceptor = db.GetTable("SELECT * FROM Receptor WHERE pkReceptorId = " + _id.ToString());
                }
                else if (_emisorId != 0)
                {
                    System.Data.SqlClient.SqlCommand scRfcEmisor = new System.Data.SqlClient.SqlCommand("SELECT * FROM Receptor WHERE RFC = @rfc AND fkEmisorId = @emisor");
                    scRfcEmisor.Parameters.AddWithValue("@rfc", _rfc);
                    scRfcEmisor.Parameters.AddWithValue("@emisor", _emisorId);

                    dtReceptor = db.GetTable(scRfcEmisor);
                }
                else
                {
                    System.Data.SqlClient.SqlCommand scRfc = new System.Data.SqlClient.SqlCommand("SELECT * FROM Receptor WHERE UPPER(RFC) = UPPER(@rfc)");
                    scRfc.Parameters.AddWithValue("@rfc", _rfc);

                    dtReceptor = db.GetTable(scRfc);
                }


                // Only the first row is used. The (int) casts unbox directly, so a DBNull in
                // pkReceptorId or fkEmisorId throws InvalidCastException. A miss sets
                // ExisteReceptor false but leaves the id and RFC as given.
                if (dtReceptor.Rows.Count > 0)
                {
                    _id = (int)dtReceptor.Rows[0]["pkReceptorId"];
                    _rfc = dtReceptor.Rows[0]["RFC"].ToString();
                    _nombre = dtReceptor.Rows[0]["Nombre"].ToString();
                    _calle = dtReceptor.Rows[0]["Calle"].ToString();
                    _noExterior = dtReceptor.Rows[0]["NoExterior"].ToString();
                    _noInterior = dtReceptor.Rows[0]["NoInterior"].ToString();
                    _colonia = dtReceptor.Rows[0]["Colonia"].ToString();
                    _referencia = dtReceptor.Rows[0]["Referencia"].ToString();
                    _localidad = dtReceptor.Rows[0]["Localidad"].ToString();
                    _municipio = dtReceptor.Rows[0]["Municipio"].ToString();
                    _estado = dtReceptor.Rows[0]["Estado"].ToString();
                    _pais = dtReceptor.Rows[0]["Pais"].ToString();
                    _codigoPostal = dtReceptor.Rows[0]["CodigoPostal"].ToString();
                    _email = dtReceptor.Rows[0]["Email"].ToString();
                    _contacto = dtReceptor.Rows[0]["Contacto"].ToString();
                    _addenda = dtReceptor.Rows[0]["Addenda"].ToString();
                    _emisorId = (int)dtReceptor.Rows[0]["fkEmisorId"];

                    _existeReceptor = true;
                }
                else
                {
                    _existeReceptor = false;
                }
            }

        }

        /// <summary>
        /// Runs sp_CFD with the invoice id as text. It requires db to have been created by one of
        /// the id or RFC constructors.
        /// </summary>
        public void ObtenerDatosReceptorCFDI(int intComprobanteId)
        {
            DataTable dtReceptor;
            Hashtable hParams = new Hashtable();

            hParams.Add("@CfdId", intComprobanteId.ToString());

            dtReceptor = db.GetProcedure("sp_CFD", hParams);
            CargarDatosReceptor(dtReceptor);
        }

        public int IDEmisor
        {
            get { return _emisorId; }
            set { _emisorId = value; }
        }

        public int IDReceptor
        {
            get { return _id; }
            set { _id = value; }
        }

        public string Contacto
        {
            get { return _contacto; }
            set { _contacto = value; }
        }

        public string Addenda
        {
            get { return _addenda; }
            set { _addenda = value; }
        }

        public bool ExisteReceptor
        {
            get { return _existeReceptor; }
        }

        /// <summary>
        /// Both RFCs are loaded as Emisor records. The first supplies only the issuer id; the
        /// second supplies the name, address and email copied into this receiver. Contact and
        /// addenda keep their current values, and a new row is then inserted.
        /// </summary>
        public void CrearReceptor(string rfcEmisorEmisor, string rfcClienteReceptor)
        {
            Emisor emEmisor = new Emisor(rfcEmisorEmisor);
            Emisor emReceptor = new Emisor(rfcClienteReceptor);
            _emisorId = emEmisor.IDEmisor;

            _rfc = emReceptor.RFC;
            _nombre = emReceptor.Nombre;
            _calle = emReceptor.Calle;
            _noExterior = emReceptor.NoExterior;
            _noInterior = emReceptor.NoInterior;
            _colonia = emReceptor.Colonia;
            _referencia = emReceptor.Referencia;
            _localidad = emReceptor.Localidad;
            _municipio = emReceptor.Municipio;
            _estado = emReceptor.Estado;
            _pais = emReceptor.Pais;
            _codigoPostal = emReceptor.CodigoPostal;
            _email = emReceptor.Email;

            CrearReceptor();
        }

        /// <summary>
        /// Inserts a new row on every call and then reads back the new identity; the parameterless
        /// and DataTable constructors leave db to be made here.
        /// </summary>
        public void CrearReceptor()
        {
            if (db == null) db = new Database();
            NameValueCollection nvar = new NameValueCollection();
            // CrBy is written as '0' on every insert.
            nvar.Add("CrBy", "0");
            nvar.Add("fkEmisorId", _emisorId.ToString());
            nvar.Add("RFC", _rfc);
            nvar.Add("Nombre", _nombre);
            nvar.Add("Contacto", _contacto);
            nvar.Add("Calle", _calle);
            nvar.Add("NoExterior", _noExterior);
            nvar.Add("NoInterior", _noInterior);
            nvar.Add("Colonia", _colonia);
            nvar.Add("Referencia", _referencia);
            nvar.Add("Localidad", _localidad);
            nvar.Add("Municipio", _municipio);
            nvar.Add("Estado", _estado);
            nvar.Add("Pais", _pais);
            nvar.Add("CodigoPostal", _codigoPostal);
            nvar.Add("Email", _email);
            nvar.Add("Addenda", _addenda);

            db.QuickUpdate("Receptor", nvar);

            _id = db.LastIdentity;
        }

        /// <summary>
        /// Adding a customer is CrearReceptor.
        /// </summary>
        public override void Agregar()
        {
            if (db == null) db = new Database();
            CrearReceptor();
            _existeReceptor = true;
        }

        /// <summary>
        /// Calls EliminarRenglon with table Receptor and key column pkReceptorId, then marks the
        /// object as not existing.
        /// </summary>
        public override void Eliminar()
        {
            if (db == null) db = new Database();
            EliminarRenglon(db, "Receptor", "pkReceptorId");
            _existeReceptor = false;
        }

        /// <summary>
        /// Reads the Receptor-prefixed columns of the first row, the shape sp_CFD returns; id,
        /// email, contact, addenda and issuer are not taken from it. An empty table only sets
        /// ExisteReceptor false.
        /// </summary>
        public void CargarDatosReceptor(DataTable dbTabla)
        {
            if (dbTabla.Rows.Count > 0)
            {
                _rfc = dbTabla.Rows[0]["ReceptorRFC"].ToString();
                _nombre = dbTabla.Rows[0]["ReceptorNombre"].ToString();
                _calle = dbTabla.Rows[0]["ReceptorCalle"].ToString();
                _noExterior = dbTabla.Rows[0]["ReceptorNoExterior"].ToString();
                _noInterior = dbTabla.Rows[0]["ReceptorNoInterior"].ToString();
                _colonia = dbTabla.Rows[0]["ReceptorColonia"].ToString();
                _referencia = dbTabla.Rows[0]["ReceptorReferencia"].ToString();
                _localidad = dbTabla.Rows[0]["ReceptorLocalidad"].ToString();
                _municipio = dbTabla.Rows[0]["ReceptorMunicipio"].ToString();
                _estado = dbTabla.Rows[0]["ReceptorEstado"].ToString();
                _pais = dbTabla.Rows[0]["ReceptorPais"].ToString();
                _codigoPostal = dbTabla.Rows[0]["ReceptorCodigoPostal"].ToString();

                _existeReceptor = true;
            }
            else
            {
                _existeReceptor = false;
            }
        }
    }
}

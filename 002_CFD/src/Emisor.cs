////////////////////////////////////////////////////////////////////////////////
// modelo: Emisor.cs
//
// descripción: contiene los métodos para obtener la información referente al 
// emisor, tanto por consulta en tabla como por consulta en XML
///////////////////////////////////////////////////////////////////////////////
namespace CFD
{
    using System;
    using System.Data;
    using System.Xml;

    /// <summary>
    /// Descripción breve de Emisor.
    /// </summary>    
    public class Emisor : Contribuyente
    {
        #region declaración de variables
        /// <summary>
        /// Objeto utilizado para comunicación con la base de datos.
        /// </summary>
        private DorvaTec.Tools.Database db;

        private string _telefono;
        private string _logo;
        private byte[] _imagenLogo;
        private string _certificado;
        private string _passwordCertificado;
        private string _llavePrivada;
        private string _passwordLlavePrivada;
        private string _imagenRfc;
        private string _noCertificado;
        private int _tiempoSesion;
        private bool _existeEmisor;
        private RegimenFiscal[] _regimenes;
        private string _ColorFactura;
        #endregion


        /// <summary>
        /// Constructor por omisión.
        /// </summary>        
        public Emisor()
        {
        }


        /// <summary>
        /// Constructor de la clase Emisor. Consulta los datos del emisor 
        /// con referencia al RFC.
        /// </summary>
        /// <param name="strRFC">
        /// Cadena de caracteres con el RFC del emisor a consultar.
        /// </param>        
        public Emisor(String strRFC)
        {
            // The database object is only created by the constructors that query; an Emisor built
            // with the default or DataTable constructor has no db, so FoliosDisponibles,
            // DescontarFolios, TieneLicenciaConector and TieneRegimen need one of the querying
            // constructors.
            db = new DorvaTec.Tools.Database();
            _id = 0;
            _rfc = strRFC;
            // The id of zero makes ObtenerDatosEmisor look the issuer up by RFC instead of by
            // identifier.
            ObtenerDatosEmisor();
        }


        /// <summary>
        /// Constructor de la clase Emisor. Consulta los datos del emisor 
        /// con referencia al identificador.
        /// </summary>
        /// <param name="intEmisorId">
        /// Identificador con el cual se hará la consulta de los datos del 
        /// emisor.
        /// </param>        
        public Emisor(int intEmisorId)
        {
            db = new DorvaTec.Tools.Database();
            // An empty RFC makes ObtenerDatosEmisor look the issuer up by this identifier; with an
            // id of zero or less as well, nothing is queried and ExisteEmisor stays false.
            _rfc = "";
            _id = intEmisorId;
            ObtenerDatosEmisor();
        }


        /// <summary>
        /// Constructor de la clase Emisor. Consulta los datos del emisor para
        /// un comprobante complemento en específico.
        /// </summary>
        public Emisor(int intEmisorId, int intComprobanteId)
        {
            db = new DorvaTec.Tools.Database();
            _id = intEmisorId;
            // The stored procedure row replaces the identifier just set with its own EmisorId
            // column when a row comes back.
            ObtenerDatosEmisorCFDI(intComprobanteId.ToString());
        }


        /// <summary>
        /// Constructor de la clase Emisor.
        /// </summary>
        /// <param name="dbTabla">
        /// Tabla con la información del Emisor.
        /// </param>        
        public Emisor(System.Data.DataTable dbTabla)
        {
            CargarDatosEmisor(dbTabla);
        }


        /// <summary>
        /// Obtiene los datos del emisor apartir del un documento XML en
        /// formato CFD 1.2 o 2.0.
        /// </summary>
        /// <param name="cadenaXML">
        /// Cadena con el documento XML del que se cargarán los valores en la
        /// clase.
        /// </param>
        public void ObtenerDatosEmisorXML(String cadenaXML)
        {
            XmlDocument xml = new XmlDocument();
            xml.LoadXml(cadenaXML);
            // Only elements named with the literal "cfdi:" prefix are matched, so a document using
            // another prefix for the same namespace yields no issuer data.
            this.CargarDatosXML(xml.DocumentElement.GetElementsByTagName("cfdi:Emisor"));
        }


        /// <summary>
        /// Consulta los datos del emisor en la base de datos, con referencia
        /// a su identificador o a su RFC.
        /// </summary>
        private void ObtenerDatosEmisor()
        {

            // The non-short-circuit OR evaluates both sides; neither has side effects, so the
            // result matches ||. With no id and no RFC the method returns without touching any
            // field.
            if ( _id > 0 | _rfc != "")
            {

                System.Data.DataTable dbTabla;
                // The identifier takes priority over the RFC when both are set.
                if ( _id > 0 )
                {
                    dbTabla = db.GetTable("SELECT * FROM Emisor WHERE pkEmisorId = " + _id.ToString());
                }
                else
                {
                    // The RFC comparison ignores case on both sides, so "abc" finds a row stored
                    // as "ABC"; only the first matching row is used.
                    System.Data.SqlClient.SqlCommand comando = new 
                                    System.Data.SqlClient.SqlCommand("SELECT * " +
                                                                    "  FROM Emisor " +
                                                                    " WHERE UPPER(RFC) = UPPER(@rfc)");
                    comando.Parameters.AddWithValue("@rfc", _rfc);
                    dbTabla = db.GetTable(comando);
                }

                if (dbTabla.Rows.Count > 0)
                {
                    _id = (int)dbTabla.Rows[0]["pkEmisorId"];
                    _rfc = dbTabla.Rows[0]["RFC"].ToString();
                    _nombre = dbTabla.Rows[0]["Nombre"].ToString();
                    _calle = dbTabla.Rows[0]["Calle"].ToString();
                    _noExterior = dbTabla.Rows[0]["NoExterior"].ToString();
                    _noInterior = dbTabla.Rows[0]["NoInterior"].ToString();
                    _colonia = dbTabla.Rows[0]["Colonia"].ToString();
                    _referencia = dbTabla.Rows[0]["Referencia"].ToString();
                    _localidad = dbTabla.Rows[0]["Localidad"].ToString();
                    _municipio = dbTabla.Rows[0]["Municipio"].ToString();
                    _estado = dbTabla.Rows[0]["Estado"].ToString();
                    _pais = dbTabla.Rows[0]["Pais"].ToString();
                    _codigoPostal = dbTabla.Rows[0]["CodigoPostal"].ToString();
                    _email = dbTabla.Rows[0]["Email"].ToString();
                    _telefono = dbTabla.Rows[0]["Telefono"].ToString();
                    _logo = dbTabla.Rows[0]["Logo"].ToString();
                    // A NULL logo becomes an empty array rather than null, so callers can read
                    // Length without a null check.
                    _imagenLogo = dbTabla.Rows[0]["ImagenLogo"].Equals(DBNull.Value) ? new byte[0] : (byte[])dbTabla.Rows[0]["ImagenLogo"];
                    _certificado = dbTabla.Rows[0]["Certificado"].ToString();
                    _llavePrivada = dbTabla.Rows[0]["LlavePrivada"].ToString();
                    _passwordLlavePrivada = dbTabla.Rows[0]["PswdLlave"].ToString();
                    _noCertificado = dbTabla.Rows[0]["NumCertificado"].ToString();
                    // A direct int cast throws if TiempoSesion is NULL or not an int column.
                    _tiempoSesion = (int)dbTabla.Rows[0]["TiempoSesion"];
                    _existeEmisor = true;

                    // Obtener el regimen fiscal de la tabla EmisorRegimenFiscal
                    using (System.Data.DataTable regimenes = db.GetTable("SELECT * FROM EmisorRegimenFiscal WHERE fkEmisorId = " + _id.ToString()))
                    {
                        // When the issuer has no regime rows, _regimenes is left as it was, null
                        // for a new object.
                        if (regimenes != null && regimenes.Rows.Count != 0)
                        {
                            _regimenes = new RegimenFiscal[regimenes.Rows.Count];
                            for (int i = 0; i < regimenes.Rows.Count; i++)
                            {
                                _regimenes[i] = new RegimenFiscal(Convert.ToInt32(regimenes.Rows[i]["pkEmisorRegimenId"]), regimenes.Rows[i]["Nombre"].ToString().ToUpper());
                            }
                        }
                    }

                    // A missing configuration row and a NULL colour both give the literal text
                    // "null", not a null reference.
                    using (System.Data.DataTable tablaConfiguracion = db.GetTable("SELECT  pkEmisorConfig, fkEmisorId, ColorFactura FROM EmisorConfig WHERE fkEmisorId = " + _id.ToString()))
                    {
                        if (tablaConfiguracion != null && tablaConfiguracion.Rows.Count != 0)
                        {
                            this._ColorFactura = tablaConfiguracion.Rows[0]["ColorFactura"].Equals(DBNull.Value) ? "null" : tablaConfiguracion.Rows[0]["ColorFactura"].ToString();

                        }
                        else { this._ColorFactura = "null"; }
                    }
                }
                else
                {
                    // Every other field keeps its previous value when no row is found.
                    _existeEmisor = false;
                }
            }
        } // fin del método ObtenerDatosEmisor()


        /// <summary>
        /// Obtiene los datos del emisor para un comprobante complemento en
        /// específico.
        /// </summary>
        /// <param name="strComprobanteId">
        /// Identificador del comprobante complemento.
        /// </param>
        public void ObtenerDatosEmisorCFDI(String strComprobanteId)
        {
            DataTable dbTabla;

            System.Collections.Hashtable parametros = new System.Collections.Hashtable();
            parametros.Add("@CfdId", strComprobanteId);

            // The procedure returns the whole document's data; CargarDatosEmisor reads only the
            // issuer columns from its first row.
            dbTabla = db.GetProcedure("sp_CFD", parametros);
            CargarDatosEmisor(dbTabla);
        }

        /// <summary>
        /// Returns true when there is no plan row or the plan id is 2; otherwise false only when
        /// the remaining count is exactly 0, so a negative count still reports folios available.
        /// </summary>
        public bool FoliosDisponibles()
        {
            bool blnFolios = true;

            using (DataTable dt_RFC = db.GetTable(string.Format("SELECT fkPlanId,NoMaxFacturas FROM admEmisorPlan WHERE fkEmisorId = {0}", IDEmisor)))
            {
                // Plan 2 is excluded from the quota check, matching the free-plan rule in
                // DescontarFolios.
                if (dt_RFC != null && dt_RFC.Rows.Count != 0 && Convert.ToInt32(dt_RFC.Rows[0]["fkPlanId"]) != 2)
                {
                    if (Convert.ToInt32(dt_RFC.Rows[0]["NoMaxFacturas"]) == 0)
                        blnFolios = false;
                }
            }
            
            return blnFolios;
        }

        /// <summary>
        /// Se descuentan los folios disponibles para el emisor que emite la factura
        /// </summary>
        /// <param name="descto">Numero de folios a descontar</param>
        public void DescontarFolios(int descto)
        {
            // Se descuenta siempre y cuando sea diferente del plan gratuito
            if (Convert.ToInt32(db.GetOne(string.Format("SELECT fkPlanId FROM admEmisorPlan WHERE fkEmisorId = {0}", IDEmisor))) != 2)
            {
                // Se descuentan los folis 
                string sqlDescontar = string.Format("UPDATE admEmisorPlan SET NoMaxFacturas = NoMaxFacturas - {0} WHERE fkEmisorId = {1}", descto,IDEmisor);
                // The decrement runs as a single statement inside its own transaction; the plan
                // check above is a separate read outside it.
                db.BeginTransaction();
                db.ExecuteTransaction(sqlDescontar);
                db.Commit();
            }
        }
        
        /// <summary>
        /// Determina si el emisor tiene licencia para activar el conector
        /// </summary>
        /// <returns></returns>
        public bool TieneLicenciaConector()
        {
            bool blnLicenciaConector = false;
            const string sqlLicenciaConector = "SELECT TieneLicenciaConector FROM admEmisorPlan WHERE fkEmisorId = {0}";
            // An id of zero means no issuer was loaded, so the licence is reported as absent
            // without querying.
            if (this.IDEmisor != 0)
            {
                string licenciaConector = this.db.GetOne(string.Format(sqlLicenciaConector, this.IDEmisor));
                // Convert.ToBoolean throws if the column holds text other than "True" or "False".
                if (!string.IsNullOrEmpty(licenciaConector) && !licenciaConector.Equals(DBNull.Value) && Convert.ToBoolean(licenciaConector))
                {
                    blnLicenciaConector = true;
                }
            }
            return blnLicenciaConector;
        }


        /// <summary>
        /// Asigna el identificador del Emisor.
        /// </summary>
        public int IDEmisor
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la ruta del logotipo.
        /// </summary>
        public string Logo
        {
            get
            {
                return _logo;
            }
            set
            {
                _logo = value;
            }
        }

        public byte[] ImagenLogo
        {
            get { return _imagenLogo; }
            set { _imagenLogo = value; }
        }


        /// <summary>
        /// Asigna la ruta de acceso del Certificado (*.cer).
        /// </summary>
        public string Certificado
        {
            get
            {
                return _certificado;
            }
            set
            {
                _certificado = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la contraseña del certificado.
        /// </summary>
        public string PasswordCertificado
        {
            get
            {
                return _passwordCertificado;
            }
            set
            {
                _passwordCertificado = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la ruta de la llave privada.
        /// </summary>
        public string LlavePrivada
        {
            get
            {
                return _llavePrivada;
            }
            set
            {
                _llavePrivada = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la contraseña de la llave privada.
        /// </summary>
        public string PasswordLlavePrivada
        {
            get
            {
                return _passwordLlavePrivada;
            }
            set
            {
                _passwordLlavePrivada = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la ruta de imagen del RFC
        /// </summary>
        public string ImagenRFC
        {
            get
            {
                return _imagenRfc;
            }
            set
            {
                _imagenRfc = value;
            }
        }


        /// <summary>
        /// Asigna o recupera el número de certificación.
        /// </summary>
        public string NoCertificado
        {
            get
            {
                return _noCertificado;
            }
            set
            {
                _noCertificado = value;
            }
        }


        /// <summary>
        /// Asigna o recupera el tiempo maximo de sesión permitido.
        /// </summary>
        public int TiempoSesion
        {
            get
            {
                return _tiempoSesion;
            }
            set
            {
                _tiempoSesion = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la dirección de correo electrónico del emisor del
        /// comprobante.
        /// </summary>
        public string Email
        {
            get
            {
                return _email;
            }
            set
            {
                _email = value;
            }
        }


        /// <summary>
        /// Indica si las propiedades retornan información válida o no.
        /// </summary>
        public bool ExisteEmisor
        {
            get
            {
                return _existeEmisor;
            }
        }


        /// <summary>
        /// Arreglo de objetos de Regimen Fiscal del emisor
        /// </summary>
        public RegimenFiscal[] Regimenes
        {
            get { return _regimenes; }
            set { _regimenes = value; }
        }

        /// <summary>
        /// Holds the text "null" when no colour is configured, as set in ObtenerDatosEmisor.
        /// </summary>
        public string ColorFactura
        {
            get { return _ColorFactura; }
            set { _ColorFactura = value; }
        }

        /// <summary>
        /// Determina si el emisor ya cuenta con uno o mas regímenes agregados en sus datos fiscales
        /// </summary>
        /// <returns></returns>
        public bool TieneRegimen()
        {
            bool blnTieneRegimen = false;
            using (System.Data.SqlClient.SqlCommand sqlNumRegimenes = new System.Data.SqlClient.SqlCommand("SELECT COUNT(*) [CONTADOR] FROM EmisorRegimenFiscal WHERE fkEmisorId = @ID"))
            {
                sqlNumRegimenes.Parameters.AddWithValue("@ID", this.IDEmisor);
                using (DataTable regimenes = this.db.GetTable(sqlNumRegimenes))
                {
                    if (regimenes != null && regimenes.Rows.Count != 0)
                    {
                        // COUNT(*) always returns one row, so this comparison alone decides the
                        // result.
                        if (Convert.ToInt32(regimenes.Rows[0]["CONTADOR"]) > 0)
                        {
                            blnTieneRegimen = true;
                        }
                    }
                } 
            }
            return blnTieneRegimen;
        }

        /// <summary>
        /// Inserts this issuer with the columns that ObtenerDatosEmisor reads, then keeps its new
        /// identifier.
        /// </summary>
        public override void Agregar()
        {
            if (db == null) db = new DorvaTec.Tools.Database();
            System.Collections.Specialized.NameValueCollection nv = new System.Collections.Specialized.NameValueCollection();
            nv.Add("RFC", _rfc);
            nv.Add("Nombre", _nombre);
            nv.Add("Calle", _calle);
            nv.Add("NoExterior", _noExterior);
            nv.Add("NoInterior", _noInterior);
            nv.Add("Colonia", _colonia);
            nv.Add("Referencia", _referencia);
            nv.Add("Localidad", _localidad);
            nv.Add("Municipio", _municipio);
            nv.Add("Estado", _estado);
            nv.Add("Pais", _pais);
            nv.Add("CodigoPostal", _codigoPostal);
            nv.Add("Email", _email);
            nv.Add("Telefono", _telefono);
            nv.Add("Logo", _logo);
            nv.Add("Certificado", _certificado);
            nv.Add("LlavePrivada", _llavePrivada);
            nv.Add("PswdLlave", _passwordLlavePrivada);
            nv.Add("NumCertificado", _noCertificado);
            nv.Add("TiempoSesion", _tiempoSesion.ToString());
            db.QuickUpdate("Emisor", nv);
            _id = db.LastIdentity;
            _existeEmisor = true;
        }

        public override void Eliminar()
        {
            if (db == null) db = new DorvaTec.Tools.Database();
            EliminarRenglon(db, "Emisor", "pkEmisorId");
            _existeEmisor = false;
        }

        /// <summary>
        /// Carga los datos de la información del Emisor del documento en la
        /// clase.
        /// </summary>
        /// <param name="dbTabla">
        /// Tabla con los datos del Emisor.
        /// </param>
        public void CargarDatosEmisor(DataTable dbTabla)
        {
            // Unlike ObtenerDatosEmisor, this loader does not set the phone, email, certificate,
            // key or session time, so those keep earlier values.
            if (dbTabla.Rows.Count > 0)
            {
                // The direct int cast throws if EmisorId is NULL in the row.
                _id = (int)dbTabla.Rows[0]["EmisorId"]; 
                _rfc = dbTabla.Rows[0]["EmisorRFC"].ToString();
                _nombre = dbTabla.Rows[0]["EmisorNombre"].ToString();
                _calle = dbTabla.Rows[0]["EmisorCalle"].ToString();
                _noExterior = dbTabla.Rows[0]["EmisorNoExterior"].ToString();
                _noInterior = dbTabla.Rows[0]["EmisorNoInterior"].ToString();
                _colonia = dbTabla.Rows[0]["EmisorColonia"].ToString();
                _referencia = dbTabla.Rows[0]["EmisorReferencia"].ToString();
                _localidad = dbTabla.Rows[0]["EmisorLocalidad"].ToString();
                _municipio = dbTabla.Rows[0]["EmisorMunicipio"].ToString();
                _estado = dbTabla.Rows[0]["EmisorEstado"].ToString();
                _pais = dbTabla.Rows[0]["EmisorPais"].ToString();
                _codigoPostal = dbTabla.Rows[0]["EmisorCodigoPostal"].ToString();
                _logo = dbTabla.Rows[0]["Logo"].ToString();
                _imagenLogo = dbTabla.Rows[0]["ImagenLogo"].Equals(DBNull.Value) ? new byte[0] : (byte[])dbTabla.Rows[0]["ImagenLogo"];
                _existeEmisor = true;

                // Obtener los datos fiscales del emisor
                if (!string.IsNullOrEmpty(dbTabla.Rows[0]["RegimenId"].ToString()) || !dbTabla.Rows[0]["RegimenId"].Equals(DBNull.Value))
                {
                    RegimenFiscal regimenFiscal = new RegimenFiscal(Convert.ToInt32(dbTabla.Rows[0]["RegimenId"]));
                    // Replaces any regimes already held with a single regime carrying only the id.
                    this._regimenes = new RegimenFiscal[1] { regimenFiscal };
                }
            }
            else
            {
                _existeEmisor = false;
            }
        }

    } // fin de la clase Emisor
}

////////////////////////////////////////////////////////////////////////////////
// modelo: ExpedidoEn.cs
//
// descripción: contiene los métodos para obtener la información referente al 
// datos del domicilio fiscal, tanto por consulta en tabla como por consulta 
// en XML
///////////////////////////////////////////////////////////////////////////////
namespace CFD
{
    using System;
    using System.Data;
    using System.Text.RegularExpressions;
    using System.Xml;

    /// <summary>
    /// Expedido en.
    /// </summary>    
    public class ExpedidoEn
    {
        #region declaración de variables
        /// <summary>
        /// Objeto utilizado para comunicación con la base de datos.
        /// </summary>
        private DorvaTec.Tools.Database db;

        private int _id;
        private string _calle;
        private string _noExterior;
        private string _noInterior;
        private string _colonia;
        private string _localidad;
        private string _referencia;
        private string _municipio;
        private string _estado;
        private string _pais;
        private string _codigoPostal;
        private string _noTienda;
        private string _nombreTienda;
        #endregion


        /// <summary>
        /// Constructor de la clase Expedido en por omisión.
        /// </summary>        
        public ExpedidoEn()
        {
        }


        /// <summary>
        /// Constructor de la clase Expedido en. Obtiene los datos del Expedido 
        /// en de un comprobante complemento en particular.
        /// </summary>
        /// <param name="strComprobanteId">
        /// Identificador del comprobante complemento a consultar.
        /// </param>        
        public ExpedidoEn(string strComprobanteId)
        {
            // Only the constructors that take an identifier create the database object; the
            // default one leaves it null, so ObtenerDatosExpedidoEnCFDI would fail after it.
            db = new DorvaTec.Tools.Database();
            ObtenerDatosExpedidoEnCFDI(strComprobanteId);
        }


        /// <summary>
        /// Constructor de la clase Expedido en por identificador de expedido en.
        /// </summary>
        /// <param name="intExpedidoEnId">ID del expedido en a consultar</param>
        public ExpedidoEn(int intExpedidoEnId)
        {
            db = new DorvaTec.Tools.Database();
            // When no row matches, every field stays null and IDExpedidoEn stays 0.
            DataTable dbTabla = db.GetTable("SELECT * FROM ExpedidoEn WHERE pkExpedidoEnId = " + intExpedidoEnId.ToString());
            if (dbTabla.Rows.Count > 0)
            {
                _id = intExpedidoEnId;
                _calle = dbTabla.Rows[0]["Calle"].ToString();
                _noExterior = dbTabla.Rows[0]["NoExterior"].ToString();
                _noInterior = dbTabla.Rows[0]["NoInterior"].ToString();
                _colonia = dbTabla.Rows[0]["Colonia"].ToString();
                _localidad = dbTabla.Rows[0]["Localidad"].ToString();
                _referencia = dbTabla.Rows[0]["Referencia"].ToString();
                _municipio = dbTabla.Rows[0]["Municipio"].ToString();
                _estado = dbTabla.Rows[0]["Estado"].ToString();
                _pais = dbTabla.Rows[0]["Pais"].ToString();
                // This table names the postal code column CP.
                _codigoPostal = dbTabla.Rows[0]["CP"].ToString();
            }
        }


        /// <summary>
        /// Obtiene los datos del expedido en de la base de datos para de un 
        /// comprobante complemento en específico.
        /// </summary>
        /// <param name="strComprobanteId">
        /// Identificador del comprobante complemento a consultar.
        /// </param>
        public void ObtenerDatosExpedidoEnCFDI(string strComprobanteId)
        {
            System.Data.DataTable dbTabla;

            System.Collections.Hashtable parametros = new System.Collections.Hashtable();
            parametros.Add("@CfdId", strComprobanteId);

            // Reads row 0 without checking the count, so an empty result throws instead of leaving
            // the fields empty.
            dbTabla = db.GetProcedure("sp_CFD", parametros);

            // Store number and store name are not read from the procedure; they are only filled
            // from XML.
            _calle = dbTabla.Rows[0]["ExpedidoEnCalle"].ToString();
            _noExterior = dbTabla.Rows[0]["ExpedidoEnNoExterior"].ToString();
            _noInterior = dbTabla.Rows[0]["ExpedidoEnNoInterior"].ToString();
            _colonia = dbTabla.Rows[0]["ExpedidoEnColonia"].ToString();
            _localidad = dbTabla.Rows[0]["ExpedidoEnLocalidad"].ToString();
            _referencia = dbTabla.Rows[0]["ExpedidoEnReferencia"].ToString();
            _municipio = dbTabla.Rows[0]["ExpedidoEnMunicipio"].ToString();
            _estado = dbTabla.Rows[0]["ExpedidoEnEstado"].ToString();
            _pais = dbTabla.Rows[0]["ExpedidoEnPais"].ToString();
            _codigoPostal = dbTabla.Rows[0]["ExpedidoEnCP"].ToString();
        }


        /// <summary>
        /// Obtiene los datos del expedido en apartir del un documento XML en
        /// formato CFD 1.2 o 2.0.
        /// </summary>
        /// <param name="cadenaXML">
        /// Cadena con el documento XML del que se cargarán los valores en la
        /// clase.
        /// </param>
        public void ObtenerDatosExpedidoEnXML(string cadenaXML)
        {
            XmlDocument xml = new XmlDocument();
            xml.LoadXml(cadenaXML);
            // As with the issuer, only elements with the literal "cfdi:" prefix are found.
            this.CargarDatosExpedidoEnXML(xml.DocumentElement.GetElementsByTagName("cfdi:ExpedidoEn"));
        }


        /// <summary>
        /// Carga los datos del domicilio fiscal del documento en la
        /// clase.
        /// </summary>
        /// <param name="xmlNodos">
        /// Lista de nodos que contiene los atributos con los datos del 
        /// domicilio fiscal.
        /// </param>
        private void CargarDatosExpedidoEnXML(XmlNodeList xmlNodos)
        {
            // With several matching elements, later ones overwrite earlier values attribute by
            // attribute.
            foreach(XmlNode nodo in xmlNodos)
            {
                if(nodo.Attributes.Count > 0)
                {
                    foreach (XmlAttribute atributo in nodo.Attributes)
                    {
                        AsignarDatosExpedidoEnXML(atributo.Name,
                                                  atributo.Value);
                    }
                }
            }
        } // fin del método CargarDatosExpedidoEnXML


        /// <summary>
        /// Asigna los datos correspondientes al domicilio fiscal de acuerdo a 
        /// el tag indicado.
        /// </summary>
        /// <param name="strTag">
        /// Tag que indica el dato que se asignaŕa en el atributo 
        /// correspondiente.
        /// </param>
        /// <param name="strValue">
        /// Valor que se asignará en el atributo del domicilio fiscal.
        /// </param>
        private void AsignarDatosExpedidoEnXML(string strTag, string strValue)
        {
            // Every value is trimmed and inner whitespace runs collapse to one space, so "Av.\n
            // Juárez" is stored as "Av. Juárez".
            strValue = Regex.Replace(strValue.Trim(), @"\s+", " ");
            // Attribute names are matched case-sensitively; unknown names are ignored.
            switch(strTag.Replace("cfdi:", ""))
            {
                case "calle":                
                    _calle = strValue;                
                break;
                
                case "noInterior":
                    _noInterior = strValue;
                break;
                
                case "noExterior":
                    _noExterior = strValue;
                break;
                
                case "colonia":
                    _colonia = strValue;
                break;
                
                case "localidad":
                    _localidad = strValue;
                    break;
                
                case "municipio":
                    _municipio = strValue;
                break;
                
                case "estado":
                    _estado = strValue;
                break;
                
                case "pais":
                    this._pais = strValue; 
                break;
                
                case "referencia":
                    this._referencia = strValue;
                break;
                
                case "codigoPostal":
                    _codigoPostal = strValue;
                break;

                case "noTienda":
                    _noTienda = strValue;
                break;

                case "nombreTienda":
                    _nombreTienda = strValue;
                break;
            }
        }


        /// <summary>
        /// Asigna o recupera el identificador del expedido en.
        /// </summary>
        public int IDExpedidoEn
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
        /// Asigna o recupera la calle del contribuyente del comprobante.
        /// </summary>
        public string Calle
        {
            get
            {
                return _calle;
            }
            set
            {
                _calle = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la cadena de numero exterior del contribuyente 
        /// del comprobante.
        /// </summary>
        public string NoExterior
        {
            get
            {
                return _noExterior;
            }
            set
            {
                _noExterior = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la cadena del número interior del contribuyente 
        /// del comprobante.
        /// </summary>
        public string NoInterior
        {
            get
            {
                return _noInterior;
            }
            set
            {
                _noInterior = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la colonia del contribuyente del comprobante.
        /// </summary>
        public string Colonia
        {
            get
            {
                return _colonia;
            }
            set
            {
                _colonia = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la localidad del contribuyente del comprobante.
        /// </summary>
        public string Localidad
        {
            get
            {
                return _localidad;
            }
            set
            {
                _localidad = value;
            }
        }


        /// <summary>
        /// Asigna o recupera la referencia del contribuyente del comprobante.
        /// </summary>
        public string Referencia
        {
            get
            {
                return _referencia;
            }
            set
            {
                _referencia = value;
            }
        }


        /// <summary>
        /// Asigna o recupera el municipio del Emisor del comprobante.
        /// </summary>
        public string Municipio
        {
            get
            {
                return _municipio;
            }
            set
            {
                _municipio = value;
            }
        }


        /// <summary>
        /// Asigna o recupera el estado del contribuyente del comprobante.
        /// </summary>
        public string Estado
        {
            get
            {
                return _estado;
            }
            set
            {
                _estado = value;
            }
        }


        /// <summary>
        /// Asigna o recupera el país del contribuyente del comprobante.
        /// </summary>
        public string Pais
        {
            get
            {
                return _pais;
            }
            set
            {
                _pais = value;
            }
        }


        /// <summary>
        /// Asigna o recupera el código postal del contribuyente del comprobante.
        /// </summary>
        public string CodigoPostal
        {
            get
            {
                return _codigoPostal;
            }
            set
            {
                _codigoPostal = value;
            }
        }

        public string NoTienda
        {
            get { return _noTienda; }
            set { _noTienda = value; }
        }

        public string NombreTienda
        {
            get { return _nombreTienda; }
            set { _nombreTienda = value; }
        }

    } // fin de la clase ExpedidoEn
}

/*
 * Describes postal addresses as string properties that XmlSerializer writes as XML attributes with
 * the lowercase names given in each attribute. One base class holds the ten shared address fields.
 * Two subclasses add no members and only carry their own XML type names, while a third adds store
 * number and store name attributes. No property validates or trims, so each setter stores exactly
 * what it receives and each getter returns it unchanged.
 */
namespace AdaptadorCFD
{
    using System;
    using System.Xml.Serialization;


    #region Base
    /// <remarks/>
    [Serializable()]
    [XmlType(TypeName = "t_UbicacionFiscal")]
    public class UbicacionFiscal
    {
        #region Variables
        /// <summary>
        /// Backing fields for the properties below; each starts as null, and XmlSerializer leaves
        /// out an attribute whose string value is null, so address parts that are never set do not
        /// appear in the output.
        /// </summary>
        private String calle;
        private String noExterior;
        private String noInterior;
        private String colonia;
        private String localidad;
        private String referencia;
        private String municipio;
        private String estado;
        private String pais;
        /// <summary>
        /// Kept as a string, so leading zeros in a postal code survive serialization and no numeric
        /// range is checked.
        /// </summary>
        private String codigoPostal;
        #endregion

        #region Propiedades

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("calle")]
        public String Calle
        {
            get
            {
                return this.calle;
            }
            set
            {
                // Null and empty strings are both accepted: null drops the attribute when
                // serializing, while an empty string still writes the attribute with no content.
                this.calle = value;
            }
        }

        /// <remarks/>
        [XmlAttribute("noExterior")]
        public String NoExterior
        {
            get
            {
                return this.noExterior;
            }
            set
            {
                // Exterior and interior numbers are strings, so values containing letters or
                // hyphens pass through intact.
                this.noExterior = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("noInterior")]
        public String NoInterior
        {
            get
            {
                return this.noInterior;
            }
            set
            {
                this.noInterior = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("colonia")]
        public String Colonia
        {
            get
            {
                return this.colonia;
            }
            set
            {
                this.colonia = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("localidad")]
        public String Localidad
        {
            get
            {
                return this.localidad;
            }
            set
            {
                this.localidad = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("referencia")]
        public String Referencia
        {
            get
            {
                return this.referencia;
            }
            set
            {
                this.referencia = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("municipio")]
        public String Municipio
        {
            get
            {
                return this.municipio;
            }
            set
            {
                this.municipio = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("estado")]
        public String Estado
        {
            get
            {
                return this.estado;
            }
            set
            {
                this.estado = value;
            }
        }

        /// <remarks/>
        [XmlAttribute("pais")]
        public String Pais
        {
            get
            {
                return this.pais;
            }
            set
            {
                this.pais = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("codigoPostal")]
        public String CodigoPostal
        {
            get
            {
                return this.codigoPostal;
            }
            set
            {
                this.codigoPostal = value;
            }
        }
        #endregion
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(TypeName = "t_Ubicacion")]
    public class Ubicacion : UbicacionFiscal
    {
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(TypeName = "t_UbicacionReceptorGeneral")]
    public class UbicacionReceptorGeneral : UbicacionFiscal
    {
    }

    /// <remarks/>
    [Serializable()]
    [XmlType(TypeName = "t_Ubicacion")]
    public class UbicacionDotnetXML : UbicacionFiscal
    {
        #region Variables
        /// <summary>
        /// These two fields exist only on this subtype and are written as extra attributes next to
        /// the ten inherited ones.
        /// </summary>
        private String noTienda;
        private String nombreTienda;
        #endregion

        #region Propiedades

        /// <remarks/>
        [XmlAttribute("noTienda")]
        public String NoTienda
        {
            get
            {
                return this.noTienda;
            }
            set
            {
                // Like the inherited setters, this stores the value verbatim, so a store number
                // that looks numeric is still kept as text.
                this.noTienda = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlAttribute("nombreTienda")]
        public String NombreTienda
        {
            get
            {
                return this.nombreTienda;
            }
            set
            {
                this.nombreTienda = value;
            }
        }
        #endregion
    }
    #endregion
}

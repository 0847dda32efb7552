using System;
using System.Xml.Serialization;
using System.Data;


namespace CFD
{
    /// <summary>
    /// complemento IEDU
    /// </summary>
    [XmlTypeAttribute(Namespace="http://www.sat.gob.mx/iedu")]
    [XmlRootAttribute("instEducativas", Namespace="http://www.sat.gob.mx/iedu", IsNullable = false)]
    public class ComplementoIedu
    {
        /// <summary>
        /// Serialized as the version attribute. A database load replaces it with the stored value,
        /// so "1.0" only holds for objects built in code.
        /// </summary>
        private string _version = "1.0";
        /// <summary>
        /// Created on the first database load and reused by later loads on the same instance.
        /// </summary>
        DorvaTec.Tools.Database db;

        private string p;
        private string p_2;
        private string p_3;
        private string p_4;

        /// <summary>
        /// Obtiene o establece la Versión del complemento.
        /// </summary>
        /// 
        [XmlAttribute(AttributeName = "version")]
        public string Version
        {
            get { return _version; }
            set { _version = value; }
        }

        private string _nombreAlumno;
        /// <summary>
        /// Obtiene o establece el Nombre del alumno.
        /// </summary>
        [XmlAttribute(AttributeName = "nombreAlumno")]
        public string NombreAlumno
        {
            get { return _nombreAlumno; }
            set { _nombreAlumno = value; }
        }

        private string _CURP;
        /// <summary>
        /// Obtiene o establece la CURP del alumno.
        /// </summary>
        [XmlAttribute(AttributeName = "CURP")]
        public string CURP
        {
            get { return _CURP; }
            set { _CURP = value; }
        }

        private string _nivelEducativo;
        /// <summary>
        /// Obtiene o establece el Nivel educativo de los estudios que ampara el comprobante.
        /// CATÁLOGO: Preescolar, Primaria, Secundaria, Profesional Técnico, Bachillerato o su Equivalente.
        /// </summary>
        [XmlAttribute(AttributeName = "nivelEducativo")]
        public string NivelEducativo
        {
            get { return _nivelEducativo; }
            set { _nivelEducativo = value; }
        }

        private string _autRVOE;
        /// <summary>
        /// Obtiene o establece el Número de reconocimiento o autorización
        /// .
        /// </summary>
        [XmlAttribute(AttributeName = "autRVOE")]
        public string AutRVOE
        {
            get { return _autRVOE; }
            set { _autRVOE = value; }
        }

        private string _rfcPago;
        /// <summary>
        /// Obtiene o establece el RFC del pagador de las colegiaturas del alumno.
        /// </summary>
        [XmlAttribute(AttributeName = "rfcPago")]
        public string RfcPago
        {
            get { return _rfcPago; }
            set { _rfcPago = value; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ComplementoIedu()
        {

        }

        /// <summary>
        /// Constructor con parametros.
        /// </summary>
        /// <param name="nombreAlumno">Nombre del alumno</param>
        /// <param name="CURP">CURP del alumno</param>
        /// <param name="nivelEducativo">Nombre del nivel educativo</param>
        /// <param name="autRVOE">Número de reconocimiento o autorización. </param>
        /// <param name="rfcPago">RFC del pagador de las colegiaturas del alumno</param>
        public ComplementoIedu(string nombreAlumno, string CURP, string nivelEducativo, string autRVOE, string rfcPago)
        {
            // Version keeps its default of "1.0" here.
            this._nombreAlumno = nombreAlumno;
            this._CURP = CURP;
            this._nivelEducativo = nivelEducativo;
            this._autRVOE = autRVOE;
            this._rfcPago = rfcPago;
        }

        /// <summary>
        /// Loads the data of one invoice concept. When ConceptoIEDU has no row for it, every
        /// attribute but version stays null, and XmlSerializer omits null string attributes.
        /// </summary>
        public ComplementoIedu(int intConceptoComprobanteId)
        {
            ObtenerDatosComplementoIedu(intConceptoComprobanteId);
        }

        public ComplementoIedu(string p, string p_2, string p_3)
        {
            this.p = p;
            this.p_2 = p_2;
            this.p_3 = p_3;
        }

        public ComplementoIedu(string p, string p_2, string p_3, string p_4)
        {
            this.p = p;
            this.p_2 = p_2;
            this.p_3 = p_3;
            this.p_4 = p_4;
        }

        /// <summary>
        /// Se obtiene la información para el complemento Iedu
        /// </summary>
        /// <param name="intConceptoComprobanteId"></param>
        public void ObtenerDatosComplementoIedu(int intConceptoComprobanteId)
        {
            if (db == null)
            {
                db = new DorvaTec.Tools.Database();
            }

            DataTable dtiedu = db.GetTable("SELECT * FROM ConceptoIEDU WHERE fkConceptoComprobanteId = " + intConceptoComprobanteId);

            // Only the first row is used when several share the concept id. ToString on a DBNull
            // column gives an empty string, so a NULL column is written as an empty attribute, not
            // left out.
            if (dtiedu.Rows.Count > 0)
            {
                _version = dtiedu.Rows[0]["Version"].ToString();
                _nombreAlumno = dtiedu.Rows[0]["NombreAlumno"].ToString();
                _CURP = dtiedu.Rows[0]["CURP"].ToString();
                _nivelEducativo = dtiedu.Rows[0]["NivelEducativo"].ToString();
                _autRVOE = dtiedu.Rows[0]["autRVOE"].ToString();
                _rfcPago = dtiedu.Rows[0]["rfcPago"].ToString();
            }
        }
    }
}

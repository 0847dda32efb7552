/*
 * Represents a tax regime stored for an issuer in EmisorRegimenFiscal. It is serialized as XML
 * element RegimenFiscal, with the name in attribute Regimen. Every constructor creates its own
 * Database. A regime can be loaded by key, checked with Exists for a duplicate name within an
 * issuer, and inserted with Add, which stores the generated key in Id.
 */
using System;
using System.Collections.Specialized;
using System.Data.SqlClient;
using System.Data;
using DorvaTec.Tools;
using System.Xml.Serialization;

namespace CFD
{
    [XmlType(Namespace = "http://www.sat.gob.mx/implocal")]
    [XmlRootAttribute(Namespace = "http://www.sat.gob.mx/implocal", ElementName = "RegimenFiscal", IsNullable = false)]
    public class RegimenFiscal
    {
        private Database _db;

        public Int32 Id { get; set; }
        [XmlAttribute(AttributeName = "Regimen")]
        public String Nombre { get; set; }

        public RegimenFiscal()
        {
            _db = new Database();
        }

        public RegimenFiscal(Int32 id, String nombre)
        {
            _db = new Database();
            this.Id = id;
            this.Nombre = nombre;
        }

        /// <summary>
        /// When no row has that key, Id stays 0 and Nombre stays null.
        /// </summary>
        public RegimenFiscal(Int32 id)
        {
            _db = new Database();
            using (SqlCommand scGetRegimen = new SqlCommand("SELECT * FROM EmisorRegimenFiscal WHERE pkEmisorRegimenId = @ID")) {
                scGetRegimen.Parameters.AddWithValue("@ID", id);
                using (DataTable dtRegimen = _db.GetTable(scGetRegimen)) {
                    if (dtRegimen != null && dtRegimen.Rows.Count > 0) {
                        this.Id = Convert.ToInt32(dtRegimen.Rows[0]["pkEmisorRegimenId"]);
                        this.Nombre = dtRegimen.Rows[0]["Nombre"].ToString();
                    }
                }
            }
        }

        /// <summary>
        /// Looks for another row of the same issuer with a case-insensitively equal name, excluding
        /// this Id. For a new regime Id is 0, so the issuer's rows are compared. On a match it
        /// returns true and replaces Id with that row's key, so the object now refers to the
        /// existing row.
        /// </summary>
        public Boolean Exists(Int32 emisorId)
        {
            Boolean exists = false;
            String sql = "SELECT pkEmisorRegimenId [ID] FROM EmisorRegimenFiscal WHERE upper(Nombre) = upper(@NOMBRE) AND fkEmisorId = @EMISOR_ID AND pkEmisorRegimenId != @ID";
            using (SqlCommand scChkReg = new SqlCommand(sql)) {
                scChkReg.Parameters.AddWithValue("@NOMBRE", this.Nombre);
                scChkReg.Parameters.AddWithValue("@EMISOR_ID", emisorId);
                scChkReg.Parameters.AddWithValue("@ID", this.Id);
                using (DataTable dtReg = _db.GetTable(scChkReg))
            {
                    if (dtReg != null && dtReg.Rows.Count > 0 && !dtReg.Rows[0]["ID"].Equals(DBNull.Value) && Convert.ToInt32(dtReg.Rows[0]["ID"]) > 0) {
                        exists = true;
                        this.Id = Convert.ToInt32(dtReg.Rows[0]["ID"]);
                    }
                }
            }

            return exists;
        }

        public void Add(Int32 emisorId)
        {
            NameValueCollection nvar = new NameValueCollection();
            nvar.Add("fkEmisorId", emisorId.ToString());
            nvar.Add("Nombre", this.Nombre);
            nvar.Add("CrBy", emisorId.ToString());
            // CrBy repeats the issuer id, and CrDt is written as day/month/year text in local
            // time.
            nvar.Add("CrDt", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"));

            _db.QuickUpdate("EmisorRegimenFiscal", nvar);

            this.Id = _db.LastIdentity;
        }

    }
}

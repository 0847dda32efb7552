/*
 * Reads and writes rows of the Impuesto table, the taxes set up for one issuer (fkEmisorId). An
 * instance is filled either by primary key or by tax name plus issuer. The other methods each open
 * their own Database and do not depend on the loaded fields: a case-insensitive duplicate check
 * over active rows, a key lookup with the same filter, an insert that always starts active, an
 * update of name, rate and type, and deletions that only clear the Activo flag so the row remains.
 * Of the instance fields, only retornapKImpuestoId writes one, through pKImpuestoId.
 */
using System;
using DorvaTec.Tools;
using System.Data;
using System.Data.SqlClient;

namespace CFD
{
    public class ImpuestoEmisor
    {
        /// <summary>
        /// These fields hold the columns of one Impuesto row; they stay 0 or null when the
        /// parameterless constructor is used.
        /// </summary>
        int _pkImpuestoId;
        int _EmisorId;
        string _Impuesto;
        string _Tasa;
        int _TipoImpuestoId;
        int _Activo;

        public ImpuestoEmisor()
        {

        }

        /// <summary>
        /// Loads the row with this key through GetRowView and copies every column; Activo is read
        /// but not used as a filter, so an inactive tax loads too.
        /// </summary>
        public ImpuestoEmisor(int pkImpuestoId)
        {
            Database db = new Database();
            DataRowView dr = db.GetRowView("SELECT * FROM Impuesto WHERE pkImpuestoId =" + pkImpuestoId);

            _pkImpuestoId = Convert.ToInt32(dr["pkImpuestoId"]);
            _EmisorId = Convert.ToInt32(dr["fkEmisorId"]);
            _Impuesto = Convert.ToString(dr["Impuesto"]);
            _Tasa = Convert.ToString(dr["Tasa"]);
            // Convert.ToInt16 limits the type id to the short range; a larger value throws
            // OverflowException.
            _TipoImpuestoId = Convert.ToInt16(dr["fkTipoImpuestoId"]);
            _Activo = Convert.ToInt32(dr["Activo"]);
                      
        }

        /// <summary>
        /// Matches the exact tax name within one issuer and takes the first row. Inactive rows are
        /// not excluded, and DefaultView[0] throws when nothing matches, so a miss ends in an
        /// exception rather than an empty object.
        /// </summary>
        public ImpuestoEmisor(string Impuesto,int EmisorId)
        {
            Database db = new Database();
            SqlCommand scSql = new SqlCommand("SELECT * FROM Impuesto WHERE fkEmisorId = @emisor and Impuesto = @impuesto");
            scSql.Parameters.AddWithValue("@emisor", EmisorId);
            scSql.Parameters.AddWithValue("@impuesto", Impuesto);
            DataRowView dr = db.GetTable(scSql).DefaultView[0];

            _pkImpuestoId = Convert.ToInt32(dr["pkImpuestoId"]);
            _EmisorId = Convert.ToInt32(dr["fkEmisorId"]);
            _Impuesto = Convert.ToString(dr["Impuesto"]);
            _Tasa = Convert.ToString(dr["Tasa"]);
            _TipoImpuestoId = Convert.ToInt16(dr["fkTipoImpuestoId"]);
            _Activo = Convert.ToInt32(dr["Activo"]);
        }

        public String Impuesto
        {
            get
            {
                return _Impuesto;
            }
            set
            {
                _Impuesto = value;
            }
        }

        public int Activo
        {
            get
            {
                return _Activo;
            }
            set
            {
                _Activo = value;
            }
        }

        public int EmisorId
        {
            get
            {
                return _EmisorId;
            }
            set
            {
                _EmisorId = value;
            }
        }

        public int pKImpuestoId
        {
            get
            {
                return _pkImpuestoId;
            }
            set
            {
                _pkImpuestoId = value;
            }
        }

        /// <summary>
        /// Returns true when at least one active row of the same issuer and tax type has the same
        /// name and rate, compared through UPPER, so name 'iva' with rate '16' matches a stored
        /// 'IVA' with '16'. The rate is compared as text, so '16' and '16.00' are different.
        /// </summary>
        public bool verificarRepetido(string Impuesto, string Tasa, int TipoImpuestoId, int EmisorId)
        {
            bool Existe = false;
            Database db = new Database();
            SqlCommand scSql = new SqlCommand("SELECT * FROM Impuesto WHERE UPPER(Impuesto) = UPPER(@impuesto) AND UPPER(Tasa) = UPPER(@tasa) AND fkTipoImpuestoId = @tipoImpuestoId AND fkEmisorId = @emisor AND Activo = 1");
            scSql.Parameters.AddWithValue("@impuesto", Impuesto);
            scSql.Parameters.AddWithValue("@tasa", Tasa);
            scSql.Parameters.AddWithValue("@tipoImpuestoId", TipoImpuestoId);
            scSql.Parameters.AddWithValue("@emisor", EmisorId);

            DataTable dt = db.GetTable(scSql);

            if (dt.Rows.Count == 0)
            {
                return Existe;
            }
            else
            {
                return true ;
            }
        }

        /// <summary>
        /// Uses the same filter as verificarRepetido and returns 0 when no active row matches;
        /// otherwise it stores the first matching key in pKImpuestoId and returns it. The local
        /// DataTable named _pkImpuestoId hides the field, so the field changes only through the
        /// property setter.
        /// </summary>
        public int retornapKImpuestoId(string Impuesto, string Tasa, int TipoImpuestoId, int EmisorId)
        {
            Database db = new Database();
            DataTable dt = new DataTable();
            SqlCommand scSql = new SqlCommand("SELECT * FROM Impuesto WHERE UPPER(Impuesto) = UPPER(@impuesto) AND UPPER(Tasa) = UPPER(@tasa) AND fkTipoImpuestoId = @tipoImpuestoId AND fkEmisorId = @emisor AND Activo = 1");
            scSql.Parameters.AddWithValue("@impuesto", Impuesto);
            scSql.Parameters.AddWithValue("@tasa", Tasa);
            scSql.Parameters.AddWithValue("@tipoImpuestoId", TipoImpuestoId);
            scSql.Parameters.AddWithValue("@emisor", EmisorId);

            DataTable _pkImpuestoId = db.GetTable(scSql);

            if (_pkImpuestoId.Rows.Count == 0)
            {
                return 0;
            }
            else {
                dt = db.GetTable(scSql);
                if (dt.Rows.Count > 0)
                {
                    this.pKImpuestoId = Convert.ToInt32(dt.Rows[0]["pkImpuestoId"]);
                }

                return this.pKImpuestoId;
            }
        }

        /// <summary>
        /// Inserts a row with Activo fixed at 1 and returns true, without checking for duplicates
        /// itself. Any exception is caught and reported only as false.
        /// </summary>
        public bool AgregarImpuesto(string Impuesto, string Tasa, int TipoImpuestoId, int EmisorId)
        {
            Database db = new Database();

            try
            {
                SqlCommand scSql = new SqlCommand("INSERT INTO Impuesto (fkEmisorId, Impuesto, Tasa, fkTipoImpuestoId, Activo) values (@emisor, @impuesto, @tasa, @tipoImpuestoId, 1)");
                scSql.Parameters.AddWithValue("@impuesto", Impuesto);
                scSql.Parameters.AddWithValue("@tasa", Tasa);
                scSql.Parameters.AddWithValue("@tipoImpuestoId", TipoImpuestoId);
                scSql.Parameters.AddWithValue("@emisor", EmisorId);

                db.GetTable(scSql);

                return true;
            }
            catch (Exception)
            {

                return false;
            }

        }
        /// <summary>
        /// Soft-deletes by setting Activo to 0 on the row with both this key and this issuer. The
        /// row stays in the table but no longer appears in lookups that filter on Activo = 1. A
        /// failure rolls back and returns false.
        /// </summary>
        public bool BorrarImpuesto(int pkImpuestoId, int EmisorId)
        {
            Database db = new Database();

            try
            {

                db.BeginTransaction();
                string strSql = "Update Impuesto set Activo = 0 where fkEmisorId = " + EmisorId + " and pkImpuestoId = '" + pkImpuestoId + "'";
                db.BeginTransaction();
                db.ExecuteTransaction(strSql);
                db.Commit();

                return true;
            }
            catch (Exception)
            {
                db.RollBack();
                return false;
            }
        }

        /// <summary>
        /// Same soft delete without the issuer condition; the key alone selects the row.
        /// </summary>
        public bool BorrarImpuesto(int pkImpuestoId)
        {
            Database db = new Database();

            try
            {

                db.BeginTransaction();
                string strSql = "Update Impuesto set Activo = 0 where pkImpuestoId = '" + pkImpuestoId + "'";
                db.BeginTransaction();
                db.ExecuteTransaction(strSql);
                db.Commit();

                return true;
            }
            catch (Exception)
            {
                db.RollBack();
                return false;
            }
        }

        /// <summary>
        /// Overwrites name, rate and tax type of the row with this key, leaves issuer and Activo
        /// unchanged, and makes no duplicate check. Any exception gives false.
        /// </summary>
        public bool ModificarImpuesto(string Impuesto, string Tasa, int TipoImpuestoId,int pkImpuestoId)
        {
            Database db = new Database();

            try
            {
                SqlCommand scSql = new SqlCommand("Update Impuesto set Impuesto = @impuesto, Tasa = @tasa, fkTipoImpuestoId = @tipoImpuestoId where pKImpuestoId = @impuestoId");
                scSql.Parameters.AddWithValue("@impuesto", Impuesto);
                scSql.Parameters.AddWithValue("@tasa", Tasa);
                scSql.Parameters.AddWithValue("@tipoImpuestoId", TipoImpuestoId);
                scSql.Parameters.AddWithValue("@impuestoId", pkImpuestoId);
                
                db.GetTable(scSql);

                return true;
            }
            catch (Exception)
            {

                return false;
            }
        }



    }
}

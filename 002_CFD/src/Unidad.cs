/*
 * Reads and maintains rows of the Unidades table, where each unit belongs to one emisor
 * (fkEmisorId) and carries an Activo flag of 1 or 0. The constructors fill the four fields from
 * one row, found either by key or by exact name plus emisor, and the properties expose those
 * fields. Each public method opens its own Database object and works directly on the table: it
 * looks up an active unit by name without regard to case, inserts an active unit, deactivates one
 * by name or by key, or renames one by key. Deleting only sets Activo to 0, so deactivated rows
 * stay in the table but drop out of the active-only lookups.
 */
using System;
using DorvaTec.Tools;
using System.Data.SqlClient;
using System.Data;

namespace CFD
{
    public class Unidad
    {
        /// <summary>
        /// _Activo mirrors the Activo column, which the SQL in this class sets to 1 on insert and
        /// to 0 on deletion.
        /// </summary>
        private int _pKUnidadId, _EmisorId, _Activo;
        private string _UnidadNombre;

        public Unidad() { }
        /// <summary>
        /// Loads the row whose pkUnidadId matches, without filtering on Activo, so an inactive unit
        /// loads too.
        /// </summary>
        public Unidad(int pKUnidadId)
        {
            Database dsql = new Database();
            DataRowView registro = dsql.GetRowView("SELECT * FROM Unidades WHERE pkUnidadId =" + pKUnidadId.ToString());
            this._pKUnidadId = Convert.ToInt32(registro["pkUnidadId"]);
            this._EmisorId = Convert.ToInt32(registro["fkEmisorId"]);
            this._UnidadNombre = Convert.ToString(registro["Unidad"]);
            this._Activo = Convert.ToInt32(registro["Activo"]);
        }
        /// <summary>
        /// Matches the name exactly as stored and ignores Activo, unlike verificarRepetido and
        /// retornapKUnidadId, which compare upper-cased names among active rows only.
        /// </summary>
        public Unidad(string UnidadNombre, int EmisorId)
        {
            Database dsql = new Database();
            // Single quotes in the name are doubled to keep the SQL literal well formed, so Kg's
            // is written as Kg''s inside the quotes.
            DataRowView registro = dsql.GetRowView("SELECT * FROM Unidades WHERE fkEmisorId =" + EmisorId.ToString() + " and Unidad='" + UnidadNombre.ToString().Replace("'", "''") + "'");
            this._pKUnidadId = Convert.ToInt32(registro["pkUnidadId"]);
            this._EmisorId = Convert.ToInt32(registro["fkEmisorId"]);
            this._UnidadNombre = Convert.ToString(registro["Unidad"]);
            this._Activo = Convert.ToInt32(registro["Activo"]);
        }

        #region propiedades
        public string UnidadNombre
        {
            get { return _UnidadNombre; }
            set { this._UnidadNombre = value; }
        }

        public int Activo
        {
            get { return _Activo; }
            set { this._Activo = value; }
        }


        public int EmisorId
        {
            get { return _EmisorId; }
            set { this._EmisorId = value; }
        }


        public int pKUnidadId
        {
            get { return _pKUnidadId; }
            set { this._pKUnidadId = value; }
        }
        #endregion

        // MÉTODOS....
        // ... verifica si una unidad ya existe y esta activa
        public  bool verificarRepetido(string UnidadNombre, int EmisorId)
        {
            Database dSql = new Database();

            // consulta verifica si existe dato previo ingresado y activado.
            SqlCommand sql = new SqlCommand("SELECT * FROM Unidades WHERE UPPER(Unidad) = UPPER(@unidad) AND fkEmisorId = @emisor AND Activo = 1");
            // Both sides are upper-cased, so if an emisor has an active unit KG, the names kg and
            // Kg also count as repeated; inactive rows are skipped, so a deleted name is not
            // reported.
            sql.Parameters.AddWithValue("@unidad", UnidadNombre);
            sql.Parameters.AddWithValue("@emisor", EmisorId);

            // si la unidad no existe retorna falso.
            if (dSql.GetTable(sql).Rows.Count==0) 
                {return false; }
            // si la uniada ya existe y esta activa, retorna verdadero.
            else {return true;}
        }

        // ... obtiene el ID de la UNIDAD tomando su nombre y el emisor.
        public  int retornapKUnidadId(string UnidadNombre,int emisorId)
        {
            // Returns 0 when no active unit matches; otherwise it stores the first matching row's
            // key in the pKUnidadId property and returns it, so the instance's own key changes as
            // a side effect.
            Database dsql = new Database();
            DataTable dtbl = new DataTable();
            
            SqlCommand cmdsql = new SqlCommand("SELECT * FROM Unidades WHERE UPPER(Unidad) = UPPER(@unidad) AND fkEmisorId = @emisor AND Activo = 1");
            cmdsql.Parameters.AddWithValue("@unidad", UnidadNombre);
            cmdsql.Parameters.AddWithValue("@emisor", emisorId);

            // si la unidad no existe retorna cero.
            if (dsql.GetTable(cmdsql).Rows.Count == 0)              
                { return 0; }

            // The same command runs a second time to fetch the rows; the earlier call only decided
            // the zero case.
            dtbl = dsql.GetTable(cmdsql);
            if (dtbl.Rows.Count > 0)            
                {pKUnidadId = Convert.ToInt32(dtbl.Rows[0]["pkUnidadId"]); }

            return pKUnidadId;
        }

        // ... método el cual agrega una nueva unidad
        public  bool AgregarUnidad(string UnidadNombre, int EmisorId)
        {
            // New units are inserted with Activo = 1. No check for an existing active unit with
            // the same name happens here; verificarRepetido answers that. Any exception yields
            // false instead of propagating.
            Database dSql = new Database();
            try
            {
                // consulta para agregar unidad.
                SqlCommand sql = new SqlCommand("INSERT INTO Unidades (fkEmisorId, Unidad, Activo) values (@emisor, @unidad, 1)");
                sql.Parameters.AddWithValue("@unidad", UnidadNombre);
                sql.Parameters.AddWithValue("@emisor", EmisorId);

                // ejecuta la consulta se agrega a SQL.
                dSql.GetTable(sql);
                return true;
            }
            catch (Exception xe)            
                {return false;}            
        }

        public  bool BorrarUnidad(string UnidadNombre, int EmisorId)
        {
            // Deactivates rather than removes: every row of that emisor with exactly this name
            // gets Activo = 0, inside a transaction that is committed on success and rolled back
            // on any exception, which returns false. A null name is treated as an empty string.
            Database dsql = new Database();
            try
            {
                dsql.BeginTransaction();
                // Proceso de eliminación de unidad por nombre y emisor.
                string SQL = "Update Unidades set Activo = 0 where fkEmisorId = " + EmisorId.ToString() + " and Unidad = '" + (UnidadNombre ?? "").Replace("'", "''") + "'";

                // sql transaction,
                dsql.BeginTransaction();
                dsql.ExecuteTransaction(SQL);
                dsql.Commit();
                return true;
            }
            catch (Exception xe)
            {
                dsql.RollBack();               
                return false;
            }
        }

        public  bool BorrarUnidad(string pKUnidadId)
        {
            // The same deactivation, keyed by pKUnidadId. The key arrives as a string and is
            // compared as a quoted literal, and null becomes an empty string.
            Database dsql = new Database();
            try
            {
                dsql.BeginTransaction();
                // Proceso de eliminación de unidad por su identificador.
                string SQL = "Update Unidades set Activo = 0 where pKUnidadId = '" + (pKUnidadId ?? "").Replace("'", "''") + "'";

                // sql transaction,
                dsql.BeginTransaction();
                dsql.ExecuteTransaction(SQL);
                dsql.Commit();
                return true;
            }
            catch (Exception xe)
            {
                dsql.RollBack();
                return false;
            }
        }

        // ... método que modifica una unidad.
        public  bool ModificarUnidad(string pKUnidadId, string UnidadNombre)
        {
            // Only the Unidad name column changes; the emisor and Activo stay as they are, and the
            // new name is not compared with other units' names. Any exception yields false.
            Database dSql = new Database();
            try
            {
                // Consulta modificación de unidad.
                SqlCommand sql = new SqlCommand("Update Unidades set Unidad = @unidad where pKUnidadId = @unidadid");
                sql.Parameters.AddWithValue("@unidad", UnidadNombre);
                sql.Parameters.AddWithValue("@unidadid", pKUnidadId);

                //ejecuta la consulta
                dSql.GetTable(sql);
                return true;
            }
            catch (Exception xe)            
                {return false;}
        } 

    } // end Class
} // end Namesapace

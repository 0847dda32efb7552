/*
 * Loads, looks up, adds, renames and soft-deletes rows of the ClasificacionDeGastos table, each
 * row tied to one emisor through fkEmisorId. The constructors copy one row into the four fields,
 * found either by key or by emisor and text. Each instance method opens its own
 * DorvaTec.Tools.Database and reports the outcome as a bool or an id instead of throwing. Deletion
 * sets Activo to 0 and keeps the row, and the duplicate check and id lookup consider only active
 * rows, compared case-insensitively.
 */
using System;
using System.Data;
using System.Data.SqlClient;


namespace CFD
{
    /// <summary>
    /// Holds one classification row; an instance built with the parameterless constructor has zero
    /// ids and null text until its properties are set or a lookup fills them.
    /// </summary>
    public class ClasificacionDeGasto
    {
        private int _pkClasificacionDeGastoId;
        private int _EmisorId;
        private string _Clasificacion;
        /// <summary>
        /// Stored as an int flag where 1 means active and 0 means deactivated by
        /// BorrarClasificacion.
        /// </summary>
        private int _Activo;

        public ClasificacionDeGasto()
        {
        }

        /// <summary>
        /// Finds the row whose primary key equals the argument, which is written into the SQL as a
        /// plain number.
        /// </summary>
        public ClasificacionDeGasto(int pKImpuestoId)
        {
            DataRowView drGasto = new DorvaTec.Tools.Database().GetRowView("SELECT * FROM ClasificacionDeGastos " +
                                                                   "WHERE pkClasificacionDeGastoId =" + pKImpuestoId
                                                                   );
            // No matching row leaves the fields empty.
            if (drGasto == null) return;

            _pkClasificacionDeGastoId = Convert.ToInt32(drGasto["pkClasificacionDeGastoId"]);
            _EmisorId = Convert.ToInt32(drGasto["fkEmisorId"]);
            _Clasificacion = Convert.ToString(drGasto["Clasificacion"]);
            _Activo = Convert.ToInt32(drGasto["Activo"]);
        }

        /// <summary>
        /// Finds the row matching both emisor and text, with single quotes doubled so a text like
        /// Gasto's becomes Gasto''s inside the literal; unlike verificarRepetido this query has no
        /// Activo filter, so it can load a deactivated row.
        /// </summary>
        public ClasificacionDeGasto(string Clasificacion, int EmisorId)
        {
            DataRowView drGasto = new DorvaTec.Tools.Database().GetRowView("SELECT * FROM ClasificacionDeGastos " +
                                                                   "WHERE fkEmisorId =" + EmisorId + " " +
                                                                   "and Clasificacion='" + Clasificacion.Replace("'", "''") + "'");
            // A null row view means no match, and the fields keep their defaults of 0 and null.
            if (drGasto == null) return;

            _pkClasificacionDeGastoId = Convert.ToInt32(drGasto["pkClasificacionDeGastoId"]);
            _EmisorId = Convert.ToInt32(drGasto["fkEmisorId"]);
            _Clasificacion = Convert.ToString(drGasto["Clasificacion"]);
            _Activo = Convert.ToInt32(drGasto["Activo"]);
        }

        public string Clasificacion
        {
            get { return _Clasificacion; }
            set { _Clasificacion = value; }
        }

        public int Activo
        {
            get { return _Activo; }
            set { _Activo = value; }
        }

        public int EmisorId
        {
            get { return _EmisorId; }
            set { _EmisorId = value; }
        }

        public int pkClasificacionDeGastoId
        {
            get { return _pkClasificacionDeGastoId; }
            set { _pkClasificacionDeGastoId = value; }
        }

        /// <summary>
        /// Indica si ya existe una clasificacion activa con el mismo texto para el emisor.
        /// </summary>
        /// <param name="Clasificacion">Texto de la Clasificacion</param>
        /// <returns>true, cuando ya exista la clase</returns>
        public bool verificarRepetido(string Clasificacion, int EmisorId)
        {
            DorvaTec.Tools.Database db = new DorvaTec.Tools.Database();

            // UPPER on both sides makes the match case-insensitive, so Viaticos and VIATICOS count
            // as the same text; only rows with Activo = 1 are considered, so the text of a
            // deactivated row can be added again.
            SqlCommand cmd = new SqlCommand("SELECT * FROM ClasificacionDeGastos " +
                                            "WHERE UPPER(Clasificacion) = UPPER(@clasificacion) " +
                                            "AND fkEmisorId = @emisor AND Activo = 1");

            cmd.Parameters.AddWithValue("@clasificacion", Clasificacion);
            cmd.Parameters.AddWithValue("@emisor", EmisorId);

            // One or more matching rows count as a repeat.
            if (db.GetTable(cmd).Rows.Count == 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns the key of an active case-insensitive match, or 0 when there is none; on a match
        /// the key is also stored in pkClasificacionDeGastoId, while with no match that property
        /// keeps its previous value.
        /// </summary>
        public int retornapKClasificacionDeGastosId(string Clasificacion, int EmisorId)
        {
            DorvaTec.Tools.Database db = new DorvaTec.Tools.Database();
            DataTable dtClasificacion = new DataTable();

            SqlCommand cmd = new SqlCommand("SELECT * FROM ClasificacionDeGastos " +
                                            "WHERE UPPER(Clasificacion) = UPPER(@clasificacion) " +
                                            "AND fkEmisorId = @emisor AND Activo = 1");

            cmd.Parameters.AddWithValue("@clasificacion", Clasificacion);
            cmd.Parameters.AddWithValue("@emisor", EmisorId);

            if (db.GetTable(cmd).Rows.Count == 0)
            {
                return 0;
            }
            else
            {
                // Rows[0] is taken, so when several active rows match, the first row returned
                // wins.
                dtClasificacion = db.GetTable(cmd);
                if (dtClasificacion.Rows.Count > 0)
                {
                    pkClasificacionDeGastoId = Convert.ToInt32(dtClasificacion.Rows[0]["pkClasificacionDeGastoId"]);
                }
            }
            // Returns the property rather than a local, so the key found above also stays on the
            // instance.
            return pkClasificacionDeGastoId;
        }

        /// <summary>
        /// Agrega la clasificacion
        /// </summary>
        /// <param name="Clasificacion">Texto de la Clasificacion</param>
        /// <param name="EmisorId">Emisor el Clasificacion</param>
        /// <returns></returns>
        public bool AgregarClasificacion(string Clasificacion, int EmisorId)
        {
            DorvaTec.Tools.Database db = new DorvaTec.Tools.Database();
            try
            {
                // New rows always start active with Activo = 1, and the key column is left out of
                // the insert list.
                SqlCommand cmd = new SqlCommand("INSERT INTO ClasificacionDeGastos (fkEmisorId, Clasificacion, Activo) " +
                                              "values (@emisor, @clasificacion, 1)");

                cmd.Parameters.AddWithValue("@clasificacion", Clasificacion);
                cmd.Parameters.AddWithValue("@emisor", EmisorId);

                // GetTable runs the insert here; any exception it throws becomes a false result.
                db.GetTable(cmd);

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Borra la clasificacion de gasto
        /// </summary>
        /// <param name="pkClasificacionDeGastoId">ID del concepto de gasto</param>
        /// <param name="EmisorId">ID del emisor</param>
        /// <returns></returns>
        public bool BorrarClasificacion(int pkClasificacionDeGastoId, int EmisorId)
        {
            DorvaTec.Tools.Database db = new DorvaTec.Tools.Database();
            try
            {
                db.BeginTransaction();

                // Soft delete: the row remains but Activo becomes 0, so verificarRepetido and
                // retornapKClasificacionDeGastosId stop finding it; the emisor condition limits
                // the change to rows of that emisor.
                string strSql = "Update ClasificacionDeGastos set Activo = 0 " +
                                "where fkEmisorId = " + EmisorId + " and pkClasificacionDeGastoId = '" + pkClasificacionDeGastoId + "'";

                db.BeginTransaction();
                db.ExecuteTransaction(strSql);
                db.Commit();

                return true;
            }
            catch (Exception)
            {
                // Any failure rolls the transaction back and is reported as false instead of being
                // thrown.
                db.RollBack();
                return false;
            }
        }


        /// <summary>
        /// Same soft delete without the emisor condition, so the key is deactivated whichever
        /// emisor owns it.
        /// </summary>
        public bool BorrarClasificacion(int pkClasificacionDeGastoId)
        {
            DorvaTec.Tools.Database db = new DorvaTec.Tools.Database();
            try
            {
                db.BeginTransaction();

                string strSql = "Update ClasificacionDeGastos set Activo = 0 " +
                                "where pkClasificacionDeGastoId = '" + pkClasificacionDeGastoId + "'";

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
        /// Modifica la clasificacion
        /// </summary>
        /// <param name="Clasificacion">Texto de la Clasificacion</param>
        /// <param name="pkClasificacionDeGastoId">KeyValue de la Clasificacion</param>
        /// <returns></returns>
        public bool ModificarClasificacion(string Clasificacion, int pkClasificacionDeGastoId)
        {
            DorvaTec.Tools.Database db = new DorvaTec.Tools.Database();
            try
            {
                // Renames by key only; Activo and the emisor are left untouched, so a deactivated
                // row stays inactive after a rename.
                SqlCommand cmd = new SqlCommand("Update ClasificacionDeGastos set Clasificacion = @clasificacion " +
                                              "where pkClasificacionDeGastoId = @pkClasificacionDeGastoId");

                cmd.Parameters.AddWithValue("@clasificacion", Clasificacion);
                cmd.Parameters.AddWithValue("@pkClasificacionDeGastoId", pkClasificacionDeGastoId);

                db.GetTable(cmd);

                return true;
            }
            catch (Exception)
            {
                // The exception is swallowed, and callers only see false.
                return false;
            }
        }
    }
}

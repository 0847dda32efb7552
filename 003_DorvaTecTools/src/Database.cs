/*
 * Wraps ADO.NET access to SQL Server: queries are filled into DataTables, DataSets or views. A
 * table read with IsForUpdate keeps its adapter in _adapter, so a later UpdateTable can write the
 * table's changes back, and OnTableRowUpdated copies each new identity into the row's first column
 * and into LastIdentity. BeginTransaction opens one connection and transaction, which
 * CommonGetTable and ExecuteTransaction reuse until Commit or RollBack closes it, while GetDataSet
 * and the procedure and bulk-copy methods open connections of their own. Static helpers turn loose
 * values into strings, numbers and dates, and most failures are rethrown as DotNetException
 * carrying only the original message.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Collections;
using System.Collections.Specialized;
using System.Text.RegularExpressions;

using System.IO;

using System.Diagnostics;

namespace DorvaTec.Tools
{
	/// <summary>
	/// Summary description for Database.
	/// </summary>
	public class Database
	{
		/// <summary>
		/// The first parameterless construction, while the shared string is still empty, loads it
		/// from Config under the name in MainConnection; later instances reuse it. Each instance
		/// copies it at construction, so a later change to ConnectionString affects only instances
		/// created afterwards.
		/// </summary>
		public Database()
		{
			Config cnf = new Config();
			if (_connectionString == string.Empty) _connectionString = cnf.GetConnectionString (MainConnection);
			_instanceConnectionString = _connectionString;
		}

		/// <summary>
		/// Uses connectionString for this instance only; the shared ConnectionString is left as it is.
		/// </summary>
		public Database(string connectionString)
		{
			_instanceConnectionString = connectionString;
		}

        /// <summary>
        /// Name handed to Config.GetConnectionString when the shared connection string is first
        /// loaded.
        /// </summary>
        private static string MainConnection = "main";

        /// <summary>
        /// Shared by all instances; empty means not yet loaded, and either the parameterless
        /// constructor or the ConnectionString setter fills it.
        /// </summary>
        private static string _connectionString = string.Empty;

		/// <summary>
		/// The connection string that every method of this instance opens connections with.
		/// </summary>
		private string _instanceConnectionString;

		/// <summary>
		/// Setting this before the first parameterless construction skips the Config lookup,
		/// because the constructor loads only while the value is empty.
		/// </summary>
		public static string ConnectionString
		{
			get { return _connectionString; }
			set { _connectionString = value; }
		}

		/// <summary>
		/// Set by BeginTransaction and used by CommonGetTable and ExecuteTransaction while
		/// _sqlTransaction is not null.
		/// </summary>
		private SqlConnection _sqlConnection;
		/// <summary>
		/// Adapter of the most recent IsForUpdate read; each such read replaces it, so UpdateTable
		/// writes through whichever table was read for update last.
		/// </summary>
		private SqlDataAdapter _adapter;
		/// <summary>
		/// Non-null only between BeginTransaction and a successful Commit or RollBack; its presence
		/// switches reads onto _sqlConnection.
		/// </summary>
		private SqlTransaction _sqlTransaction;

		/// <summary>
		/// Returns a Table. This should be used for queries that are not updated.
		/// </summary>
		/// <param name="query">Query Text</param>
		/// <returns>Table with Rows</returns>
		public DataTable GetTable (string query)
		{
			SqlCommand cmd = new SqlCommand(query);
			return CommonGetTable(cmd, true);
		}

		/// <summary>
		/// With IsForUpdate false the read uses a local adapter and leaves _adapter as it was.
		/// </summary>
		public DataTable GetTable (string query, bool IsForUpdate)
		{
			SqlCommand cmd = new SqlCommand(query);
			return CommonGetTable(cmd, IsForUpdate);
		}
        
		/// <summary>
		/// The command's text and parameters are used as given, but its connection is replaced, as
		/// in the other overloads.
		/// </summary>
		public DataTable GetTable (SqlCommand command)
		{
			return CommonGetTable(command, true);
		}

		/// <summary>
		/// Fills a new table from command: an update read builds and keeps an adapter with a
		/// command builder, and a plain read uses a throwaway adapter; both run inside the open
		/// transaction when there is one.
		/// </summary>
		public DataTable CommonGetTable (SqlCommand command, bool IsForUpdate)
		{
			DataTable table = new DataTable();
			// Inside a transaction the command runs on the transaction's connection, which Commit
			// or RollBack closes.
			command.Connection = _sqlTransaction != null ? _sqlConnection : new SqlConnection (_instanceConnectionString);

			if (IsForUpdate)
			{
				_adapter = new SqlDataAdapter (command);
                
				// Outside a transaction the builder derives the insert, update and delete commands
				// from the select command when UpdateTable runs Update.
				SqlCommandBuilder cmdBuilder = new SqlCommandBuilder(_adapter);
                
				if (_sqlTransaction != null)
				{
					// The builder makes its commands only when asked, from the select command, which
					// must be in the transaction first; they are asked for here so that they join it.
					_adapter.SelectCommand.Transaction = _sqlTransaction;
					_adapter.UpdateCommand = cmdBuilder.GetUpdateCommand();
					_adapter.InsertCommand = cmdBuilder.GetInsertCommand();
					_adapter.DeleteCommand = cmdBuilder.GetDeleteCommand();
					_adapter.UpdateCommand.Transaction = _sqlTransaction;
					_adapter.InsertCommand.Transaction = _sqlTransaction;
					_adapter.DeleteCommand.Transaction = _sqlTransaction;
				}
				
				try
				{
					// Records identities of inserted rows during UpdateTable.
					_adapter.RowUpdated += new SqlRowUpdatedEventHandler(OnTableRowUpdated);
				}
				catch (Exception e)
				{
                    Trace.WriteLine(e.Message);
				}

				try 
				{
					// Fill opens a closed connection itself and closes it again; inside a
					// transaction the connection is already open and stays open.
					_adapter.Fill (table);
				}
				catch (Exception e)
				{
					Trace.WriteLine(e.Message);
					// Only the message is carried over; the original exception type and stack are
					// not kept.
					throw new DotNetException(e.Message);
				}
				finally
				{
					// Inside a transaction the connection is left open for later commands; only
					// Commit or RollBack closes it.
					if (_sqlTransaction == null && command.Connection.State == ConnectionState.Open) command.Connection.Close();
				}
			}
			else
			{
				// A local adapter, so a read-only query between an update read and UpdateTable
				// doesn't replace _adapter.
				SqlDataAdapter adapter = new SqlDataAdapter (command);
				if (_sqlTransaction != null) 
				{
					adapter.SelectCommand.Transaction = _sqlTransaction;
				}

				try
				{
					adapter.Fill (table);
				}
				catch (Exception e)
				{
					Trace.WriteLine(e.Message);
					throw new DotNetException(e.Message);
				}
				finally
				{
					if (_sqlTransaction == null && command.Connection.State == ConnectionState.Open) command.Connection.Close();
				}
			}

			return table;
		}

		/// <summary>
		/// Always opens a connection of its own, so the open transaction, if any, takes no part; an
		/// update read still replaces _adapter.
		/// </summary>
		public DataSet GetDataSet (string query, bool IsForUpdate)
		{
			DataSet dataSet = new DataSet();

			SqlCommand command = new SqlCommand (query);
			command.Connection = new SqlConnection (_instanceConnectionString);

			if (IsForUpdate)
			{
				_adapter = new SqlDataAdapter (command);

				SqlCommandBuilder cmdBuilder = new SqlCommandBuilder(_adapter);
				try
				{
					_adapter.RowUpdated += new SqlRowUpdatedEventHandler(OnTableRowUpdated);
				}
				catch (Exception e)
				{
					Trace.WriteLine(e.Message);
				}
				try
				{
					_adapter.Fill (dataSet);
				}
				catch (Exception e)
				{
					Trace.WriteLine(e.Message);
					throw new DotNetException(e.Message);
				}
			}
			else
			{
				SqlDataAdapter adapter = new SqlDataAdapter (command);
				try 
				{
					adapter.Fill (dataSet);					
				}
				catch (Exception e)
				{
					Trace.WriteLine(e.Message);
					throw new DotNetException(e.Message);
				}
			}

			// Fill has normally closed the connection already; this closes it if it is still open.
			if (command.Connection.State == ConnectionState.Open) command.Connection.Close();
			return dataSet;
		}

		/// <summary>
		/// Identity of the last row inserted through the adapter, or 0 when none was read.
		/// </summary>
		private int _lastID;

		public int LastIdentity
		{
			get { return _lastID; }
		}

		private  void OnTableRowUpdated (object sender, 
			SqlRowUpdatedEventArgs args)
		{
			int lastIdentity = 0;
			SqlCommand scopeCommand = new SqlCommand ("SELECT @@IDENTITY", args.Command.Connection);
			scopeCommand.Transaction = args.Command.Transaction;

			if (args.StatementType == StatementType.Insert) 
			{
				try 
				{
					lastIdentity = NotNullInt (scopeCommand.ExecuteScalar());
				}
				catch (Exception e)
				{
					Trace.WriteLine(e.Message);
					_lastID = 0;
				}
						
				if (lastIdentity > 0) 
				{
					// Assumes the identity is the table's first column; a result of 0 leaves the
					// row unchanged.
					args.Row[0] = lastIdentity;
				}

				_lastID = lastIdentity;
			}
		}

		/// <summary>
		/// Reads without keeping an adapter, so a pending UpdateTable is unaffected.
		/// </summary>
		public DataView GetView (string query)
		{
			DataTable table = new DataTable();
			table = GetTable (query, false);
			DataView view = new DataView (table);
			return view;
		}

		/// <summary>
		/// First column of the first row as text, or empty when no row comes back; a DBNull value
		/// also gives empty, as DBNull.ToString is empty.
		/// </summary>
		public string GetOne (string query)
		{
			DataView dataView = GetView (query);
			if (dataView.Count > 0 && dataView[0][0] != null)
			{
				return dataView[0][0].ToString();
			}

			return string.Empty;
		}

		/// <summary>
		/// Null when the query returns no rows.
		/// </summary>
		public DataRowView GetRowView (string query)
		{
			DataView dataView = GetView (query);
			if (dataView.Count > 0) 
			{
				return dataView[0];
			}
			return null;
		}
		
		/// <summary>
		/// Writes the table's changes through _adapter, so the table must come from the latest
		/// update read; the return value is the number of rows changed.
		/// </summary>
		public int UpdateTable (DataTable table)
		{
			try
			{
				return _adapter.Update (table);
			}
			catch (Exception e) 
			{
				throw new DotNetException("No se puede actualizar o agregar, revise su formulario. (" + e.Message + ")");
			}
		}

		/// <summary>
		/// This is the default table of the form. DO NOT change it because this is used to check the fields available 
		/// </summary>
		/// <param name="tableName">Name of the table</param>
		/// <param name="input">Posted data</param>
		public void QuickUpdate (string tableName, NameValueCollection input)
		{
			// Saves posted form values into one row: it finds the table's primary key column,
			// reads the row whose key matches the posted value or starts a new one, sets its
			// fields from input and writes it back. A missing or empty key value gives Id 0, which
			// matches no row, so the save becomes an insert.
			DataTable table = new DataTable();

            SqlCommand cmd = new SqlCommand(); 
			cmd.Connection = new SqlConnection(_instanceConnectionString); 
            
			string pk = string.Empty;
			DataRow row;
			int Id = 0; 
			
			//check if this command is INSERT or UPDATE
			
			try
			{
				// Only the first column returned is used, so with a composite key a single key
				// column decides the row.
				SqlCommand pkCommand = new SqlCommand("select c.COLUMN_NAME " +
				"from INFORMATION_SCHEMA.TABLE_CONSTRAINTS pk, INFORMATION_SCHEMA.KEY_COLUMN_USAGE c " +
				"where pk.TABLE_NAME = @tableName and	CONSTRAINT_TYPE = 'PRIMARY KEY' and	c.TABLE_NAME = pk.TABLE_NAME and c.CONSTRAINT_NAME = pk.CONSTRAINT_NAME " );
				pkCommand.Parameters.AddWithValue("@tableName", tableName);
				DataView pkView = new DataView(CommonGetTable(pkCommand, false));
				if (pkView.Count > 0 && pkView[0][0] != null)
				{
					pk = pkView[0][0].ToString();
				}
				 
				// We have an ID field to be updated
				if (input[pk] != string.Empty)
				{
					Id = Convert.ToInt32( input[pk]);
				}

				// Closing brackets are doubled to keep each name inside its brackets;
				// GetTable(string) reads for update, so _adapter now belongs to this table.
				table = GetTable ("SELECT * FROM [" + tableName.Replace("]", "]]") + "] WHERE [" + pk.Replace("]", "]]") + "] = " + Id.ToString());

			}
			catch (DotNetException ee)
			{
				throw ee;
			}
			
			//Look for the ID field
			if (table.Rows.Count > 0)
			{
				 row = table.Rows[0]; 
			}
			else
			{
				 row = table.NewRow();
			}

			Misc.SetDataRowFromNameValueCollection(row, input);
			
			if (table.Rows.Count == 0)
			{
				// The new row is added after its fields are set, so Update sends it as an insert.
				table.Rows.Add (row);
			}

			try
			{
				UpdateTable (table);
				_lastID = LastIdentity;

			}
			catch (Exception e)
			{
				throw new DotNetException (e.Message);
			}
			finally
			{
				_adapter.Dispose();
			}

			if (cmd.Connection.State == ConnectionState.Open) cmd.Connection.Close();
		}

		/// <summary>
		/// An absent field is added with value; a present field is set only when its value is
		/// empty, so a non-empty posted value is kept.
		/// </summary>
		public void ForceValue (string fieldName, string value, NameValueCollection data)
		{
			if (data[fieldName] == null)
				data.Add (fieldName, value);
			else
				DefaultValue (fieldName, value, data);
		}

		/// <summary>
		/// Fills the field only when it is present and empty; an absent field gives null, not
		/// empty, and nothing is added.
		/// </summary>
		public void DefaultValue (string fieldName, string value, NameValueCollection data)
		{
			if (data[fieldName] == string.Empty)
				data[fieldName] = value;
		}

		/// <summary>
		/// Pages a query through the QueryByPage procedure, passing the query as a quoted literal
		/// and the 1-based PageNumber as 0-based; for example, PageSize 20, PageNumber 3 sends
		/// "…',20,2". The rows come from the second result set it returns.
		/// </summary>
		public DataView GetView (string query, int PageSize, int PageNumber) 
		{
			DataSet dSet = new DataSet();
            
			// Quotes are doubled so the query stays inside the literal; the 4000-character limit
			// below is checked on the doubled text.
			query = Regex.Replace(query, "'", "''");
            
			if (query.Length > 4000) 
            {
                throw new DotNetException("El query es demasiado largo!");
            }

			dSet = GetDataSet("exec QueryByPage '" + query + "'," + PageSize.ToString() + "," + (PageNumber - 1).ToString() , false);
			// Fewer than two result sets makes Tables[1] throw; an empty second set gives an empty
			// view.
			if (dSet.Tables[1].Rows.Count > 0)
			{
				return new DataView (dSet.Tables[1]);
			}
			return new DataView();
		}

		/// <summary>
		/// Null gives an empty string; anything else is its text with surrounding whitespace
		/// trimmed.
		/// </summary>
		public static string NotNull(object field)
		{
			if (field != null)
			{
				return field.ToString().Trim(); 
			}
			else
				return string.Empty;
		}

		/// <summary>
		/// Only unsigned digit strings convert, so "-5", "3.0" or " 7" give 0; digits beyond the
		/// Int32 range make Convert.ToInt32 throw.
		/// </summary>
		public static int NotNullInt (object field)
		{
			if (field != null) 
			{
				if (Regex.IsMatch(Convert.ToString(field), @"^[0-9]+$")) 
				{
					return Convert.ToInt32(field);
				}
				else
				{
					return 0;
				}
			}
			else
				return 0;
		}

		/// <summary>
		/// Accepts an optional minus, at least one digit and an optional fraction: "12.50" gives
		/// 12.50, while ".5" or "$1,000" give 0.
		/// </summary>
		public static decimal NotNullDec (object field)
		{
			if (field != null) 
			{
				if (Regex.IsMatch(Convert.ToString(field), @"^-?[0-9]+\.?[0-9]*$")) 
				{
					return Convert.ToDecimal(field);
				}
				else
				{
					return 0;
				}
			}
			else
				return 0;
			
		}

		/// <summary>
		/// Trims and doubles single quotes for use inside a SQL string literal; "O'Neil" becomes
		/// "O''Neil".
		/// </summary>
		public static string EscapeNotNull (object field)
		{
			return Regex.Replace(NotNull(field), "'", "''");
		}

		/// <summary>
		/// The opened connection stays open until Commit or RollBack, and every CommonGetTable and
		/// ExecuteTransaction call until then runs in this transaction.
		/// </summary>
		public void BeginTransaction ()
		{
			try
			{
				_sqlConnection = new SqlConnection (_instanceConnectionString);
				_sqlConnection.Open();
				_sqlTransaction = _sqlConnection.BeginTransaction();
			}
			catch (Exception e)
			{
				throw new DotNetException (e.Message);
			}
		}

		/// <summary>
		/// Clearing the transaction afterwards sends later reads back to connections of their own;
		/// if Commit throws, the transaction stays set.
		/// </summary>
		public void Commit ()
		{
			try
			{
				_sqlTransaction.Commit();
				_sqlConnection.Close();
				_sqlTransaction = null;
			}
			catch (Exception e)
			{
				throw new DotNetException (e.Message);
			}
		}

		public void RollBack ()
		{
			try
			{
				_sqlTransaction.Rollback();
				_sqlConnection.Close();
				_sqlTransaction = null;
			}
			catch (Exception e)
			{
				throw new DotNetException (e.Message);
			}
		}

		public int ExecuteTransaction (string query)
		{
			SqlCommand command = new SqlCommand();
			command.Connection = _sqlConnection;
			command.CommandText = query;
			command.CommandType = CommandType.Text;
			command.Transaction = _sqlTransaction;

			try
			{
				if (Regex.IsMatch(query, @"^INSERT", RegexOptions.IgnoreCase))
				{
					command.CommandText += "; SELECT @@IDENTITY";
					return NotNullInt (command.ExecuteScalar());
				}
				else
				{
					return command.ExecuteNonQuery();
				}
			}
			catch  (Exception e)
			{
				throw new DotNetException (e.Message);
			}
		}
		/// <summary>
		/// Each Hashtable entry becomes a parameter named by its key, so entry order doesn't
		/// matter; the first result set is returned, and a procedure that returns none makes
		/// Tables[0] throw.
		/// </summary>
		public DataTable GetProcedure (string ProcedureName, Hashtable arguments)
		{
			// A connection of its own, so that an open transaction keeps its connection.
			SqlConnection conexion = new SqlConnection(_instanceConnectionString);
			SqlCommand myCommand=new SqlCommand (ProcedureName, conexion); 
			DataSet dSet = new  DataSet (); 

			myCommand.CommandType = CommandType.StoredProcedure;

			foreach (DictionaryEntry argument in arguments) 
			{
				SqlParameter myParameter = new SqlParameter (argument.Key.ToString(), argument.Value);
				myCommand.Parameters.Add(myParameter); 
			}
			try
			{
				SqlDataAdapter adapter = new SqlDataAdapter (myCommand);
				adapter.Fill(dSet);
			}
			catch (Exception e) 
			{
				throw new DotNetException(e.Message);
			}

			conexion.Close();
			return dSet.Tables[0];

		}

		/// <summary>
		/// Executes the specified stored procedure and returns the
		/// value it returns.
		/// </summary>
		/// <returns>
		/// The Value returned by the Stored Procedure
		/// </returns>
		/// <param name='ProcedureName'>
		/// The name of the Stored Procedure to execute
		/// </param>
		/// <param name='arguments'>
		/// The arguments to be passed to the Stored Procedure
		/// </param>
		public int ExecuteProcedure (string ProcedureName, Hashtable arguments)
		{
			// The result is the first column of the first row the procedure selects, through
			// ExecuteScalar; no rows gives null, which Convert.ToInt32 turns into 0.
			SqlConnection conexion = new SqlConnection(_instanceConnectionString);
			SqlCommand cmd = new SqlCommand(ProcedureName, conexion);

			cmd.CommandType = CommandType.StoredProcedure;

			foreach (DictionaryEntry argument in arguments) 
			{
				SqlParameter param = new SqlParameter(argument.Key.ToString(), argument.Value);
				cmd.Parameters.Add(param); 
			}
			try
			{
				if (conexion.State != ConnectionState.Open)
 				{
					conexion.Open();
				}
				try
				{
					return Convert.ToInt32(cmd.ExecuteScalar());
				}
				catch (Exception e)
				{
					throw new DotNetException(e.Message);
				}
				finally
				{
					// The connection closes whether the call succeeds or fails.
					conexion.Close();
				}
			}
			catch (Exception e) 
			{
				// Also rewraps the inner DotNetException, keeping the same message.
				throw new DotNetException(e.Message);
			}
		}

		/// <summary>
		/// Parses day/month/year, optionally followed by a time with an a.m. or p.m. suffix:
		/// "5/3/2021" gives 5 March 2021, and "5/3/2021 1:30 p.m." gives 13:30:00, since a missing
		/// seconds group goes through NotNullInt as 0. Text matching neither pattern gives the
		/// default DateTime, and impossible values such as month 13 throw DotNetException.
		/// </summary>
		public static DateTime CreateDate (string fechaMX)
		{
			DateTime dt;
			Match mt = Regex.Match(fechaMX, @"^([0-3]?[0-9]{0,1})/([0-1]?[0-9]{0,1})/([1-2][0-9]{3})$");
			if (mt.Success)
			{
				try
				{
					dt = new DateTime (Convert.ToInt32(mt.Groups[3].Value), Convert.ToInt32(mt.Groups[2].Value), Convert.ToInt32(mt.Groups[1].Value));
				}
				catch (Exception er)
				{
					throw new DotNetException (er.Message);
				}
			}
			else
			{
				mt = Regex.Match(fechaMX, @"^([0-3]?[0-9]{0,1})/([0-1]?[0-9])/([1-2][0-9]{3}) ([0-2]?[0-9]):([0-5]?[0-9]):?([0-5]?[0-9]?) ?(a\.m\.|p\.m\.)?$");
				if (mt.Success)
				{
					try
					{
						int hour = NotNullInt(mt.Groups[4].Value);
						if (NotNull(mt.Groups[7].Value) == "p.m.") 
						{
							if (hour < 12)
							{
								hour += 12;
							}
						}
						else if (NotNull(mt.Groups[7].Value) == "a.m." && hour == 12)
						{
							hour = 0;
						}
						// The pattern allows hours up to 29; 24 and above wrap to 0 on the same
						// day.
						if (hour >= 24) 
						{
							hour = 0;
						}

						dt = new DateTime (NotNullInt(mt.Groups[3].Value), NotNullInt(mt.Groups[2].Value), NotNullInt(mt.Groups[1].Value), NotNullInt(hour), NotNullInt(mt.Groups[5].Value), NotNullInt(mt.Groups[6].Value));
					}
					catch (Exception er)
					{
						throw new DotNetException (er.Message);
					}
				}
				else
				{
					return new DateTime();
				}
			}
			return dt;
		}

		/// <summary>
		/// Reorders the same inputs as year-month-day text without zero padding, for example
		/// "5/3/2021" gives "2021-3-5"; text matching neither pattern gives an empty string.
		/// </summary>
		public static string CreateISODate (string fechaMX)
		{
			string strDate;
			Match mt = Regex.Match(fechaMX, @"^([0-3]?[0-9]{0,1})/([0-1]?[0-9]{0,1})/([1-2][0-9]{3})$");
			if (mt.Success)
			{
				try
				{
					strDate = mt.Groups[3].Value + "-" + mt.Groups[2].Value + "-" + mt.Groups[1].Value;
				}
				catch (Exception er)
				{
					throw new DotNetException (er.Message);
				}
			}
			else
			{
				mt = Regex.Match(fechaMX, @"^([0-3]?[0-9]{0,1})/([0-1]?[0-9])/([1-2][0-9]{3}) ([0-2]?[0-9]):([0-5]?[0-9]):?([0-5]?[0-9]?) ?(a\.m\.|p\.m\.)?$");
				if (mt.Success)
				{
					try
					{
						int hour = NotNullInt(mt.Groups[4].Value);
						if (NotNull(mt.Groups[7].Value) == "p.m.") 
						{
							if (hour < 12)
							{
								hour += 12;
							}
						}
						else if (NotNull(mt.Groups[7].Value) == "a.m." && hour == 12)
						{
							hour = 0;
						}
						if (hour >= 24) 
						{
							hour = 0;
						}

						strDate = mt.Groups[3].Value + "-" + mt.Groups[2].Value + "-" + mt.Groups[1].Value + " " + hour.ToString() + ":" + mt.Groups[5].Value + ":" + mt.Groups[6].Value;
					}
					catch (Exception er)
					{
						throw new DotNetException (er.Message);
					}
				}
				else
				{
					return string.Empty;
				}
			}
			return strDate;
		}

		/// <summary>
		/// Swaps day and month in the date-only form, for example "5/3/2021" gives "3/5/2021"; any
		/// other text gives an empty string.
		/// </summary>
		public static string GetUSDate (string fechaMX)
		{
			string strDate;
			Match mt = Regex.Match(fechaMX, @"^([0-3]?[0-9]{0,1})/([0-1]?[0-9]{0,1})/([1-2][0-9]{3})$");
			if (mt.Success)
			{
				try
				{
					strDate = mt.Groups[2].Value + "/" + mt.Groups[1].Value + "/" + mt.Groups[3].Value;
				}
				catch (Exception er)
				{
					throw new DotNetException (er.Message);
				}
			}
			else
			{
				return string.Empty;
			}
			return strDate;
		}

		/// <summary>
		/// Strips dollar signs and commas before converting, so "$1,234.50" gives 1234.50; other
		/// text makes Convert.ToDecimal throw, unwrapped.
		/// </summary>
		public static decimal CleanMoney (string money)
		{
			money = Regex.Replace(money, @"\$", string.Empty);
			money = Regex.Replace(money, @"\,", string.Empty);
			return Convert.ToDecimal(money);
		}

		/// <summary>
		/// True at the first added, modified or deleted row; deleted rows still count because they
		/// stay in Rows until changes are accepted; a null table gives false.
		/// </summary>
		public static bool HasChanges (DataTable table)
		{
			if (table != null)
			{
				foreach (DataRow row in table.Rows)
				{
					if (row.RowState != DataRowState.Unchanged)
					{
						return true;
					}
				}
			}
			return false;
		}

#pragma warning disable
        
        /// <summary>
        /// Utilizado para actualizar una tabla utilizando bloques rapidos. 
        /// </summary>
        /// <remarks>
        /// Esto es particularmente util cuando la tabla cuenta con mas de 100,000 
        /// registros y se requiere actualizar o agregar una gran cantidad de registros,
        /// no puede ser utilizado al usar relaciones de tablas.
        /// </remarks>
		public void BulkCopyUpdate (DataTable table, string tableName)
		{
            // Inserts every row of table into tableName, matching columns by position; existing
            // rows aren't matched or changed, and errors pass through unwrapped.
            SqlConnection conexion = new SqlConnection(_instanceConnectionString);
			
            try 
			{
				if (conexion.State != ConnectionState.Open)
				{
					conexion.Open();
				}
				using (SqlBulkCopy copy = new SqlBulkCopy (conexion))
				{
					copy.DestinationTableName = tableName;
					copy.WriteToServer (table);
				}
			}
			finally 
			{
				conexion.Close();
			}
		}

		/// <summary>
		/// Loads a delimited file: the first line only sets how many columns there are, and each
		/// later line becomes a row of string values, sent to tabla by column position.
		/// </summary>
		public void BulkCopyUpdate (string nombreArchivo, string tabla, char separador)
		{
			string strLine;
            
            Database BD=new Database() ;
            DataTable tablaInterna;

		    tablaInterna= new DataTable() ;
			
            int linecount=0;
			using(StreamReader InputStream = File.OpenText(nombreArchivo))
			{
				while ((strLine = InputStream.ReadLine()) != null )
				{
					string[] strArray = strLine.Split(separador);
                    if (strArray.Length > 0)
                    { 
                        // creamos la estructura de la tabla
                        if (linecount == 0)
                        { 
                            foreach (string colm in strArray)
                            {
                                tablaInterna.Columns.Add(new System.Data.DataColumn() );
                            } 
                        }

						if (linecount != 0 )
                        {
                            DataRow newRow = tablaInterna.NewRow();
                            // A line with more fields than the first line makes this assignment
                            // throw.
                            newRow.ItemArray = strArray;
                            tablaInterna.Rows.Add(newRow);
                        }
                        linecount++;

                    }
				}
				InputStream.Close();

				SqlConnection conexion = new SqlConnection(_instanceConnectionString);
				conexion.Open();
				using (SqlBulkCopy copy = new SqlBulkCopy (conexion))
				{
					copy.DestinationTableName = tabla;
					copy.SqlRowsCopied+= new SqlRowsCopiedEventHandler(OnSqlRowsCopied); 
                
					// OnSqlRowsCopied reports progress on the console after each 10,000 rows
					// written.
					copy.NotifyAfter=10000;
					
                    try 
					{ 
						copy.WriteToServer (tablaInterna);
						
					} 
					catch(Exception ex)
					{
						Console.WriteLine(ex.Message); 
						// Closed here because the connection isn't in a using block and the throw
						// skips the Close below.
						conexion.Close();
						throw new DotNetException(ex.Message);
					}                    
                    
				}
				conexion.Close();
                
			}
		}

		/// <summary>
		/// Prints the running count of copied rows.
		/// </summary>
		static private void OnSqlRowsCopied(object sender, SqlRowsCopiedEventArgs e)
        {
            Console.WriteLine("Se han Copiado {0}....", e.RowsCopied);
        }
	}
#pragma warning restore
}

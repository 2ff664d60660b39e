/*
 * Wraps one ADO.NET command belonging to a connection so it can run repeatedly with new positional
 * parameter values. Every execution first goes through UpdateParameters, which attaches the
 * connection's current transaction and writes the array items into the command's existing
 * parameters by index. Result shaping branches on the connection type: data sets and tables are
 * filled with the SQL Server or Oracle adapter, and identity inserts either fetch the next
 * sequence value first (Oracle) or read the key from the command's own result (SQL Server).
 * Disposing releases the command and, when flagged, the connection too.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.OracleClient;

namespace ZALLETIA.LocatorHub.Framework.Connectivity {
	public class PreparedCommand : IDisposable, IPreparedCommand {
		/// <summary>
		/// Set only by the three-argument constructor and read only by the Oracle branch of
		/// ExecuteInsertReturnIdentity to build its NEXTVAL query.
		/// </summary>
		private string _SequenceName;
		private IDbCommand _Command;
		private DataConnection _Connection;

		private bool disposed = false;
		/// <summary>
		/// False by default, so disposing the command leaves a shared connection open; code in this
		/// assembly sets it when the command should take the connection down with it.
		/// </summary>
		internal bool _ShouldDisposeConnection = false;

		internal PreparedCommand(DataConnection Connection, IDbCommand Command) {
			_Command = Command;
			_Connection = Connection;
		}

		internal PreparedCommand(DataConnection Connection, IDbCommand Command, string SequenceName) {
			_SequenceName = SequenceName;
			_Command = Command;
			_Connection = Connection;
		}

		//***********************************************************************
		public void Prepare() {
			if (_Connection.TypeOfConnection == ConnectionType.Oracle) {
				_Command.Prepare();
			}
		}

		//***********************************************************************
		public IDataReader ExecuteDataReader(object[] Parameters) {
			try {
				// Parameters must not be null, since UpdateParameters reads its Length, and it may
				// not hold more items than the command has parameters.
				UpdateParameters(Parameters);
				return _Command.ExecuteReader();
			}
			catch (Exception ex) {
				throw (ex);
			}
		}


		//***********************************************************************
		public void ExecuteNonQuery(params object[] Parameters) {
			try {
				UpdateParameters(Parameters);
				_Command.ExecuteNonQuery();
			}
			catch (Exception ex) {
				throw (ex);
			}
		}

		//***********************************************************************
		public DataSet ExecuteDataSet(object[] Parameters) {
			try {
				UpdateParameters(Parameters);
				DataSet returnvalue = new DataSet();

				switch (_Connection.TypeOfConnection) {
					case ConnectionType.SqlServer:
						SqlDataAdapter sqldataadapter = new SqlDataAdapter((SqlCommand)_Command);
						sqldataadapter.Fill(returnvalue);
						break;
					case ConnectionType.Oracle:
						OracleDataAdapter oracledataadapter = new OracleDataAdapter((OracleCommand)_Command);
						oracledataadapter.Fill(returnvalue);
						break;
					// With no adapter for other connection types, the parameters are still set but
					// the command is never run, and null is returned.
					default:
						returnvalue = null;
						break;
				}

				return returnvalue;
			}
			catch (Exception ex) {
				throw (ex);
			}
		}

		//***********************************************************************
		public DataTable ExecuteDataTable(object[] Parameters) {
			try {
				UpdateParameters(Parameters);
				DataTable returnvalue = new DataTable();
				switch (_Connection.TypeOfConnection) {
					case ConnectionType.SqlServer:
						SqlDataAdapter sqldataadapter = new SqlDataAdapter((SqlCommand)_Command);
						sqldataadapter.Fill(returnvalue);
						break;
					case ConnectionType.Oracle:
						OracleDataAdapter oracledataadapter = new OracleDataAdapter((OracleCommand)_Command);
						oracledataadapter.Fill(returnvalue);
						break;
					// As in ExecuteDataSet, other connection types get null without running the
					// command.
					default:
						returnvalue = null;
						break;
				}

				return returnvalue;
			}
			catch (Exception ex) {
				throw (ex);
			}
		}

		//***********************************************************************
		public long ExecuteInsertReturnIdentity(object[] Parameters) {
			switch (_Connection.TypeOfConnection) {
				case ConnectionType.Oracle:
					long retVal;
					// The key is fetched before the insert, through the connection rather than
					// this command, so it runs as a separate statement.
					using (IDataReader reader = _Connection.ExecuteDataReader("SELECT " + _SequenceName + ".NEXTVAL FROM DUAL", null)) {
						reader.Read();
						retVal = Convert.ToInt64(reader.GetValue(0));
					}
					// The caller's values fill indexes 0 to Length-1, and the sequence value goes
					// into the next slot, so the command needs exactly one parameter more than the
					// array holds. Example: with 3 values, indexes 0 to 2 get the values and index
					// 3 gets the key.
					UpdateParameters(Parameters);
					((OracleCommand)_Command).Parameters[Parameters.Length].Value = retVal;
					_Command.ExecuteNonQuery();
					return retVal;
				case ConnectionType.SqlServer:
					// Here the command text itself must return the new key as the first column of
					// its first row; the reader is disposed once that value is read.
					using (IDataReader reader = ExecuteDataReader(Parameters))
					{
						reader.Read();
						return Convert.ToInt64(reader.GetValue(0));
					}
			}
			// Any other connection type runs nothing and reports -1.
			return -1;
		}

		//***********************************************************************
		private void UpdateParameters(object[] Parameters) {
			// Set before each run so the command follows the connection's transaction at call time
			// rather than when it was built.
			_Command.Transaction = _Connection.InnerTransaction;
			// Values are copied by position; parameters beyond the array's length keep their
			// previous values.
			if (_Connection.TypeOfConnection == ConnectionType.Oracle) {
				OracleCommand cmd = (OracleCommand)_Command;
				for (int i = 0; i < Parameters.Length; i++) {
					cmd.Parameters[i].Value = Parameters[i];
				}
			}
			else {
				// Every other provider goes through the common DbCommand base, so SQL Server and
				// SQLite commands share this loop.
				var cmd = (System.Data.Common.DbCommand)_Command;
				for (int i = 0; i < Parameters.Length; i++) {
					cmd.Parameters[i].Value = Parameters[i];
				}
			}
		}

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		// Implement IDisposable.
		// Do not make this method virtual.
		// A derived class should not be able to override this method.
		private void Dispose(bool disposing)
		{
			// Check to see if Dispose has already been called.
			if (!this.disposed)
			{
				if (disposing)
				{
					// Dispose managed resources.
					try {
						// The connection is disposed too when this command owns it.
						_Command.Dispose();
						if (_ShouldDisposeConnection) _Connection.Dispose();
					}
					catch (Exception)
					{}

					_Command = null;
				}
				// Set even when a Dispose call above threw, so a second Dispose returns at once.
				disposed = true;
			}
		}
		#endregion

	}
}

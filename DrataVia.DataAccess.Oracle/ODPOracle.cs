using System;
using Microsoft.VisualBasic;
using System.Data;
using Oracle.ManagedDataAccess.Client;
using Oracle.ManagedDataAccess.Types;
using DrataVia.DataAccess.Provider;
using DrataVia.DataAccess.Controls;

namespace DrataVia.DataAccess.Providers
{
	/// <summary>
	/// Generic Oracle Data Access Component Optimized for use with
	/// the Oracle Data Provider for .NET
	/// </summary>
	public class Oracle : DrataVia.DataAccess.Provider.DAProvider
	{
		/// <summary>
		/// Constructor
		/// </summary>
		public Oracle() : base()
		{
		}

		/// <summary>
		/// Gets the native command.
		/// </summary>
		/// <param name="Command">The command.</param>
		/// <returns></returns>
		/// <remarks>The overloaded version will construct an appropriate object
		/// </remarks>
		public override IDbCommand GetNativeCommand(ref DACommand Command, ref DAConfiguration config)
		{
			// Every command built here asks for a cursor. It only gets one when the command is a
			// stored procedure, as checked in SetCommandProperties.
			Command.ReturnCursor = true;
			OracleCommand retCommand = new OracleCommand();
			// With binding by name, parameter order need not match the procedure signature, which
			// is what lets the trailing "Cur" parameter work.
			retCommand.BindByName = true;
			return SetCommandProperties(retCommand, ref Command, ref config);
		}

		/// <summary>
		/// Gets the ADO.NET command.  
		/// </summary>
		/// <param name="command">The command.</param>
		/// <returns></returns>
		public override System.Data.IDbCommand GetCommand(ref DrataVia.DataAccess.Controls.DACommand command, ref DrataVia.DataAccess.Controls.DAConfiguration config)
		{
			ODPOracleCommand retCommand = new ODPOracleCommand();
			return SetCommandProperties(retCommand, ref command, ref config);
		}

		/// <summary>
		/// Sets the command properties - ODP has an intricate command object, which makes
		/// duplicating the command very simple.
		/// </summary>
		/// <param name="retCommand">The ret command.</param>
		/// <param name="command">The command.</param>
		/// <returns></returns>
		private IDbCommand SetCommandProperties(IDbCommand retCommand, ref DrataVia.DataAccess.Controls.DACommand command, ref DAConfiguration config)
		{
			OracleParameter objParm = null;
			// loop the command object to prepare the stored procedure

			retCommand.CommandText = command.CommandText;
			retCommand.CommandTimeout = command.CommandTimeout;
			retCommand.CommandType = command.CommandType;

			for (int i = 0; i <= command.Parameters.Count - 1; i++)
			{
				objParm = new OracleParameter();
				// Only the first "@" is removed, so "@id" binds as "id" and a name with no "@" is
				// passed through unchanged.
				if (command.Parameters[i].ParameterName.StartsWith("@"))
				{
					objParm.ParameterName = command.Parameters[i].ParameterName.Substring(1);
				}
				else
				{
					objParm.ParameterName = command.Parameters[i].ParameterName;
				}
				objParm.Direction = command.Parameters[i].Direction;
				objParm.Precision = command.Parameters[i].Precision;
				objParm.Scale = command.Parameters[i].Scale;
				objParm.Size = command.Parameters[i].Size;
				objParm.SourceColumn = command.Parameters[i].SourceColumn;
				objParm.SourceVersion = command.Parameters[i].SourceVersion;


				// ODP.NET does not like "" as the value - the calling package
				// expects a SPACE, so pass a space instead
				if (command.Parameters[i].DbType == DATypes.Char | command.Parameters[i].DbType == DATypes.NChar | command.Parameters[i].DbType == DATypes.NVarchar | command.Parameters[i].DbType == DATypes.Varchar)
				{
					// Only a real "" string is swapped; null and DBNull are sent as null.
					if ("".Equals(command.Parameters[i].Value))
					{
						// This writes the space back into the caller's parameter. PrepareOutput
						// turns a returned " " back into "".
						command.Parameters[i].Value = " ";
					}
				}

				// An unknown DATypes value throws here, part way through the loop, so no command
				// is returned.
				objParm.OracleDbType = ConvertDbTypeToOracleDbType(command.Parameters[i].DbType);
                // always set the type, but for non-input blobs and clobs
                // dont set the value
				if (command.Parameters[i].Value != null && (objParm.Direction == ParameterDirection.Input
					|| (objParm.OracleDbType != OracleDbType.Blob && objParm.OracleDbType != OracleDbType.Clob)))
				{
					objParm.Value = command.Parameters[i].Value;
					// this is pretty darn confusing/stupid, but,
					// if it's a char, varchar, or nchar - and the defined size is zero
					// you're skunked, so make sure to set the length to
					// the actual length
					if (objParm.OracleDbType == OracleDbType.Char | objParm.OracleDbType == OracleDbType.NChar | objParm.OracleDbType == OracleDbType.Varchar2 | objParm.OracleDbType == OracleDbType.NVarchar2)
					{
						// Example: a Varchar2 with Size 0 and value "abc" gets Size 3. A size
						// given by the caller is kept.
						if (objParm.Size < 1)
						{
							objParm.Size = objParm.Value.ToString().Length;
						}
					}
				}
				else
				{
					objParm.Value = DBNull.Value;
				}
				retCommand.Parameters.Add(objParm);

			}

			if (command.ReturnCursor && command.CommandType == CommandType.StoredProcedure)
			{
				// The cursor is bound by the fixed name "Cur", so the stored procedure must
				// declare an output ref cursor parameter with that name. This relies on BindByName
				// being on.
				retCommand.Parameters.Add(new OracleParameter("Cur", OracleDbType.RefCursor));
				((IDataParameter)retCommand.Parameters["Cur"]).Direction = ParameterDirection.Output;
			}

			return retCommand;
		}

		/// <summary>
		/// Gets the ADO.NET Connection
		/// </summary>
		/// <param name="config">DataAccess Configuration</param>
		/// <returns></returns>
		public override System.Data.IDbConnection GetConnection(ref DrataVia.DataAccess.Controls.DAConfiguration config)
		{
			// The connection is cached on the configuration and opened only the first time. A
			// cached connection is returned as is, whatever its state.
			if (config.connManager == null)
			{
				// Create a ODP.NET OracleConnection object using the connection string from config.
				config.connManager = new OracleConnection(config.strConnectingString);

				// A newly created connection is never open at this point, so this always opens it.
				if (config.connManager.State != ConnectionState.Open)
				{
					// If the connection is not open, open it.  This ensures it's ready for transactions.
					config.connManager.Open();
				}

				if (config.connManager == null)
				{
					// If the connection object is still null, throw exception.
					throw new Exception("Failed to get Connection object.");
				}
			}

			// Return the Connection
			return config.connManager;
		}

		/// <summary>
		/// Gets the data adapter.
		/// </summary>
		/// <returns></returns>
		public override System.Data.IDbDataAdapter GetDataAdapter()
		{
			return new OracleDataAdapter();
		}

		/// <summary>
		/// Prepares the output.
		/// </summary>
		/// <param name="dbCommand">The db command.</param>
		/// <param name="command">The command.</param>
		public override void PrepareOutput(System.Data.IDbCommand dbCommand, DrataVia.DataAccess.Controls.DACommand command, ref DrataVia.DataAccess.Controls.DAConfiguration configuration)
		{
			int intCounter = 0;

			// loop the command object to get out parameters
			for (intCounter = 0; intCounter <= command.Parameters.Count - 1; intCounter++)
			{
				// This indexes dbCommand.Parameters by the caller's position, which holds only
				// because SetCommandProperties adds one native parameter per caller parameter in
				// the same order. The cursor parameter is added last, so it never shifts these
				// indexes.
				if (command.Parameters[intCounter].Direction != ParameterDirection.Input)
				{
					((IDataParameter)dbCommand.Parameters[intCounter]).Value = UnBoxOracleType(((IDataParameter)dbCommand.Parameters[intCounter]).Value);

					// the developer passed "" (sent to the server as " ") and expects
					// to get "" back
					switch (command.Parameters[intCounter].DbType)
					{
						case DATypes.Char:
						case DATypes.Varchar:
						// Only string types are mapped back, because only they get the
						// empty-to-space swap on the way in. A real one-space output therefore
						// also comes back as "".
						case DATypes.NChar:
						case DATypes.NVarchar:
							if ((((IDataParameter)dbCommand.Parameters[intCounter]).Value != null) && (!Information.IsDBNull(((IDataParameter)dbCommand.Parameters[intCounter]).Value)) && (((IDataParameter)dbCommand.Parameters[intCounter]).Value.ToString() == " "))
							{
								command.Parameters[intCounter].Value = "";
							}
							else
							{
								command.Parameters[intCounter].Value = ((IDataParameter)dbCommand.Parameters[intCounter]).Value;
							}
							break;
						default:
							command.Parameters[intCounter].Value = ((IDataParameter)dbCommand.Parameters[intCounter]).Value;
							break;
					}
				}
			}
			// The updated command is published on the configuration so callers can read the output
			// values.
			configuration.cmdOutput = command;
		}

		/// <summary>
		/// Unboxes the type of the oracle.
		/// </summary>
		/// <param name="oracleType">Type of the oracle.</param>
		/// <returns></returns>
		private object UnBoxOracleType(object oracleType)
		{
			object retValue;
			// A null input returns null. Provider null values of the listed types also become
			// null, not DBNull.
			if (oracleType == null)
			{
				return null;
			}
			// This matches on the full type name, so a type from another namespace falls to the
			// default and is returned unchanged.
			switch (oracleType.GetType().ToString())
			{
				case "Oracle.ManagedDataAccess.Types.OracleString":
					if (((OracleString)oracleType).IsNull)
					{
						retValue = null;
					}
					else
					{
						retValue = ((OracleString)oracleType).Value;
					}
					break;
				case "Oracle.ManagedDataAccess.Types.OracleDecimal":
					if (((OracleDecimal)oracleType).IsNull)
					{
						retValue = null;
					}
					else
					{
						retValue = ((OracleDecimal)oracleType).Value;
					}
					break;
				case "Oracle.ManagedDataAccess.Types.OracleBinary":
					if (((OracleBinary)oracleType).IsNull)
					{
						retValue = null;
					}
					else
					{
						retValue = ((OracleBinary)oracleType).Value;
					}
					break;
				case "Oracle.ManagedDataAccess.Types.OracleBlob":
					// For a blob, an empty LOB is treated as null, and otherwise its whole content
					// is read into a byte array.
					if (((OracleBlob)oracleType).IsEmpty)
					{
						retValue = null;
					}
					else
					{
						retValue = ((OracleBlob)oracleType).Value;
					}
					break;
				case "Oracle.ManagedDataAccess.Types.OracleDate":
					if (((OracleDate)oracleType).IsNull)
					{
						retValue = null;
					}
					else
					{
						retValue = ((OracleDate)oracleType).Value;
					}
					break;
				case "Oracle.ManagedDataAccess.Types.OracleTimeStamp":
					if (((OracleTimeStamp)oracleType).IsNull)
					{
						retValue = null;
					}
					else
					{
						retValue = ((OracleTimeStamp)oracleType).Value;
					}
					break;
				default:
					retValue = oracleType;
					break;
			}
			return retValue;
		}

		/// <summary>
		/// Converts the type of the db to oracle db.
		/// </summary>
		/// <param name="type">The type.</param>
		/// <returns></returns>
		public static OracleDbType ConvertDbTypeToOracleDbType(DATypes type)
		{
			OracleDbType retType;
			switch (type)
			{
				// Bool has no own type here and is carried as a single byte.
				case DATypes.Boolean:
					retType = OracleDbType.Byte;
					break;
				case DATypes.Binary:
					retType = OracleDbType.Raw; ;
					break;
				case DATypes.Char:
					retType = OracleDbType.Char;
					break;
				case DATypes.NChar:
					retType = OracleDbType.NChar;
					break;
				case DATypes.Date:
					retType = OracleDbType.Date;
					break;
				case DATypes.Decimal:
					retType = OracleDbType.Decimal;
					break;
				case DATypes.Double:
					retType = OracleDbType.Double;
					break;
				case DATypes.Single:
					retType = OracleDbType.Single;
					break;
				case DATypes.Varchar:
					retType = OracleDbType.Varchar2;
					break;
				case DATypes.NVarchar:
					// NVarChar is sent as Varchar2, not NVarchar2.
					retType = OracleDbType.Varchar2;
					break;
				case DATypes.Text:
					retType = OracleDbType.Clob;
					break;
				case DATypes.Byte:
					retType = OracleDbType.Byte;
					break;
				case DATypes.Cursor:
					retType = OracleDbType.RefCursor;
					break;
				case DATypes.Int64:
					retType = OracleDbType.Int64;
					break;
				case DATypes.Int16:
					retType = OracleDbType.Int16;
					break;
				case DATypes.NText:
					retType = OracleDbType.Clob;
					break;
				case DATypes.Object:
					retType = OracleDbType.Blob;
					break;
				case DATypes.Int32:
					retType = OracleDbType.Int32;
					break;
				case DATypes.SByte:
					retType = OracleDbType.Byte;
					break;
				case DATypes.UInt32:
					retType = OracleDbType.Int32;
					break;
				case DATypes.UInt64:
					retType = OracleDbType.Int64;
					break;
				case DATypes.UInt16:
					retType = OracleDbType.Int16;
					break;
				case DATypes.DateTime:
					retType = OracleDbType.Date;
					break;
				case DATypes.Currency:
					retType = OracleDbType.Double;
					break;
				case DATypes.Time:
					retType = OracleDbType.Date;
					break;
				case DATypes.VarNumeric:
					retType = OracleDbType.Double;
					break;
				case DATypes.Timestamp:
					retType = OracleDbType.TimeStamp;
					break;
				default:
					throw new System.SystemException("ConvertDbTypeToOracleType - Value is of unknown data type");
			}
			return retType;
		}

		/// <summary>
		/// Gets the type of the DA.
		/// </summary>
		/// <param name="nativeDBType">Type of the native DB.</param>
		/// <returns></returns>
		public override DATypes GetDAType(string nativeDBType)
		{
			DATypes retValue;
			// Only the part after the last dot is matched, so "OracleDbType.Varchar2" maps the
			// same as "varchar2". The match ignores case.
			if (nativeDBType.Contains("."))
			{
				nativeDBType = nativeDBType.Substring(nativeDBType.LastIndexOf(".") + 1);
			}

			switch (nativeDBType.ToLower())
			{
				case "byte":
					retValue = DATypes.Byte;
					break;
				case "raw":
				case "binary":
					retValue = DATypes.Binary;
					break;
				case "char":
					retValue = DATypes.Char;
					break;
				// "datetime" maps to Date and not DateTime, so the type does not survive the round
				// trip through ConvertDbTypeToOracleDbType.
				case "datetime":
					retValue = DATypes.Date;
					break;
				case "decimal":
					retValue = DATypes.Decimal;
					break;
				case "double":
					retValue = DATypes.Double;
					break;
				case "float":
				case "single":
					retValue = DATypes.Single;
					break;
				case "varchar":
				case "varchar2":
					retValue = DATypes.Varchar;
					break;
				case "int16":
					retValue = DATypes.Int16;
					break;
				case "int32":
				case "int":
				case "integer":
					retValue = DATypes.Int32;
					break;
				// Every "number" maps to Long, whatever its scale.
				case "number":
				case "int64":
					retValue = DATypes.Int64;
					break;
				case "blob":
				case "object":
					retValue = DATypes.Object;
					break;
				case "uint16":
					retValue = DATypes.UInt16;
					break;
				case "uint32":
					retValue = DATypes.UInt32;
					break;
				case "uint64":
					retValue = DATypes.UInt64;
					break;
				// This matches only the literal text "[sbyte]", brackets included.
				case "[sbyte]":
					retValue = DATypes.SByte;
					break;
				case "nchar":
					retValue = DATypes.NChar;
					break;
				case "clob":
				case "text":
					retValue = DATypes.NText;
					break;
                case "cursor":
                case "ref cursor":
                    retValue = DATypes.Cursor;
                    break;
				default:
					throw new System.SystemException("Value is of unknown data type [" + nativeDBType + "]");
			}
			return retValue;
		}
	}

	/// <summary>
	/// ODP Oracle Command
	/// Oracle command works well with Oracle's provider - this is
	/// basically a copy of it without the extra stuff, like the cursor
	/// which we don't want - our AddInParameter, AddInOut Parameter, etc.
	/// should be adding the right parameters to make this work
	/// </summary>
	public class ODPOracleCommand : System.Data.IDbCommand
	{
		/// <summary>
		/// All members pass through to this wrapped command, except where noted.
		/// </summary>
		private OracleCommand _OracleCommand;
		/// <summary>
		/// ODP Oracle Command
		/// </summary>
		public ODPOracleCommand()
		{
			_OracleCommand = new OracleCommand();
			// Binding by name matches the provider class above, so parameters built by
			// SetCommandProperties bind the same way here.
			_OracleCommand.BindByName = true;
		}

		/// <summary>
		/// Cancels this instance.
		/// </summary>
		public void Cancel()
		{
			_OracleCommand.Cancel();
		}

		/// <summary>
		/// Gets or sets the command text.
		/// </summary>
		/// <value>The command text.</value>
		public string CommandText
		{
			get
			{
				return _OracleCommand.CommandText;
			}
			set
			{
				_OracleCommand.CommandText = value;
			}
		}

		/// <summary>
		/// Gets or sets the command timeout.
		/// </summary>
		/// <value>The command timeout.</value>
		public int CommandTimeout
		{
			get
			{
				// The timeout is not passed on: reads always return 0 and writes are dropped.
				return 0;
			}
			set
			{
			}
		}

		/// <summary>
		/// Gets or sets the type of the command.
		/// </summary>
		/// <value>The type of the command.</value>
		public CommandType CommandType
		{
			get
			{
				return _OracleCommand.CommandType;
			}
			set
			{
				_OracleCommand.CommandType = value;
			}
		}

		/// <summary>
		/// Gets or sets the connection.
		/// </summary>
		/// <value>The connection.</value>
		public IDbConnection Connection
		{
			get
			{
				return _OracleCommand.Connection;
			}
			set
			{
				// A connection that is not an OracleConnection throws an InvalidCastException
				// here.
				_OracleCommand.Connection = (OracleConnection)value;
			}
		}

		/// <summary>
		/// Creates the parameter.
		/// </summary>
		/// <returns></returns>
		public IDbDataParameter CreateParameter()
		{
			return _OracleCommand.CreateParameter();
		}

		/// <summary>
		/// Gets the parameters.
		/// </summary>
		/// <value>The parameters.</value>
		public IDataParameterCollection Parameters
		{
			get
			{
				return _OracleCommand.Parameters;
			}
		}

		/// <summary>
		/// Prepares this instance.
		/// </summary>
		public void Prepare()
		{
			_OracleCommand.Prepare();
		}

		/// <summary>
		/// Gets or sets the transaction.
		/// </summary>
		/// <value>The transaction.</value>
		public IDbTransaction Transaction
		{
			get
			{
				return _OracleCommand.Transaction;
			}
			// Setting the transaction is ignored, so a transaction reaches the wrapped command
			// only through its connection.
			set
			{
			}
		}

		/// <summary>
		/// Gets or sets the updated row source.
		/// </summary>
		/// <value>The updated row source.</value>
		public UpdateRowSource UpdatedRowSource
		{
			get
			{
				return _OracleCommand.UpdatedRowSource;
			}
			set
			{
				_OracleCommand.UpdatedRowSource = value;
			}
		}

		/// <summary>
		/// Releases the unmanaged resources used by the <see cref="T:System.ComponentModel.Component"></see> and optionally releases the managed resources.
		/// </summary>
		/// <param name="disposing">true to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
		protected virtual void Dispose(bool disposing)
		{
			// This and Dispose() both dispose the wrapped command, so it is disposed twice on one
			// call to Dispose().
			_OracleCommand.Dispose();
		}

		/// <summary>
		/// Releases all resources used by the <see cref="T:System.ComponentModel.Component"></see>.
		/// </summary>
		public void Dispose()
		{
			_OracleCommand.Dispose();
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Executes the non query.
		/// </summary>
		/// <returns></returns>
		public int ExecuteNonQuery()
		{
			return _OracleCommand.ExecuteNonQuery();

		}

		/// <summary>
		/// Executes the reader.
		/// </summary>
		/// <returns></returns>
		public IDataReader ExecuteReader()
		{
			return _OracleCommand.ExecuteReader();
		}

		/// <summary>
		/// Executes the reader.
		/// </summary>
		/// <param name="behavior">The behavior.</param>
		/// <returns></returns>
		public IDataReader ExecuteReader(CommandBehavior behavior)
		{
			return _OracleCommand.ExecuteReader(behavior);
		}

		/// <summary>
		/// Executes the scalar.
		/// </summary>
		/// <returns></returns>
		public object ExecuteScalar()
		{
			// the scalar query is 'simulated' by filling a table
			// and returning the 1st column of the 1st row
			var oraAdapter = new OracleDataAdapter();
			var dtTable = new System.Data.DataTable();
			object retResult = null;

			// The fill uses the wrapped command's own connection and parameters, and loads the
			// whole result before taking one value.
			oraAdapter.SelectCommand = _OracleCommand;
			oraAdapter.Fill(dtTable);

			// An empty result returns null, not DBNull. Extra rows and columns are read but
			// ignored.
			if (dtTable.Rows.Count > 0)
			{
				retResult = dtTable.Rows[0].ItemArray[0];
			}

			// Return the 1st column of the 1st row
			return retResult;

		}

	}
}

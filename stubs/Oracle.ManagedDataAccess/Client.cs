// Stand-in for Oracle.ManagedDataAccess.Client (ODP.NET, managed driver for .NET Framework). Its
// .NET Framework build is served by no registry here, and no Oracle server can be had. It holds
// only what the Oracle data access providers (DrataVia.DataAccess.Oracle's ODPOracle.cs, DrataVia.DataAccessProviders.OracleODP's ODPProvider.vb) use: the
// connection, command, parameter (with its collection) and data adapter, on ADO.NET's own
// System.Data.Common base classes, and the OracleDbType values they name. Commands and parameters
// are built and held as the providers set them; opening the connection, or running a command,
// throws a NotSupportedException that says no Oracle database can be reached here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace Oracle.ManagedDataAccess.Client
{
    /// <summary>
    /// Here the members are numbered 0 to 16 in the order written. ODP.NET gives its OracleDbType
    /// members other numbers, counting from 101, so a value cast to or from int won't match the
    /// real driver's.
    /// </summary>
    public enum OracleDbType
    {
        Blob,
        Byte,
        Char,
        Clob,
        Date,
        Decimal,
        Double,
        Int16,
        Int32,
        Int64,
        NChar,
        NVarchar2,
        Raw,
        RefCursor,
        Single,
        TimeStamp,
        Varchar2
    }

    public sealed class OracleConnection : DbConnection
    {
        private string connectionString;

        public OracleConnection() : this(string.Empty) { }

        public OracleConnection(string connectionString)
        {
            this.connectionString = connectionString ?? string.Empty;
        }

        internal static NotSupportedException NotAvailable()
        {
            return new NotSupportedException("No Oracle database can be reached: Oracle.ManagedDataAccess is replaced here by a stand-in that has no driver.");
        }

        public override string ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value ?? string.Empty; }
        }

        public override string Database { get { return Part("Database"); } }
        public override string DataSource { get { return Part("Data Source"); } }

        private string Part(string key)
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
            object value;
            return builder.TryGetValue(key, out value) ? Convert.ToString(value) : string.Empty;
        }
        /// <summary>
        /// This stub throws NotSupportedException every time. ODP.NET throws
        /// InvalidOperationException for a closed connection.
        /// </summary>
        public override string ServerVersion { get { throw NotAvailable(); } }
        // It never opens.
        public override ConnectionState State { get { return ConnectionState.Closed; } }

        public override void Open() { throw NotAvailable(); }
        public override void Close() { }
        public override void ChangeDatabase(string databaseName) { throw NotAvailable(); }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { throw NotAvailable(); }

        protected override DbCommand CreateDbCommand()
        {
            return new OracleCommand { Connection = this };
        }
    }

    public sealed class OracleCommand : DbCommand
    {
        private readonly OracleParameterCollection parameters = new OracleParameterCollection();

        public OracleCommand()
        {
            CommandText = string.Empty;
            CommandType = CommandType.Text;
            CommandTimeout = 0;
            UpdatedRowSource = UpdateRowSource.Both;
        }

        /// <summary>
        /// Parameters bind to the statement by name rather than by position.
        /// </summary>
        public bool BindByName { get; set; }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbTransaction DbTransaction { get; set; }

        public new OracleParameterCollection Parameters
        {
            get { return parameters; }
        }

        protected override DbParameterCollection DbParameterCollection
        {
            get { return parameters; }
        }

        public new OracleParameter CreateParameter()
        {
            return new OracleParameter();
        }

        protected override DbParameter CreateDbParameter()
        {
            return CreateParameter();
        }

        public override void Cancel() { }
        public override void Prepare() { throw OracleConnection.NotAvailable(); }
        public override int ExecuteNonQuery() { throw OracleConnection.NotAvailable(); }
        public override object ExecuteScalar() { throw OracleConnection.NotAvailable(); }
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { throw OracleConnection.NotAvailable(); }
    }

    public sealed class OracleParameter : DbParameter
    {
        private OracleDbType oracleDbType = OracleDbType.Varchar2;

        /// <summary>
        /// DbType is not set here, so it keeps its enum default, AnsiString. In ODP.NET a new
        /// parameter's DbType is String, to match its Varchar2 default.
        /// </summary>
        public OracleParameter()
        {
            ParameterName = string.Empty;
            SourceColumn = string.Empty;
            Direction = ParameterDirection.Input;
            SourceVersion = DataRowVersion.Current;
        }

        public OracleParameter(string parameterName, OracleDbType type) : this()
        {
            ParameterName = parameterName;
            OracleDbType = type;
        }

        public OracleDbType OracleDbType
        {
            get { return oracleDbType; }
            set { oracleDbType = value; }
        }

        // The stand-in keeps no mapping between OracleDbType and DbType: DbType is held as set.
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; }
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; }
        public override object Value { get; set; }

        public override void ResetDbType()
        {
            // Only DbType goes back to String, and OracleDbType keeps whatever was set. ODP.NET
            // resets both together.
            DbType = DbType.String;
        }
    }

    public sealed class OracleParameterCollection : DbParameterCollection
    {
        private readonly List<OracleParameter> items = new List<OracleParameter>();
        private readonly object syncRoot = new object();

        public new OracleParameter this[int index]
        {
            get { return items[index]; }
            set { items[index] = value; }
        }

        public new OracleParameter this[string parameterName]
        {
            get { return (OracleParameter)GetParameter(parameterName); }
            set { SetParameter(parameterName, value); }
        }

        public OracleParameter Add(OracleParameter value)
        {
            items.Add(value);
            return value;
        }

        public override int Add(object value)
        {
            items.Add((OracleParameter)value);
            return items.Count - 1;
        }

        public override void AddRange(Array values)
        {
            foreach (object value in values) Add(value);
        }

        public override int Count { get { return items.Count; } }
        public override object SyncRoot { get { return syncRoot; } }
        public override bool IsFixedSize { get { return false; } }
        public override bool IsReadOnly { get { return false; } }
        public override bool IsSynchronized { get { return false; } }

        public override void Clear() { items.Clear(); }
        public override bool Contains(object value) { return items.Contains(value as OracleParameter); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
        public override IEnumerator GetEnumerator() { return items.GetEnumerator(); }
        public override int IndexOf(object value) { return items.IndexOf(value as OracleParameter); }

        public override int IndexOf(string parameterName)
        {
            return items.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase));
        }

        public override void Insert(int index, object value) { items.Insert(index, (OracleParameter)value); }
        public override void Remove(object value) { items.Remove(value as OracleParameter); }
        public override void RemoveAt(int index) { items.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { items.RemoveAt(CheckedIndexOf(parameterName)); }

        protected override DbParameter GetParameter(int index) { return items[index]; }
        protected override DbParameter GetParameter(string parameterName) { return items[CheckedIndexOf(parameterName)]; }
        protected override void SetParameter(int index, DbParameter value) { items[index] = (OracleParameter)value; }
        protected override void SetParameter(string parameterName, DbParameter value) { items[CheckedIndexOf(parameterName)] = (OracleParameter)value; }

        private int CheckedIndexOf(string parameterName)
        {
            int index = IndexOf(parameterName);
            if (index < 0) throw new IndexOutOfRangeException("No parameter named '" + parameterName + "'.");
            return index;
        }
    }

    /// <summary>
    /// ADO.NET's own data adapter over OracleCommand: filling runs the select command, which
    /// throws as every command here does.
    /// </summary>
    public sealed class OracleDataAdapter : DbDataAdapter
    {
        public new OracleCommand SelectCommand
        {
            get { return (OracleCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }
    }
}

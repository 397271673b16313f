// Stand-in for System.Data.OleDb.OleDbCommand, OleDbParameterCollection and OleDbParameter: the command's SQL
// is translated from the connection's dialect (SqlDialect) and run by SQLite. Parameters are positional, as in
// OLE DB: the n-th "?" takes the n-th parameter; SQL without "?" binds them by name (@name).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    [DesignerCategory("Code")]
    public sealed class OleDbCommand : DbCommand, ICloneable
    {
        OleDbConnection connection;
        readonly OleDbParameterCollection parameters = new OleDbParameterCollection();

        public OleDbCommand() { }
        public OleDbCommand(string cmdText) { CommandText = cmdText; }
        public OleDbCommand(string cmdText, OleDbConnection connection) { CommandText = cmdText; this.connection = connection; }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OleDbConnection Connection { get { return connection; } set { connection = value; } }
        protected override DbConnection DbConnection { get { return connection; } set { connection = (OleDbConnection)value; } }
        public new OleDbParameterCollection Parameters { get { return parameters; } }
        protected override DbParameterCollection DbParameterCollection { get { return parameters; } }
        /// <summary>
        /// The transaction set here is only stored and never given to the SQLite command built in
        /// Prepared, unlike System.Data.OleDb, where the command runs inside the assigned
        /// transaction.
        /// </summary>
        protected override DbTransaction DbTransaction { get; set; }

        protected override DbParameter CreateDbParameter() { return new OleDbParameter(); }

        SqliteCommand Prepared()
        {
            if (connection == null) throw new InvalidOperationException("ExecuteReader: Connection property has not been initialized.");
            if (connection.State != ConnectionState.Open) throw new InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.");
            var names = new List<string>();
            var sql = SqlDialect.Translate(CommandText ?? "", connection.Dialect, () => { var name = "@p" + names.Count; names.Add(name); return name; });
            var c = connection.Inner.CreateCommand();
            c.CommandText = sql;
            c.CommandTimeout = CommandTimeout;
            for (int i = 0; i < parameters.Count; i++)
            {
                var p = (OleDbParameter)parameters[i];
                var name = names.Count > 0 ? (i < names.Count ? names[i] : null) : (p.ParameterName.StartsWith("@") ? p.ParameterName : "@" + p.ParameterName);
                var v = p.Value ?? DBNull.Value;
                DateTime d8; // SQL Server reads a 'yyyyMMdd' string parameter as a date, like the literal (SqlDialect)
                if (connection.Dialect == SqlDialect.Kind.SqlServer && v is string && ((string)v).Length == 8 && ((string)v).All(char.IsDigit) &&
                    DateTime.TryParseExact((string)v, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, out d8))
                    v = SqlDialect.DateText(d8);
                if (name != null) c.Parameters.AddWithValue(name, v);
            }
            return c;
        }

        public new OleDbDataReader ExecuteReader() { return ExecuteReader(CommandBehavior.Default); }
        public new OleDbDataReader ExecuteReader(CommandBehavior behavior)
        {
            var c = Prepared();
            return new OleDbDataReader(c.ExecuteReader(behavior), c);
        }
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { return ExecuteReader(behavior); }

        public override int ExecuteNonQuery() { using (var c = Prepared()) return c.ExecuteNonQuery(); }
        public override object ExecuteScalar() { using (var c = Prepared()) return c.ExecuteScalar(); }
        /// <summary>
        /// Does nothing in this stub, unlike System.Data.OleDb, where Prepare readies the command
        /// at the provider and throws InvalidOperationException when the connection is not open.
        /// </summary>
        public override void Prepare() { }
        public override void Cancel() { }
        /// <summary>
        /// Copies only each parameter's name and value, so DbType, Direction and Size are lost; the
        /// public OleDbCommand.Clone clones each parameter with all its settings.
        /// </summary>
        public object Clone()
        {
            var c = new OleDbCommand(CommandText, connection) { CommandTimeout = CommandTimeout, CommandType = CommandType };
            foreach (OleDbParameter p in parameters) c.Parameters.AddWithValue(p.ParameterName, p.Value);
            return c;
        }
    }

    public sealed class OleDbParameterCollection : DbParameterCollection
    {
        readonly List<OleDbParameter> items = new List<OleDbParameter>();

        public OleDbParameter AddWithValue(string parameterName, object value)
        {
            var p = new OleDbParameter(parameterName, value);
            items.Add(p);
            return p;
        }
        public OleDbParameter Add(OleDbParameter value) { items.Add(value); return value; }
        public new OleDbParameter this[int index] { get { return items[index]; } set { items[index] = value; } }
        public new OleDbParameter this[string parameterName] { get { return items[IndexOf(parameterName)]; } set { items[IndexOf(parameterName)] = value; } }

        public override int Add(object value) { items.Add((OleDbParameter)value); return items.Count - 1; }
        public override void AddRange(Array values) { foreach (var v in values) Add(v); }
        public override void Clear() { items.Clear(); }
        public override bool Contains(object value) { return items.Contains(value as OleDbParameter); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
        public override int Count { get { return items.Count; } }
        public override IEnumerator GetEnumerator() { return items.GetEnumerator(); }
        public override int IndexOf(object value) { return items.IndexOf(value as OleDbParameter); }
        public override int IndexOf(string parameterName) { return items.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase)); }
        public override void Insert(int index, object value) { items.Insert(index, (OleDbParameter)value); }
        public override bool IsFixedSize { get { return false; } }
        public override bool IsReadOnly { get { return false; } }
        public override bool IsSynchronized { get { return false; } }
        public override void Remove(object value) { items.Remove(value as OleDbParameter); }
        public override void RemoveAt(int index) { items.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { items.RemoveAt(IndexOf(parameterName)); }
        public override object SyncRoot { get { return items; } }
        protected override DbParameter GetParameter(int index) { return items[index]; }
        protected override DbParameter GetParameter(string parameterName) { return items[IndexOf(parameterName)]; }
        protected override void SetParameter(int index, DbParameter value) { items[index] = (OleDbParameter)value; }
        protected override void SetParameter(string parameterName, DbParameter value) { items[IndexOf(parameterName)] = (OleDbParameter)value; }
    }

    public sealed class OleDbParameter : DbParameter
    {
        public OleDbParameter() { }
        public OleDbParameter(string name, object value) { ParameterName = name; Value = value; }
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; } = "";
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = "";
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value { get; set; }
        /// <summary>
        /// Sets DbType.String in this stub, whereas the public OleDbParameter.ResetDbType lets the
        /// type be inferred again from Value.
        /// </summary>
        public override void ResetDbType() { DbType = DbType.String; }
    }
}

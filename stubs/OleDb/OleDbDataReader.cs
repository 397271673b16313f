// Stand-in for System.Data.OleDb.OleDbDataReader: the rows of a SQLite query (Mono.Data.Sqlite), column names
// matched in any case.
using System.Collections;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    public sealed class OleDbDataReader : DbDataReader
    {
        readonly SqliteDataReader r;
        readonly SqliteCommand cmd;

        readonly Collections.Generic.HashSet<string> dateColumns;
        DataTable schema; // built once for the current result: callers ask for it column by column, row by row

        internal OleDbDataReader(SqliteDataReader reader, SqliteCommand command) { r = reader; cmd = command; dateColumns = DateColumns(command.CommandText); }

        /// <summary>The aliases of "CONVERT(datetime, ...) AS x" columns: SQL Server gives a datetime, SQLite text without a type.</summary>
        static Collections.Generic.HashSet<string> DateColumns(string sql)
        {
            var names = new Collections.Generic.HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (Text.RegularExpressions.Match m in Text.RegularExpressions.Regex.Matches(sql, @"\bCONVERT\s*\(\s*'?(small)?date(time)?\b", Text.RegularExpressions.RegexOptions.IgnoreCase))
            {
                int depth = 0, i = m.Index + m.Value.IndexOf('(');
                for (; i < sql.Length; i++)
                    if (sql[i] == '(') depth++;
                    else if (sql[i] == ')' && --depth == 0) break;
                var alias = Text.RegularExpressions.Regex.Match(sql.Substring(Math.Min(i + 1, sql.Length)), @"^\s+AS\s+\[?(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase);
                if (alias.Success) names.Add(alias.Groups[1].Value);
            }
            return names;
        }

        public override object this[int ordinal] { get { return GetValue(ordinal); } }
        public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }
        public override int Depth { get { return r.Depth; } }
        public override int FieldCount { get { return r.FieldCount; } }
        public override bool HasRows { get { return r.HasRows; } }
        public override bool IsClosed { get { return r.IsClosed; } }
        public override int RecordsAffected { get { return r.RecordsAffected; } }
        public override bool Read() { return r.Read(); }
        public override bool NextResult() { schema = null; return r.NextResult(); }
        /// <summary>
        /// Unlike OLE DB's reader, whose Close leaves its command alone, this one also disposes the
        /// SqliteCommand that produced it.
        /// </summary>
        public override void Close() { r.Close(); cmd.Dispose(); }
        public override DataTable GetSchemaTable()
        {
            if (schema != null) return schema;
            // in OLE DB's column order, as callers read it by index (001: Rows(i)(0) = ColumnName, Rows(i)(5) = DataType)
            var t = r.GetSchemaTable();
            foreach (DataRow row in t.Rows)
                if (dateColumns.Contains(row["ColumnName"].ToString())) row["DataType"] = typeof(DateTime);
            string[] order = { "ColumnName", "ColumnOrdinal", "ColumnSize", "NumericPrecision", "NumericScale", "DataType", "ProviderType" };
            for (int i = 0; i < order.Length; i++)
                if (t.Columns.Contains(order[i])) t.Columns[order[i]].SetOrdinal(i);
            return schema = t;
        }
        public override IEnumerator GetEnumerator() { return new DbEnumerator(this, false); }

        public override int GetOrdinal(string name)
        {
            for (int i = 0; i < r.FieldCount; i++)
                if (string.Equals(r.GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
            return r.GetOrdinal(name);
        }
        public override string GetName(int ordinal) { return r.GetName(ordinal); }
        public override string GetDataTypeName(int ordinal) { return r.GetDataTypeName(ordinal); }
        public override Type GetFieldType(int ordinal) { return dateColumns.Contains(r.GetName(ordinal)) ? typeof(DateTime) : r.GetFieldType(ordinal); }
        public override object GetValue(int ordinal)
        {
            var v = r.GetValue(ordinal);
            return v is string && dateColumns.Contains(r.GetName(ordinal)) ? SqlDialect.ToDate(v) : v;
        }
        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, r.FieldCount);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }
        public override bool IsDBNull(int ordinal) { return r.IsDBNull(ordinal); }
        /// <summary>
        /// These typed getters run Convert on the value, so GetInt32 works on a 64-bit integer and
        /// GetDateTime parses text. OLE DB's reader instead throws InvalidCastException when the
        /// column's type is not the one asked for.
        /// </summary>
        public override bool GetBoolean(int ordinal) { return Convert.ToBoolean(GetValue(ordinal)); }
        public override byte GetByte(int ordinal) { return Convert.ToByte(GetValue(ordinal)); }
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) { return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override char GetChar(int ordinal) { return Convert.ToChar(GetValue(ordinal)); }
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) { return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override DateTime GetDateTime(int ordinal) { return SqlDialect.ToDate(GetValue(ordinal)); }
        public override decimal GetDecimal(int ordinal) { return Convert.ToDecimal(GetValue(ordinal)); }
        public override double GetDouble(int ordinal) { return Convert.ToDouble(GetValue(ordinal)); }
        public override float GetFloat(int ordinal) { return Convert.ToSingle(GetValue(ordinal)); }
        public override Guid GetGuid(int ordinal) { var v = GetValue(ordinal); return v is Guid ? (Guid)v : new Guid(Convert.ToString(v)); }
        public override short GetInt16(int ordinal) { return Convert.ToInt16(GetValue(ordinal)); }
        public override int GetInt32(int ordinal) { return Convert.ToInt32(GetValue(ordinal)); }
        public override long GetInt64(int ordinal) { return Convert.ToInt64(GetValue(ordinal)); }
        public override string GetString(int ordinal) { return Convert.ToString(GetValue(ordinal)); }
    }
}

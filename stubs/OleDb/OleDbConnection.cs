// Stand-in for System.Data.OleDb.OleDbConnection (OLE DB, its providers and the servers they reach do not
// exist here). It opens a SQLite database through Mono.Data.Sqlite; the connection string decides the file:
//   Jet/ACE (Provider=Microsoft.Jet.OLEDB...;Data Source=x.mdb): the file x.mdb itself, a SQLite database.
//   Any other provider (SQLOLEDB, Lcpi.IBPROVIDER, VFPOLEDB, ...): $OLEDB_SERVER_DIR/<server>/<catalog>.db,
//   where <server> is the Data Source (the host before ':' for InterBase's host:path, "local" for a plain
//   path; SQL Server's named instance SRV\INSTANCE is the folder SRV/INSTANCE) and <catalog> the Initial
//   Catalog (else the file or folder name of the path, without extension).
//   Files <catalog>.<schema>.db beside it are attached as <schema> (IDSYS.TABLE).
// User names, passwords and integrated security are not checked. A missing file fails Open, as a missing
// server or .mdb does.
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    [DesignerCategory("Code")]
    public sealed class OleDbConnection : DbConnection, ICloneable
    {
        string connectionString = "";
        internal SqliteConnection Inner;
        internal SqlDialect.Kind Dialect;

        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value ?? ""; }
        }

        public string Provider { get { string p; return Parse(connectionString).TryGetValue("provider", out p) ? p : ""; } }
        public override string DataSource { get { string p; return Parse(connectionString).TryGetValue("data source", out p) ? p : ""; } }
        public override string Database { get { string p; return Parse(connectionString).TryGetValue("initial catalog", out p) ? p : ""; } }
        public override string ServerVersion { get { return Inner != null ? Inner.ServerVersion : ""; } }
        public override int ConnectionTimeout { get { return 15; } }
        public override ConnectionState State
        {
            get { return Inner == null ? ConnectionState.Closed : Inner.State; }
        }

        public override void Open()
        {
            if (State == ConnectionState.Open) throw new InvalidOperationException("The connection is already open.");
            string[] attach;
            var file = FileOf(connectionString, out Dialect, out attach);
            if (!File.Exists(file))
                throw new InvalidOperationException("Could not find the database '" + file + "' for the connection '" + DataSource + "'.");
            if (Inner == null)
                Inner = SqlDialect.Connect(file);
            else
                Inner.Open();
            foreach (var a in attach)
                using (var c = Inner.CreateCommand())
                {
                    c.CommandText = "ATTACH DATABASE @f AS [" + Path.GetExtension(Path.GetFileNameWithoutExtension(a)).TrimStart('.') + "]";
                    c.Parameters.AddWithValue("@f", a);
                    c.ExecuteNonQuery();
                }
        }

        public override void Close()
        {
            if (Inner != null) Inner.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && Inner != null) { Inner.Dispose(); Inner = null; }
            base.Dispose(disposing);
        }

        public override void ChangeDatabase(string databaseName) { throw new NotSupportedException(); }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return Inner.BeginTransaction(isolationLevel);
        }

        protected override DbCommand CreateDbCommand() { return new OleDbCommand("", this); }

        public object Clone() { return new OleDbConnection(connectionString); }

        /// <summary>The SQLite file a connection string stands for (see the top of this file).</summary>
        internal static string FileOf(string cs, out SqlDialect.Kind dialect, out string[] attach)
        {
            var p = Parse(cs);
            string provider, source, catalog;
            p.TryGetValue("provider", out provider);
            p.TryGetValue("data source", out source);
            p.TryGetValue("initial catalog", out catalog);
            provider = (provider ?? "").ToUpperInvariant();
            source = (source ?? "").Trim();
            attach = new string[0];
            if (provider.Contains("JET") || provider.Contains("ACE.OLEDB"))
            {
                dialect = SqlDialect.Kind.Jet;
                return SqlDialect.LocalPath(source);
            }
            dialect = provider.StartsWith("SQLOLEDB") || provider.StartsWith("SQLNCLI") || provider.StartsWith("MSOLEDBSQL")
                ? SqlDialect.Kind.SqlServer
                : provider.Contains("IBPROVIDER") ? SqlDialect.Kind.InterBase
                : provider.StartsWith("VFPOLEDB") ? SqlDialect.Kind.FoxPro : SqlDialect.Kind.Other;
            string server = source, path = "";
            var hostPath = Text.RegularExpressions.Regex.Match(source, @"^([^:\\/]{2,}):(.+)$");
            if (hostPath.Success) { server = hostPath.Groups[1].Value; path = hostPath.Groups[2].Value; }
            else if (dialect != SqlDialect.Kind.SqlServer && source.IndexOfAny(new[] { '\\', '/', ':' }) >= 0 || dialect == SqlDialect.Kind.FoxPro) { server = "local"; path = source; }
            if (string.IsNullOrEmpty(catalog))
                catalog = Path.GetFileNameWithoutExtension(path.Replace('\\', '/').TrimEnd('/'));
            var dir = Path.Combine(ServerDir(), server.Replace('\\', '/'));
            var file = Path.Combine(dir, catalog + ".db");
            if (Directory.Exists(dir))
                attach = Directory.GetFiles(dir, catalog + ".*.db");
            return file;
        }

        /// <summary>The folder standing in for the database servers: $OLEDB_SERVER_DIR, else "servers" in the current folder.</summary>
        internal static string ServerDir()
        {
            var d = Environment.GetEnvironmentVariable("OLEDB_SERVER_DIR");
            return string.IsNullOrEmpty(d) ? Path.GetFullPath("servers") : SqlDialect.LocalPath(d);
        }

        static Dictionary<string, string> Parse(string cs)
        {
            var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var b = new DbConnectionStringBuilder();
            try { b.ConnectionString = cs; } catch (ArgumentException) { return d; }
            foreach (string k in b.Keys) d[k] = Convert.ToString(b[k]);
            return d;
        }
    }
}

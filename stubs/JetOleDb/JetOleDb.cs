// Stand-in for the Microsoft Jet/Access OLE DB engine, which this machine lacks (Mono's OleDb is not
// implemented). The program's App.config registers JetFactory as the provider "JetOleDb" and names it
// as the provider of Access connections; the program's ModDB reaches it through DbProviderFactories.
// "Provider=Microsoft.Jet.OLEDB...; Data Source=x.mdb" opens x.mdb as an SQLite file (Mono.Data.Sqlite
// over Debian's libsqlite3); a missing or empty file gets the schema of db/access.sql in the program
// folder. The Access SQL that the program writes is turned into SQLite SQL: #dates#, TOP n, DELETE *,
// Now(), Date(), Yes/No, ? markers.
using System;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace JetOleDb
{
    public sealed class JetFactory : DbProviderFactory
    {
        public static readonly JetFactory Instance = new JetFactory();
        public override DbConnection CreateConnection() => new JetConnection();
        public override DbCommand CreateCommand() => new JetCommand();
        public override DbParameter CreateParameter() => new SqliteParameter();
        public override DbDataAdapter CreateDataAdapter() => new JetDataAdapter();
    }

    public class JetDataAdapter : DbDataAdapter
    {
        public JetDataAdapter() { }
        public JetDataAdapter(DbCommand select) { SelectCommand = select; }
    }

    public class JetConnection : DbConnection
    {
        SqliteConnection _db;
        string _cs = "", _file = "";
        public JetConnection() { }
        public JetConnection(string cs) { ConnectionString = cs; }

        public override string ConnectionString
        {
            get => _cs;
            set
            {
                _cs = value ?? "";
                var b = new DbConnectionStringBuilder { ConnectionString = _cs };
                _file = b.TryGetValue("Data Source", out var f) ? Convert.ToString(f).Trim() : "";
                if (Path.DirectorySeparatorChar == '/') _file = _file.Replace('\\', '/');
            }
        }
        public override string Database => Path.GetFileNameWithoutExtension(_file);
        public override string DataSource => _file;
        public override string ServerVersion => "4.0";
        public override ConnectionState State => _db?.State ?? ConnectionState.Closed;
        internal SqliteConnection Inner => _db;

        public override void Open()
        {
            if (_file == "") throw new InvalidOperationException("No Data Source in the connection string");
            _db = new SqliteConnection("Data Source=" + _file + ";Version=3;DateTimeFormat=ISO8601");
            _db.Open();
            using (var t = _db.CreateCommand())
            {
                t.CommandText = "SELECT count(*) FROM sqlite_master";
                if (Convert.ToInt64(t.ExecuteScalar()) > 0) return;
            }
            var schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db", "access.sql");
            if (!File.Exists(schema)) return;
            using (var c = _db.CreateCommand()) { c.CommandText = File.ReadAllText(schema); c.ExecuteNonQuery(); }
        }
        public override void Close() { _db?.Close(); }
        public override void ChangeDatabase(string name) => throw new NotSupportedException();
        protected override DbTransaction BeginDbTransaction(IsolationLevel il) => _db.BeginTransaction(il);
        protected override DbCommand CreateDbCommand() => new JetCommand { Connection = this };
        protected override void Dispose(bool disposing) { if (disposing) _db?.Dispose(); base.Dispose(disposing); }
    }

    public class JetCommand : DbCommand
    {
        readonly SqliteCommand _c = new SqliteCommand();
        JetConnection _conn;
        public override string CommandText { get; set; } = "";
        public override int CommandTimeout { get => _c.CommandTimeout; set => _c.CommandTimeout = value; }
        /// <summary>
        /// CommandType is stored but Ready never reads it, so every command runs as SQL text,
        /// unlike OleDbCommand, which handles StoredProcedure and TableDirect differently.
        /// </summary>
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get => _conn; set => _conn = (JetConnection)value; }
        protected override DbParameterCollection DbParameterCollection => _c.Parameters;
        protected override DbTransaction DbTransaction { get => _c.Transaction; set => _c.Transaction = (SqliteTransaction)value; }
        public override void Cancel() => _c.Cancel();
        /// <summary>
        /// Empty here, whereas OleDbCommand.Prepare prepares the command on the data source.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new SqliteParameter();

        SqliteCommand Ready()
        {
            _c.Connection = _conn.Inner;
            _c.CommandText = Translate(CommandText, _c.Parameters);
            return _c;
        }
        public override int ExecuteNonQuery() => Ready().ExecuteNonQuery();
        public override object ExecuteScalar() => Ready().ExecuteScalar();
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior b) => Ready().ExecuteReader(b);

        static readonly Regex Top = new Regex(@"^\s*SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", RegexOptions.IgnoreCase);
        static readonly Regex DelStar = new Regex(@"^\s*DELETE\s+\*\s+FROM\b", RegexOptions.IgnoreCase);
        static readonly Regex NowFn = new Regex(@"\bNow\(\)", RegexOptions.IgnoreCase);
        static readonly Regex DateFn = new Regex(@"\bDate\(\)", RegexOptions.IgnoreCase);
        static readonly Regex YesNo = new Regex(@"'(?:[^']|'')*'|\[[^\]]*\]|\b(Yes|No)\b", RegexOptions.IgnoreCase);

        // Access SQL to SQLite SQL. Text inside '...' is kept; #date# becomes 'yyyy-MM-dd HH:mm:ss';
        // ? markers become @p0, @p1 ... and the parameters are named in their order.
        internal static string Translate(string sql, SqliteParameterCollection ps)
        {
            var sb = new StringBuilder();
            int n = 0;
            for (int i = 0; i < sql.Length; i++)
            {
                char ch = sql[i];
                if (ch == '\'')
                {
                    int j = i + 1;
                    while (j < sql.Length && !(sql[j] == '\'' && (j + 1 >= sql.Length || sql[j + 1] != '\''))) j += sql[j] == '\'' ? 2 : 1;
                    sb.Append(sql, i, Math.Min(j, sql.Length - 1) - i + 1);
                    i = j;
                }
                else if (ch == '#' && sql.IndexOf('#', i + 1) > i)
                {
                    int j = sql.IndexOf('#', i + 1);
                    var s = sql.Substring(i + 1, j - i - 1);
                    // The current culture is tried first and the invariant one after; Jet reads
                    // #...# literals in US month/day order whatever the locale, so a day-first
                    // system culture can give a different date here.
                    if (!DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out var d))
                        d = DateTime.Parse(s, CultureInfo.InvariantCulture);
                    sb.Append('\'').Append(d.ToString("yyyy-MM-dd HH:mm:ss")).Append('\'');
                    i = j;
                }
                else if (ch == '?')
                {
                    if (n < ps.Count) ps[n].ParameterName = "@p" + n;
                    sb.Append("@p").Append(n++);
                }
                else sb.Append(ch);
            }
            sql = DelStar.Replace(sb.ToString(), "DELETE FROM");
            sql = NowFn.Replace(sql, "datetime('now','localtime')");
            sql = DateFn.Replace(sql, "date('now','localtime')");
            // Yes and No outside quotes and brackets become 1 and 0, while Access stores Yes as
            // -1.
            sql = YesNo.Replace(sql, x => !x.Groups[1].Success ? x.Value : x.Value.ToLower() == "yes" ? "1" : "0");
            var m = Top.Match(sql);
            // LIMIT n returns exactly n rows, whereas Access TOP n also returns rows tied with the
            // last one in the ORDER BY.
            if (m.Success)
                sql = "SELECT " + m.Groups[1].Value + sql.Substring(m.Length).TrimEnd().TrimEnd(';') + " LIMIT " + m.Groups[2].Value;
            return sql;
        }
    }
}

// Stand-in for the System.Data.OleDb classes that the program's own direct OleDb calls name (index
// profile editor, index profile delete, mIndexFile, the language table): Mono's OleDb is not
// implemented, so these run on the Jet stand-in above (the same SQLite file as the program's Access
// path). VB binds a name to a type of the global namespace before the project's imports: the classes
// stand in a namespace OleDb (for "OleDb.OleDbCommand") and in the global namespace (for files that
// import System.Data.OleDb and write "OleDbCommand"). Only the members that those calls use.
using System.Data.Common;
using JetOleDb;

namespace OleDb
{
    public class OleDbConnection : JetConnection
    {
        public OleDbConnection() { }
        public OleDbConnection(string cs) : base(cs) { }
    }

    public class OleDbCommand : JetCommand
    {
        public OleDbCommand() { }
        public OleDbCommand(string text, OleDbConnection conn) { CommandText = text; Connection = conn; }
        public new OleDbConnection Connection { get => (OleDbConnection)base.Connection; set => base.Connection = value; }
        public new OleDbParameterCollection Parameters => new OleDbParameterCollection(this);
    }

    // The ? markers are bound by position; the names are kept as given.
    public sealed class OleDbParameterCollection
    {
        readonly DbCommand _cmd;
        internal OleDbParameterCollection(DbCommand cmd) { _cmd = cmd; }
        public DbParameter AddWithValue(string name, object value)
        {
            var p = _cmd.CreateParameter();
            p.ParameterName = name;
            p.Value = value ?? System.DBNull.Value;
            _cmd.Parameters.Add(p);
            return p;
        }
        public void Clear() => _cmd.Parameters.Clear();
    }

    public class OleDbDataAdapter : JetDataAdapter
    {
        public OleDbDataAdapter(string sql, string cs) : base(new OleDbCommand(sql, new OleDbConnection(cs))) { }
        public new OleDbCommand SelectCommand { get => (OleDbCommand)base.SelectCommand; set => base.SelectCommand = value; }
    }
}

public class OleDbConnection : OleDb.OleDbConnection { }

public class OleDbCommand : OleDb.OleDbCommand { }

public class OleDbDataAdapter : OleDb.OleDbDataAdapter
{
    public OleDbDataAdapter(string sql, string cs) : base(sql, cs) { }
}

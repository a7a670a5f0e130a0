// Stand-in for OLE DB: the names the project's files reach it by, each a thin subclass of the
// implementation in namespace OleDb. C# finds IxraRo.Data's own types before its using of
// System.Data.OleDb (DatabasKontroller.cs); VB finds global types before a file's Imports
// (AvanceStatDAL.vb).
using System.Data;

public class OleDbCommand : OleDb.OleDbCommand
{
    public OleDbCommand(string cmdText, OleDb.OleDbConnection connection) : base(cmdText, connection) { }

    public new OleDbDataReader ExecuteReader() => (OleDbDataReader)base.ExecuteReader();
}

public class OleDbParameter : OleDb.OleDbParameter
{
    public OleDbParameter(string name, System.Data.OleDb.OleDbType dataType) : base(name) { }
}

public class OleDbDataReader : OleDb.OleDbDataReader
{
    internal OleDbDataReader(System.Data.Common.DbDataReader reader, CommandBehavior behavior) : base(reader, behavior) { }
}

namespace IxraRo.Data
{
    public class OleDbConnection : OleDb.OleDbConnection
    {
        public new OleDbTransaction BeginTransaction() => (OleDbTransaction)base.BeginTransaction();
        public new OleDbTransaction BeginTransaction(IsolationLevel isolationLevel) => (OleDbTransaction)base.BeginTransaction(isolationLevel);
    }

    public class OleDbTransaction : OleDb.OleDbTransaction
    {
        internal OleDbTransaction(OleDb.OleDbConnection connection, Mono.Data.Sqlite.SqliteTransaction transaction) : base(connection, transaction) { }
    }

    public class OleDbConnectionStringBuilder : OleDb.OleDbConnectionStringBuilder { }
}

// Stand-in for OLE DB (System.Data.OleDb with the Jet/ACE and SQLOLEDB/SQLNCLI providers), which
// Mono does not implement: connections open SQLite files through Mono.Data.Sqlite.
// Jet or ACE provider: Data Source is the database file. SQLOLEDB or SQLNCLI: Data Source is a
// folder standing for the server and Initial Catalog names the file <catalog>.db in it; user,
// password and Trusted_Connection are accepted and not checked.
using System;
using System.Data;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace OleDb
{
    public class OleDbConnection : DbConnection
    {
        internal SqliteConnection Sqlite;
        internal bool IsJet;
        private string file = "";

        static OleDbConnection()
        {
            SqliteFunction.RegisterFunction(typeof(IsNullFunction));
        }

        public override string ConnectionString { get; set; }
        public override string Database => file;
        public override string DataSource => file;
        public override string ServerVersion => Sqlite?.ServerVersion;
        public override ConnectionState State => Sqlite == null ? ConnectionState.Closed : Sqlite.State;

        public override void Open()
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            string provider = builder.TryGetValue("Provider", out object p) ? p.ToString().ToLowerInvariant() : "";
            string source = (builder.TryGetValue("Data Source", out object d) ? d.ToString() : "").Replace('\\', '/');
            IsJet = provider.StartsWith("microsoft.jet") || provider.StartsWith("microsoft.ace");
            if (IsJet)
                file = source;
            else if (provider.StartsWith("sqloledb") || provider.StartsWith("sqlncli"))
                file = Path.Combine(source, builder["Initial Catalog"] + ".db");
            else
                throw new InvalidOperationException("The provider '" + provider + "' is not registered on the local machine.");
            if (!File.Exists(file))
                throw new FileNotFoundException("Could not find file '" + file + "'.", file);
            if (Sqlite == null) Sqlite = new SqliteConnection();
            Sqlite.ConnectionString = "Data Source=" + file;
            Sqlite.Open();
        }

        public override void Close() => Sqlite?.Close();

        public new OleDbTransaction BeginTransaction() => BeginTransaction(IsolationLevel.Unspecified);

        public new OleDbTransaction BeginTransaction(IsolationLevel isolationLevel) => (OleDbTransaction)BeginDbTransaction(isolationLevel);

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) =>
            new IxraRo.Data.OleDbTransaction(this, Sqlite.BeginTransaction(isolationLevel));

        public override void ChangeDatabase(string databaseName) => throw new NotSupportedException();

        protected override DbCommand CreateDbCommand() => new OleDbCommand("", this);

        protected override void Dispose(bool disposing)
        {
            if (disposing) Sqlite?.Dispose();
            base.Dispose(disposing);
        }
    }

    public class OleDbTransaction : DbTransaction
    {
        private readonly OleDbConnection connection;
        internal readonly SqliteTransaction Sqlite;

        internal OleDbTransaction(OleDbConnection connection, SqliteTransaction transaction)
        {
            this.connection = connection;
            Sqlite = transaction;
        }

        protected override DbConnection DbConnection => connection;
        public new OleDbConnection Connection => connection;
        public override IsolationLevel IsolationLevel => Sqlite.IsolationLevel;
        public override void Commit() => Sqlite.Commit();
        public override void Rollback() => Sqlite.Rollback();
    }

    public class OleDbConnectionStringBuilder : DbConnectionStringBuilder
    {
        public string DataSource
        {
            get => TryGetValue("Data Source", out object v) ? v.ToString() : "";
            set => this["Data Source"] = value;
        }

        public string Provider
        {
            get => TryGetValue("Provider", out object v) ? v.ToString() : "";
            set => this["Provider"] = value;
        }
    }

    /// <summary>
    /// ISNULL(x) as Jet has it (True, -1, when x is null) and ISNULL(a, b) as SQL Server has it;
    /// SQLite's parser refuses a function named ISNULL, so OleDbCommand renames the calls.
    /// </summary>
    [SqliteFunction(Name = "oledb_isnull", Arguments = -1, FuncType = FunctionType.Scalar)]
    internal class IsNullFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            bool isNull = args[0] == null || args[0] is DBNull;
            if (args.Length == 1) return isNull ? -1L : 0L;
            return isNull ? args[1] : args[0];
        }
    }
}

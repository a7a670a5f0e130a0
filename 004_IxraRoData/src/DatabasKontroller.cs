namespace IxraRo.Data
{
    using System;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;


    public class DatabasKontroller
    {
        private OleDbConnection conn;
        private string sConnString;

                /// <summary>
                /// Leaves the connection string null, so set ConnectionString before calling
                /// OppnaDatabas.
                /// </summary>
                public DatabasKontroller() : base()
        {
        }

                public DatabasKontroller(string AccessDatabas) : base()
        {
            this.sConnString = this.ByggConnString(AccessDatabas);
        }

                public DatabasKontroller(string SqlServer, string Databas) : base()
        {
            this.sConnString = this.ByggConnString(SqlServer, Databas);
        }

                public DatabasKontroller(string SqlServer, string Databas, string Användare, string Lösenord) : base()
        {
            this.sConnString = this.ByggConnString(SqlServer, Databas, Användare, Lösenord);
        }

        public object DbConn
        {
            get
            {
                // Returns null until OppnaDatabas has run.
                object ReturneramDbConn = default;
                ReturneramDbConn = this.conn;
                return ReturneramDbConn;
            }

            set
            {
            }
        }

        public string ConnectionString
        {
            get
            {
                string ReturneramConnectionString = default;
                ReturneramConnectionString = this.sConnString;
                return ReturneramConnectionString;
            }

            set
            {
                this.sConnString = value;
            }
        }

        public void OppnaDatabas()
        {
            // Ett metodanrop som hanterar öppning av databasen.

            int Händelse = 0; // för felsökning

            // The connection is created only on the first call, and only then does it take the
            // connection string. Later calls reopen it only when it is Closed; any other state is
            // left alone.
            if (this.conn == null)
            {
                Händelse = 1;
                this.conn = new OleDbConnection();
                Händelse = 2;
                // The string is copied once, so later changes to ConnectionString do not reach a
                // connection that already exists.
                this.conn.ConnectionString = this.sConnString;
                Händelse = 3;
                this.conn.Open();
                Händelse = 4;
            }
            else if (this.conn.State == ConnectionState.Closed)
            {
                Händelse = 5;
                this.conn.Open();
            }
        }

        /// <summary>
        /// Does nothing if the database was never opened. The connection object is kept so that
        /// OppnaDatabas can reopen it.
        /// </summary>
        public void StangDatabas()
        {
            // Ett metodanrop som hanterar stängning av databasen.

            if (this.conn is null)      // inte öppnabara
            {
            }
            else if (this.conn.State == ConnectionState.Open)
            {
                this.conn.Close();
            }
        }

        public OleDbTransaction BeginTransaction()
        {
            // Ett metodanrop som hanterar start av transaktion.

            OleDbTransaction Transaktion;

            // conn is only created by OppnaDatabas, so that call must come first. The caller owns
            // the returned transaction.
            Transaktion = this.conn.BeginTransaction();
            return Transaktion;
        }

        public OleDbTransaction BeginTransaction(IsolationLevel isolationnlevel)
        {
            // Ett metodanrop som hanterar start av transaktion med angiven isolationsnivå.

            OleDbTransaction Transaktion;

            Transaktion = this.conn.BeginTransaction(isolationnlevel);
            return Transaktion;
        }

        public string SQLDatum(DateTime Datum)
        {
            // En hjälprutin för att skicka datum till datakällan

            if (Microsoft.VisualBasic.Strings.InStr(Microsoft.VisualBasic.Strings.LCase(this.sConnString), "sqlncli", Microsoft.VisualBasic.CompareMethod.Binary) > 0 | Microsoft.VisualBasic.Strings.InStr(Microsoft.VisualBasic.Strings.LCase(this.sConnString), "sqloledb", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
            {
                // SQL Server providers (SQLOLEDB or SQL Native Client, found in the lowercased
                // connection string) take dates as quoted 'yyyy-MM-dd' text.
                return "'" + Microsoft.VisualBasic.Strings.Format(Datum, "yyyy-MM-dd") + "'";
            }
            else
            {
                // Every other provider, such as the Jet provider, gets a #yyyy-MM-dd# literal.
                return "#" + Microsoft.VisualBasic.Strings.Format(Datum, "yyyy-MM-dd") + "#";
            }
        }



        // Privata   ========================================================

        private string ByggConnString(string AccessDatabas)
        {

            OleDbConnectionStringBuilder Guide = default;
            Guide = new OleDbConnectionStringBuilder();
            Guide.DataSource = AccessDatabas;
            // The Jet 4.0 provider opens .mdb files.
            Guide.Provider = "Microsoft.Jet.OLEDB.4.0";

            Guide.Add("Jet OLEDB:Database Locking Mode", 1);        // optimistisk

            return Guide.ConnectionString;
        }

        private string ByggConnString(string SqlServer, string Databas)
        {
            OleDbConnectionStringBuilder Guide = default;
            Guide = new OleDbConnectionStringBuilder();
            Guide.DataSource = SqlServer;
            Guide.Add("Initial Catalog", Databas);
            Guide.Provider = "SQLOLEDB";

            // Windows sign-in, so no user name or password goes into the string.
            Guide.Add("Trusted_Connection", "yes");

            return Guide.ConnectionString;

        }

        private string ByggConnString(string SqlServer, string Databas, string Användare, string Lösenord)
        {
            OleDbConnectionStringBuilder Guide = default;
            Guide = new OleDbConnectionStringBuilder();
            Guide.DataSource = SqlServer;
            Guide.Add("Initial Catalog", Databas);
            Guide.Provider = "SQLOLEDB";
            // SQL Server sign-in. The password is stored in the connection string in plain text.
            Guide.Add("User ID", Användare);
            Guide.Add("Password", Lösenord);

            return Guide.ConnectionString;
        }
    }
}

/*
 * Builds OLE DB connection strings for either an Access file through the Jet provider or a SQL
 * Server database through SQLOLEDB, then manages one OleDbConnection that is created on first open
 * and reused afterwards. A constructor with arguments or the ConnectionString setter must supply
 * the string before OppnaDatabas is called. BeginTransaction needs OppnaDatabas to have run first,
 * since it calls straight into the field, which is null until then.
 */
namespace IxraRo.Data
{
    using System;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;
    using Microsoft.VisualBasic;


    public class DatabasKontroller
    {
        private OleDbConnection conn;
        private string sConnString;

        public DatabasKontroller()
        {
        }

        public DatabasKontroller(string AccessDatabas)
        {
            this.sConnString = this.ByggConnString(AccessDatabas);
        }

        public DatabasKontroller(string SqlServer, string Databas)
        {
            this.sConnString = this.ByggConnString(SqlServer, Databas);
        }

        public DatabasKontroller(string SqlServer, string Databas, string Användare, string Lösenord)
        {
            this.sConnString = this.ByggConnString(SqlServer, Databas, Användare, Lösenord);
        }

        public object DbConn
        {
            get
            {
                // Returns null until OppnaDatabas has created the connection.
                return this.conn;
            }

            // Assigned values are ignored; the connection is only ever created inside
            // OppnaDatabas.
            set
            {
            }
        }

        public string ConnectionString
        {
            get
            {
                return this.sConnString;
            }

            set
            {
                // Changing the string after the first OppnaDatabas has no effect on the existing
                // connection, because the string is only copied when the connection is created.
                this.sConnString = value;
            }
        }

        public void OppnaDatabas()
        {
            // Ett metodanrop som hanterar öppning av databasen.

            int Händelse = 0; // för felsökning

            // The first call creates and opens the connection. Later calls reopen it only when it
            // is Closed, so an already open connection is left as it is.
            if (this.conn == null)
            {
                Händelse = 1;
                this.conn = new OleDbConnection();
                Händelse = 2;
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

        public void StangDatabas()
        {
            // Ett metodanrop som hanterar stängning av databasen.

            if (this.conn is null)      // inte öppnabara
            {
            }
            else if (this.conn.State == ConnectionState.Open)
            {
                // The connection object is kept rather than discarded, so the next OppnaDatabas
                // reopens it with the same string.
                this.conn.Close();
            }
        }

        public OleDbTransaction BeginTransaction()
        {
            // Ett metodanrop som hanterar start av transaktion.

            return this.conn.BeginTransaction();
        }

        public OleDbTransaction BeginTransaction(IsolationLevel isolationLevel)
        {
            // Ett metodanrop som hanterar start av transaktion med angiven isolationsnivå.

            return this.conn.BeginTransaction(isolationLevel);
        }

        public string SQLDatum(DateTime Datum)
        {
            // En hjälprutin för att skicka datum till datakällan

            if (Strings.InStr(Strings.LCase(this.sConnString), "sqlncli", CompareMethod.Binary) > 0 | Strings.InStr(Strings.LCase(this.sConnString), "sqloledb", CompareMethod.Binary) > 0)
            {
                // Only the date part is sent, as yyyy-MM-dd; the time of day is dropped.
                return "'" + Strings.Format(Datum, "yyyy-MM-dd") + "'";
            }
            else
            {
                return "#" + Strings.Format(Datum, "yyyy-MM-dd") + "#";
            }
        }



        // Privata   ========================================================

        private string ByggConnString(string AccessDatabas)
        {

            OleDbConnectionStringBuilder Guide = new OleDbConnectionStringBuilder();
            Guide.DataSource = AccessDatabas;
            // This provider makes SQLDatum choose the #-delimited form.
            Guide.Provider = "Microsoft.Jet.OLEDB.4.0";

            Guide.Add("Jet OLEDB:Database Locking Mode", 1);        // optimistisk

            return Guide.ConnectionString;
        }

        private string ByggConnString(string SqlServer, string Databas)
        {
            OleDbConnectionStringBuilder Guide = new OleDbConnectionStringBuilder();
            Guide.DataSource = SqlServer;
            Guide.Add("Initial Catalog", Databas);
            Guide.Provider = "SQLOLEDB";

            // Uses Windows authentication instead of a user name and password.
            Guide.Add("Trusted_Connection", "yes");

            return Guide.ConnectionString;

        }

        private string ByggConnString(string SqlServer, string Databas, string Användare, string Lösenord)
        {
            OleDbConnectionStringBuilder Guide = new OleDbConnectionStringBuilder();
            Guide.DataSource = SqlServer;
            Guide.Add("Initial Catalog", Databas);
            Guide.Provider = "SQLOLEDB";
            Guide.Add("User ID", Användare);
            // The password becomes part of the string that the ConnectionString getter returns.
            Guide.Add("Password", Lösenord);

            return Guide.ConnectionString;
        }
    }
}

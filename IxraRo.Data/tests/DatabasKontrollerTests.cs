/*
 * Each test gets its own temporary folder, where sqlite3 runs the avance/lic.sql script from the
 * test output to build the same license database twice: as a .mdb file and as a CYNORIXLic.db
 * catalog file. The one-argument DatabasKontroller opens the .mdb path directly, while the
 * folder-and-catalog forms treat the folder as the server. xUnit makes a new instance per test, so
 * the constructor and Dispose build and delete a fresh folder each time.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using IxraRo.Data;
using Xunit;

// DatabasKontroller opens a Jet file and SQL Server catalogs (on the OLE DB stand-in off Windows).
public class DatabasKontrollerTests : IDisposable
{
    private readonly string dir = Path.Combine(Path.GetTempPath(), "ixraro-" + Guid.NewGuid().ToString("N"));

    public DatabasKontrollerTests()
    {
        Directory.CreateDirectory(dir);
        string script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "avance", "lic.sql");
        // WaitForExit makes sure both files are complete before any test opens them; sqlite3 has
        // to be on the PATH.
        foreach (string file in new[] { "CYNORIXLic.mdb", "CYNORIXLic.db" })
            Process.Start(new ProcessStartInfo("sqlite3", $"\"{Path.Combine(dir, file)}\" \".read '{script}'\"") { UseShellExecute = false }).WaitForExit();
    }

    public void Dispose() => Directory.Delete(dir, true);

    private static ConnectionState State(DatabasKontroller dk) => ((OleDbConnection)dk.DbConn).State;

    [Fact]
    public void Jet_file_opens_closes_and_reopens_the_same_connection()
    {
        var dk = new DatabasKontroller(Path.Combine(dir, "CYNORIXLic.mdb"));
        // Closing before any open must not throw.
        dk.StangDatabas();
        dk.OppnaDatabas();
        object conn = dk.DbConn;
        Assert.Equal(ConnectionState.Open, State(dk));

        dk.StangDatabas();
        Assert.Equal(ConnectionState.Closed, State(dk));
        dk.OppnaDatabas();
        Assert.Equal(ConnectionState.Open, State(dk));
        // Reopening reuses the connection object instead of making a new one.
        Assert.Same(conn, dk.DbConn);
        // The Jet form wraps the date in # and drops the time of day, so 14:30 on 2025-03-01 gives
        // #2025-03-01#.
        Assert.Equal("#2025-03-01#", dk.SQLDatum(new DateTime(2025, 3, 1, 14, 30, 0)));
        dk.StangDatabas();
    }

    [Fact]
    public void Sql_server_opens_the_catalog_with_trusted_sign_in_and_with_a_login()
    {
        foreach (var dk in new[] { new DatabasKontroller(dir, "CYNORIXLic"), new DatabasKontroller(dir, "CYNORIXLic", "sa", "hemligt") })
        {
            // The date is formatted from the connection string before the database is opened too.
            Assert.Equal("'2025-03-01'", dk.SQLDatum(new DateTime(2025, 3, 1)));
            dk.OppnaDatabas();
            Assert.Equal(ConnectionState.Open, State(dk));
            Assert.Contains("SQLOLEDB", dk.ConnectionString);
            Assert.Equal("'2025-03-01'", dk.SQLDatum(new DateTime(2025, 3, 1)));
            dk.StangDatabas();
        }
        // Without a login the connection string asks for Windows sign-in; with one it carries the
        // user.
        Assert.Contains("Trusted_Connection=yes", new DatabasKontroller(dir, "CYNORIXLic").ConnectionString);
        Assert.Contains("User ID=sa", new DatabasKontroller(dir, "CYNORIXLic", "sa", "hemligt").ConnectionString);
    }

    [Fact]
    public void BeginTransaction_in_both_forms_runs_on_the_open_connection()
    {
        var dk = new DatabasKontroller(Path.Combine(dir, "CYNORIXLic.mdb"));
        dk.OppnaDatabas();

        OleDbTransaction t = dk.BeginTransaction();
        Assert.Same(dk.DbConn, t.Connection);
        t.Rollback();
        t = dk.BeginTransaction(IsolationLevel.ReadCommitted);
        Assert.Equal(IsolationLevel.ReadCommitted, t.IsolationLevel);
        t.Commit();
        dk.StangDatabas();
    }
}

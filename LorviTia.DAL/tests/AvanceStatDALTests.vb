Imports System.Data
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports LorviTia.DAL
Imports NLog
Imports NLog.Targets
Imports Xunit

' AvanceStatDAL on the example Avance databases, as a Jet file and as "sql" catalogs.
Public Class AvanceStatDALTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder, because xUnit builds a new instance for each test.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "avance-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Keeps only the message text of NLog events at Error and above, so log.Logs can be searched
    ''' for the DAL's exception lines.
    ''' </summary>
    Private ReadOnly log As New MemoryTarget With {.Layout = "${message}"}
    Private ReadOnly dal As New AvanceStatDAL

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' The .mdb files stand for the Jet form of the databases, and the .db files with the same
        ' scripts stand for the catalogs opened as sql.
        Skapa("fakt001.mdb", "fakt.sql", "jet.sql")
        Skapa("CYNORIXLic.mdb", "lic.sql")
        Skapa("fakt001.db", "fakt.sql")
        Skapa("CYNORIXLic.db", "lic.sql")
        ' Replaces the process's NLog configuration with this test's memory target.
        Config.SimpleConfigurator.ConfigureForTargetLogging(log, LogLevel.Error)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Sub Skapa(fil As String, ParamArray skript() As String)
        For Each s In skript
            Kör(fil, ".read '" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "avance", s) & "'")
        Next
    End Sub

    Private Sub Kör(fil As String, sql As String)
        Process.Start(New ProcessStartInfo("sqlite3", """" & Path.Combine(dir, fil) & """ """ & sql & """") With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Private Sub ÖppnaFiler()
        ' An empty database type with a file path opens the Jet form of each database.
        dal.ÖppnaDatabas("", Path.Combine(dir, "fakt001.mdb"), "", "", "", "", "")
        dal.ÖppnaDatabasLic("", Path.Combine(dir, "CYNORIXLic.mdb"), "", "", "", "", "")
    End Sub

    Private Sub ÖppnaSql()
        ' Type sql with dir as server; the billing catalog signs in with login and password, and
        ' the licence catalog with windows, so both sign-ins are covered.
        dal.ÖppnaDatabas("sql", "", dir, "sa", "hemligt", "fakt001", "sql")
        dal.ÖppnaDatabasLic("sql", "", dir, "", "", "CYNORIXLic", "windows")
    End Sub

    ''' <summary>
    ''' Values come as strings in row order, and a DBNull gives an empty string.
    ''' </summary>
    Private Shared Function Kolumn(dt As DataTable, namn As String) As String()
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) r(namn).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub Jet_file_gives_version_licence_dates_groups_articles_and_customers()
        ÖppnaFiler()

        Assert.Equal(170, dal.Hämta_Databasversion_Avance())
        Assert.Equal("4711", dal.Hämta_CYNORIXKundnr_AvanceLic())
        Assert.Equal(#3/2/2025#, dal.Hämta_Uppdateringsdatum_Avance86())
        ' Gives the first invoice id of the given date, and 0 when that date has no invoice.
        Assert.Equal(2, dal.Hämta_FakHstHId_Datum_Avance86(#3/2/2025#))
        Assert.Equal(0, dal.Hämta_FakHstHId_Datum_Avance86(#1/1/2026#))
        Assert.Equal(25.0, dal.Hämta_Momsprocent_Avance().Rows(0)("MomsProcent_1"))
        Assert.Equal({"Handverktyg", "Skruv"}, Kolumn(dal.Hämta_Varugrupper_Avance(), "Namn"))
        Assert.Equal({"Privat", "Företag"}, Kolumn(dal.Hämta_Kundgrupper_Avance(), "Namn"))
        Assert.Equal({"Verktyg", "Förbrukning"}, Kolumn(dal.Hämta_Artikelgrupper_Avance(), "Namn"))
        ' The date filters the rows: only HAM1 is expected from 3/1/2025, and K1 and K2 from
        ' 1/1/2025.
        Assert.Equal({"HAM1"}, Kolumn(dal.Hämta_Artiklar_Avance(#3/1/2025#), "ArtikelNr"))
        Assert.Equal({"K1", "K2"}, Kolumn(dal.Hämta_Kunder_Avance(#1/1/2025#), "KundNr"))
    End Sub

    <Fact>
    Public Sub Sql_catalogs_open_with_login_and_trusted_sign_in_and_an_empty_Logg_gives_today()
        ' With Logg empty, the update date is expected to fall back to today.
        Kör("fakt001.db", "DELETE FROM Logg")
        ÖppnaSql()

        Assert.Equal(170, dal.Hämta_Databasversion_Avance())
        Assert.Equal("4711", dal.Hämta_CYNORIXKundnr_AvanceLic())
        Assert.Equal(Today, dal.Hämta_Uppdateringsdatum_Avance86())
        Assert.Equal({"K1"}, Kolumn(dal.Hämta_Kunder_Avance(#3/1/2025#), "KundNr"))
    End Sub

    <Fact>
    Public Sub Number_band_sales_leave_out_the_band_and_keep_lines_without_a_primary_supplier()
        ÖppnaSql()
        ' The band 1001..1001 is excluded; a row of invoice 1003 without a primary supplier stays,
        ' with empty LevNr and KampanjNamn.
        Dim sql = dal.Hämta_Försäljningsstatistik_CYNORIXDataLager_NummerSerie(1001, 1001, #1/1/2025#, "sql")
        Assert.Equal({"1002", "1003", "1003"}, Kolumn(sql, "FakturaNr"))
        Assert.Equal({"L100", "L100", ""}, Kolumn(sql, "LevNr"))
        Assert.Equal({"Rad-kampanj", "Vårkampanj", ""}, Kolumn(sql, "KampanjNamn"))

        ÖppnaFiler()
        ' The same band on the Jet file must give the same rows.
        Dim jet = dal.Hämta_Försäljningsstatistik_CYNORIXDataLager_NummerSerie(1001, 1001, #1/1/2025#, "")
        Assert.Equal({"1002", "1003", "1003"}, Kolumn(jet, "FakturaNr"))
        Assert.Equal({"L100", "L100", ""}, Kolumn(jet, "LevNr"))
        Assert.Equal({"Rad-kampanj", "Vårkampanj", ""}, Kolumn(jet, "KampanjNamn"))
    End Sub

    <Fact>
    Public Sub Id_sales_read_ids_above_the_last_with_distributed_discount_and_one_primary_supplier()
        ÖppnaSql()
        ' Only ids above 1 from 3/3/2025 on are read, which leaves id 3's two rows.
        Dim sql = dal.Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr(1, #3/3/2025#, "sql")
        Assert.Equal({"3", "3"}, Kolumn(sql, "Id"))
        Assert.Equal({"0", "0"}, Kolumn(sql, "KontantNr"))
        Assert.Equal({"L100", ""}, Kolumn(sql, "LevNr"))

        ÖppnaFiler()
        Dim jet = dal.Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr(1, #1/1/2025#, "")
        ' Sorted by invoice and row before the comparison.
        Dim rader = jet.Select("", "FakturaNr, Rad")
        Assert.Equal({"2", "3", "3"}, rader.Select(Function(r) r("Id").ToString()).ToArray())
        ' The discount of 5 falls on id 2's row, while id 3's rows get 0.
        Assert.Equal({5.0, 0.0, 0.0}, rader.Select(Function(r) CDbl(r("RabattBelopp"))).ToArray())
        Assert.Equal({"L100", "L100", ""}, rader.Select(Function(r) r("LevNr").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub A_missing_database_is_logged_and_the_reads_give_their_fallbacks()
        ' Open failures are logged, not thrown, so the reads below still run.
        dal.ÖppnaDatabas("", Path.Combine(dir, "saknas.mdb"), "", "", "", "", "")
        dal.ÖppnaDatabasLic("sql", "", dir, "", "", "saknas", "windows")

        Assert.Contains("Exception in ÖppnaDatabas.", log.Logs)
        Assert.Contains("Exception in ÖppnaDatabasLic.", log.Logs)
        ' The expected fallbacks are 0 or Date.MinValue for single values and Nothing for tables
        ' and text.
        Assert.Equal(0, dal.Hämta_Databasversion_Avance())
        Assert.Equal(Date.MinValue, dal.Hämta_Uppdateringsdatum_Avance86())
        Assert.Equal(0, dal.Hämta_FakHstHId_Datum_Avance86(#1/1/2025#))
        Assert.Null(dal.Hämta_CYNORIXKundnr_AvanceLic())
        Assert.Null(dal.Hämta_Varugrupper_Avance())
        Assert.Null(dal.Hämta_Kunder_Avance(#1/1/2025#))
        Assert.Null(dal.Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr(0, #1/1/2025#, ""))
    End Sub
End Class

Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq
Imports LorviTia.BL
Imports Xunit

' The normal and the customers run through StatistikExport.Exportera as the console runner calls
' it: the settings file CYNORIXStatExp.xml beside the tests, the example Avance databases as a Jet
' file, the FTP server and the log stand-in on this machine.
Public Class StatistikExportTests
    Implements IClassFixture(Of Servrar), IDisposable

    ''' <summary>
    ''' One fixture is shared by every test of the class, so a test that stops the FTP server or the
    ''' log host restarts it in Finally for the tests after it.
    ''' </summary>
    Private ReadOnly servrar As Servrar
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder holding the
    ''' databases, utbox and arkiv; Dispose deletes it.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "export-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly utbox As String = Path.Combine(dir, "utbox")
    Private ReadOnly arkiv As String = Path.Combine(dir, "arkiv")
    ''' <summary>
    ''' The settings file sits in the test output folder, where StatistikExport is run to read it;
    ''' each test writes it through SkrivInställningar and Dispose deletes it.
    ''' </summary>
    Private ReadOnly inställningsfil As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CYNORIXStatExp.xml")

    ''' <summary>
    ''' Resets the shared state before each test: the fixture's FTP folder is emptied and the
    ''' example databases are rebuilt.
    ''' </summary>
    Public Sub New(servrar As Servrar)
        Me.servrar = servrar
        Directory.CreateDirectory(utbox)
        Directory.CreateDirectory(arkiv)
        For Each f In Directory.GetFiles(servrar.FtpMapp)
            File.Delete(f)
        Next
        File.Delete(LogServer.Program.LogFile)
        ' The billing database gets fakt.sql and then jet.sql, in that order, while the licence
        ' database gets lic.sql alone.
        For Each s In {"fakt.sql", "jet.sql"}
            Sqlite("fakt001.mdb", ".read '" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "avance", s) & "'")
        Next
        Sqlite("CYNORIXLic.mdb", ".read '" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "avance", "lic.sql") & "'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
        File.Delete(inställningsfil)
    End Sub

    ''' <summary>
    ''' Waits for sqlite3 to exit so that the database is complete before the next step reads it.
    ''' </summary>
    Private Sub Sqlite(fil As String, sql As String)
        Process.Start(New ProcessStartInfo("sqlite3", """" & Path.Combine(dir, fil) & """ """ & sql & """") With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' <summary>
    ''' Writes one job against the example databases in dir, or two when saknadDatabasFörst is set.
    ''' An empty senasteexport makes the job due, minnr and maxnr seed the invoice-number markers,
    ''' and ssl is written as given, Ja or Nej.
    ''' </summary>
    Private Sub SkrivInställningar(senasteexport As String, Optional minnr As Integer = 0, Optional maxnr As Integer = 0, Optional ssl As String = "Nej", Optional saknadDatabasFörst As Boolean = False)
        Dim export = <export>
                         <senasteexport><%= senasteexport %></senasteexport>
                         <senasteexport_minnr><%= minnr %></senasteexport_minnr>
                         <senasteexport_maxnr><%= maxnr %></senasteexport_maxnr>
                         <senasteexport_idnr>0</senasteexport_idnr>
                         <tidigastdatum>2025-01-01</tidigastdatum>
                         <exporterakunder>Ja</exporterakunder>
                         <exporteraförsäljningshistorik>Ja</exporteraförsäljningshistorik>
                         <klient>1</klient>
                         <avanceini></avanceini>
                         <databasprefix></databasprefix>
                         <databastyp>mdb</databastyp>
                         <databastyplic>mdb</databastyplic>
                         <datasökväg><%= dir %></datasökväg>
                     </export>
        ' A job whose databases can't be opened, before the working one.
        Dim saknad = New XElement(export)
        ' The copy differs only in its data path, which names a folder that does not exist.
        saknad.<datasökväg>.Value = Path.Combine(dir, "saknas")
        ' Jobs keep the order given, so the unopenable job comes first when asked for; the FTP
        ' block points at the fixture's server with the user and password it was started with.
        Dim x = <inställningar>
                    <utbox><%= utbox %></utbox>
                    <arkiv><%= arkiv %></arkiv>
                    <arkivlängd>30</arkivlängd>
                    <ftp>
                        <server>localhost</server><användare>user</användare><lösenord>pass</lösenord>
                        <passiv>Ja</passiv><fjärrmapp></fjärrmapp><port>21</port><ssl><%= ssl %></ssl>
                    </ftp>
                    <exporter><%= If(saknadDatabasFörst, {saknad, export}, {export}) %></exporter>
                </inställningar>
        ' Overwrites any file left by an earlier test.
        x.Save(inställningsfil)
    End Sub

    ''' <summary>
    ''' File names are sorted so that two listings compare as sequences whatever order the directory
    ''' returns.
    ''' </summary>
    Private Shared Function Namn(mapp As String) As String()
        Return Directory.GetFiles(mapp).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>
    ''' Single() fails the test unless exactly one uploaded file of that type exists for customer
    ''' 4711 and client 1.
    ''' </summary>
    Private Function Uppladdad(typ As String) As XElement
        Return XDocument.Load(Directory.GetFiles(servrar.FtpMapp, "4711_1_" & typ & "_*.xml").Single()).Root
    End Function

    ''' <summary>
    ''' Last() picks the working job, which is the only job unless saknadDatabasFörst put the
    ''' failing job before it.
    ''' </summary>
    Private Function Sparad() As XElement
        Return XDocument.Load(inställningsfil).Root.<exporter>.<export>.Last()
    End Function

    Private Shared Function Mottaget() As String
        Return If(File.Exists(LogServer.Program.LogFile), File.ReadAllText(LogServer.Program.LogFile), "")
    End Function

    <Fact>
    Public Sub Normal_run_exports_by_id_from_Logg_uploads_archives_logs_and_saves_the_markers()
        ' The two archive files are 32 and 28 days old, on either side of the 30-day arkivlängd
        ' written by SkrivInställningar.
        Dim gammal = Path.Combine(arkiv, "gammal.xml"), ny = Path.Combine(arkiv, "ny.xml")
        For Each f In {gammal, ny}
            File.WriteAllText(f, "<x/>")
            ' Mono takes a file's creation time as the older of its change and write times.
            File.SetLastWriteTime(f, Now.AddDays(If(f = gammal, -32, -28)))
        Next
        SkrivInställningar("")
        ' Leaves one second of slack below the run start for the saved time, which is read back
        ' from text.
        Dim start = Now.AddSeconds(-1)

        Call New StatistikExport().Exportera("9.9.9")

        ' Changed customers, lowercased columns.
        Dim kunder = Uppladdad("kund")
        ' The root carries the type, the customer number from the licence database and the client.
        Assert.Equal({"kund", "4711", "1"}, {kunder.@typ, kunder.@fdtkundnr, kunder.@klient})
        Assert.Equal({"K1", "K2"}, kunder.<kunder>.<kund>.<kundnr>.Select(Function(k) k.Value))
        ' First run on version 170: from the first invoice of Logg's date (id 2) on.
        Dim försäljning = Uppladdad("försäljningshistorik")
        Assert.Equal("försäljningshistorik", försäljning.@typ)
        ' Invoice 1001 comes before the first id of that date and is left out.
        Assert.Equal({"1002", "1003"}, försäljning.<faktura>.Select(Function(f) f.@fakturanr))
        Dim faktura = försäljning.<faktura>(1)
        Assert.Equal({"C", "11.5"}, {faktura.@exportid, faktura.@valutakurs})
        Assert.Equal({"10", "5"}, faktura.<fakturarad>.<apris>.Select(Function(a) a.Value))
        ' Uploaded as .tmp, then renamed; archived; of the older archive files only the one past arkivlängd deleted.
        Dim filer = Namn(servrar.FtpMapp)
        For Each f In filer
            ' pyftpdlib logs each finished upload with its file name and completed=1, so finding
            ' the .tmp name shows the file was stored under that name first.
            Assert.Contains(Path.GetFileNameWithoutExtension(f) & ".tmp completed=1", servrar.FtpKommandon)
            ' The archived copy must be byte-identical to the uploaded file.
            Assert.Equal(File.ReadAllBytes(Path.Combine(servrar.FtpMapp, f)), File.ReadAllBytes(Path.Combine(arkiv, f)))
        Next
        Assert.Empty(Directory.GetFiles(utbox))
        ' Expected archive: the uploaded files plus ny.xml at 28 days, while gammal.xml at 32 days
        ' is past the 30-day limit.
        Assert.Equal(filer.Concat({"ny.xml"}).OrderBy(Function(f) f), Namn(arkiv))
        ' Counts to the log service; markers and time saved back.
        Assert.Contains("customer 4711" & vbTab & "client 1" & vbTab & "version 9.9.9" & vbTab & "BIExport" & vbTab & "2 customers, 3 transactions transferred.", Mottaget())
        Dim export = Sparad()
        ' idnr 3 is the highest id read and maxnr 1003 the highest invoice number; minnr stays 0
        ' on the id path.
        Assert.Equal({"3", "1003", "0"}, {export.<senasteexport_idnr>.Value, export.<senasteexport_maxnr>.Value, export.<senasteexport_minnr>.Value})
        Assert.InRange(CDate(export.<senasteexport>.Value), start, Now)
    End Sub

    <Fact>
    Public Sub Below_version_170_sales_go_by_the_invoice_number_band_with_prices_without_VAT()
        ' A register version below 170 switches the sales read to the invoice-number band.
        Sqlite("fakt001.mdb", "UPDATE Version SET Registerversion = 160")
        ' Invoice 1002 lies inside the band already exported, so only 1001 and 1003 are expected.
        SkrivInställningar("", minnr:=1002, maxnr:=1002)

        Call New StatistikExport().Exportera("9.9.9")

        Dim fakturor = Uppladdad("försäljningshistorik").<faktura>
        Assert.Equal({"1001", "1003"}, fakturor.Select(Function(f) f.@fakturanr))
        ' 1001 has momssättning 1: 25 % taken off the prices; 1003 keeps its own.
        Dim rad = fakturor(0).<fakturarad>(0)
        ' The VAT rate comes from the database's MomsProcent, which is 25 in the example data.
        Assert.Equal({"100", "120", "200"}, {rad.<apris>.Value, rad.<rekpris>.Value, rad.<belopp>.Value})
        Assert.Equal("10", fakturor(1).<fakturarad>(0).<apris>.Value)
        Dim export = Sparad()
        ' The markers widen to the new band edges, 1001 and 1003, and idnr stays 0 because ids are
        ' not used on this path.
        Assert.Equal({"1001", "1003", "0"}, {export.<senasteexport_minnr>.Value, export.<senasteexport_maxnr>.Value, export.<senasteexport_idnr>.Value})
    End Sub

    <Fact>
    Public Sub Customers_run_skips_the_hour_check_uploads_the_customers_and_leaves_the_settings_alone()
        ' Only K2 is revised after the last export ten minutes ago, so it alone is expected.
        Sqlite("fakt001.mdb", "UPDATE Kund SET RevideradDag = '2099-01-01 00:00:00' WHERE KundNr = 'K2'")
        ' Ten minutes is inside the hour that makes a normal run skip the job, and a customers run
        ' must export anyway.
        SkrivInställningar(CStr(Now.AddMinutes(-10)))
        Dim före = File.ReadAllText(inställningsfil)

        Call New StatistikExport().Exportera("9.9.9", "customers")

        ' A customers run uploads the customer file and no sales file.
        Assert.Contains("_kund_", Namn(servrar.FtpMapp).Single())
        Assert.Equal({"K2"}, Uppladdad("kund").<kunder>.<kund>.<kundnr>.Select(Function(k) k.Value))
        Assert.Empty(Directory.GetFiles(utbox))
        ' Compared as whole text, so neither markers nor time may be written back.
        Assert.Equal(före, File.ReadAllText(inställningsfil))
    End Sub

    <Fact>
    Public Sub Job_exported_less_than_an_hour_ago_is_skipped()
        ' Fifty minutes is inside the one-hour window, so the job is not due.
        Dim senast = CStr(Now.AddMinutes(-50))
        SkrivInställningar(senast)

        Call New StatistikExport().Exportera("9.9.9")

        Assert.Empty(Directory.GetFiles(servrar.FtpMapp))
        Assert.Empty(Directory.GetFiles(utbox))
        Assert.Equal("", Mottaget())
        ' The saved time must still be the exact text written, and idnr stays 0.
        Assert.Equal({senast, "0"}, {Sparad().<senasteexport>.Value, Sparad().<senasteexport_idnr>.Value})
    End Sub

    <Fact>
    Public Sub Log_service_down_the_export_is_still_saved_and_uploaded()
        ' Finally restarts the host even if the run throws, so the shared fixture serves later
        ' tests.
        servrar.StoppaLogg()
        Try
            SkrivInställningar("")
            Call New StatistikExport().Exportera("9.9.9")
        Finally
            servrar.StartaLogg()
        End Try

        ' Both files still reach the FTP server, and the markers are saved without the log
        ' service.
        Assert.Equal(2, Namn(servrar.FtpMapp).Length)
        Assert.Equal("3", Sparad().<senasteexport_idnr>.Value)
    End Sub

    <Fact>
    Public Sub Ftp_server_down_the_files_stay_in_utbox()
        ' With no listener on port 21 the upload fails; StartaFtp in Finally brings the server
        ' back.
        servrar.StoppaFtp()
        Try
            SkrivInställningar("")
            Call New StatistikExport().Exportera("9.9.9")
        Finally
            servrar.StartaFtp()
        End Try

        ' Both files remain in utbox and nothing is archived, yet idnr 3 is saved, so the markers
        ' do not depend on the upload.
        Assert.Equal(2, Directory.GetFiles(utbox, "4711_1_*.xml").Length)
        Assert.Empty(Directory.GetFiles(arkiv))
        Assert.Equal("3", Sparad().<senasteexport_idnr>.Value)
    End Sub

    <Fact>
    Public Sub With_ssl_set_a_server_without_TLS_gets_nothing_and_the_files_stay_in_utbox()
        ' pyftpdlib is started without TLS, so a job that asks for SSL must get no file through.
        SkrivInställningar("", ssl:="Ja")

        Call New StatistikExport().Exportera("9.9.9")

        Assert.Empty(Directory.GetFiles(servrar.FtpMapp))
        Assert.Equal(2, Directory.GetFiles(utbox, "4711_1_*.xml").Length)
    End Sub

    <Fact>
    Public Sub A_job_whose_databases_cannot_be_opened_keeps_its_time_and_the_next_job_is_exported()
        SkrivInställningar("", saknadDatabasFörst:=True)

        Call New StatistikExport().Exportera("9.9.9")

        Dim sparade = XDocument.Load(inställningsfil).Root.<exporter>.<export>
        Assert.Equal(#1/1/2000#, CDate(sparade(0).<senasteexport>.Value))
        ' The second job is exported normally after the first job fails.
        Assert.Equal("3", sparade(1).<senasteexport_idnr>.Value)
        Assert.Equal(2, Namn(servrar.FtpMapp).Length)
        ' No count message is sent for the job whose databases could not be opened.
        Assert.DoesNotContain("0 customers", Mottaget())
    End Sub

    <Fact>
    Public Sub A_sales_row_that_cannot_be_written_holds_the_sales_file_and_its_markers_back()
        ' A NULL exchange rate on id 3 makes that invoice's rows fail to write.
        Sqlite("fakt001.mdb", "UPDATE FaktHstH SET Kurs = NULL WHERE Id = 3")
        SkrivInställningar("")

        Call New StatistikExport().Exportera("9.9.9")

        ' The customer file is still uploaded, while the sales file is held back.
        Assert.Contains("_kund_", Namn(servrar.FtpMapp).Single())
        ' The markers are not moved to this run's values of 3 and 1003.
        Assert.Equal({"1", "0"}, {Sparad().<senasteexport_idnr>.Value, Sparad().<senasteexport_maxnr>.Value})
    End Sub
End Class

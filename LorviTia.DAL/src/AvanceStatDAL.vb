Imports System.Data.OleDb
Imports NLog
Imports IxraRo.Data

''' <summary>
''' Reads source data for sales statistics (database version, log dates, invoice ids, VAT rates,
''' groups, articles, customers and invoice lines) from a main database reached through
''' DatabasKontroller, and a customer number from a separate licence database reached through
''' DatabasKontroller_Lic. ÖppnaDatabas and ÖppnaDatabasLic create and open those controllers, and
''' the read methods then use the controller's DbConn as it stands. Each read builds a command,
''' loads the reader into a DataTable and returns a value taken from it. On an exception it logs
''' through the class logger and returns 0, Nothing or Date.MinValue instead of throwing. The two
''' sales queries each hold two SQL texts: one for a database type of "sql" and one in Access syntax
''' using IIF and True for any other type.
''' </summary>
Public Class AvanceStatDAL

    ''' <summary>
    ''' One NLog logger named after this class. Every Catch block sends its exception here through
    ''' ErrorException, and the two sales queries also trace their parameter values at Trace level.
    ''' </summary>
    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    ' Datalagra klasser
    Private _DatabasKontroller As DatabasKontroller
    ''' <summary>
    ''' Used only by the licence query. It stays Nothing until ÖppnaDatabasLic or the property
    ''' setter assigns it, so an earlier licence read fails inside its Try and returns Nothing.
    ''' </summary>
    Private _DatabasKontroller_Lic As DatabasKontroller

    ' Egenskaper
    Public Property DatabasKontroller() As DatabasKontroller
        Get
            Return _DatabasKontroller
        End Get
        Set(ByVal value As DatabasKontroller)
            ' The setter only swaps the reference and does not close the controller it replaces.
            ' All reads except the licence query pick up the new connection on their next call.
            _DatabasKontroller = value
        End Set
    End Property

    ''' <summary>
    ''' The licence connection is kept apart from the main one, so the two databases may be of
    ''' different types or live on different servers.
    ''' </summary>
    Public Property DatabasKontroller_Lic() As DatabasKontroller
        Get
            Return _DatabasKontroller_Lic
        End Get
        Set(ByVal value As DatabasKontroller)
            _DatabasKontroller_Lic = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when the Version table is empty, when the value is NULL and when the query
    ''' fails, so 0 means "unknown" and not a real version. Only the first row is read.
    ''' </summary>
    Public Function Hämta_Databasversion_Avance() As Integer

        ' The Try also covers building the command, so a DatabasKontroller that is still Nothing
        ' ends as a logged exception and a return of 0 rather than an unhandled error.
        Try
            'Ver
            Using cmdVer As New OleDbCommand("SELECT Registerversion FROM Version", DatabasKontroller.DbConn)
                ' The reader is closed by Using before returning. The shared connection in
                ' DatabasKontroller stays open and is not owned by this method.
                Using drVer As OleDbDataReader = cmdVer.ExecuteReader
                    Dim Ver As New DataTable("Ver")
                    ' Load pulls every row of Version into memory, but only the first row is used.
                    ' If the table has several rows, which one comes first is not controlled,
                    ' because the query has no ORDER BY.
                    Ver.Load(drVer)

                    ' The DBNull test has to come before CInt, because CInt on DBNull.Value throws
                    ' InvalidCastException. AndAlso also skips reading Rows(0) when the table is
                    ' empty.
                    If Ver.Rows.Count > 0 AndAlso Not IsDBNull(Ver.Rows(0).Item("Registerversion")) Then
                        ' CInt accepts any convertible value. For example a stored 12 gives 12,
                        ' and a fractional number is rounded to the nearest even integer. A value
                        ' that cannot be converted throws and ends as a logged 0.
                        Return CInt(Ver.Rows(0).Item("Registerversion"))
                    Else
                        Return 0
                    End If
                End Using
            End Using
        Catch ex As Exception
            _logger.ErrorException("Exception in Hämta_Databasversion_Avance.", ex)
        End Try

        ' Both branches inside the Using return, so execution reaches this line only through the
        ' Catch.
        Return 0
    End Function

    Public Function Hämta_Uppdateringsdatum_Avance86() As Date
        Try
            ' Hämta det datumet som vi ska börja hämta ursprungsdata till Avance efter. Skickar oss tillbaka så många dagar som det är senaste körningens datum
            Using cmdUppdatDatum As New OleDbCommand("SELECT Min(Datum) as Uppdateringsdatum FROM Logg", DatabasKontroller.DbConn)
                ' The aggregate query always yields exactly one row, so this reader holds a single
                ' value. For example, Logg rows dated day 3 and day 10 of a month give day 3.
                Using drUppdatDatum As OleDbDataReader = cmdUppdatDatum.ExecuteReader
                    Dim UppdatDatum As New DataTable("UppdatDatum")
                    UppdatDatum.Load(drUppdatDatum)

                    ' Min over an empty Logg returns a single NULL row, which is why the NULL
                    ' check is what detects the first run.
                    If UppdatDatum.Rows.Count > 0 AndAlso Not IsDBNull(UppdatDatum.Rows(0).Item("Uppdateringsdatum")) Then
                        ' The Trace call is skipped by NLog unless Trace logging is enabled for
                        ' this logger. The date text follows the current culture.
                        _logger.Trace("Uppdaterar inställningar för 8.6. Startdatum för 8.6 är " & _
                                      UppdatDatum.Rows(0).Item("Uppdateringsdatum").ToString())
                        ' The value goes through a string in the current culture and is parsed
                        ' back in that same culture, so both steps must keep using the same
                        ' culture.
                        Return Date.Parse(CStr(UppdatDatum.Rows(0).Item("Uppdateringsdatum")))
                    Else
                        ' Är det första uppdateringstillfället så ska vi markera att det inte finns något datum att återgå till
                        Return Today()
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' After this log entry the method falls through to Return Nothing below.
            _logger.ErrorException("Exception in Hämta_Uppdateringsdatum_Avance86.", ex)
        End Try

        ' Reached only after an exception. For a Date, Nothing is Date.MinValue, which callers
        ' can tell apart from Today on an empty Logg.
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is intended as the starting id passed to the id-based sales query, paired
    ''' with the date from Hämta_Uppdateringsdatum_Avance86.
    ''' </summary>
    Public Function Hämta_FakHstHId_Datum_Avance86(ByVal dDatum As DateTime) As Integer
        ' Errors from the command, the parameter binding or the reader all end in the Catch, which
        ' logs them and leads to a return of 0.
        Try
            ' Ta fram det minsta möjliga bokföringsId baserat på angivet datum
            Using cmdMinFakHsth As New OleDbCommand("SELECT Min(Id) as FaktHstHId FROM FaktHstH WHERE DATUM >= ?", DatabasKontroller.DbConn)
                ' The parameter name is used only to look the parameter up in Parameters. OLE DB
                ' binds it to the single ? marker by position, and the Date type sends dDatum as a
                ' date value instead of text.
                Dim oRevideradDagFakHstH As New OleDbParameter("RevideradDag", OleDbType.Date)
                cmdMinFakHsth.Parameters.Add(oRevideradDagFakHstH)
                ' The time of day in dDatum is part of the comparison. A dDatum at midnight admits
                ' the whole of that day, while the same day at noon leaves out invoices stored
                ' earlier than noon.
                cmdMinFakHsth.Parameters("RevideradDag").Value = dDatum

                Using drMinFakHsth As OleDbDataReader = cmdMinFakHsth.ExecuteReader
                    Dim MinFakHsth As New DataTable("Ver")
                    MinFakHsth.Load(drMinFakHsth)

                    ' Min over no matching rows still returns one row holding NULL, so the row
                    ' count alone is not enough and the NULL check decides. Returns 0 when no
                    ' invoice is dated on or after dDatum, and also on error.
                    If MinFakHsth.Rows.Count > 0 AndAlso Not IsDBNull(MinFakHsth.Rows(0).Item("FaktHstHId")) Then
                        _logger.Trace("Uppdaterar inställningar för 8.6. Startdatum " & dDatum.ToString() & " StartId " & MinFakHsth.Rows(0).Item("FaktHstHId").ToString())
                        ' Example: headers with Id 40, 41 and 57 dated on or after dDatum give 40,
                        ' whatever order their invoice numbers are in.
                        Return CInt(MinFakHsth.Rows(0).Item("FaktHstHId"))
                    Else
                        ' A 0 here cannot be told apart from the 0 returned after an exception.
                        Return 0
                    End If
                End Using
            End Using
        Catch ex As Exception
            _logger.ErrorException("Exception in Hämta_FakHstHId_Datum_Avance86.", ex)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' The result has whatever rows BasFakt1 holds, with the five rate columns in the order listed.
    ''' Returns Nothing on error, because HämtaDataTable swallows the exception.
    ''' </summary>
    Public Function Hämta_Momsprocent_Avance() As DataTable
        ' Hämta momsprocenten för att ange hur den beräknade momsen skal anges i Avance. Momsen ska anges med punkt istället för med % eftersom
        ' den beräknas med två decimaler och inte den vanliga 25% momsen, t.ex. 25 istf 0,25.
        Return HämtaDataTable("SäljStat", "SELECT MomsProcent_1, MomsProcent_2, MomsProcent_3, MomsProcent_4, MomsProcent_5 FROM BasFakt1")
    End Function

    ''' <summary>
    ''' SELECT * makes the column set follow the Varugrupp table itself. An empty table comes back
    ''' as an empty DataTable, not as Nothing.
    ''' </summary>
    Public Function Hämta_Varugrupper_Avance() As DataTable
        Return HämtaDataTable("Varugrupper", "SELECT * FROM Varugrupp")
    End Function

    ''' <summary>
    ''' Customer groups and article groups share the Grupp table and are told apart only by which
    ''' column is filled. A row with both Kundgrupp and Artikelgrupp set appears in this result and
    ''' in the article group result.
    ''' </summary>
    Public Function Hämta_Kundgrupper_Avance() As DataTable
        Return HämtaDataTable("Kundgrupper", "SELECT * FROM Grupp WHERE NOT Kundgrupp IS NULL")
    End Function

    ''' <summary>
    ''' Counterpart of the customer group query: rows with a NULL Artikelgrupp are left out, and all
    ''' columns are returned.
    ''' </summary>
    Public Function Hämta_Artikelgrupper_Avance() As DataTable
        Return HämtaDataTable("Artikelgrupper", "SELECT * FROM Grupp WHERE NOT Artikelgrupp IS NULL")
    End Function

    ' Frågar om kundnr i licensen
    Public Function Hämta_CYNORIXKundnr_AvanceLic() As String

        Try
            ' This query runs on the licence controller, not on the main DatabasKontroller, so it
            ' depends on ÖppnaDatabasLic having run.
            Using cmdCYNORIXKundnr As New OleDbCommand("SELECT Kundnr from Licens", DatabasKontroller_Lic.DbConn)
                Using drCYNORIXKundnr As OleDbDataReader = cmdCYNORIXKundnr.ExecuteReader
                    Dim CYNORIXKundnr As New DataTable("Lic")
                    CYNORIXKundnr.Load(drCYNORIXKundnr)

                    ' Only the first row counts. An empty Licens table and a NULL customer number
                    ' both skip the Return and drop through to the final Return Nothing.
                    If CYNORIXKundnr.Rows.Count > 0 AndAlso Not IsDBNull(CYNORIXKundnr.Rows(0).Item("KundNr")) Then
                        ' ToString turns a numeric customer number into text, so callers always
                        ' receive a String whatever the column type is.
                        Return CYNORIXKundnr.Rows(0).Item("KundNr").ToString
                    End If
                End Using
            End Using
        Catch ex As Exception
            _logger.ErrorException("Exception in Hämta_CYNORIXKundnr_AvanceLic.", ex)
        End Try

        ' Reached on an empty table, on a NULL value and after an exception alike, so a Nothing
        ' result does not tell these cases apart.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the query without parameters and gives Nothing on any error, after logging the
    ''' query text.
    ''' </summary>
    Private Function HämtaDataTable(ByVal dataTableName As String, _
                                         ByVal query As String) As DataTable
        Try
            ' The query text is run as given and no parameters are added. Every caller in this
            ' class passes a fixed literal, so no outside value becomes part of the SQL.
            Using cmdData As New OleDbCommand(query, DatabasKontroller.DbConn)
                Using drData As OleDbDataReader = cmdData.ExecuteReader
                    ' dataTableName only sets the DataTable's TableName and has no effect on which
                    ' rows are read.
                    Dim dt As New DataTable(dataTableName)
                    dt.Load(drData)

                    ' Returning from inside both Using blocks still disposes the reader and the
                    ' command. The loaded DataTable no longer depends on them.
                    Return dt
                End Using
            End Using
        Catch ex As Exception
            ' The log entry includes the full query text and the table name, so a failing SQL
            ' statement can be found from the log alone.
            _logger.ErrorException("Exception when fetching data table " & dataTableName & " using sql query " & query, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The comparison is inclusive, so articles revised on dDatum itself are included. Returns
    ''' Nothing on error and an empty table when nothing matched.
    ''' </summary>
    Public Function Hämta_Artiklar_Avance(ByVal dDatum As DateTime) As DataTable

        Try
            ' SELECT * returns every ART column, so adding or removing columns in ART changes the
            ' shape of the returned table.
            Using cmdArtiklar As New OleDbCommand("SELECT * FROM ART WHERE RevideradDag >= ?", DatabasKontroller.DbConn)
                Dim oRevideradDagArtikel As New OleDbParameter("RevideradDag", OleDbType.Date)
                cmdArtiklar.Parameters.Add(oRevideradDagArtikel)
                ' The value is set through the name given at creation, and OLE DB binds it to the
                ' only ? marker.
                cmdArtiklar.Parameters("RevideradDag").Value = dDatum

                Using drArtiklar As OleDbDataReader = cmdArtiklar.ExecuteReader
                    Dim Artikel As New DataTable("Artiklar")
                    Artikel.Load(drArtiklar)
                    ' A date later than every RevideradDag gives an empty DataTable with ART's
                    ' columns, not Nothing.
                    Return Artikel
                End Using
            End Using
        Catch ex As Exception
            ' Failures such as a closed connection or a missing RevideradDag column end here, and
            ' the method then returns Nothing.
            _logger.ErrorException("Exception in Hämta_Artiklar_Avance.", ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Inclusive on dDatum like the article query. The '$MALL$' customer number is always left
    ''' out. Returns Nothing on error.
    ''' </summary>
    Public Function Hämta_Kunder_Avance(ByVal dDatum As DateTime) As DataTable

        Try
            ' '$MALL$' is written into the SQL as a literal and not passed as a parameter, so only
            ' dDatum needs binding. The <> test also drops rows whose KundNr is NULL.
            Using cmdKund As New OleDbCommand("SELECT * FROM Kund WHERE RevideradDag >= ? AND KundNr <> '$MALL$'", DatabasKontroller.DbConn)
                Dim oRevideradDagKund As New OleDbParameter("RevideradDag", OleDbType.Date)
                cmdKund.Parameters.Add(oRevideradDagKund)
                cmdKund.Parameters("RevideradDag").Value = dDatum

                Using drKunder As OleDbDataReader = cmdKund.ExecuteReader
                    Dim Kunder As New DataTable("Kunder")
                    Kunder.Load(drKunder)
                    ' Like the article query, an empty result is an empty DataTable, and Nothing
                    ' means an error was logged.
                    Return Kunder
                End Using
            End Using
        Catch ex As Exception
            _logger.ErrorException("Exception in Hämta_Kunder_Avance.", ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps invoices whose number lies outside LågNummer..HögNummer and is dated on or after
    ''' dTidigasteDatum. With 100 and 200, invoice 99 and invoice 201 pass and 100 to 200 are
    ''' skipped. With 200 and 100, every number meets one side of the OR. Id is the constant 0 in
    ''' both variants. databastyp must equal "sql" exactly, so any other text, including an empty
    ''' one, selects the Access text. IIf builds both strings before choosing one.
    ''' </summary>
    Public Function Hämta_Försäljningsstatistik_CYNORIXDataLager_NummerSerie(ByVal LågNummer As Integer, _
                                                                         ByVal HögNummer As Integer, _
                                                                         ByVal dTidigasteDatum As DateTime, _
                                                                         ByVal databastyp As String) As DataTable

        ' Both SQL variants return the same column names, so code reading the result does not need
        ' to know which database type was used.
        Try
            ' Hämta data
            Dim SqlTxt As String = IIf(databastyp = "sql", _
                "SELECT 0 AS Id, " &
                   "FaktHstH.FakturaNr, " &
                   "FaktHstH.KontantNr, " &
                   "FaktHstH.Ordernr, " &
                   "FaktHstH.KundNr, " &
                   "FaktHstH.MomsSättning, " &
                   "FaktHstK.Typ, " &
                   "FaktHstK.Rad, " &
                   "FaktHstK.ArtikelNr, " &
                   "FaktHstH.OffertDatum, " &
                   "FaktHstH.OrderDatum, " &
                   "FaktHstH.OffertGiltigDatum, " &
                   "FaktHstH.Levdatum, " &
                   "FaktHstH.Datum, " &
                   "FaktHstH.Vår_referens, " &
                   "FaktHstK.Levererat, " &
                   "FaktHstK.aPris, " &
                   "FaktHstK.RekPris, " &
                   "FaktHstH.LagerStälleID, " &
                   "FaktHstK.Rabatt, " &
                   "FaktHstK.RabattBelopp, " &
                   "FaktHstK.Anskaffning, " &
                   "FaktHstK.Belopp, " &
                   "FaktHstK.MomsBelopp, " &
                   "FaktHstK.Moms, " &
                   "ISNULL(Kampanj.KampanjNamn, FaktHstK.KampanjNamn) AS KampanjNamn, " &
                   "FaktHstK.Konto, " &
                   "FaktHstK.Kställe, " &
                   "FaktHstK.Kbärare, " &
                   "FaktHstH.Valuta, " &
                   "FaktHstH.Kurs, " &
                   "FaktHstK.Benämning, " &
                   "FaktHstK.InnehållsTyp, " &
                   "FaktHstK.KampanjNr, " &
                   "Art.Artikelgrupp, " &
                   "Art.Varugrupp, " &
                   "Art.Medelpris, " &
                   "Lagerställe.ExportidSuffix, " &
                   "Grupp.Namn, " &
                   "ArtLev.LevNr, " &
                   "Kampanj.PortalNr " &
                "FROM ((((FaktHstH " &
                   "INNER JOIN FaktHstK ON FaktHstH.FakturaNr = FaktHstK.FakturaNr AND FaktHstH.OrderNr = FaktHstK.OrderNr) " &
                   "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " &
                   "LEFT JOIN Lagerställe ON Lagerställe.LagerStälleID = FaktHstH.LagerStälleID) " &
                   "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " &
                   "LEFT JOIN ARTLEV ON Art.Artikelnr = ArtLev.ArtikelNr AND ArtLev.Primär = 1 " &
                   "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr " &
                "WHERE (FaktHstH.Fakturanr < ? OR FaktHstH.FAKTURANR > ?) AND FaktHstH.Datum >= ? " &
                "ORDER BY FaktHstH.Fakturanr, Rad", _
            "SELECT 0 AS Id, " & _
                       "FaktHstH.FakturaNr, " & _
                       "FaktHstH.KontantNr, " & _
                       "FaktHstH.Ordernr, " & _
                       "FaktHstH.KundNr, " & _
                       "FaktHstH.MomsSättning, " & _
                       "FaktHstK.Typ, " & _
                       "FaktHstK.Rad, " & _
                       "FaktHstK.ArtikelNr, " & _
                       "FaktHstH.OffertDatum, " & _
                       "FaktHstH.OrderDatum, " & _
                       "FaktHstH.OffertGiltigDatum, " & _
                       "FaktHstH.Levdatum, " & _
                       "FaktHstH.Datum, " & _
                       "FaktHstH.Vår_referens, " & _
                       "FaktHstK.Levererat, " & _
                       "FaktHstK.aPris, " & _
                       "FaktHstK.RekPris, " & _
                       "FaktHstH.LagerStälleID, " & _
                       "FaktHstK.Rabatt, " & _
                       "FaktHstK.RabattBelopp, " & _
                       "FaktHstK.Anskaffning, " & _
                       "FaktHstK.Belopp, " & _
                       "FaktHstK.MomsBelopp, " & _
                       "FaktHstK.Moms, " & _
                       "IIF(ISNULL(Kampanj.KampanjNamn), FaktHstK.KampanjNamn, Kampanj.KampanjNamn) AS KampanjNamn, " &
                       "FaktHstK.Konto, " & _
                       "FaktHstK.Kställe, " & _
                       "FaktHstK.Kbärare, " & _
                       "FaktHstH.Valuta, " & _
                       "FaktHstH.Kurs, " & _
                       "FaktHstK.Benämning, " & _
                       "FaktHstK.InnehållsTyp, " & _
                       "FaktHstK.KampanjNr, " & _
                       "Art.Artikelgrupp, " & _
                       "Art.Varugrupp, " & _
                       "Art.Medelpris, " & _
                       "Lagerställe.ExportidSuffix, " & _
                       "Grupp.Namn, " & _
                       "AL.LevNr, " & _
                       "Kampanj.PortalNr " &
                   "FROM (((((FaktHstH " & _
                       "INNER JOIN FaktHstK ON FaktHstH.FakturaNr = FaktHstK.FakturaNr AND FaktHstH.OrderNr = FaktHstK.OrderNr) " & _
                       "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " & _
                       "LEFT JOIN Lagerställe ON Lagerställe.LagerStälleID = FaktHstH.LagerStälleID) " & _
                       "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " & _
                       "LEFT JOIN (SELECT Artikelnr, Levnr FROM ArtLev WHERE Primär = True) AS AL ON Art.ArtikelNr = AL.ArtikelNr) " &
                       "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr " &
                "WHERE (FaktHstH.Fakturanr < ? OR FaktHstH.FAKTURANR > ?) AND FaktHstH.Datum >= ? " &
                "ORDER BY FaktHstH.Fakturanr, Rad")

            ' OLE DB binds the ? markers by position, not by name. The parameters must
            ' therefore be added in query order: low number, high number, then date. Renaming
            ' them changes nothing, but reordering the Add calls swaps the values.
            Using cmdDataLagerFörsäljning As New OleDbCommand(SqlTxt, DatabasKontroller.DbConn)

                ' OleDbType.Integer is a 32-bit type, matching the Integer arguments, so no
                ' narrowing occurs when binding.
                Dim oLågNummer As New OleDbParameter("LågNr", OleDbType.Integer)
                cmdDataLagerFörsäljning.Parameters.Add(oLågNummer)
                Dim oHögNummer As New OleDbParameter("HögNr", OleDbType.Integer)
                cmdDataLagerFörsäljning.Parameters.Add(oHögNummer)
                ' Bound third, to the date marker after the two number markers, following the Add
                ' order.
                Dim oTigastDatum As New OleDbParameter("TigastDatum", OleDbType.Date)
                cmdDataLagerFörsäljning.Parameters.Add(oTigastDatum)

                ' The values are assigned after all three Adds, through the names given at
                ' creation. This affects only which parameter object gets each value, not its
                ' position.
                cmdDataLagerFörsäljning.Parameters("LågNr").Value = LågNummer
                cmdDataLagerFörsäljning.Parameters("HögNr").Value = HögNummer
                cmdDataLagerFörsäljning.Parameters("TigastDatum").Value = dTidigasteDatum

                ' Logs the exact bound values at Trace level, which lets a run be matched to the
                ' rows it returned.
                _logger.Trace("Hämta_Försäljningsstatistik_CYNORIXDataLager_NummerSerie Min:" & LågNummer.ToString() & _
                              " Max:" & HögNummer.ToString() & _
                              " Datum:" & dTidigasteDatum.ToString())

                Using drDataLagerFörsäljning As OleDbDataReader = cmdDataLagerFörsäljning.ExecuteReader
                    ' Both sales queries name their table SäljStat.
                    Dim dt As New DataTable("SäljStat")
                    ' Load reads every matching line into memory at once, so a wide number
                    ' range or early date gives a correspondingly large table.
                    dt.Load(drDataLagerFörsäljning)
                    ' An empty DataTable means the query ran but no line matched. Nothing means an
                    ' exception was logged.
                    Return dt
                End Using
            End Using
        Catch ex As Exception
            _logger.ErrorException("Exception in Hämta_Försäljningsstatistik_CYNORIXDataLager_NummerSerie.", ex)
        End Try

        ' Reached only through the Catch, because the Using path returns the loaded table.
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps invoice lines whose header Id is strictly greater than LastIdNr and whose Datum is on
    ''' or after dTidigasteDatum. LastIdNr 40 leaves out header 40 and takes 41 onward. In both
    ''' variants RabattBelopp adds RabattFördelad with NULL as 0, so 10 plus NULL gives 10 and 10
    ''' plus 5 gives 15. Only the "sql" text turns a NULL KontantNr into 0, prefers the Kampanj
    ''' name, picks at most one primary LevNr per line with TOP 1, and orders by invoice number and
    ''' row.
    ''' </summary>
    Public Function Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr(ByVal LastIdNr As Integer, _
                                                                     ByVal dTidigasteDatum As DateTime, _
                                                                     ByVal databastyp As String) As DataTable

        ' The choice of text again rests on databastyp being exactly "sql". Any other value
        ' selects the Access text, which has no ORDER BY, so its row order is not fixed.
        Try
            ' Hämta data
            Dim SqlTxt As String = IIf(databastyp = "sql", _
                  "SELECT FaktHstH.Id, " &
                   "FaktHstH.FakturaNr, " &
                   "isnull(FaktHstH.KontantNr, 0) as KontantNr, " &
                   "FaktHstH.Ordernr, " &
                   "FaktHstH.KundNr, " &
                   "FaktHstH.MomsSättning, " &
                   "FaktHstK.Typ, " &
                   "FaktHstK.Rad, " &
                   "FaktHstK.ArtikelNr, " &
                   "FaktHstH.OffertDatum, " &
                   "FaktHstH.OrderDatum, " &
                   "FaktHstH.OffertGiltigDatum, " &
                   "FaktHstH.Levdatum, " &
                   "FaktHstH.Datum, " &
                   "FaktHstH.Vår_referens, " &
                   "FaktHstK.Levererat, " &
                   "FaktHstK.aPris, " &
                   "FaktHstK.RekPris, " &
                   "FaktHstH.LagerStälleID, " &
                   "FaktHstK.Rabatt, " &
                   "FaktHstK.RabattBelopp + ISNULL(FaktHstK.RabattFördelad, 0) AS RabattBelopp, " &
                   "FaktHstK.Anskaffning, " & _
                   "FaktHstK.Belopp, " &
                   "FaktHstK.MomsBelopp, " &
                   "FaktHstK.Moms, " &
                   "ISNULL(Kampanj.KampanjNamn, FaktHstK.KampanjNamn) AS KampanjNamn, " &
                   "FaktHstK.Konto, " &
                   "FaktHstK.Kställe, " &
                   "FaktHstK.Kbärare, " & _
                   "FaktHstH.Valuta, " &
                   "FaktHstH.Kurs, " &
                   "FaktHstK.Benämning, " &
                   "FaktHstK.InnehållsTyp, " &
                   "FaktHstK.KampanjNr, " &
                   "Art.Artikelgrupp, " &
                   "Art.Varugrupp, " &
                   "Art.Medelpris, " &
                   "Lagerställe.ExportidSuffix, " &
                   "Grupp.Namn, " &
                   "(SELECT TOP 1 LevNr FROM ARTLEV WHERE ArtLev.ArtikelNr = Art.ArtikelNr AND ArtLev.Primär = 1) LevNr, " &
                   "Kampanj.PortalNr " &
                "FROM ((((FaktHstH " &
                   "INNER JOIN FaktHstK ON FaktHstH.FakturaNr = FaktHstK.FakturaNr AND FaktHstH.OrderNr = FaktHstK.OrderNr) " &
                   "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " &
                   "LEFT JOIN Lagerställe ON Lagerställe.LagerStälleID = FaktHstH.LagerStälleID) " &
                   "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " &
                   "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr " &
                "WHERE FaktHstH.Id > ? AND FaktHstH.Datum >= ? " & _
                "ORDER BY FaktHstH.Fakturanr, Rad", _
            "SELECT FaktHstH.Id, " &
                        "FaktHstH.FakturaNr, " & _
                        "FaktHstH.KontantNr, " & _
                        "FaktHstH.Ordernr, " & _
                        "FaktHstH.Kundnr, " & _
                        "FaktHstH.MomsSättning, " & _
                        "FaktHstK.Typ, " & _
                        "FaktHstK.Rad, " & _
                        "FaktHstK.ArtikelNr, " & _
                        "FaktHstH.OffertDatum, " & _
                        "FaktHstH.Orderdatum, " & _
                        "FaktHstH.OffertGiltigDatum, " & _
                        "FaktHstH.Levdatum, " & _
                        "FaktHstH.Datum, " & _
                        "FaktHstH.Vår_referens, " & _
                        "FaktHstK.Levererat, " & _
                        "FaktHstK.aPris, " & _
                        "FaktHstK.RekPris, " & _
                        "FaktHstH.LagerStälleID, " & _
                        "FaktHstK.Rabatt, " & _
                        "FaktHstK.RabattBelopp + IIF(ISNULL(FaktHstK.RabattFördelad), 0, FaktHstK.RabattFördelad) AS RabattBelopp, " & _
                        "FaktHstK.Anskaffning, " & _
                        "FaktHstK.Belopp, " & _
                        "FaktHstK.MomsBelopp, " & _
                        "FaktHstK.Moms, " & _
                       "FaktHstK.KampanjNamn, " & _
                        "FaktHstK.Konto, " & _
                        "FaktHstK.Kställe, " & _
                        "FaktHstK.Kbärare, " & _
                        "FaktHstH.Valuta, " & _
                        "FaktHstH.Kurs, " & _
                        "FaktHstK.Benämning, " & _
                        "FaktHstK.Innehållstyp, " & _
                        "FaktHstK.KampanjNr, " & _
                        "Art.Artikelgrupp, " & _
                        "Art.Varugrupp, " & _
                        "Art.Medelpris, " & _
                        "LagerStälle.ExportIdSuffix, " & _
                        "Grupp.Namn, " & _
                        "AL.Levnr, " & _
                        "Kampanj.PortalNr " & _
                   "FROM (((((FaktHstK " & _
                        "LEFT JOIN Art ON FaktHstK.ArtikelNr = Art.ArtikelNr) " & _
                        "LEFT JOIN (SELECT Artikelnr, Levnr FROM ArtLev WHERE Primär = True) AS AL ON Art.ArtikelNr = AL.ArtikelNr) " & _
                        "LEFT JOIN (FaktHstH " & _
                        "LEFT JOIN LagerStälle ON FaktHstH.LagerStälleID = LagerStälle.LagerStälleID) ON FaktHstK.FakturaNr = FaktHstH.FakturaNr) " & _
                        "LEFT JOIN Grupp ON Art.Artikelgrupp = Grupp.ArtikelGrupp) " & _
                   "LEFT JOIN Kampanj ON FaktHstK.KampanjNr = Kampanj.KampanjNr) " & _
                "WHERE FaktHstH.Id > ? AND FaktHstH.Datum >= ?;")

            ' In the Access text, FaktHstH is left-joined to FaktHstK, but the WHERE tests
            ' FaktHstH.Id and Datum. Lines without a matching header fail that test and do not
            ' appear.
            Using cmdDataLagerFörsäljning As New OleDbCommand(SqlTxt, DatabasKontroller.DbConn)

                ' Parameters bind by position here too. The last id must be added before the
                ' date, matching the two ? markers in both query variants.
                Dim oLastId As New OleDbParameter("IdNr", OleDbType.Integer)
                ' Added first because the Id marker comes before the date marker in both texts.
                cmdDataLagerFörsäljning.Parameters.Add(oLastId)
                Dim oTigastDatum As New OleDbParameter("TigastDatum", OleDbType.Date)
                cmdDataLagerFörsäljning.Parameters.Add(oTigastDatum)

                ' LastIdNr is bound as an Integer, so header Ids beyond the 32-bit range cannot be
                ' expressed here.
                cmdDataLagerFörsäljning.Parameters("IdNr").Value = LastIdNr
                cmdDataLagerFörsäljning.Parameters("TigastDatum").Value = dTidigasteDatum

                ' Trace output records the starting Id and date, the two values that decide which
                ' lines are fetched.
                _logger.Trace("Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr LastId:" & LastIdNr.ToString() & _
                                          " Datum:" & dTidigasteDatum.ToString())

                Using drDataLagerFörsäljning As OleDbDataReader = cmdDataLagerFörsäljning.ExecuteReader
                    Dim dt As New DataTable("SäljStat")
                    ' Every matching line is loaded at once. A low LastIdNr with an early date
                    ' reads the whole invoice history from that point.
                    dt.Load(drDataLagerFörsäljning)
                    Return dt
                End Using
            End Using
        Catch ex As Exception
            ' After logging, the method returns Nothing, so callers must check for Nothing before
            ' using the table.
            _logger.ErrorException("Exception in Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr.", ex)
        End Try

        ' Reached only through the Catch, because the Using path returns the loaded table.
        Return Nothing
    End Function

    ''' <summary>
    ''' Only databasTyp "sql" opens SQL Server, and any other value is taken as an Access file
    ''' path in databasSökväg. SQL login credentials are passed only when sAuthentication is
    ''' "sql". Errors are logged and swallowed. DatabasKontroller may then be Nothing or
    ''' unopened, and later reads fail inside their own Try and return Nothing or 0.
    ''' </summary>
    Public Sub ÖppnaDatabas(ByVal databasTyp As String, ByVal databasSökväg As String, ByVal server As String, _
                            ByVal användare As String, ByVal lösenord As String, ByVal databas As String, _
                            ByVal sAuthentication As String)
        Try
            ' The case test is on the exact text "sql". Everything else, including an empty
            ' string, goes to the file path branch.
            Select Case databasTyp
                Case "sql"
                    If sAuthentication = "sql" Then
                        ' The four-argument constructor carries a user name and password, used
                        ' only when sAuthentication is "sql".
                        DatabasKontroller = New DatabasKontroller(server, databas, användare, lösenord)
                    Else
                        ' Without the credentials argument the controller is built from the server
                        ' and database names alone.
                        DatabasKontroller = New DatabasKontroller(server, databas)
                    End If
                Case Else
                    ' For a non-"sql" type only databasSökväg is used, and server, user, password
                    ' and database are ignored.
                    DatabasKontroller = New DatabasKontroller(databasSökväg)
            End Select

            ' The property is replaced before opening, so an earlier controller is no longer
            ' referenced from here even when this open call throws.
            DatabasKontroller.OppnaDatabas()
        Catch ex As Exception
            ' The exception is not rethrown, so callers learn of a failed open only through the
            ' log or through later reads returning fallbacks.
            _logger.ErrorException("Exception in ÖppnaDatabas.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rules as ÖppnaDatabas, but for the licence connection used by
    ''' Hämta_CYNORIXKundnr_AvanceLic.
    ''' </summary>
    Public Sub ÖppnaDatabasLic(ByVal databasTyp As String, ByVal databasSökväg As String, ByVal server As String, _
                               ByVal användare As String, ByVal lösenord As String, ByVal databas As String, _
                               ByVal authentication As String)
        Try
            ' Same selection as ÖppnaDatabas, here driven by the authentication argument, and it
            ' writes only the licence controller, leaving the main one untouched.
            Select Case databasTyp
                Case "sql"
                    If authentication = "sql" Then
                        DatabasKontroller_Lic = New DatabasKontroller(server, databas, användare, lösenord)
                    Else
                        DatabasKontroller_Lic = New DatabasKontroller(server, databas)
                    End If
                Case Else
                    DatabasKontroller_Lic = New DatabasKontroller(databasSökväg)
            End Select
            ' If this open fails, DatabasKontroller_Lic keeps the new, unopened instance, and the
            ' licence query later fails inside its own Try.
            DatabasKontroller_Lic.OppnaDatabas()
        Catch ex As Exception
            _logger.ErrorException("Exception in ÖppnaDatabasLic.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Types not listed throw, including Long, Short and nullable types such as Integer?,
    ''' because a nullable type is not the same Type as its underlying one.
    ''' </summary>
    Private Function GetOleDbType(ByVal sysType As Type) As OleDbType
        ' Each test compares Type objects by identity with Is, so only these exact types match and
        ' the order of the tests does not change the result.
        If sysType Is GetType(String) Then
            Return OleDbType.VarChar
        End If
        If sysType Is GetType(Integer) Then Return OleDbType.Integer
        If sysType Is GetType(Boolean) Then Return OleDbType.Boolean
        If sysType Is GetType(Date) Then Return OleDbType.Date
        If sysType Is GetType(Char) Then Return OleDbType.Char
        If sysType Is GetType(Decimal) Then Return OleDbType.Decimal
        If sysType Is GetType(Double) Then Return OleDbType.Double
        If sysType Is GetType(Single) Then Return OleDbType.Single
        ' GetType(Byte()) is the byte array type, which maps to Binary. A single Byte does not
        ' match it and falls through to the Throw.
        If sysType Is GetType(Byte()) Then Return OleDbType.Binary
        If sysType Is GetType(System.Guid) Then Return OleDbType.Guid
        ' The message carries only the type's short Name, without its namespace.
        Throw New Exception("Unknown OldDbType " & sysType.Name)
    End Function
End Class

Imports LorviTia.DAL
Imports System.IO
Imports System.Xml

Imports LorviTia.BL.LogService


Imports AlexPilotti.FTPS.Client
Imports System.Net

Imports System.Net.Mail
Imports RennoRen.Helpers

Imports NLog

''' <summary>
''' Exports sales statistics from one or more accounting databases to XML files and uploads them
''' over FTP or FTPS. Exportera loads the job settings from CYNORIXStatExp.xml in the application
''' folder and chooses one of two modes. In normal mode, each due job opens its databases through
''' Öppna_AvanceDAL and writes a customer file and an invoice-history file into the Utbox folder. It
''' then saves the advanced time and number markers back to the settings file. Both modes end with
''' Skicka_FTPochArkivera, which uploads every XML file in Utbox, archives or deletes each sent
''' file, and prunes old archive files.
''' </summary>
Public Class StatistikExport

    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Entry point for both modes. Only the exact flag "customers" selects the customer-only run,
    ''' and any other value, including a misspelling, runs the normal export. No exception leaves
    ''' this method, so the caller cannot tell whether the export succeeded.
    ''' </summary>
    Public Sub Exportera(appVersion As String, Optional flag As String = "normal")
        Try
            Dim sAppPath As String = System.AppDomain.CurrentDomain.BaseDirectory

            Dim xmlInställningar As New XmlDocument
            ' The settings file sits next to the executable, and Export_Normal later overwrites
            ' this same path. A missing or malformed file ends the run here, before any export
            ' starts.
            xmlInställningar.Load(Path.Combine(sAppPath, "CYNORIXStatExp.xml"))
            Dim xmlTjänsteinställning As Tjänsteinställning = Tjänsteinställning.FrånXmlDocument(xmlInställningar)

            Select Case flag
                Case "customers"
                    Export_All_Customers(xmlTjänsteinställning)

                Case Else
                    Export_Normal(xmlTjänsteinställning, appVersion)

            End Select


        Catch ex As Exception
            ' Errors from the settings load or from either mode end up here, are logged and are
            ' not rethrown.
            _logger.ErrorException("Exception in Exportera.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every export job that is due, persists the updated job state, and then uploads. A
    ''' failure in one job is logged and the loop moves on to the next job. The settings file is
    ''' still rewritten afterwards, so jobs that succeeded keep their advanced markers.
    ''' </summary>
    Private Sub Export_Normal(inställning As Tjänsteinställning, appVersion As String)
        Try

            Dim oStartTid As DateTime
            Dim sAppPath As String = System.AppDomain.CurrentDomain.BaseDirectory

            For Each exportuppdrag As Exportuppdragdefinition In inställning.Exportuppdrag
                ' A job is processed only when DateDiff reports a positive number of hours since
                ' its SenasteExport. This limits how often a job runs, however often Exportera
                ' itself is called.
                If DateDiff(DateInterval.Hour, exportuppdrag.SenasteExport, Date.Now) > 0 Then
                    Try
                        ' The start time is captured before any query runs and is stored as
                        ' SenasteExport only after the job's steps finish. Records changed while
                        ' the export is running therefore fall inside the next run's window.
                        Dim iAntalKunder As Integer = 0, iAntalRader As Integer = 0

                        'Starttid
                        oStartTid = DateTime.Now

                        'Öppna Avance
                        Dim oAvanceStatDAL = Öppna_AvanceDAL(exportuppdrag)

                        'Skaffa CYNORIX kundnr från licensdatabas...
                        exportuppdrag.CYNORIXKundNr = oAvanceStatDAL.Hämta_CYNORIXKundnr_AvanceLic

                        'Börja exportera...
                        'Exportera kunder?
                        If exportuppdrag.ExporteraKunder Then


                            'Exportkund
                            iAntalKunder = Exportera_Kunder(exportuppdrag, oAvanceStatDAL, inställning.Utbox)

                        End If


                        'Exportera försäljningshistorik?
                        If exportuppdrag.ExporteraFörsäljningshistorik Then

                            ' Exportera_Försäljningshistorik logs its own errors and returns
                            ' without rethrowing. A failed history export therefore still lets
                            ' SenasteExport advance below. Exportera_Kunder rethrows instead,
                            ' which skips the rest of this job.
                            iAntalRader = Exportera_Försäljningshistorik(exportuppdrag, oAvanceStatDAL, inställning.Utbox)

                        End If

                        'Log in the NUI Log Server

                        Try
                            ' Reporting the counts to the log service has its own Try, so an
                            ' unreachable service does not stop SenasteExport from being saved.
                            Dim oLogService = New LogServiceClient()
                            oLogService.Log("YOUR_LOG_SERVICE_KEY", exportuppdrag.CYNORIXKundNr, exportuppdrag.Klient, appVersion, ServiceType.BIExport, iAntalKunder & " customers, " & iAntalRader & " transactions transferred.")
                        Catch ex As Exception
                            _logger.ErrorException("Exception in Exportera. Could not send export statistics to log service.", ex)
                        End Try

                        'Spara starttid som sistaExport...
                        exportuppdrag.SenasteExport = oStartTid
                    Catch ex As Exception
                        ' When a job fails, its SenasteExport keeps its old value, so the next run
                        ' queries the same time window again.
                        _logger.ErrorException("Exception in Export_Normal.", ex)
                    End Try


                End If


            Next


            'Spara ändrat xml...
            Dim XML_Doc As XmlDocument = Tjänsteinställning.TillXmlDocument(inställning)

            ' The whole settings document is rewritten in UTF-8, replacing the file that was
            ' loaded at start. If this step fails, the outer Catch also skips the upload, and the
            ' files stay in Utbox.
            Using writer As New IO.StreamWriter(Path.Combine(sAppPath, "CYNORIXStatExp.xml"), False, System.Text.Encoding.UTF8)
                XML_Doc.Save(writer)
            End Using

            'Skicka
            Skicka_FTPochArkivera(inställning)

        Catch ex As Exception
            _logger.ErrorException("Exception in Export_Normal.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Customer-only run. Every job is processed without the one-hour check. Exportera_Kunder still
    ''' filters customers by the stored SenasteExport. Because nothing here changes SenasteExport or
    ''' rewrites the settings file, repeated runs export the same window again.
    ''' </summary>
    Private Sub Export_All_Customers(inställning As Tjänsteinställning)
        Try

            Dim sAppPath As String = System.AppDomain.CurrentDomain.BaseDirectory

            For Each exportuppdrag As Exportuppdragdefinition In inställning.Exportuppdrag
                Try

                    'Starttid
                    Dim oStartTid = DateTime.Now

                    'Öppna Avance
                    Dim oAvanceStatDAL = Öppna_AvanceDAL(exportuppdrag)

                    'Skaffa CYNORIX kundnr från licensdatabas...
                    exportuppdrag.CYNORIXKundNr = oAvanceStatDAL.Hämta_CYNORIXKundnr_AvanceLic

                    'Börja exportera...
                    'Exportera kunder?

                    'Exportkund
                    Exportera_Kunder(exportuppdrag, oAvanceStatDAL, inställning.Utbox)

                Catch ex As Exception
                    ' A failing job is logged and the loop continues, so the upload below still
                    ' sends whatever the other jobs produced.
                    _logger.ErrorException("Exception in Export_All_Customers.", ex)
                End Try

            Next

            'Skicka
            Skicka_FTPochArkivera(inställning)

        Catch ex As Exception
            _logger.ErrorException("Exception in Export_All_Customers.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens both databases a job needs: the invoicing database for the job's Klient and the shared
    ''' license database. Both come from the same prefix, folder and SQL credentials, and
    ''' Databastyp_Fakt and Databastyp_Lic are passed through to the DAL.
    ''' </summary>
    Private Function Öppna_AvanceDAL(ByRef exportuppdrag As Exportuppdragdefinition) As AvanceStatDAL
        Try

            Dim sAvanceFaktFil, sAvanceLicFil As String
            ' The Klient number is left-padded to three digits. For example, Klient 7 gives
            ' "0007", Right takes "007", and the name becomes prefix & "fakt007". A four-digit
            ' Klient such as 1234 keeps only "234".
            sAvanceFaktFil = exportuppdrag.Databasprefix & "fakt" & Right("000" & exportuppdrag.Klient, 3)
            sAvanceLicFil = exportuppdrag.Databasprefix & "CYNORIXLic"


            ' Both the .mdb file path and the SQL server details are passed to the DAL, and the
            ' database type decides which of them it uses.
            Dim oAvanceStatDAL As New AvanceStatDAL
            oAvanceStatDAL.ÖppnaDatabas(exportuppdrag.Databastyp_Fakt, exportuppdrag.Avance_Databassökväg & sAvanceFaktFil & ".mdb", exportuppdrag.SQL_Server, exportuppdrag.SQL_Användare, exportuppdrag.SQL_Lösenord, sAvanceFaktFil,
                                       exportuppdrag.SQL_Authentication)
            oAvanceStatDAL.ÖppnaDatabasLic(exportuppdrag.Databastyp_Lic, exportuppdrag.Avance_Databassökväg & sAvanceLicFil & ".mdb", exportuppdrag.SQL_Server, exportuppdrag.SQL_Användare, exportuppdrag.SQL_Lösenord, sAvanceLicFil, exportuppdrag.SQL_Authentication)
            Return oAvanceStatDAL

        Catch ex As Exception
            _logger.ErrorException("Exception in Öppna_AvanceDAL.", ex)
            ' Returning Nothing does not stop the caller directly. Its next call on the DAL then
            ' throws, and that exception is caught by the caller's per-job handler.
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Writes customers changed since SenasteExport to one XML file in utbox and returns how many
    ''' rows were written, or 0 when there were none. Errors are rethrown so that Export_Normal
    ''' skips the job and does not advance its SenasteExport.
    ''' </summary>
    Private Function Exportera_Kunder(ByRef exportuppdrag As Exportuppdragdefinition, ByRef avanceStatDal As AvanceStatDAL, utbox As String) As Integer

        Dim iAntal As Integer = 0

        Try
            Dim dtKunder As DataTable
            Dim iDBVer As Integer = avanceStatDal.Hämta_Databasversion_Avance()

            ' Databases at version 170 or above receive the full timestamp. Older ones receive
            ' only the date. For example, a last export at 14:30 becomes 00:00 of that same day,
            ' so the whole day is queried again.
            If iDBVer >= 170 Then
                'Senaste export 86+: senare än senaste dag med senaste export?
                dtKunder = avanceStatDal.Hämta_Kunder_Avance(exportuppdrag.SenasteExport)
            Else
                'Senaste export 86-: Senare än senaste dag med senaste export?
                Dim senasteExport As Date = Date.Parse(exportuppdrag.SenasteExport.ToShortDateString())
                ' The date-only value is made by formatting and re-parsing with the current
                ' culture, which drops the time of day.
                dtKunder = avanceStatDal.Hämta_Kunder_Avance(senasteExport)
            End If

            ' When there are no rows, no file is created and 0 is returned.
            If dtKunder.Rows.Count > 0 Then
                iAntal = dtKunder.Rows.Count

                Dim XML_Doc As New XmlDocument
                Dim XML_Node As XmlNode
                Dim XML_Attribute As XmlAttribute
                Dim XML_Subnode As XmlNode
                'Skaffa filversion från tabell?
                XML_Node = XML_Doc.CreateNode(XmlNodeType.Element, "exportdata", "")
                XML_Attribute = XML_Doc.CreateAttribute("filversion")
                XML_Attribute.Value = "2.0"
                XML_Node.Attributes.Append(XML_Attribute)
                XML_Attribute = XML_Doc.CreateAttribute("fdtkundnr")
                XML_Attribute.Value = exportuppdrag.CYNORIXKundNr
                XML_Node.Attributes.Append(XML_Attribute)
                XML_Attribute = XML_Doc.CreateAttribute("klient")
                XML_Attribute.Value = exportuppdrag.Klient.ToString
                XML_Node.Attributes.Append(XML_Attribute)
                XML_Attribute = XML_Doc.CreateAttribute("typ")
                XML_Attribute.Value = "kund"
                XML_Node.Attributes.Append(XML_Attribute)
                XML_Doc.AppendChild(XML_Node)


                XML_Subnode = XML_Doc.CreateNode(XmlNodeType.Element, "kunder", "")
                XML_Node.AppendChild(XML_Subnode)

                For Each dr As DataRow In dtKunder.Rows
                    Dim sPost As XmlNode = XML_Doc.CreateNode(XmlNodeType.Element, "kund", "")
                    For Each dCol As DataColumn In dtKunder.Columns
                        ' Each column becomes a child element named after the lower-cased column
                        ' name. Every column name must therefore be a valid XML element name, or
                        ' CreateNode throws.
                        Dim sPostVärde As XmlNode = XML_Doc.CreateNode(XmlNodeType.Element, dCol.ColumnName.ToLower, "")
                        ' Values that are empty after trimming, including DBNull, produce an empty
                        ' element rather than a missing one, so every kund has the same child
                        ' elements.
                        If dr(dCol.ColumnName).ToString.Trim <> "" Then
                            sPostVärde.InnerText = dr(dCol.ColumnName).ToString.Trim
                        End If
                        sPost.AppendChild(sPostVärde)
                    Next
                    XML_Subnode.AppendChild(sPost)
                Next

                ' The file name joins the customer number, Klient, the type and a timestamp
                ' accurate to the second. Skicka_FTPochArkivera later picks up the file through
                ' its .xml extension.
                XML_Doc.Save(Path.Combine(utbox, exportuppdrag.CYNORIXKundNr & "_" & exportuppdrag.Klient & "_kund_" & Format(Date.Now, "yyyyMMdd_HHmmss") & ".xml"))
            End If

        Catch ex As Exception
            _logger.ErrorException("Exception in Exportera_Kunder.", ex)
            ' The exception is rethrown so Export_Normal can skip the rest of the job and keep its
            ' SenasteExport unchanged.
            Throw
        End Try
        Return iAntal
    End Function

    ''' <summary>
    ''' Exports invoice rows newer than the job's stored markers and advances those markers in
    ''' exportuppdrag. It returns the number of rows fetched. Errors are logged here and not
    ''' rethrown, so the caller cannot tell a failure from a run with no data.
    ''' </summary>
    Private Function Exportera_Försäljningshistorik(ByRef exportuppdrag As Exportuppdragdefinition, ByRef avanceStatDal As AvanceStatDAL, utbox As String) As Integer

        Dim iAntal As Integer = 0

        Try
            ' This must run before the query, because the id-based query for newer databases needs
            ' a start id.
            StällExportId(exportuppdrag, avanceStatDal)

            Dim dtStatistik As DataTable = HämtaStatistik_Databasversion(exportuppdrag, avanceStatDal)
            Dim dtMoms As DataTable = avanceStatDal.Hämta_Momsprocent_Avance()

            ' Records is set even when the count is 0. iAntal is set before the file is built, so
            ' a failure further down still returns this count.
            exportuppdrag.Records = dtStatistik.Rows.Count
            If dtStatistik.Rows.Count > 0 Then

                iAntal = dtStatistik.Rows.Count
                _logger.Trace(iAntal & " statistic records found.")

                ' The stored markers seed the ByRef values that the row builder widens as it reads
                ' invoices.
                Dim iRetMaxNr As Integer = CInt(exportuppdrag.SenasteExport_MaxNummer)
                Dim iRetMinNr As Integer = CInt(exportuppdrag.SenasteExport_MinNummer)
                Dim iRetIdNr As Integer = CInt(exportuppdrag.SenasteExport_IdNummer)
                ' Builds the document and saves it to Utbox in one expression. If the builder
                ' fails and returns Nothing, Save throws, and the error is caught below.
                Skapa_Export_Försäljningshistork(exportuppdrag.CYNORIXKundNr, exportuppdrag.Klient, dtStatistik, dtMoms, iRetMaxNr, iRetMinNr, iRetIdNr).Save(Path.Combine(utbox, exportuppdrag.CYNORIXKundNr & "_" & exportuppdrag.Klient & "_försäljningshistorik_" & Format(Date.Now, "yyyyMMdd_HHmmss") & ".xml"))
                _logger.Trace("StartId = " & exportuppdrag.SenasteExport_IdNummer.ToString() & " EndId = " & iRetIdNr)

                ''Spara maxnr och minnr (NUMMER)
                If exportuppdrag.SenasteExport_MaxNummer < iRetMaxNr Then
                    ' The markers only ever widen: max and id move up, min moves down. A run that
                    ' saw only older numbers cannot move a marker backwards.
                    exportuppdrag.SenasteExport_MaxNummer = iRetMaxNr
                End If

                If exportuppdrag.SenasteExport_MinNummer > iRetMinNr Then
                    exportuppdrag.SenasteExport_MinNummer = iRetMinNr
                End If

                If exportuppdrag.SenasteExport_IdNummer < iRetIdNr Then
                    exportuppdrag.SenasteExport_IdNummer = iRetIdNr
                End If

            End If

        Catch ex As Exception
            ' This handler also catches a Nothing result from HämtaStatistik_Databasversion,
            ' because reading Rows from Nothing throws.
            _logger.ErrorException("Exception in Exportera_Försäljningshistorik.", ex)
        End Try

        Return iAntal

    End Function

    ''' <summary>
    ''' Migrate export to 8.6 explicitly setting id.
    ''' </summary>
    Private Sub StällExportId(ByRef exportuppdrag As Exportuppdragdefinition, ByRef avanceStatDal As AvanceStatDAL)
        ' Applies only to databases at version 170 or above whose job has no positive stored id
        ' yet. Jobs that already have an id, and older databases, keep their values.
        Dim iDBVer As Integer = avanceStatDal.Hämta_Databasversion_Avance()

        If exportuppdrag.SenasteExport_IdNummer <= 0 And iDBVer >= 170 Then
            ' The start id is one less than the id that the DAL returns for the database's update
            ' date.
            exportuppdrag.SenasteExport_IdNummer = avanceStatDal.Hämta_FakHstHId_Datum_Avance86(avanceStatDal.Hämta_Uppdateringsdatum_Avance86()) - 1
            _logger.Trace("Övergång från 8.5 export till 8.6. Start id = " & exportuppdrag.SenasteExport_IdNummer)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the query by database version. Version 170 and above uses the stored id marker.
    ''' Older versions use the stored min and max invoice-number range. Both queries are limited by
    ''' TidigastDatum.
    ''' </summary>
    Private Function HämtaStatistik_Databasversion(ByRef exportuppdrag As Exportuppdragdefinition, ByRef avanceStatDal As AvanceStatDAL) As DataTable

        Try
            Dim dt As DataTable
            Dim iDBVer As Integer = avanceStatDal.Hämta_Databasversion_Avance()
            _logger.Trace("HämtaStatistik_Databasversion " & iDBVer.ToString())

            If iDBVer >= 170 Then
                'Databasversionen 86+
                'Hämta från vy
                dt = avanceStatDal.Hämta_Försäljningsstatistik_CYNORIXDataLager_86_IdNr(CInt(exportuppdrag.SenasteExport_IdNummer), exportuppdrag.TidigastDatum, exportuppdrag.Databastyp_Fakt)

            Else
                'Databasversionen 84-
                'Hämta från vy, använd nummerserie
                dt = avanceStatDal.Hämta_Försäljningsstatistik_CYNORIXDataLager_NummerSerie(CInt(exportuppdrag.SenasteExport_MinNummer), CInt(exportuppdrag.SenasteExport_MaxNummer), exportuppdrag.TidigastDatum, exportuppdrag.Databastyp_Fakt)

            End If
            Return dt
        Catch ex As Exception
            _logger.ErrorException("Exception in HämtaStatistik_Databasversion.", ex)
            ' On failure this returns Nothing, and the caller's handler then catches the resulting
            ' exception.
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Creates the exportdata root with the same attributes as the customer file, but with typ set
    ''' to försäljningshistorik, and fills it through Skapa_Export_Försäljningshistork_Rader. The
    ''' three ByRef markers pass through to that method, so the caller sees them updated.
    ''' </summary>
    Private Function Skapa_Export_Försäljningshistork(cynorixKundNr As String, klientNr As String, dt As DataTable, ByRef dtMoms As DataTable, ByRef iRetMaxNr As Integer, ByRef iRetMinNr As Integer, ByRef iRetIdNr As Integer) As XmlDocument

        Try
            Dim XML_Doc As New XmlDocument
            Dim XML_Node As XmlNode
            Dim XML_Attribute As XmlAttribute
            Dim XML_Attribute_Typ As XmlAttribute

            'Skaffa filversion från tabell?
            XML_Node = XML_Doc.CreateNode(XmlNodeType.Element, "exportdata", "")
            XML_Attribute = XML_Doc.CreateAttribute("filversion")
            XML_Attribute.Value = "2.0"
            XML_Node.Attributes.Append(XML_Attribute)
            XML_Attribute = XML_Doc.CreateAttribute("fdtkundnr")
            XML_Attribute.Value = cynorixKundNr
            XML_Node.Attributes.Append(XML_Attribute)
            XML_Attribute = XML_Doc.CreateAttribute("klient")
            XML_Attribute.Value = klientNr
            XML_Node.Attributes.Append(XML_Attribute)
            XML_Attribute_Typ = XML_Doc.CreateAttribute("typ")
            XML_Attribute_Typ.Value = "försäljningshistorik"
            XML_Node.Attributes.Append(XML_Attribute_Typ)
            XML_Doc.AppendChild(XML_Node)

            Skapa_Export_Försäljningshistork_Rader(dt, dtMoms, XML_Node, iRetMaxNr, iRetMinNr, iRetIdNr)

            Return XML_Doc
        Catch ex As Exception
            _logger.ErrorException("Exception in Skapa_Export_Försäljningshistork.", ex)
        End Try

        ' Reached only after an exception. The row builder rethrows, so any bad row makes the
        ' whole document Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Turns the rows into faktura elements, each holding one fakturarad per row. A new faktura
    ''' starts whenever Fakturanr differs from the previous row's. The rows must therefore arrive
    ''' grouped by invoice number, otherwise one invoice is split into several faktura elements.
    ''' </summary>
    Private Sub Skapa_Export_Försäljningshistork_Rader(ByRef dt As DataTable, ByRef dtMoms As DataTable, ByRef oxmlMainNode As XmlNode, ByRef iRetMaxNr As Integer, ByRef iRetMinNr As Integer, ByRef iRetIdNr As Integer)

        Try
            Dim XMLText As XmlText

            Dim lStartNr As Long = 0
            Dim xmlRowNode As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "faktura", "")
            '7.5>8.6 ändra till ID

            For Each dr As DataRow In dt.Rows
                Try

                    ' lStartNr starts at 0, so the first row normally opens a new invoice. The
                    ' invoice-level attributes come from the first row of each group only.
                    If lStartNr <> dr("Fakturanr") Then
                        'Ny faktura
                        xmlRowNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "faktura", "")
                        'Lägg till attribut.
                        If dr("Fakturanr") < iRetMinNr Then
                            ' The min, max and id markers are checked once per invoice, using that
                            ' invoice's first row.
                            iRetMinNr = dr("Fakturanr")
                        End If
                        If dr("Fakturanr") > iRetMaxNr Then
                            iRetMaxNr = dr("Fakturanr")
                        End If
                        If dr("Id") > iRetIdNr Then
                            iRetIdNr = dr("Id")
                        End If
                        Dim oxmlAttribut As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("fakturanr")
                        oxmlAttribut.Value = dr("fakturanr")
                        xmlRowNode.Attributes.Append(oxmlAttribut)

                        lStartNr = dr("fakturanr")

                        Dim oxmlKontantnr As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("kontantnr")
                        ' A null cash number is written as 0, so the attribute is always present.
                        oxmlKontantnr.Value = CStr(IIf(IsDBNull(dr("KontantNr")), 0, dr("KontantNr")))
                        xmlRowNode.Attributes.Append(oxmlKontantnr)

                        Dim oxmlOrdernr As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("ordernr")
                        oxmlOrdernr.Value = dr("ordernr")
                        xmlRowNode.Attributes.Append(oxmlOrdernr)

                        Dim oxmlKundnr As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("kundnr")
                        oxmlKundnr.Value = dr("KundNr").ToString
                        xmlRowNode.Attributes.Append(oxmlKundnr)

                        Dim oxmlVårreferens As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("vårreferens")
                        oxmlVårreferens.Value = dr("Vår_Referens").ToString
                        xmlRowNode.Attributes.Append(oxmlVårreferens)

                        Dim oxmlDatum As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("datum")
                        oxmlDatum.Value = CStr(dr("Datum"))
                        xmlRowNode.Attributes.Append(oxmlDatum)

                        If Not IsDBNull(dr("OffertDatum")) Then
                            Dim oxmlOffertDatum As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("offertdatum")
                            ' Offer and order dates use a fixed yyyy-MM-dd format and are left out
                            ' when null. In contrast, datum and levdatum are written with CStr,
                            ' which follows the current culture.
                            oxmlOffertDatum.Value = Format(dr("OffertDatum"), "yyyy-MM-dd")
                            xmlRowNode.Attributes.Append(oxmlOffertDatum)
                        End If

                        If Not IsDBNull(dr("OrderDatum")) Then
                            Dim oxmlOrderDatum As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("orderdatum")
                            oxmlOrderDatum.Value = Format(dr("OrderDatum"), "yyyy-MM-dd")
                            xmlRowNode.Attributes.Append(oxmlOrderDatum)
                        End If

                        Dim oxmlMomssättning As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("momssättning")
                        ' Any Momssättning value other than 1 is written as 0. The same value of 1
                        ' marks prices that include VAT in the price calculation further down.
                        oxmlMomssättning.Value = CStr(IIf(dr("Momssättning") = 1, 1, 0))
                        xmlRowNode.Attributes.Append(oxmlMomssättning)

                        Dim oxmlValutakurs As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("valutakurs")
                        oxmlValutakurs.Value = FixaXMLBelopp(dr("Kurs"))
                        xmlRowNode.Attributes.Append(oxmlValutakurs)

                        '7.5>8.6 Export LagerställeID as attribute
                        'Put attributes "lagerställeid" and "exportid". Use the value of exportid for exportid or lagerställeid if exportid not exists.
                        Dim oxmlLagerställeID As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("lagerställeid")
                        oxmlLagerställeID.Value = CStr(dr("LagerställeID"))
                        xmlRowNode.Attributes.Append(oxmlLagerställeID)
                        ' When ExportIdSuffix yields an empty string, exportid falls back to
                        ' LagerställeID, so the attribute always has a value.
                        Dim sExportId As String = CStr(dr("ExportIdSuffix") + "")
                        If sExportId = "" Then sExportId = CStr(dr("LagerställeID"))
                        Dim oxmlExportID As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("exportid")
                        oxmlExportID.Value = sExportId
                        xmlRowNode.Attributes.Append(oxmlExportID)

                        If Not IsDBNull(dr("LevDatum")) Then
                            Dim oxmlLevDatum As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("levdatum")
                            oxmlLevDatum.Value = CStr(dr("LevDatum"))
                            xmlRowNode.Attributes.Append(oxmlLevDatum)
                        End If

                        oxmlMainNode.AppendChild(xmlRowNode)
                    End If

                    'Fakturarad
                    Dim xmlRowSubNode As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "fakturarad", "")
                    ' The row element is attached before it is filled, and its children are added
                    ' in a fixed order.
                    xmlRowNode.AppendChild(xmlRowSubNode)

                    'MOMSPROCENT
                    Dim iMomsIndex As Integer = CInt(dr("Moms") + 1)
                    Dim dMoms As Double
                    ' The Moms column is offset by one to pick a VAT column in the first row of
                    ' dtMoms. For example, Moms 2 gives index 3, which reads MomsProcent_3. An
                    ' index of 6 or more gives 0 %.
                    If iMomsIndex < 6 Then 'Only 5 indexes. index 6 (0 in database) is for entries with no percentage/vat.
                        dMoms = dtMoms.Rows(0)("MomsProcent_" & iMomsIndex)
                    Else
                        dMoms = 0.0
                    End If

                    'Fakturaradtyp
                    Dim xmlFakturaradtyp As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "typ", "")
                    xmlFakturaradtyp.InnerText = dr("Typ")
                    xmlRowSubNode.AppendChild(xmlFakturaradtyp)

                    'Innehållstyp
                    Dim xmlFakturaInnehållstyp As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "innehållstyp", "")
                    xmlFakturaInnehållstyp.InnerText = dr("InnehållsTyp")
                    xmlRowSubNode.AppendChild(xmlFakturaInnehållstyp)

                    'RAD
                    Dim xmlRow As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "rad", "")
                    xmlRow.InnerText = dr("Rad")
                    xmlRowSubNode.AppendChild(xmlRow)

                    'Artikel
                    Dim xmlArtikelnr As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "artikelnr", "")
                    ' Any non-null article number is written, even a blank one. A null value
                    ' leaves the element empty.
                    If Not IsDBNull(dr("ArtikelNr")) OrElse dr("ArtikelNr").ToString.Trim <> "" Then
                        XMLText = oxmlMainNode.OwnerDocument.CreateTextNode(dr("ArtikelNr") & "")
                        xmlArtikelnr.AppendChild(XMLText)
                    End If
                    xmlRowSubNode.AppendChild(xmlArtikelnr)

                    'Antal
                    Dim xmlAntal As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "antal", "")
                    xmlAntal.InnerText = FixaXMLBelopp(dr("Levererat"))
                    xmlRowSubNode.AppendChild(xmlAntal)

                    '03-12-2015
                    '7.5>8.6:Rekpris is not included in netto for any company but one.
                    'The other companies doesn't include moms on rekpris.
                    Dim dRekpris As Double = 0.0
                    Dim aPris, rabattbelopp, belopp As Double
                    ' Prices are converted from VAT-inclusive to VAT-exclusive only when
                    ' Momssättning is 1 and Typ is not 5. For example, an aPris of 125 at 25 %
                    ' gives 125 / 1.25 = 100. Other rows keep their stored amounts.
                    If CBool(dr("MomsSättning") = 1 And dr("Typ") <> 5) Then
                        aPris = CDbl(dr("aPris") / (1 + dMoms / 100.0))
                        rabattbelopp = CDbl(dr("RabattBelopp") / (1 + dMoms / 100.0))
                        belopp = CDbl(dr("Belopp") / (1 + dMoms / 100.0))
                        If Not IsDBNull(dr("RekPris")) Then
                            dRekpris = CDbl(dr("RekPris") / (1 + dMoms / 100.0))
                        End If
                    Else
                        aPris = CDbl(dr("aPris"))
                        rabattbelopp = CDbl(dr("RabattBelopp"))
                        belopp = CDbl(dr("Belopp"))
                        If Not IsDBNull(dr("RekPris")) Then
                            dRekpris = CDbl(dr("RekPris"))
                        End If
                    End If

                    'Apris
                    Dim xmlApris As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "apris", "")
                    xmlApris.InnerText = FixaXMLBelopp(aPris)
                    xmlRowSubNode.AppendChild(xmlApris)

                    'Rekpris
                    Dim xmlRekpris As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "rekpris", "")
                    xmlRekpris.InnerText = FixaXMLBelopp(dRekpris)
                    xmlRowSubNode.AppendChild(xmlRekpris)

                    'Rabatt
                    Dim xmlRabattProcent As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "rabatt", "")
                    xmlRabattProcent.InnerText = FixaXMLBelopp(dr("Rabatt"))
                    xmlRowSubNode.AppendChild(xmlRabattProcent)

                    'Rabattbelopp
                    Dim xmlRabatt As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "rabattbelopp", "")
                    xmlRabatt.InnerText = FixaXMLBelopp(rabattbelopp)
                    xmlRowSubNode.AppendChild(xmlRabatt)

                    'Anskaffning
                    Dim xmlAnskaffning As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "anskaffning", "")
                    xmlAnskaffning.InnerText = FixaXMLBelopp(dr("Anskaffning"))
                    xmlRowSubNode.AppendChild(xmlAnskaffning)

                    'Belopp
                    Dim xmlBelopp As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "belopp", "")
                    xmlBelopp.InnerText = FixaXMLBelopp(belopp)
                    xmlRowSubNode.AppendChild(xmlBelopp)


                    'Momsbelopp
                    Dim xmlMomsbelopp As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "momsbelopp", "")
                    ' The VAT amount is written unchanged, while the price fields above may have
                    ' been reduced to VAT-exclusive.
                    xmlMomsbelopp.InnerText = FixaXMLBelopp(dr("MomsBelopp"))
                    xmlRowSubNode.AppendChild(xmlMomsbelopp)

                    'Momsprocent
                    Dim xmlMomsprocent As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "momsprocent", "")
                    xmlMomsprocent.InnerText = FixaXMLBelopp(dMoms)
                    xmlRowSubNode.AppendChild(xmlMomsprocent)

                    'KampanjNamn
                    Dim xmlKampanjNamn As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "kampanjnamn", "")
                    If Not IsDBNull(dr("KampanjNamn")) OrElse dr("KampanjNamn").ToString.Trim <> "" Then
                        XMLText = oxmlMainNode.OwnerDocument.CreateTextNode(dr("KampanjNamn") & "")
                        xmlKampanjNamn.AppendChild(XMLText)
                    End If
                    xmlRowSubNode.AppendChild(xmlKampanjNamn)

                    'Benämning
                    Dim xmlBenämning As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "benämning", "")
                    XMLText = oxmlMainNode.OwnerDocument.CreateTextNode(dr("Benämning") & "")
                    xmlBenämning.AppendChild(XMLText)
                    xmlRowSubNode.AppendChild(xmlBenämning)

                    'Artikelgrupp
                    Dim xmlArt As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "artikelgrupp", "")

                    Dim xmlArtAttribut As XmlAttribute = oxmlMainNode.OwnerDocument.CreateAttribute("id")
                    ' A missing group id becomes "0", and a missing group name becomes the text
                    ' "Artikelgrupp saknas". IIf evaluates both branches before choosing one.
                    xmlArtAttribut.Value = IIf(dr("Artikelgrupp").ToString() <> "", dr("Artikelgrupp").ToString(), "0")
                    xmlArt.Attributes.Append(xmlArtAttribut)
                    xmlArt.InnerText = IIf(dr("Namn") & "" <> "", dr("Namn") & "", "Artikelgrupp saknas")
                    xmlRowSubNode.AppendChild(xmlArt)

                    'varugrupp
                    Dim xmlVarugrupp As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "varugrupp", "")
                    ' A null Varugrupp is written as "0". The supplier and campaign elements below
                    ' are left empty when null.
                    If Not IsDBNull(dr("Varugrupp")) Then
                        xmlVarugrupp.InnerText = dr("Varugrupp").ToString
                    Else
                        xmlVarugrupp.InnerText = "0"
                    End If
                    xmlRowSubNode.AppendChild(xmlVarugrupp)

                    'leverantör
                    Dim xmlLeverantör As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "leverantör", "")
                    If Not IsDBNull(dr("LevNr")) Then
                        xmlLeverantör.InnerText = dr("LevNr")
                    End If
                    xmlRowSubNode.AppendChild(xmlLeverantör)


                    'kampanjnr
                    Dim xmlKampanjnr As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "kampanjnr", "")
                    If Not IsDBNull(dr("KampanjNr")) Then
                        xmlKampanjnr.InnerText = dr("KampanjNr")
                    End If
                    xmlRowSubNode.AppendChild(xmlKampanjnr)

                    'kampanjportalnr
                    Dim xmlKampanjportalnr As XmlNode = oxmlMainNode.OwnerDocument.CreateNode(XmlNodeType.Element, "kampanjportalnr", "")
                    If Not IsDBNull(dr("PortalNr")) Then
                        xmlKampanjportalnr.InnerText = dr("PortalNr")
                    End If
                    xmlRowSubNode.AppendChild(xmlKampanjportalnr)

                Catch ex As Exception
                    _logger.ErrorException("Exception in Skapa_Export_Försäljningshistork_Rader.", ex)
                    ' Rethrowing here ends the whole loop, so one bad row means no document is
                    ' produced for any row.
                    Throw
                End Try

            Next

        Catch ex As Exception
            _logger.ErrorException("Exception in Skapa_Export_Försäljningshistork_Rader.", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Converts the Double to text using the current culture and then swaps commas for dots. Under
    ''' a Swedish culture, for example, 12,5 becomes "12.5". Arguments read from a DataRow are
    ''' converted to Double implicitly, so a DBNull value throws.
    ''' </summary>
    Private Function FixaXMLBelopp(dBelopp As Double) As String
        '9=nio svenskor...
        Return Replace(dBelopp, ",", ".")
    End Function

    ''' <summary>
    ''' Runs only when an FTP server is configured. It sends every top-level .xml file in Utbox over
    ''' one connection, then archives or deletes each file that was sent. Afterwards it deletes
    ''' archive files that are older than Arkivlängd days.
    ''' </summary>
    Private Sub Skicka_FTPochArkivera(inställning As Tjänsteinställning)

        'Kör detta med import-export mallen?
        Dim cred As New NetworkCredential
        Dim ftpsClient As New FTPSClient

        Try
            Dim ftpServer = inställning.FtpInställning.Server
            If ftpServer <> "" Then
                'Leta filer att skicka och arkivera...
                Dim oFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                ' Every .xml file in Utbox is sent, including files left over from earlier runs
                ' whose upload failed.
                oFiles = My.Computer.FileSystem.GetFiles(inställning.Utbox, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")

                If oFiles.Count > 0 Then

                    'Skicka till FTP-server
                    Try
                        cred.UserName = inställning.FtpInställning.Användare
                        cred.Password = inställning.FtpInställning.Lösenord

                        _logger.Debug("About to open connection to ftp server.")
                        ' SSL covers both the control and data channels when Ssl is set. Otherwise
                        ' the connection uses clear text. If the connection fails, every file
                        ' stays in Utbox for the next run.
                        ftpsClient.Connect(ftpServer, cred, If(inställning.FtpInställning.Ssl, ESSLSupportMode.ControlAndDataChannelsRequired, ESSLSupportMode.ClearText))

                        For Each sFil As String In oFiles

                            Dim sFilNamn = My.Computer.FileSystem.GetFileInfo(sFil).Name

                            'Ladda upp...
                            Try
                                'Först som tmp-fil
                                Dim sTmpFilNamn As String = Left(sFilNamn, Len(sFilNamn) - 3) & "tmp"
                                _logger.Debug("About to ftp put file " & sFil & " as remote file " & sTmpFilNamn)
                                ' Each file is uploaded under a .tmp name and renamed only after
                                ' the transfer completes. The receiver therefore never sees a
                                ' half-written .xml file. For example, "a_1_kund_x.xml" is sent as
                                ' "a_1_kund_x.tmp".
                                ftpsClient.PutFile(sFil, sTmpFilNamn)
                                'Döp om den...
                                ftpsClient.RenameFile(sTmpFilNamn, sFilNamn)

                                'Arkivera
                                If inställning.Arkiv.Length > 0 And inställning.Arkivlängd > 0 Then
                                    'Arkivera
                                    _logger.Debug("Archiving file " & sFil)
                                    ' Files are archived only when both an archive folder and a
                                    ' positive retention are set. The move overwrites an existing
                                    ' archive file with the same name. Otherwise the sent file is
                                    ' deleted.
                                    My.Computer.FileSystem.MoveFile(sFil, System.IO.Path.Combine(inställning.Arkiv, sFilNamn), True)
                                Else
                                    'Ta bort
                                    _logger.Debug("Deleting file " & sFil)
                                    My.Computer.FileSystem.DeleteFile(sFil)
                                End If

                            Catch ex As Exception
                                ' A file whose upload, rename or archiving fails is logged and
                                ' left in Utbox, and the remaining files are still processed.
                                _logger.ErrorException("Exception in Skicka_FTPochArkivera.", ex)
                            End Try
                        Next

                        ftpsClient.Close()
                        ftpsClient = Nothing

                    Catch ex As Exception
                        _logger.ErrorException("Exception in Skicka_FTPochArkivera.", ex)
                    End Try
                End If
                'Gammal filhantering: lämna kvar så länge.
                For Each sFil As String In My.Computer.FileSystem.GetFiles(inställning.Arkiv, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                    Dim info As FileInfo
                    info = My.Computer.FileSystem.GetFileInfo(sFil)
                    ' The age is measured in days from the file's creation time. The cleanup runs
                    ' even when nothing was uploaded, but it reads the Arkiv path directly, so an
                    ' empty path throws and ends up in the outer handler.
                    If DateDiff(DateInterval.Day, info.CreationTime, System.DateTime.Now) > inställning.Arkivlängd Then
                        'Kill
                        _logger.Debug("Deleting file " & sFil)
                        Kill(sFil)
                    End If
                Next
            End If
        Catch ex As Exception
            _logger.ErrorException("Exception in Skicka_FTPochArkivera.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the child of nod that matches the XPath inställning, creating and appending an empty
    ''' element when there is none. A non-empty standardvärde overwrites the text in both cases. An
    ''' empty standardvärde leaves an existing element's text as it is.
    ''' </summary>
    Private Function SkrivLäggtillXML(ByRef nod As XmlNode, inställning As String, standardvärde As String) As XmlNode

        If nod.SelectSingleNode(inställning) Is Nothing Then
            SkrivLäggtillXML = nod.OwnerDocument.CreateNode(XmlNodeType.Element, inställning, "")
            If standardvärde <> "" Then
                SkrivLäggtillXML.InnerText = standardvärde
            End If
            nod.AppendChild(SkrivLäggtillXML)
        Else
            SkrivLäggtillXML = nod.SelectSingleNode(inställning)
            If standardvärde.Length > 0 Then
                SkrivLäggtillXML.InnerText = standardvärde
            End If
        End If

    End Function

End Class

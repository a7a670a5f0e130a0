' Converts service settings between an XmlDocument rooted at "inställningar" and an object holding
' an outbox, an archive folder and length, FTP settings and a list of export jobs. FrånXmlDocument
' reads fixed element paths and builds one Exportuppdragdefinition per child of "exporter". For
' each job, connection details come either from an INI file named by avanceini or from the job's
' own elements. TillXmlDocument writes the same shape back, so a saved document can be read again.
' Booleans are stored as "Ja"/"Nej" and read as True only when the text lowercases to "ja".
Imports System.Xml
Imports CynorixUtils

Public Class Tjänsteinställning
    ''' <summary>
    ''' Exportuppdrag starts as an empty list, so FrånXmlDocument can Add jobs and TillXmlDocument
    ''' can loop without a Nothing check.
    ''' </summary>
    Public Sub New()
        Exportuppdrag = New List(Of Exportuppdragdefinition)
    End Sub

    Public Property Arkiv As String
    Public Property Arkivlängd As Integer
    Public Property Utbox As String
    ''' <summary>
    ''' Created inline so FrånXmlDocument can assign the FTP fields directly without constructing
    ''' the object first.
    ''' </summary>
    Public Property FtpInställning As New FtpInställning
    Public Property Exportuppdrag As List(Of Exportuppdragdefinition)

    ''' <summary>
    ''' Only utbox goes through the required-setting check; the other fixed paths read InnerText
    ''' straight off SelectSingleNode, so a missing element ends the load with an exception instead
    ''' of a default.
    ''' </summary>
    Public Shared Function FrånXmlDocument(ByVal dokument As XmlDocument) As Tjänsteinställning
        Dim inställning = New Tjänsteinställning
        inställning.Utbox = XmlUtil.GetRequiredSettingAsString(dokument, "inställningar/utbox")
        inställning.Arkiv = dokument.SelectSingleNode("inställningar/arkiv").InnerText
        ' TryParse leaves Arkivlängd at 0 when the text is not a whole number, e.g. "30 dagar".
        Integer.TryParse(dokument.SelectSingleNode("inställningar/arkivlängd").InnerText, inställning.Arkivlängd)
        inställning.FtpInställning.Server = dokument.SelectSingleNode("inställningar/ftp/server").InnerText
        If Left(inställning.FtpInställning.Server.ToLower, 6) = "ftp://" Then
            inställning.FtpInställning.Server = Right(inställning.FtpInställning.Server, Len(inställning.FtpInställning.Server) - 6)
        End If
        inställning.FtpInställning.Användare = dokument.SelectSingleNode("inställningar/ftp/användare").InnerText
        inställning.FtpInställning.Lösenord = dokument.SelectSingleNode("inställningar/ftp/lösenord").InnerText
        ' Only "ja" in any case gives True; "yes" or "1" give False.
        inställning.FtpInställning.Passiv = dokument.SelectSingleNode("inställningar/ftp/passiv").InnerText.ToLower = "ja"
        inställning.FtpInställning.Fjärrmapp = dokument.SelectSingleNode("inställningar/ftp/fjärrmapp").InnerText
        Integer.TryParse(dokument.SelectSingleNode("inställningar/ftp/port").InnerText, inställning.FtpInställning.Port)
        inställning.FtpInställning.Ssl = dokument.SelectSingleNode("inställningar/ftp/ssl").InnerText.ToLower = "ja"

        ' The "//" path finds "exporter" anywhere in the document, and every child node of it is
        ' treated as one job that must contain avanceini and klient elements.
        Dim exporter = dokument.SelectSingleNode("//inställningar/exporter")
        For Each e As XmlNode In exporter.ChildNodes
            Dim uppdrag = New Exportuppdragdefinition
            uppdrag.AvanceIni = e.SelectSingleNode("avanceini").InnerText
            Integer.TryParse(e.SelectSingleNode("klient").InnerText, uppdrag.Klient)

            ' A non-empty avanceini names an INI file that supplies all connection values; the
            ' job's own connection elements are then ignored.
            If uppdrag.AvanceIni.Length > 0 Then
                Dim ini = New cynorix.ini.clsINIfdt(uppdrag.AvanceIni)
                uppdrag.Databasprefix = ini.sqlprefix
                uppdrag.Databastyp_Fakt = ini.datasourcefakt
                uppdrag.Databastyp_Lic = ini.datasourcelic
                uppdrag.SQL_Server = ini.sqlserver
                ' A trusted SQL login becomes "win", any other becomes "sql".
                uppdrag.SQL_Authentication = IIf(ini.sqltrusted, "win", "sql")
                uppdrag.SQL_Användare = ini.sqllogin
                uppdrag.SQL_Lösenord = ini.sqlpwd
                uppdrag.Avance_Databassökväg = ini.dataPath
                ' Ensures a non-empty path ends with a backslash: "C:\data" becomes "C:\data\",
                ' while an empty path stays empty.
                If uppdrag.Avance_Databassökväg.Length > 0 And Right(uppdrag.Avance_Databassökväg, 1) <> "\" Then uppdrag.Avance_Databassökväg &= "\"
            Else
                ' Without an INI, databasprefix and datasökväg are required elements; each
                ' optional element that is absent leaves its property at its earlier value.
                uppdrag.Databasprefix = e.SelectSingleNode("databasprefix").InnerText
                If e.SelectSingleNode("databastyp") IsNot Nothing Then
                    uppdrag.Databastyp_Fakt = e.SelectSingleNode("databastyp").InnerText
                End If
                If e.SelectSingleNode("databastyplic") IsNot Nothing Then
                    uppdrag.Databastyp_Lic = e.SelectSingleNode("databastyplic").InnerText
                End If
                If e.SelectSingleNode("sqlserver") IsNot Nothing Then
                    uppdrag.SQL_Server = e.SelectSingleNode("sqlserver").InnerText
                End If
                If e.SelectSingleNode("authentication") IsNot Nothing Then
                    uppdrag.SQL_Authentication = e.SelectSingleNode("authentication").InnerText
                End If
                If e.SelectSingleNode("användare") IsNot Nothing Then
                    uppdrag.SQL_Användare = e.SelectSingleNode("användare").InnerText
                End If
                If e.SelectSingleNode("lösenord") IsNot Nothing Then
                    uppdrag.SQL_Lösenord = e.SelectSingleNode("lösenord").InnerText
                End If
                uppdrag.Avance_Databassökväg = e.SelectSingleNode("datasökväg").InnerText

                If uppdrag.Avance_Databassökväg.Length > 0 And Right(uppdrag.Avance_Databassökväg, 1) <> "\" Then uppdrag.Avance_Databassökväg &= "\"
            End If

            ' Missing or blank progress markers fall back to fixed default dates and to 0. The
            ' three numbers are parsed as integers before being stored as strings, so non-numeric
            ' text throws rather than passing through.
            uppdrag.SenasteExport = HämtaXmlNodSomDate(e.SelectSingleNode("senasteexport"), New DateTime(2000, 1, 1))
            uppdrag.SenasteExport_MaxNummer = CStr(HämtaXmlNodSomInteger(e.SelectSingleNode("senasteexport_maxnr"), 0))
            uppdrag.SenasteExport_MinNummer = CStr(HämtaXmlNodSomInteger(e.SelectSingleNode("senasteexport_minnr"), 0))
            uppdrag.SenasteExport_IdNummer = CStr(HämtaXmlNodSomInteger(e.SelectSingleNode("senasteexport_idnr"), 0))
            uppdrag.TidigastDatum = HämtaXmlNodSomDate(e.SelectSingleNode("tidigastdatum"), New DateTime(2010, 1, 1))
            ' Absent flags default to False; a present flag is True only for "ja".
            uppdrag.ExporteraKunder = HämtaXmlNodSomBoolean(e.SelectSingleNode("exporterakunder"), False)
            uppdrag.ExporteraFörsäljningshistorik = HämtaXmlNodSomBoolean(e.SelectSingleNode("exporteraförsäljningshistorik"), False)

            inställning.Exportuppdrag.Add(uppdrag)
        Next
        Return inställning
    End Function

    ''' <summary>
    ''' Writes every job's fields in the element names FrånXmlDocument reads, so the result can be
    ''' loaded back.
    ''' </summary>
    Public Shared Function TillXmlDocument(ByVal inställning As Tjänsteinställning) As XmlDocument
        Dim xd = New XmlDocument()
        Dim decl = xd.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        xd.AppendChild(decl)
        ' The root is built detached and appended at the end, after the declaration, because an
        ' XmlDocument accepts only one root element.
        Dim inställningar As XmlNode = xd.CreateElement("inställningar")

        inställningar.AppendNode("utbox", inställning.Utbox)
        inställningar.AppendNode("arkiv", inställning.Arkiv)
        inställningar.AppendNode("arkivlängd", CStr(inställning.Arkivlängd))

        Dim ftpinställningar = xd.CreateNode(XmlNodeType.Element, "ftp", "")
        ftpinställningar.AppendNode("server", inställning.FtpInställning.Server)
        ftpinställningar.AppendNode("användare", inställning.FtpInställning.Användare)
        ftpinställningar.AppendNode("lösenord", inställning.FtpInställning.Lösenord)
        ' Written as "Ja"/"Nej", which FrånXmlDocument reads back case-insensitively.
        ftpinställningar.AppendNode("passiv", CStr(IIf(inställning.FtpInställning.Passiv, "Ja", "Nej")))
        ftpinställningar.AppendNode("fjärrmapp", inställning.FtpInställning.Fjärrmapp)
        ftpinställningar.AppendNode("port", CStr(inställning.FtpInställning.Port))
        ftpinställningar.AppendNode("ssl", CStr(IIf(inställning.FtpInställning.Ssl, "Ja", "Nej")))
        inställningar.AppendChild(ftpinställningar)

        Dim exporter = xd.CreateNode(XmlNodeType.Element, "exporter", "")
        For Each i As Exportuppdragdefinition In inställning.Exportuppdrag
            Dim export = xd.CreateNode(XmlNodeType.Element, "export", "")
            ' CStr formats the date in the current culture and HämtaXmlNodSomDate parses it with
            ' Convert.ToDateTime under the current culture, so a round trip relies on both running
            ' under the same culture.
            export.AppendNode("senasteexport", CStr(i.SenasteExport))
            export.AppendNode("senasteexport_minnr", i.SenasteExport_MinNummer)
            export.AppendNode("senasteexport_maxnr", i.SenasteExport_MaxNummer)
            export.AppendNode("senasteexport_idnr", i.SenasteExport_IdNummer)
            export.AppendNode("tidigastdatum", CStr(i.TidigastDatum))
            export.AppendNode("exporterakunder", CStr(IIf(i.ExporteraKunder, "Ja", "Nej")))
            export.AppendNode("exporteraförsäljningshistorik", CStr(IIf(i.ExporteraFörsäljningshistorik, "Ja", "Nej")))
            export.AppendNode("klient", CStr(i.Klient))
            ' FrånXmlDocument reads avanceini on every job, so it is always written; the connection
            ' elements only when it is empty.
            export.AppendNode("avanceini", i.AvanceIni)
            If i.AvanceIni.Length = 0 Then
                export.AppendNode("databasprefix", i.Databasprefix)
                export.AppendNode("databastyp", i.Databastyp_Fakt)
                export.AppendNode("databastyplic", i.Databastyp_Lic)
                export.AppendNode("sqlserver", i.SQL_Server)
                export.AppendNode("authentication", i.SQL_Authentication)
                export.AppendNode("användare", i.SQL_Användare)
                export.AppendNode("lösenord", i.SQL_Lösenord)
                export.AppendNode("datasökväg", i.Avance_Databassökväg)
            End If

            exporter.AppendChild(export)
        Next
        inställningar.AppendChild(exporter)

        xd.AppendChild(inställningar)

        Return xd
    End Function

    ''' <summary>
    ''' Absent or whitespace-only nodes give the default; any other text goes to Convert.ToDateTime,
    ''' which throws if it is not a date.
    ''' </summary>
    Private Shared Function HämtaXmlNodSomDate(ByVal nod As XmlNode, ByVal standardvärde As Date) As Date
        If nod Is Nothing Then Return standardvärde
        If nod.InnerText.Trim.Length = 0 Then Return standardvärde
        Return Convert.ToDateTime(nod.InnerText)
    End Function

    ''' <summary>
    ''' Same rule for integers: " " gives the default, "42" gives 42, and "abc" throws.
    ''' </summary>
    Private Shared Function HämtaXmlNodSomInteger(ByVal nod As XmlNode, ByVal standardvärde As Integer) As Integer
        If nod Is Nothing Then Return standardvärde
        If nod.InnerText.Trim.Length = 0 Then Return standardvärde
        Return Convert.ToInt32(nod.InnerText)
    End Function

    ''' <summary>
    ''' Unlike the two helpers above, a present but empty node gives False rather than the default,
    ''' since only text equal to "ja" in any case yields True.
    ''' </summary>
    Private Shared Function HämtaXmlNodSomBoolean(ByVal nod As XmlNode, ByVal standardvärde As Boolean) As Boolean
        If nod Is Nothing Then Return standardvärde
        Return (nod.InnerText.ToLower = "ja")
    End Function
End Class

Imports System.IO
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports LorviTia.BL
Imports Xunit

' The settings file read and written by Tjänsteinställning, and XmlUtil.
Public Class TjänsteinställningTests

    ''' <summary>
    ''' Reads a document with two jobs, writes it back, and compares every leaf name and value in
    ''' document order.
    ''' </summary>
    <Fact>
    Public Sub Round_trip_keeps_every_value_and_a_job_with_avanceini_reads_the_INI_file()
        ' This temporary INI file, named by the second job, must supply that job's connection
        ' values in place of the XML ones.
        Dim ini = Path.GetTempFileName()
        File.WriteAllLines(ini, {"[sql]", "prefix=ab", "server=localhost", "trusted=1", "login=sa", "pwd=hemligt",
                                 "[datasource]", "fakt=sql", "lic=mdb", "[data]", "path=D:\avance"})
        ' The first job gives its connection fields in the XML, while the second leaves them out
        ' and names the INI file.
        Dim x = <inställningar>
                    <utbox>ut</utbox><arkiv>ark</arkiv><arkivlängd>14</arkivlängd>
                    <ftp>
                        <server>localhost</server><användare>user</användare><lösenord>pass</lösenord>
                        <passiv>Ja</passiv><fjärrmapp>in</fjärrmapp><port>2121</port><ssl>Nej</ssl>
                    </ftp>
                    <exporter>
                        <export>
                            <senasteexport><%= CStr(#3/1/2025 10:30:00 AM#) %></senasteexport>
                            <senasteexport_minnr>1001</senasteexport_minnr><senasteexport_maxnr>1003</senasteexport_maxnr>
                            <senasteexport_idnr>3</senasteexport_idnr><tidigastdatum><%= CStr(#1/2/2024#) %></tidigastdatum>
                            <exporterakunder>Ja</exporterakunder><exporteraförsäljningshistorik>Nej</exporteraförsäljningshistorik>
                            <klient>1</klient><avanceini></avanceini><databasprefix>xy</databasprefix>
                            <databastyp>sql</databastyp><databastyplic>mdb</databastyplic><sqlserver>localhost</sqlserver>
                            <authentication>sql</authentication><användare>sa</användare><lösenord>pw</lösenord>
                            <datasökväg>C:\data\</datasökväg>
                        </export>
                        <export>
                            <senasteexport><%= CStr(#3/2/2025#) %></senasteexport>
                            <senasteexport_minnr>0</senasteexport_minnr><senasteexport_maxnr>0</senasteexport_maxnr>
                            <senasteexport_idnr>7</senasteexport_idnr><tidigastdatum><%= CStr(#1/1/2010#) %></tidigastdatum>
                            <exporterakunder>Nej</exporterakunder><exporteraförsäljningshistorik>Ja</exporteraförsäljningshistorik>
                            <klient>2</klient><avanceini><%= ini %></avanceini>
                        </export>
                    </exporter>
                </inställningar>
        Dim doc As New XmlDocument
        doc.LoadXml(x.ToString())

        Dim inställning = Tjänsteinställning.FrånXmlDocument(doc)
        ' The written document is parsed into an XElement so both sides go through the same
        ' lambda.
        Dim skriven = XElement.Parse(Tjänsteinställning.TillXmlDocument(inställning).DocumentElement.OuterXml)
        ' Deleted only after FrånXmlDocument has read it, since the second job's values come from
        ' it.
        File.Delete(ini)

        ' Keeps only leaf elements, as name=value; a leaf that the writer drops, adds or moves
        ' makes the sequences differ.
        Dim värden = Function(e As XElement) e.Descendants().Where(Function(d) Not d.HasElements).Select(Function(d) d.Name.LocalName & "=" & d.Value)
        ' The second job's expected leaves end at avanceini, so the values read from the INI file
        ' must not be written back.
        Assert.Equal(värden(x), värden(skriven))
        Dim j = inställning.Exportuppdrag(1)
        ' The INI value trusted=1 is expected as win, and the path is expected with a trailing
        ' backslash added.
        Assert.Equal({"ab", "sql", "mdb", "localhost", "win", "sa", "hemligt", "D:\avance\"},
                     {j.Databasprefix, j.Databastyp_Fakt, j.Databastyp_Lic, j.SQL_Server, j.SQL_Authentication, j.SQL_Användare, j.SQL_Lösenord, j.Avance_Databassökväg})
    End Sub

    <Fact>
    Public Sub Missing_or_blank_utbox_is_refused()
        Dim doc As New XmlDocument
        ' A missing element and whitespace-only text must both be refused, with a message that
        ' names the path.
        For Each utbox In {"", "<utbox> </utbox>"}
            doc.LoadXml("<inställningar>" & utbox & "<arkiv/></inställningar>")
            Dim ex = Assert.Throws(Of Exception)(Sub() Tjänsteinställning.FrånXmlDocument(doc))
            Assert.Equal("Missing required setting inställningar/utbox", ex.Message)
        Next
        ' Text that is not blank is returned as it stands, spaces included.
        doc.LoadXml("<inställningar><utbox> ut </utbox></inställningar>")
        Assert.Equal(" ut ", XmlUtil.GetRequiredSettingAsString(doc, "inställningar/utbox"))
    End Sub
End Class

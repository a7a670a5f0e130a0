Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports RennoRen.Helpers
Imports Xunit

''' <summary>
''' A fact that needs an X display for WinForms under Mono (message boxes, bound controls).
''' It is skipped where DISPLAY is not set.
''' </summary>
Public Class DisplayFactAttribute
    Inherits FactAttribute
    Public Sub New()
        ' Setting Skip in the constructor makes xUnit report the test as skipped instead of
        ' running it.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Skip = "Needs an X display (DISPLAY), e.g. Xvfb."
    End Sub
End Class

''' <summary>Tests that open WinForms windows run one at a time.</summary>
<CollectionDefinition("Display", DisableParallelization:=True)>
Public Class DisplayCollection
End Class

''' <summary>
''' Belongs to the non-parallel Display collection, since the message box tests find their box among
''' all open forms.
''' </summary>
<Collection("Display")>
Public Class LoggingTests

    ''' <summary>
    ''' Log files are read back as windows-1252, so the asserts on å, ä and ö hold only while the
    ''' logger writes that code page.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding("windows-1252")

    Private Shared Function NewLogDir() As String
        ' Each test gets its own new folder; it is not created here, and the files later found in
        ' it show the logger creates it.
        Return Path.Combine(Path.GetTempPath(), "RennoRenLogg_" & Guid.NewGuid().ToString("N"))
    End Function

    Private Shared Function NewLog(dir As String, Optional level As String = Nothing, Optional textType As String = Nothing) As CYNORIXLogging
        Dim settings As New NameValueCollection From {{"LoggFileDir", dir}, {"LoggFileName", "app.log"}, {"LoggApplication", "Prov"}}
        ' Level and text type are added only when given, so the other tests use the logger's
        ' default level.
        If level IsNot Nothing Then settings.Add("LoggFileLevel", level)
        If textType IsNot Nothing Then settings.Add("LoggTextType", textType)
        Return New CYNORIXLogging(settings)
    End Function

    Private Shared Function ReadLines(dir As String, Optional name As String = "app.log") As String()
        Dim file As String = Path.Combine(dir, name)
        ' A missing file reads as no lines, so a test can assert that nothing was written.
        If Not IO.File.Exists(file) Then Return New String() {}
        Return IO.File.ReadAllLines(file, Latin1).Where(Function(l) l <> "").ToArray()
    End Function

    <Fact>
    Public Sub Init_FromSettings_WritesTraceAndErrorEntriesToTheLogFolder()
        Dim dir As String = NewLogDir()
        Dim log As CYNORIXLogging = NewLog(dir, "Debugging")

        ' Tracing needs both TraceEnabled and a StartTrace; a LoggTrace without a start is
        ' dropped, as the next test shows.
        log.TraceEnabled = True
        log.StartTrace("Export startar")
        log.LoggTrace("Kunder hämtade", 2)
        log.LoggError(CYNORIXLogging.LoggLevelEnum.Exception, "Filen saknas", 5)
        log.StopTrace("Export klar")

        Dim lines As String() = ReadLines(dir)
        Assert.Equal(4, lines.Length)
        Dim fields As String()() = lines.Select(Function(l) l.Split(";"c)).ToArray()
        ' Fields split on ";": field 0 holds the entry kind, 3 the text, 7 the number passed to
        ' LoggError and 8 the application name from the settings.
        Assert.Equal({"Trace", "Trace", "Error", "Trace"}, fields.Select(Function(f) f(0)))
        Assert.Equal({"Export startar", "Kunder hämtade", "Filen saknas", "Export klar"}, fields.Select(Function(f) f(3)))
        Assert.Equal("0", fields(0)(2))
        Assert.All(fields, Sub(f) Assert.True(Long.TryParse(f(2), Nothing)))
        Assert.Equal("5", fields(2)(7))
        Assert.All(fields, Sub(f) Assert.Equal("Prov", f(8)))
    End Sub

    <Fact>
    Public Sub Entries_BelowTheFileLevel_OrOutsideATrace_AreDropped()
        Dim dir As String = NewLogDir()
        Dim log As CYNORIXLogging = NewLog(dir)
        log.TraceEnabled = True

        log.LoggText(CYNORIXLogging.LoggLevelEnum.Information, "info")
        log.LoggMessage(CYNORIXLogging.LoggLevelEnum.Warning, "varning")
        log.LoggError(CYNORIXLogging.LoggLevelEnum.Fatal, "fatal", 1)
        log.LoggTrace("utan start")
        ' At the default level, the Information text and the unstarted trace leave nothing; the
        ' Warning appears as a Message and the Fatal as an Error.
        Assert.Equal({"Message;varning", "Error;fatal"}, ReadLines(dir).Select(Function(l) l.Split(";"c)(0) & ";" & l.Split(";"c)(3)))

        Dim traceDir As String = NewLogDir()
        Dim tracing As CYNORIXLogging = NewLog(traceDir, "Debugging")
        tracing.TraceEnabled = True
        tracing.StartTrace("start")
        ' Turning tracing off writes one closing entry, and the trace after it is dropped.
        tracing.TraceEnabled = False
        tracing.LoggTrace("efter")
        Assert.Equal({"start", "Trace stängs av, timern stoppas!"}, ReadLines(traceDir).Select(Function(l) l.Split(";"c)(3)))
    End Sub

    <Fact>
    Public Sub LoggException_WrapsTheException_AndKeepsItsIdAcrossEntries()
        Dim dir As String = NewLogDir()
        Dim log As CYNORIXLogging = NewLog(dir, "Debugging")
        Dim original As Exception = Nothing
        Try
            Throw New InvalidOperationException("Databasen svarar inte")
        Catch ex As Exception
            original = ex
        End Try
        Dim ex1 As Exception = original

        ' LoggException replaces the variable passed in with a new exception that carries the
        ' given text and wraps the old one.
        log.LoggException(CYNORIXLogging.LoggLevelEnum.Exception, "Hämtning misslyckades", ex1, 3)
        Dim ex2 As Exception = ex1
        ' Logging ex1 again wraps it once more, so each call adds one level.
        log.LoggException(CYNORIXLogging.LoggLevelEnum.Exception, "Export avbruten", ex2, 4)

        Assert.Equal("Hämtning misslyckades", ex1.Message)
        Assert.Same(original, ex1.InnerException)
        Assert.Same(ex1, ex2.InnerException)
        Dim lines As String() = ReadLines(dir)
        Assert.Equal(2, lines.Length)
        Dim f1 As String() = lines(0).Split(";"c)
        Dim f2 As String() = lines(1).Split(";"c)
        Assert.Equal(GetType(LoggingTests).FullName & "::LoggException_WrapsTheException_AndKeepsItsIdAcrossEntries", f1(4))
        Assert.NotEqual("", f1(5))
        ' Field 5 is the same non-empty id in both entries, so it follows the exception through
        ' the wrapping; field 6 holds the message of the exception passed in.
        Assert.Equal(f1(5), f2(5))
        Assert.Equal("Databasen svarar inte", f1(6))
        Assert.Equal("Hämtning misslyckades", f2(6))
        ' At level Debugging the stack trace follows the (empty) user field directly.
        Assert.Contains("LoggException_WrapsTheException_AndKeepsItsIdAcrossEntries", f1(11))
    End Sub

    <Fact>
    Public Sub TextFormats_PlainTextWithLabels_AndSeparatedFieldsCutBelowDebugging()
        Dim dir As String = NewLogDir()
        ' PlainText writes labelled fields on one line instead of ";"-separated ones.
        Dim log As CYNORIXLogging = NewLog(dir, textType:="PlainText")
        log.LoggUser = "Åsa"
        log.LoggMessage(CYNORIXLogging.LoggLevelEnum.Warning, "Kö full")
        Dim line As String = ReadLines(dir).Single()
        Assert.StartsWith("Tid: ", line)
        Assert.EndsWith("Message: Kö full Applikation: Prov Användare: Åsa", line)

        Dim longText As New String("x"c, 300)
        Dim cutDir As String = NewLogDir()
        ' Below Debugging, a 300 character text is cut to 200; at Debugging it is kept whole.
        NewLog(cutDir).LoggText(CYNORIXLogging.LoggLevelEnum.Warning, longText)
        Dim fullDir As String = NewLogDir()
        NewLog(fullDir, "Debugging").LoggText(CYNORIXLogging.LoggLevelEnum.Warning, longText)
        Assert.Equal(200, ReadLines(cutDir).Single().Split(";"c)(3).Length)
        Assert.Equal(300, ReadLines(fullDir).Single().Split(";"c)(3).Length)
    End Sub

    <Fact>
    Public Sub FullLogFile_IsRotatedIntoNumberedFiles_DroppingTheOldest()
        Dim dir As String = NewLogDir()
        Dim log As CYNORIXLogging = NewLog(dir)
        ' A size limit of 1 is small enough that each new entry rotates the files, and a count of
        ' 2 keeps two numbered files besides app.log.
        log.LoggFileSize = 1
        log.LoggFileCount = 2

        ' Four entries, one per file, with room for three files: the oldest, post1, is dropped and
        ' the newest sits in app.log.
        For i As Integer = 1 To 4
            log.LoggMessage(CYNORIXLogging.LoggLevelEnum.Warning, "post" & i)
        Next

        Assert.Equal({"app.log", "app1.log", "app2.log"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("post4", ReadLines(dir, "app.log").Single().Split(";"c)(3))
        Assert.Equal("post3", ReadLines(dir, "app1.log").Single().Split(";"c)(3))
        Assert.Equal("post2", ReadLines(dir, "app2.log").Single().Split(";"c)(3))
    End Sub

    <Fact>
    Public Sub DefaultFiles_InfoLogForInstances_ErrorLogForErrorMsg()
        Dim dir As String = NewLogDir()
        ' With no settings, the instance writes to CYNORIXInfologg.txt in the folder given.
        Dim log As New CYNORIXLogging() With {.LoggFileDir = dir}
        log.LoggText(CYNORIXLogging.LoggLevelEnum.Warning, "info")
        ' ErrorMsg is shared, so this folder stays set on it for any later code in the process.
        CYNORIXLogging.ErrorMsg.LoggFileDir = dir
        CYNORIXLogging.ErrorMsg.LoggError(CYNORIXLogging.LoggLevelEnum.Exception, "fel", 1)

        Assert.Equal("info", ReadLines(dir, "CYNORIXInfologg.txt").Single().Split(";"c)(3))
        Assert.Equal("fel", ReadLines(dir, "CYNORIXFellogg.txt").Single().Split(";"c)(3))
    End Sub

#Region "Message boxes"

    ''' <summary>
    ''' Shows a box through show, presses the button labelled button once the box is open and
    ''' returns the box's result with the text and caption it showed. Under Mono the box is a
    ''' form in Application.OpenForms whose text sits in the field msgbox_text.
    ''' </summary>
    Private Shared Function AnswerBox(show As Func(Of DialogResult), button As String, ByRef text As String, ByRef caption As String) As DialogResult
        ' The box's text and caption go through locals because a ByRef parameter cannot be used
        ' inside a lambda; they are copied out after the box closes.
        Dim seenText As String = Nothing
        Dim seenCaption As String = Nothing
        ' A WinForms timer ticks from the message loop, which keeps running while show blocks on
        ' the modal box.
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    ' The timer stops at the first open form, so each box is answered only once; a
                    ' box without the named button is closed instead.
                    timer.Stop()
                    seenCaption = box.Text
                    Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    If field IsNot Nothing Then seenText = CStr(field.GetValue(box))
                    Dim target As Button = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = button)
                    If target IsNot Nothing Then target.PerformClick() Else box.Close()
                    Exit For
                Next
            End Sub
        timer.Start()
        Dim result As DialogResult = show()
        timer.Dispose()
        text = seenText
        caption = seenCaption
        Return result
    End Function

    <DisplayFact>
    Public Sub ShowExceptionBox_ShowsTheWholeChain_AndLogsTheError()
        Dim dir As String = NewLogDir()
        Dim log As CYNORIXLogging = NewLog(dir)
        Dim ex As Exception = New InvalidOperationException("Exporten stoppade", New IOException("Filen är låst", New UnauthorizedAccessException("Åtkomst nekad")))
        Dim text As String = Nothing, caption As String = Nothing

        Dim result As DialogResult = AnswerBox(Function() log.ShowExceptionBox(CYNORIXLogging.LoggLevelEnum.Exception, "Något gick fel", ex, 4, "Export"), "OK", text, caption)

        Assert.Equal(DialogResult.OK, result)
        Assert.Equal("Export", caption)
        ' The box lists the given text and then each exception's message down the inner chain, one
        ' per line.
        Assert.Equal(String.Join(Environment.NewLine, "Något gick fel", "Exporten stoppade", "Filen är låst", "Åtkomst nekad"), text)
        Dim fields As String() = ReadLines(dir).Single().Split(";"c)
        ' The log entry keeps the outermost exception's message in field 6 and the number 4 in
        ' field 7.
        Assert.Equal({"Error", "Något gick fel", "Exporten stoppade", "4"}, {fields(0), fields(3), fields(6), fields(7)})
    End Sub

    <DisplayFact>
    Public Sub ShowErrorBox_BelowTheFileLevel_ShowsTheBoxButWritesNothing()
        Dim dir As String = NewLogDir()
        Dim log As CYNORIXLogging = NewLog(dir)
        Dim text As String = Nothing, caption As String = Nothing

        Dim result As DialogResult = AnswerBox(Function() log.ShowErrorBox(CYNORIXLogging.LoggLevelEnum.Information, "Spara ändringar?", 1, "Fråga", MessageBoxButtons.YesNo), "No", text, caption)

        Assert.Equal(DialogResult.No, result)
        Assert.Equal("Spara ändringar?", text)
        ' Information is below the default file level, so the box shows and returns No but no line
        ' is written.
        Assert.Empty(ReadLines(dir))
    End Sub

#End Region

End Class

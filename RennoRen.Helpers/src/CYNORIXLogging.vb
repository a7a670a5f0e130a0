' Writes an application's log entries to a rotating set of text files, and can also send error
' entries to the Windows event log, show message boxes and time trace sections with a stopwatch.
' Each public Logg*, Show* and trace method builds a nested MessageObject that holds the entry's
' fields. Every entry then passes through Write, which filters by level, stamps the elapsed trace
' time, rotates the file once it grows past the size limit and appends one formatted entry.
' Settings live in instance properties that Init fills from an application-settings object, and
' the shared ErrorMsg instance is a second logger with its own file. When logging replaces an
' exception passed by reference with a wrapping exception, the caller's variable changes.
Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms

Public Class CYNORIXLogging

    ''' <summary>
    ''' Keys that Init looks up in the settings object, one for each configurable property of the
    ''' same name.
    ''' </summary>
    Public Const TXT_LOGG_FILE_DIR As String = "LoggFileDir"
    Public Const TXT_LOGG_FILE_NAME As String = "LoggFileName"
    Public Const TXT_LOGG_FILE_SIZE As String = "LoggFileSize"
    Public Const TXT_LOGG_FILE_COUNT As String = "LoggFileCount"
    Public Const TXT_LOGG_FILE_LEVEL As String = "LoggFileLevel"
    Public Const TXT_LOGG_TEXT_TYPE As String = "LoggTextType"
    Public Const TXT_LOGG_EVENT_LOG As String = "LoggEventLog"
    Public Const TXT_LOGG_EVENT_LEVEL As String = "LoggEventLevel"
    Public Const TXT_LOGG_APPLICATION As String = "LoggApplication"
    Public Const TXT_LOGG_TERMINAL As String = "LoggTerminal"
    Public Const TXT_LOGG_CLIENT As String = "LoggClient"
    Public Const TXT_LOGG_USER As String = "LoggUser"

    ''' <summary>
    ''' The default directory sits under the machine-wide application data folder and ends with a
    ''' separator, because Write joins it directly to the file name.
    ''' </summary>
    Private DEF_LOGGFILEDIR As String = [Environment].GetFolderPath([Environment].SpecialFolder.CommonApplicationData) & "\CYNORIX\Logg\"
    Private Const DEF_INFOFILENAME As String = "CYNORIXInfologg.txt"
    Private Const DEF_ERRORFILENAME As String = "CYNORIXFellogg.txt"
    Private Const DEF_LOGGFILEEXT As String = ".txt"
    ''' <summary>
    ''' Size limit in bytes, compared with FileLen in Write; a file larger than 10000 bytes is
    ''' rotated before the next entry is appended.
    ''' </summary>
    Private Const DEF_LOGGFILESIZE As Long = 10000
    ''' <summary>
    ''' Number of numbered backup files that rotation keeps, e.g. name1.txt to name10.txt.
    ''' </summary>
    Private Const DEF_LOGGFILECOUNT As Long = 10

    ''' <summary>
    ''' Icon for each level in the Show* message boxes; Debugging entries show the question icon.
    ''' </summary>
    Private dicMessageIcons As New Dictionary(Of LoggLevelEnum, MessageBoxIcon) From {
        {LoggLevelEnum.Fatal, MessageBoxIcon.Error},
        {LoggLevelEnum.Exception, MessageBoxIcon.Error},
        {LoggLevelEnum.Warning, MessageBoxIcon.Warning},
        {LoggLevelEnum.Information, MessageBoxIcon.Information},
        {LoggLevelEnum.Debugging, MessageBoxIcon.Question}
        }

    ''' <summary>
    ''' Event log entry type for each level; Debugging is mapped to Information.
    ''' </summary>
    Private dicEventLogEntries As New Dictionary(Of LoggLevelEnum, EventLogEntryType) From {
        {LoggLevelEnum.Fatal, EventLogEntryType.Error},
        {LoggLevelEnum.Exception, EventLogEntryType.Error},
        {LoggLevelEnum.Warning, EventLogEntryType.Warning},
        {LoggLevelEnum.Information, EventLogEntryType.Information},
        {LoggLevelEnum.Debugging, EventLogEntryType.Information}
        }

    ''' <summary>
    ''' Lower values are more severe. A message is written when its level is less than or equal to
    ''' the configured level, so the default Warning keeps Fatal, Exception and Warning and drops
    ''' Information and Debugging.
    ''' </summary>
    Public Enum LoggLevelEnum
        Fatal
        Exception
        Warning
        Information
        Debugging
    End Enum

    ''' <summary>
    ''' Write uses this to choose between SeparatedText (one semicolon-delimited line per entry) and
    ''' PlainText (labelled fields).
    ''' </summary>
    Public Enum LoggTextEnum
        SemicolonSeparated
        PlainText
    End Enum

    Public dicTextSeparators As New Dictionary(Of LoggTextEnum, String) From {
        {LoggTextEnum.SemicolonSeparated, ";"},
        {LoggTextEnum.PlainText, " "}
        }

    ''' <summary>
    ''' Fallback file name used when LoggFileName is blank; ErrorMsg replaces it with the error-file
    ''' name.
    ''' </summary>
    Private DefLoggFileName As String = DEF_INFOFILENAME
    ''' <summary>
    ''' Gate checked by StartTimer, StopTimer and LoggTrace.
    ''' </summary>
    Private bTraceEnabled As Boolean
    ''' <summary>
    ''' Directory that Write last checked or created; comparing it with LoggFileDir means the
    ''' existence check runs only when the directory changes.
    ''' </summary>
    Private sCurrFileDir As String
    ''' <summary>
    ''' Stopwatch for trace timing; it is Nothing when no trace is active, is created by StartTimer
    ''' and is discarded by StopTimer.
    ''' </summary>
    Private swTimer As Stopwatch
    ''' <summary>
    ''' Set when a trace has been started but the stopwatch has not run yet; the next entry that
    ''' Write accepts starts it, so that entry shows 0 ms.
    ''' </summary>
    Private bStartTimer As Boolean
    Private sLoggFileDir As String = DEF_LOGGFILEDIR
    Private sLoggFileName As String = DEF_INFOFILENAME
    ''' <summary>
    ''' Backing field for the lazily created shared ErrorMsg instance.
    ''' </summary>
    Private Shared errHandler As CYNORIXLogging

#Region "Inställningar"

    Public Property LoggFileDir As String
        Get
            ' A blank or whitespace-only stored value falls back to the default directory.
            If String.IsNullOrEmpty(Trim(sLoggFileDir)) Then sLoggFileDir = DEF_LOGGFILEDIR
            Return sLoggFileDir
        End Get
        Set(value As String)
            value = Trim(value)
            ' Blank input is ignored and the previous directory is kept; otherwise a separator is
            ' appended and the path is made absolute, so a relative path is resolved against the
            ' current directory.
            If Not String.IsNullOrEmpty(value) Then sLoggFileDir = Path.GetFullPath(value & "\")
        End Set

    End Property
    Public Property LoggFileName As String
        Get
            ' Falls back to DefLoggFileName, which differs between ordinary instances and
            ' ErrorMsg.
            If String.IsNullOrEmpty(Trim(sLoggFileName)) Then sLoggFileName = DefLoggFileName
            Return sLoggFileName
        End Get
        Set(value As String)
            value = Trim(value)
            ' Blank names are ignored, so the previous name stays.
            If Not String.IsNullOrEmpty(value) Then sLoggFileName = value
        End Set
    End Property
    Public Property LoggFileSize As Long = DEF_LOGGFILESIZE
    Public Property LoggFileCount As Long = DEF_LOGGFILECOUNT
    ''' <summary>
    ''' Least severe level that is still written to the file; see LoggLevelEnum for the ordering.
    ''' </summary>
    Public Property LoggFileLevel As LoggLevelEnum = LoggLevelEnum.Warning
    Public Property LoggTextType As LoggTextEnum = LoggTextEnum.SemicolonSeparated
    ''' <summary>
    ''' When True, error-type entries at LoggEventLevel or more severe are also sent to the Windows
    ''' event log.
    ''' </summary>
    Public Property LoggEventLog As Boolean = False
    Public Property LoggEventLevel As LoggLevelEnum = LoggLevelEnum.Exception

    ''' <summary>
    ''' NewMessageObject copies these into every entry; when set, LoggApplication also names the
    ''' event log source.
    ''' </summary>
    Public Property LoggApplication As String
    Public Property LoggTerminal As String
    Public Property LoggClient As String
    ''' <summary>
    ''' Write uses this only when the entry carries no user of its own.
    ''' </summary>
    Public Property LoggUser As String

    Public Property TraceEnabled As Boolean
        Get
            Return bTraceEnabled
        End Get
        Set(value As Boolean)
            ' StopTimer runs before the flag changes, so when tracing was on, a final trace entry
            ' is still offered to Write and the stopwatch is discarded; turning tracing on does
            ' not start a timer.
            If Not value Then
                StopTimer("Trace stängs av, timern stoppas!", -1)
            End If
            bTraceEnabled = value
        End Set
    End Property

    Public ReadOnly Property TimerRunning() As Boolean
        Get
            ' Counts a trace whose start is still pending as running, so LoggTrace accepts entries
            ' between StartTrace and the first written entry.
            Return swTimer IsNot Nothing AndAlso (swTimer.IsRunning Or bStartTimer)
        End Get
    End Property

    Public Shared ReadOnly Property ErrorMsg As CYNORIXLogging
        Get
            ' Created on first access with both the file name and the default name set to the
            ' error file, so a blank LoggFileName still resolves to the error file rather than the
            ' info file.
            If errHandler Is Nothing Then
                errHandler = New CYNORIXLogging(DEF_ERRORFILENAME)
                errHandler.DefLoggFileName = DEF_ERRORFILENAME
            End If
            Return errHandler
        End Get
    End Property

#End Region

#Region "Objekt-klass"

    ''' <summary>
    ''' Holds one log entry's fields and renders them either as a semicolon-separated line or as
    ''' labelled plain text.
    ''' </summary>
    Private Class MessageObject
        ''' <summary>
        ''' Type label written as the first field of each entry; LoggError covers both error texts
        ''' and exceptions.
        ''' </summary>
        Public Enum LoggTypeEnum
            LoggError
            LoggMessage
            LoggTrace
            LoggInfo
        End Enum
        ''' <summary>
        ''' Key under which an exception's Data dictionary stores its random ID.
        ''' </summary>
        Public Enum ExceptionDataEnum
            ExceptionID
        End Enum

        Protected Friend Property LoggType As LoggTypeEnum = LoggTypeEnum.LoggError
        Private dicLoggTexts As New Dictionary(Of LoggTypeEnum, String) From {
            {LoggTypeEnum.LoggError, "Error"},
            {LoggTypeEnum.LoggMessage, "Message"},
            {LoggTypeEnum.LoggTrace, "Trace"},
            {LoggTypeEnum.LoggInfo, "Info"}
            }
        ''' <summary>
        ''' Shared by all entries and seeded from the current millisecond, which gives 1000 possible
        ''' seeds.
        ''' </summary>
        Private Shared Property rndExceptionID As New Random(DateTime.Now.Millisecond)

        Public ReadOnly Property LoggTypeText As String
            Get
                Return dicLoggTexts.Item(LoggType)
            End Get
        End Property

        Public ReadOnly Property DateTimeText As String
            Get
                ' Evaluated each time it is read, so the timestamp is the moment of formatting, to
                ' hundredths of a second.
                Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ff")
            End Get
        End Property

        Public Property TimerText As String
        Public Property TextMessage As String
        Public Property MethodName As String
        ''' <summary>
        ''' Holds the random exception ID taken from the exception's Data, not the exception's own
        ''' HResult; 0 means no exception and leaves the field blank.
        ''' </summary>
        Public Property HResult As Integer
        Public Property ErrorMessage As String
        ''' <summary>
        ''' -1 means no step; only values of zero or more are written.
        ''' </summary>
        Public Property pstep As Integer = -1
        Public Property Application As String
        Public Property Terminal As String
        Public Property Client As String
        Public Property User As String
        Public Property StackTrace As String

        Public Sub New(ByVal eLoggType As LoggTypeEnum, ByVal sTextMessage As String,
                       Optional ByVal pstep As Integer = -1, Optional ByVal sUser As String = Nothing)
            Me.LoggType = eLoggType
            Me.TextMessage = sTextMessage
            Me.pstep = pstep
            Me.User = sUser
        End Sub

        ''' <summary>
        ''' Builds an exception entry: it records the first calling method outside the logging
        ''' class, tags the innermost exception with a reusable random ID, and swaps the caller's
        ''' exception for a wrapper that carries sErrorText.
        ''' </summary>
        Public Sub New(ByVal eLoggType As LoggTypeEnum, ByVal sErrorText As String, ByRef exError As Exception,
                       Optional ByVal pstep As Integer = -1, Optional ByVal bStackTrace As Boolean = False, Optional ByVal sUser As String = Nothing)
            MyClass.New(eLoggType, sErrorText, pstep, sUser)
            ' For this nested class ReflectedType is the enclosing logging class, so the prefix
            ' also matches nested types such as MessageObject itself.
            Dim sClass As String = [GetType]().ReflectedType.FullName
            Dim i As Integer = 3
            If exError IsNot Nothing Then
                Dim e As Exception = New Exception(sErrorText, exError)
                Dim oStackTrace As StackTrace = New StackTrace()
                ' Walks the frames from the innermost outwards and stops at the first one declared
                ' outside the logging class; that frame is the caller, e.g.
                ' "MyApp.Form1::Button1_Click".
                For i = 0 To oStackTrace.FrameCount - 1
                    If Not oStackTrace.GetFrame(i).GetMethod.DeclaringType.FullName.StartsWith(sClass) Then Exit For
                Next
                Me.MethodName = oStackTrace.GetFrame(i).GetMethod.DeclaringType.FullName & "::" & oStackTrace.GetFrame(i).GetMethod.Name
                Dim exBase As Exception = exError.GetBaseException
                If exBase Is Nothing Then exBase = exError
                ' The ID is stored on the base exception, so logging the same failure again, or a
                ' wrapper of it, reuses the same number and the entries can be matched.
                If Not exBase.Data.Contains(ExceptionDataEnum.ExceptionID) Then
                    exBase.Data.Add(ExceptionDataEnum.ExceptionID, rndExceptionID.Next)
                ElseIf exBase.Data(ExceptionDataEnum.ExceptionID) Is Nothing Then
                    exBase.Data(ExceptionDataEnum.ExceptionID) = rndExceptionID.Next
                End If
                Me.HResult = exBase.Data(ExceptionDataEnum.ExceptionID)
                ' ErrorMessage is the message of the exception as passed in, before wrapping.
                Me.ErrorMessage = exError.Message
                If bStackTrace Then Me.StackTrace = exError.StackTrace
                ' Because exError is ByRef here and in every caller, the caller's variable now
                ' points to the wrapper, whose InnerException is the original.
                exError = e
            End If
        End Sub

        Public Sub SeparatedText(ByRef sMessage As String, ByRef sStackTrace As String, ByVal iMaxLength As Integer)
            ' Nulls become empty strings so the Substring truncations below cannot fail on
            ' Nothing.
            TextMessage = If(TextMessage, "")
            MethodName = If(MethodName, "")
            ErrorMessage = If(ErrorMessage, "")
            ' Field order is type; time; timer ms; text; method; exception ID; error message;
            ' step; application; terminal; client; user. Text, method and error are cut to
            ' iMaxLength, e.g. a 250-character text with a limit of 200 keeps the first 200. A
            ' zero ID or a negative step leaves an empty field, so column positions stay fixed.
            sMessage = LoggTypeText & ";" & DateTimeText & ";" & TimerText &
                       ";" & TextMessage.Substring(0, If(TextMessage.Length < iMaxLength, TextMessage.Length, iMaxLength)) &
                       ";" & MethodName.Substring(0, If(MethodName.Length < iMaxLength, MethodName.Length, iMaxLength)) & ";" &
                       If(HResult <> 0, HResult.ToString, "") & ";" &
                       ErrorMessage.Substring(0, If(ErrorMessage.Length < iMaxLength, ErrorMessage.Length, iMaxLength)) & ";" &
                       If(pstep >= 0, pstep.ToString, "") & ";" & Application & ";" & Terminal & ";" & Client & ";" & User
            ' Line breaks become spaces so each entry stays on one line in the file; this runs
            ' after truncation.
            sMessage = sMessage.Replace(Environment.NewLine, " ")
            ' The stack trace is flattened the same way; Write appends it directly after the user
            ' field.
            sStackTrace = If(Me.StackTrace, "").Replace(Environment.NewLine, " ")

        End Sub
        ''' <summary>
        ''' Labelled form that includes only non-empty fields. The result is trimmed and ends with a
        ''' line break, and it is also the text sent to the event log.
        ''' </summary>
        Public Function PlainText() As String
            Dim sMessage As String = ""
            sMessage &= " Tid: " & DateTimeText
            If Not String.IsNullOrEmpty(TimerText) Then sMessage &= " Timer: " & TimerText
            sMessage &= " " & LoggTypeText
            If Not String.IsNullOrEmpty(TextMessage) Then sMessage &= ": " & TextMessage
            If Not String.IsNullOrEmpty(MethodName) Then sMessage &= " " & MethodName
            If HResult <> 0 Then sMessage &= " " & HResult.ToString
            If Not String.IsNullOrEmpty(ErrorMessage) Then sMessage &= " " & ErrorMessage
            If pstep >= 0 Then sMessage &= " pstep: " & pstep.ToString
            If Not String.IsNullOrEmpty(Application) Then sMessage &= " Applikation: " & Application
            If Not String.IsNullOrEmpty(Terminal) Then sMessage &= " Terminal: " & Terminal
            If Not String.IsNullOrEmpty(Client) Then sMessage &= " Klient: " & Client
            If Not String.IsNullOrEmpty(User) Then sMessage &= " Användare: " & User
            Return sMessage.Trim & Environment.NewLine
        End Function
        Public Sub PlainText(ByRef sMessage As String, ByRef sStackTrace As String)
            sMessage = PlainText()
            ' The stack trace is passed on unchanged, keeps its line breaks and may be Nothing.
            sStackTrace = Me.StackTrace
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Passes each setting property, with its configuration key, to
    ''' CYNORIXAppSettings.GetAppSetting, one call per key constant.
    ''' </summary>
    Public Sub Init(appSettings As Object)
        CYNORIXAppSettings.GetAppSetting(LoggFileDir, appSettings, TXT_LOGG_FILE_DIR)
        CYNORIXAppSettings.GetAppSetting(LoggFileName, appSettings, TXT_LOGG_FILE_NAME)
        CYNORIXAppSettings.GetAppSetting(LoggFileSize, appSettings, TXT_LOGG_FILE_SIZE)
        CYNORIXAppSettings.GetAppSetting(LoggFileCount, appSettings, TXT_LOGG_FILE_COUNT)
        CYNORIXAppSettings.GetAppSetting(LoggFileLevel, appSettings, TXT_LOGG_FILE_LEVEL)
        CYNORIXAppSettings.GetAppSetting(LoggTextType, appSettings, TXT_LOGG_TEXT_TYPE)
        CYNORIXAppSettings.GetAppSetting(LoggEventLog, appSettings, TXT_LOGG_EVENT_LOG)
        CYNORIXAppSettings.GetAppSetting(LoggEventLevel, appSettings, TXT_LOGG_EVENT_LEVEL)
        CYNORIXAppSettings.GetAppSetting(LoggApplication, appSettings, TXT_LOGG_APPLICATION)
        CYNORIXAppSettings.GetAppSetting(LoggTerminal, appSettings, TXT_LOGG_TERMINAL)
        CYNORIXAppSettings.GetAppSetting(LoggClient, appSettings, TXT_LOGG_CLIENT)
        CYNORIXAppSettings.GetAppSetting(LoggUser, appSettings, TXT_LOGG_USER)
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal sLoggFileName As String)
        ' Goes through the property setter, so a blank name is ignored and the default info file
        ' name stays.
        Me.LoggFileName = sLoggFileName
    End Sub

    Public Sub New(appSettings As Object)
        Init(appSettings)
    End Sub

    ''' <summary>
    ''' Adds the instance's application, terminal and client to each entry; the user is set per
    ''' message and completed in Write.
    ''' </summary>
    Private Function NewMessageObject(ByVal eLoggType As MessageObject.LoggTypeEnum, ByVal sTextMessage As String, Optional ByVal pstep As Integer = -1, Optional ByVal sUser As String = Nothing) As MessageObject
        Return New MessageObject(eLoggType, sTextMessage, pstep, sUser) With {
            .Application = LoggApplication, .Terminal = LoggTerminal, .Client = LoggClient
        }
    End Function

    ''' <summary>
    ''' exError stays ByRef so that the wrapping done by MessageObject reaches the public caller.
    ''' </summary>
    Private Function NewMessageObject(ByVal eLoggType As MessageObject.LoggTypeEnum, ByVal sErrorText As String, ByRef exError As Exception,
                       Optional ByVal pstep As Integer = -1, Optional ByVal bStackTrace As Boolean = False, Optional ByVal sUser As String = Nothing)
        Return New MessageObject(eLoggType, sErrorText, exError, pstep, bStackTrace, sUser) With {
            .Application = LoggApplication, .Terminal = LoggTerminal, .Client = LoggClient
        }

    End Function

    ''' <summary>
    ''' Central sink for all entries; every failure inside is swallowed, so logging never throws to
    ''' the caller.
    ''' </summary>
    Private Sub Write(ByVal eLoggLevel As LoggLevelEnum, ByVal oMessage As MessageObject)
        Dim sFileName As String = DefLoggFileName
        Dim sFileExt As String = DEF_LOGGFILEEXT
        Dim sInfoText As String = ""
        Dim sStackTrace As String = ""
        Try
            ' Repeats the level check of the public methods because ShowExceptionBox and the trace
            ' methods call Write without it.
            If eLoggLevel > LoggFileLevel OrElse oMessage Is Nothing Then Exit Sub
            ' A pending start launches the stopwatch here, so the first accepted trace entry reads
            ' 0 and later entries read the milliseconds since then.
            If swTimer IsNot Nothing AndAlso (swTimer.IsRunning OrElse bStartTimer) Then
                If bStartTimer Then swTimer.Start()
                oMessage.TimerText = swTimer.ElapsedMilliseconds.ToString
                bStartTimer = False
            End If
            ' The per-message user wins, then LoggUser, otherwise the field is empty.
            oMessage.User = IIf(String.IsNullOrEmpty(oMessage.User), IIf(String.IsNullOrEmpty(LoggUser), "", LoggUser), oMessage.User)
            'Kontrollera om katalog för loggfil finns
            If String.IsNullOrEmpty(sCurrFileDir) OrElse sCurrFileDir <> LoggFileDir Then
                ' The new directory is remembered before it is checked, and a missing directory is
                ' created; if it still does not exist afterwards, the entry is dropped.
                ' Path.GetDirectoryName strips the trailing separator, so the folder checked is
                ' the log folder itself.
                sCurrFileDir = LoggFileDir
                Dim diloggdir As New IO.DirectoryInfo(Path.GetDirectoryName(sCurrFileDir))
                If Not diloggdir.Exists Then
                    diloggdir.Create()
                    diloggdir = New IO.DirectoryInfo(Path.GetDirectoryName(sCurrFileDir))
                    If Not diloggdir.Exists Then Exit Sub
                End If
            End If
            ' The extension comes from LoggFileName and defaults to ".txt"; rotation numbers go
            ' between the base name and the extension.
            sFileExt = Path.GetExtension(LoggFileName)
            If String.IsNullOrEmpty(sFileExt) Then sFileExt = DEF_LOGGFILEEXT
            ' A name that has only an extension is replaced by the default name plus that
            ' extension.
            If String.IsNullOrEmpty(Path.GetFileNameWithoutExtension(LoggFileName)) Then LoggFileName = DefLoggFileName & sFileExt
            sFileName = sCurrFileDir & Path.GetFileNameWithoutExtension(LoggFileName)
            ' Values below 1 are reset to the defaults and stored back in the properties.
            If LoggFileSize < 1 Then LoggFileSize = DEF_LOGGFILESIZE
            If LoggFileCount < 1 Then LoggFileCount = DEF_LOGGFILECOUNT
            ' Only error-type entries qualify, and only at LoggEventLevel or more severe, so the
            ' default Exception sends Fatal and Exception entries. The source is LoggApplication,
            ' or the product name when it is blank.
            If oMessage.LoggType = MessageObject.LoggTypeEnum.LoggError And LoggEventLog And eLoggLevel <= LoggEventLevel Then
                Try
                    EventLog.WriteEntry(IIf(String.IsNullOrEmpty(LoggApplication), My.Application.Info.ProductName, LoggApplication), oMessage.PlainText, dicEventLogEntries(eLoggLevel))
                Catch
                    'Inga fel vid logg till eventviewer tillåts.
                End Try
            End If
            If LoggTextType = LoggTextEnum.PlainText Then
                oMessage.PlainText(sInfoText, sStackTrace)
            Else
                ' Text fields are cut to 200 characters unless the file level is Debugging, which
                ' keeps them at full length.
                oMessage.SeparatedText(sInfoText, sStackTrace, IIf(LoggFileLevel < LoggLevelEnum.Debugging, 200, Integer.MaxValue))
            End If
            Try
                ' FileLen throws when the file does not exist yet, which skips rotation. Example
                ' with LoggFileCount 3: name3.txt is deleted, then name2 becomes name3, name1
                ' becomes name2 and name becomes name1, so the next write starts a fresh name.txt.
                If FileLen(sFileName & sFileExt) > LoggFileSize And LoggFileSize > 0 Then
                    Try
                        ' Any single delete or rename may fail, e.g. when a numbered file is
                        ' missing; the failure is ignored and rotation continues.
                        Kill(sFileName & LoggFileCount.ToString & sFileExt)
                    Catch
                        'Out of focus
                    End Try
                    ' Counting down moves the highest file first, so no rename overwrites a file
                    ' that has not been moved yet.
                    For i As Integer = LoggFileCount To 1 Step -1
                        Try
                            Rename(sFileName & IIf(i > 1, (i - 1).ToString, "") & sFileExt, sFileName & i.ToString & sFileExt)
                        Catch
                            'Out of focus
                        End Try
                    Next
                End If
            Catch
                'Filen saknaś
            End Try
            ' Appends in the Windows-1252 code page and closes the file after each entry, so
            ' nothing stays open between calls.
            Using oWr As New StreamWriter(sFileName & sFileExt, True, Text.Encoding.GetEncoding("windows-1252"))
                oWr.Write(sInfoText)
                ' WriteLine ends the entry; in plain mode the text already ends with a line break,
                ' so the stack trace, or an empty line, follows on its own line.
                oWr.WriteLine(sStackTrace)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Acts only when tracing is enabled; a new trace creates the stopwatch and marks it for Write
    ''' to start, rather than starting it here.
    ''' </summary>
    Private Sub StartTimer(ByVal sTraceText As String, ByVal pstep As Integer)
        Try
            If bTraceEnabled Then
                If swTimer Is Nothing Then swTimer = New Stopwatch
                ' If a trace is already running, it is not restarted and the entry shows the time
                ' since the first start.
                If swTimer IsNot Nothing AndAlso Not swTimer.IsRunning Then
                    bStartTimer = True
                End If
                Write(LoggLevelEnum.Debugging, NewMessageObject(MessageObject.LoggTypeEnum.LoggTrace, sTraceText, pstep))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StopTimer(ByVal sTraceText As String, ByVal pstep As Integer)
        Try
            If bTraceEnabled Then
                ' The entry is written before the stopwatch stops, so it carries the total elapsed
                ' time.
                Write(LoggLevelEnum.Debugging, NewMessageObject(MessageObject.LoggTypeEnum.LoggTrace, sTraceText, pstep))
            End If
            If swTimer IsNot Nothing AndAlso swTimer.IsRunning Then
                swTimer.Stop()
                ' Discarding the stopwatch makes the next StartTrace count from zero again.
                swTimer = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub LoggText(ByVal eLoggLevel As LoggLevelEnum, ByVal sInfoText As String)
        ' Checking the level first avoids building an entry for messages that would be dropped.
        If eLoggLevel <= LoggFileLevel Then
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggInfo, sInfoText))
        End If
    End Sub

    Public Sub LoggMessage(ByVal eLoggLevel As LoggLevelEnum, ByVal sMessageText As String, Optional ByVal sUser As String = "")
        If eLoggLevel <= LoggFileLevel Then
            ' The named argument keeps pstep at -1 while passing the user.
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggMessage, sMessageText, sUser:=sUser))
        End If
    End Sub

    Public Sub LoggError(ByVal eLoggLevel As LoggLevelEnum, ByVal sErrorText As String,
                     ByVal pstep As Integer, Optional ByVal sUser As String = "")
        If eLoggLevel <= LoggFileLevel Then
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggError, sErrorText, pstep, sUser))
        End If
    End Sub

    Public Sub LoggException(ByVal eLoggLevel As LoggLevelEnum, ByVal sErrorText As String, ByRef exError As Exception,
                     ByVal pstep As Integer, Optional ByVal sUser As String = "")
        If eLoggLevel <= LoggFileLevel Then
            ' Stack traces are included only when the file level is Debugging. When the level
            ' filters the entry out, no MessageObject is built and exError is left unwrapped.
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggError, sErrorText, exError, pstep, LoggFileLevel >= LoggLevelEnum.Debugging, sUser))
        End If
    End Sub

    Public Sub StartTrace(ByVal sTraceText As String, Optional ByVal pstep As Integer = -1)
        StartTimer(sTraceText, pstep)
    End Sub

    Public Sub LoggTrace(ByVal sTraceText As String, Optional ByVal pstep As Integer = -1)
        ' Trace lines are written only between StartTrace and StopTrace while tracing is enabled,
        ' and reach the file only when LoggFileLevel is Debugging.
        If TraceEnabled And TimerRunning Then
            Write(LoggLevelEnum.Debugging, NewMessageObject(MessageObject.LoggTypeEnum.LoggTrace, sTraceText, pstep))
        End If
    End Sub

    Public Sub StopTrace(ByVal sTraceText As String, Optional ByVal pstep As Integer = -1)
        StopTimer(sTraceText, pstep)
    End Sub

    Public Function ShowTextBox(ByVal eLoggLevel As LoggLevelEnum, ByVal sInfoText As String, ByVal sCaption As String, Optional msgButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional defButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        If eLoggLevel <= LoggFileLevel Then
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggInfo, sInfoText))
        End If
        ' The box is shown whatever the file level; the level only chooses the icon.
        Return MessageBox.Show(sInfoText, sCaption, msgButtons, dicMessageIcons(eLoggLevel), defButton)
    End Function

    Public Function ShowMessageBox(ByVal eLoggLevel As LoggLevelEnum, ByVal sMessageText As String, ByVal sCaption As String, Optional msgButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional defButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal sUser As String = "") As DialogResult
        If eLoggLevel <= LoggFileLevel Then
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggMessage, sMessageText, sUser:=sUser))
        End If
        Return MessageBox.Show(sMessageText, sCaption, msgButtons, dicMessageIcons(eLoggLevel), defButton)
    End Function

    Public Function ShowErrorBox(ByVal eLoggLevel As LoggLevelEnum, ByVal sErrorText As String, ByVal pstep As Integer, ByVal sCaption As String, Optional msgButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional defButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal sUser As String = "") As DialogResult
        If eLoggLevel <= LoggFileLevel Then
            Write(eLoggLevel, NewMessageObject(MessageObject.LoggTypeEnum.LoggError, sErrorText, pstep, sUser))
        End If
        Return MessageBox.Show(sErrorText, sCaption, msgButtons, dicMessageIcons(eLoggLevel), defButton)
    End Function

    Public Function ShowExceptionBox(ByVal eLoggLevel As LoggLevelEnum, ByVal sErrorText As String, ByRef exError As Exception,
                                 ByVal pstep As Integer, ByVal sCaption As String, Optional msgButtons As MessageBoxButtons = MessageBoxButtons.OK,
                                 Optional defButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal sUser As String = "") As DialogResult
        ' Built without a level check, so the exception is always wrapped and tagged with an ID
        ' even when the entry is not written.
        Dim oMessageObject As MessageObject = NewMessageObject(MessageObject.LoggTypeEnum.LoggError, sErrorText, exError, pstep, LoggFileLevel >= LoggLevelEnum.Debugging, sUser)
        Dim exBase As Exception
        Dim sExText As String = ""
        Write(eLoggLevel, oMessageObject)
        ' After wrapping, exError.InnerException is the original exception, so the loop starts
        ' below it. sExText collects the messages of the exceptions below the original.
        If exError IsNot Nothing AndAlso exError.InnerException IsNot Nothing Then
            exBase = exError.InnerException.InnerException
            While exBase IsNot Nothing
                sExText &= Environment.NewLine & exBase.Message
                exBase = exBase.InnerException
            End While
        End If
        ' The box shows sErrorText, then the original exception's message, then each deeper inner
        ' message on its own line, e.g. an original A with inner B and C shows the text, A, B and
        ' C. When exError was Nothing, only sErrorText appears.
        Return MessageBox.Show(sErrorText & Environment.NewLine & oMessageObject.ErrorMessage & sExText,
                               sCaption, msgButtons, dicMessageIcons(eLoggLevel), defButton)
    End Function

End Class

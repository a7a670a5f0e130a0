Imports NLog

''' <summary>
''' Represents strongly named DataRow class.
''' </summary>
Partial Public Class CYNORIXBackgroundQueueDataRow
    Inherits CYNORIXDataRow

#Region "Public constants"

    ''' <summary>Id för jobbkö.</summary>
    Public Const COL_QUEUE_ID As String = "QueueID"
    ''' <summary>Namn på jobbkö</summary>
    Public Const COL_QUEUE_NAME As String = "QueueName"
    ''' <summary>Beskrivning av jobbkö</summary>
    Public Const COL_QUEUE_DESC As String = "QueueDesc"
    ''' <summary>Starttid/datum för jobbkö.</summary>
    Public Const COL_START_DATE_TIME As String = "StartDateTime"
    ''' <summary>Intervalltid för jobbkö</summary>
    Public Const COL_INTERVAL_TIME As String = "IntervalTime"
    ''' <summary>Tid/datum för senaste körning</summary>
    Public Const COL_LATEST_DATE_TIME As String = "LatestDateTime"
    ''' <summary>Tid i sekunder för senaste körning.</summary>
    Public Const COL_LATEST_EXEC_TIME As String = "LatestExecTime"
    ''' <summary>Tid/datum för nästa körning.</summary>
    Public Const COL_NEXT_DATE_TIME As String = "NextDateTime"
    ''' <summary>Tid/datum för stopp av jobbkö</summary>
    Public Const COL_STOP_DATE_TIME As String = "StopDateTime"
    ''' <summary>Prioritetskod för jobbkö (ej implementerad)</summary>
    Public Const COL_PRIORITY_CODE As String = "PriorityCode"

    ''' <summary>Verksamhetskoder för jobbkö</summary>
    Public Const COL_QUEUE_ACTIVITY_CODE As String = "QueueActivityCode"
    ''' <summary>Statuskod för jobbkö.</summary>
    Public Const COL_QUEUE_STATE_CODE As String = "QueueStateCode"
    ''' <summary>Felmeddelande</summary>
    Public Const COL_QUEUE_ERROR_TEXT As String = "QueueErrorText"

#End Region

#Region "Private local variables"

    ''' <summary>
    ''' Application logger som skriver till placering specifierad i "NLog.config".
    ''' </summary>
    Private _logger As Logger = LogManager.GetCurrentClassLogger()

#End Region

#Region "Public local variables"

    ''' <summary>Tick intervall i sekunder.</summary>
    Public dicTickIntervalSecs As New Dictionary(Of TickIntervalEnum, Long) From
        {{TickIntervalEnum.Once, 0}, {TickIntervalEnum.Minute, 60}, {TickIntervalEnum.Hour, 3600}, {TickIntervalEnum.Day, 86400}}

    ''' <summary>Intervall mode.</summary>
    Public dicIntervallMode As New Dictionary(Of IntervallModeEnum, String) From
        {{IntervallModeEnum.Once, ""}, {IntervallModeEnum.Minute, "m"}, {IntervallModeEnum.Hour, "H"},
         {IntervallModeEnum.Day, "d"}, {IntervallModeEnum.Week, "w"}, {IntervallModeEnum.Month, "M"}, {IntervallModeEnum.Year, "y"}}

    ''' <summary>Veckodagssättning.</summary>
    Public dicWeekDaySetting As New Dictionary(Of DayOfWeek, WeekDaySettingEnum) From
       {
          {DayOfWeek.Monday, WeekDaySettingEnum.Monday},
          {DayOfWeek.Tuesday, WeekDaySettingEnum.Tuesday},
          {DayOfWeek.Wednesday, WeekDaySettingEnum.Wednesday},
          {DayOfWeek.Thursday, WeekDaySettingEnum.Thursday},
          {DayOfWeek.Friday, WeekDaySettingEnum.Friday},
          {DayOfWeek.Saturday, WeekDaySettingEnum.Saturday},
          {DayOfWeek.Sunday, WeekDaySettingEnum.Sunday}
       }

    ''' <summary>Månadssättning.</summary>
    Public dicMonthSetting As New Dictionary(Of Integer, MonthSettingEnum) From
       {
          {1, MonthSettingEnum.January},
          {2, MonthSettingEnum.February},
          {3, MonthSettingEnum.Mars},
          {4, MonthSettingEnum.April},
          {5, MonthSettingEnum.May},
          {6, MonthSettingEnum.June},
          {7, MonthSettingEnum.July},
          {8, MonthSettingEnum.August},
          {9, MonthSettingEnum.September},
          {10, MonthSettingEnum.October},
          {11, MonthSettingEnum.November},
          {12, MonthSettingEnum.December}
       }

#End Region

    ''' <summary>Tick interval för jobbkö.</summary>
    Public Enum TickIntervalEnum As Short
        ''' <summary>Engångskörning.</summary>
        ''' <remarks>1 * 0 sec = 0 sec.</remarks>
        Once = 0
        ''' <summary>Tick intervall av 1 minut.</summary>
        ''' <remarks>60 * 1 sec = 60 sec.</remarks>
        Minute = 1
        ''' <summary>Tick intervall av 1 timme.</summary>
        ''' <remarks>60 * 60 sec = 3600 sec.</remarks>
        Hour = 2
        ''' <summary>Tick intervall av 1 dygn.</summary>
        ''' <remarks>24 * 3600 sec = 86400 sec.</remarks>
        Day = 3
    End Enum

    ''' <summary>Intervallt mode.</summary>
    Public Enum IntervallModeEnum As Short
        ''' <summary>Engångskörning.</summary>
        Once = 0
        ''' <summary>Minut.</summary>
        Minute = 1
        ''' <summary>Timme.</summary>
        Hour = 2
        ''' <summary>Dygn.</summary>
        Day = 3
        ''' <summary>Vecka.</summary>
        Week = 4
        ''' <summary>Månad.</summary>
        Month = 5
        ''' <summary>År.</summary>
        Year = 6
    End Enum

    ''' <summary>Sätter fält vilka dagar i veckan som en jobbkö skall köras.</summary>
    <Flags()>
    Public Enum WeekDaySettingEnum As Short
        ''' <summary>Alla dagar.</summary>
        Allways = 0
        ''' <summary>Måndag.</summary>
        Monday = 1
        ''' <summary>Tisdag.</summary>
        Tuesday = 2
        ''' <summary>Onsdag.</summary>
        Wednesday = 4
        ''' <summary>Torsdag.</summary>
        Thursday = 8
        ''' <summary>Fredag.</summary>
        Friday = 16
        ''' <summary>Lördag.</summary>
        Saturday = 32
        ''' <summary>Söndag.</summary>
        Sunday = 64
        ''' <summary>Alla arbetsdagar.</summary>
        WorkDays = 31
        ''' <summary>Helgen.</summary>
        Weekend = 96
        ''' <summary>Alla dagar i veckan.</summary>
        EveryDay = 127
    End Enum

    ''' <summary>Sätter fält vilka månader som en jobbkö skall köras.</summary>
    <Flags()>
    Public Enum MonthSettingEnum As Integer
        ''' <summary>Alla månader.</summary>
        Allways = 0
        ''' <summary>Januari.</summary>
        January = 1
        ''' <summary>Februari.</summary>
        February = 2
        ''' <summary>Mars.</summary>
        Mars = 4
        ''' <summary>April.</summary>
        April = 8
        ''' <summary>Maj.</summary>
        May = 16
        ''' <summary>Juni.</summary>
        June = 32
        ''' <summary>Juli.</summary>
        July = 64
        ''' <summary>Augusti.</summary>
        August = 128
        ''' <summary>September.</summary>
        September = 256
        ''' <summary>Oktober.</summary>
        October = 512
        ''' <summary>November.</summary>
        November = 1024
        ''' <summary>December.</summary>
        December = 2048
        ''' <summary>Varje månad på året.</summary>
        EveryMonth = 4095
    End Enum

#Region "Public properties"

    Public Property QueueID As Long
        Get
            ' Item returns Object, which is converted on return. A DBNull value throws
            ' InvalidCastException here rather than giving a default.
            Return Me.Item(COL_QUEUE_ID)
        End Get

        Set(ByVal Value As Long)
            Me.Item(COL_QUEUE_ID) = Value
        End Set
    End Property

    Public Property QueueName As String
        Get
            ' DBNull does not convert to String, so reading an empty name throws
            ' InvalidCastException.
            Return Me.Item(COL_QUEUE_NAME)
        End Get

        Set(ByVal Value As String)
            Me.Item(COL_QUEUE_NAME) = Value
        End Set
    End Property

    Public Property QueueDesc As String
        Get
            Return Me.Item(COL_QUEUE_DESC)
        End Get

        Set(ByVal Value As String)
            Me.Item(COL_QUEUE_DESC) = Value
        End Set
    End Property

    Public Property StartDateTime As Date
        Get
            Return Me.Item(COL_START_DATE_TIME)
        End Get

        Set(ByVal Value As Date)
            Me.Item(COL_START_DATE_TIME) = Value
        End Set
    End Property

    Public Property IntervalTime As Long
        Get
            Return Me.Item(COL_INTERVAL_TIME)
        End Get

        Set(ByVal Value As Long)
            Me.Item(COL_INTERVAL_TIME) = Value
        End Set
    End Property

    Public Property LatestDateTime As Date
        Get
            Return Me.Item(COL_LATEST_DATE_TIME)
        End Get

        Set(ByVal Value As Date)
            Me.Item(COL_LATEST_DATE_TIME) = Value
        End Set
    End Property

    Public Property LatestExecTime As Long
        Get
            Return Me.Item(COL_LATEST_EXEC_TIME)
        End Get

        Set(ByVal Value As Long)
            Me.Item(COL_LATEST_EXEC_TIME) = Value
        End Set
    End Property

    Public Property NextDateTime As Date
        Get
            Return Me.Item(COL_NEXT_DATE_TIME)
        End Get

        Set(ByVal Value As Date)
            Me.Item(COL_NEXT_DATE_TIME) = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is named StoppDateTime but reads and writes the StopDateTime column.
    ''' </summary>
    Public Property StoppDateTime As Date
        Get
            Return Me.Item(COL_STOP_DATE_TIME)
        End Get

        Set(ByVal Value As Date)
            Me.Item(COL_STOP_DATE_TIME) = Value
        End Set
    End Property

    Public Property PriorityCode As Threading.ThreadPriority
        Get
            ' The column is typed as ThreadPriority and defaults to Normal in InitClass.
            Return Me.Item(COL_PRIORITY_CODE)
        End Get

        Set(ByVal Value As Threading.ThreadPriority)
            Me.Item(COL_PRIORITY_CODE) = Value
        End Set
    End Property

    Public Property QueueActivityCode As Short
        Get
            Return Me.Item(COL_QUEUE_ACTIVITY_CODE)
        End Get

        Set(ByVal Value As Short)
            Me.Item(COL_QUEUE_ACTIVITY_CODE) = Value
        End Set
    End Property

    Public Property QueueStateCode As QueueStateChangedEventArgs.FiniteStateEnum
        Get
            ' The column is typed as the queue state and defaults to Unstarted in InitClass.
            Return Me.Item(COL_QUEUE_STATE_CODE)
        End Get

        Set(ByVal Value As QueueStateChangedEventArgs.FiniteStateEnum)
            Me.Item(COL_QUEUE_STATE_CODE) = Value
        End Set
    End Property

    Public Property QueueErrorText As String
        Get
            Return Me.Item(COL_QUEUE_ERROR_TEXT)
        End Get

        Set(ByVal Value As String)
            Me.Item(COL_QUEUE_ERROR_TEXT) = Value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A DataTable uses the DataRowBuilder constructor when it creates rows, e.g. through NewRow in
    ''' AddRow.
    ''' </summary>
    Public Sub New(ByVal rb As System.Data.DataRowBuilder)
        MyBase.New(rb)
    End Sub

#End Region

    ''' <summary>
    ''' Kontroll av fältvärden i rad.
    ''' </summary>
    ''' <param name="sColumnName">Namn på kolumn.</param>
    ''' <param name="oValue">Värde som skall kontrolleras.</param>
    ''' <returns>Felmeddelande eller tom sträng om inget fel.</returns>
    Protected Overrides Function CheckItem(ByVal sColumnName As String, ByRef oValue As Object) As String
        Dim sErrorText = ""

        Select Case sColumnName

            Case COL_QUEUE_ID
                ' CLng throws InvalidCastException when the value is DBNull or not numeric. Zero
                ' and negative ids are rejected, e.g. 0 gives the error text.
                If CLng(oValue) < 1 Then
                    sErrorText = "Värdet måste vara större än 0"
                End If

            Case Else
                ' All other columns use the base checks; an empty string from either branch means
                ' the value is accepted.
                sErrorText = MyBase.CheckItem(sColumnName, oValue)
        End Select

        Return sErrorText
    End Function

    Private _workThread As Threading.Thread = Nothing

    ''' <summary>Arbetstråd för jobbkö</summary>
    Friend Property workThread As Threading.Thread
        Get
            Return _workThread
        End Get
        Set(value As Threading.Thread)
            _workThread = value
        End Set
    End Property

    ''' <summary>
    ''' Startar jobbkörning.
    ''' </summary>
    ''' <param name="eState">Angivet state.</param>
    ''' <param name="eArgs">Status som skall förändras.</param>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Protected Overridable Sub DoStartWait(ByVal eState As QueueStateChangedEventArgs.FiniteStateEnum, ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)

        Try

            If Not IsNothing(workThread) Then
                ' Starting the thread comes before the state change, so a failed Start leaves the
                ' state as it was. A thread can be started only once; a second Start throws
                ' ThreadStateException.
                workThread.Start()
            End If

            ' Handled is set only after the base state change returns without an exception.
            MyBase.DoSetState(eState, eArgs)
            eArgs.Handled = True

        Catch ex As Exception

            ' Start failures are logged and then passed on to the caller.
            _logger.ErrorException("Fel vid start av bakgrundskö.", ex)

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Suspenderar jobbkörning.
    ''' </summary>
    ''' <param name="eState">Angivet state.</param>
    ''' <param name="eArgs">Status som skall förändras.</param>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Protected Overridable Sub DoSuspendPause(ByVal eState As QueueStateChangedEventArgs.FiniteStateEnum, ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)

        Try

            ' The state is recorded and Handled is set before the sleep, because nothing after the
            ' sleep runs until the sleeping thread is interrupted.
            MyBase.DoSetState(eState, eArgs)

            eArgs.Handled = True

            If workThread Is Threading.Thread.CurrentThread Then

                ' Only the worker thread itself sleeps here; another caller only records the state.
                ' Thread.Sleep(-1) blocks with no timeout until RunResume calls Thread.Interrupt on
                ' the worker. The interrupt then raises ThreadInterruptedException here, which the
                ' Catch below logs and rethrows.
                Threading.Thread.Sleep(-1)      'The most effective way to suspend working thread

            End If

        Catch ex As Exception

            _logger.ErrorException("Fel vid suspendering av bakgrundskö", ex)

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Kör eller återuppta jobbkörning.
    ''' </summary>
    ''' <param name="eState">Angivet state.</param>
    ''' <param name="eArgs">Status som skall förändras.</param>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Protected Overridable Sub DoRunResume(ByVal eState As QueueStateChangedEventArgs.FiniteStateEnum, ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)

        Try

            If Not IsNothing(workThread) Then

                ' Interrupt wakes a thread blocked in Sleep, Join or Wait by raising
                ' ThreadInterruptedException in it. If that thread is not blocked, the interrupt
                ' stays pending until it next blocks.
                workThread.Interrupt()      'Force slepping working thread to wake up

            End If

            ' The worker is woken before the state is recorded as Running.
            MyBase.DoSetState(eState, eArgs)

            eArgs.Handled = True

        Catch ex As Exception

            _logger.ErrorException("Fel vid körning av bakgrundskö", ex)

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Stoppa eller avbryta jobbkörning.
    ''' </summary>
    ''' <param name="eState">Angivet state.</param>
    ''' <param name="eArgs">Status som skall förändras.</param>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Protected Overridable Sub DoStopAbort(ByVal eState As QueueStateChangedEventArgs.FiniteStateEnum, ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)

        Try

            If Not IsNothing(workThread) Then
                ' This waits at most 100 ms for the worker to end by itself, then forces it with
                ' Abort, which raises ThreadAbortException inside the worker, and waits for it to
                ' end. Join on a thread that was never started throws ThreadStateException.
                If Not workThread.Join(100) Then
                    workThread.Abort()
                    workThread.Join()
                End If
            End If

            ' The state becomes Stopped only after the worker has ended. Any exception before
            ' this line leaves the recorded state unchanged.
            MyBase.DoSetState(eState, eArgs)

            eArgs.Handled = True

        Catch ex As Exception

            _logger.ErrorException("Fel vid stopp av bakgrundskö", ex)

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Bestämmer vad som skall ske, eller vilken metod som skall utföras vid specifik 
    ''' state-förändring för jobbkö
    ''' </summary>
    ''' <param name="eArgs">Innehåller aktuell state och önskad state såväl som vilken metod 
    ''' som bestämmer hur övergången till statet skall utföras.</param> 
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Protected Friend Overrides Sub FiniteStateMachine(ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)

        ' The dispatch uses the row's current state. An action that a state does not list matches
        ' no inner Case, so no Do method runs and eArgs.Handled is not set here. States this class
        ' does not list go to the base machine.
        Select Case CType(FiniteState, QueueStateChangedEventArgs.FiniteStateEnum)

            'Filed Created
            Case QueueStateChangedEventArgs.FiniteStateEnum.Unstarted

                Select Case eArgs.Action

                    'StateAction "1 - Klar att köra"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.StartWait
                        ' A new queue can only be made ready; it moves from Created to Waiting.
                        DoStartWait(QueueStateChangedEventArgs.FiniteStateEnum.Waiting, eArgs)

                End Select

                'Filed Waiting
            Case QueueStateChangedEventArgs.FiniteStateEnum.Waiting

                Select Case eArgs.Action

                    'StateAction "3 - Kör nu"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.RunResume
                        ' Run is accepted from Waiting and, further down, again from Running.
                        ' Repeating it while running interrupts the worker once more.
                        DoRunResume(QueueStateChangedEventArgs.FiniteStateEnum.Running, eArgs)

                    'StateAction "4 - Stoppa"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.StopAbort
                        ' A waiting queue can be stopped without ever running.
                        DoStopAbort(QueueStateChangedEventArgs.FiniteStateEnum.Stopped, eArgs)

                End Select

                'Filed Running
            Case QueueStateChangedEventArgs.FiniteStateEnum.Running

                Select Case eArgs.Action

                    'StateAction "2 - Pausa"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.SuspendPause
                        DoSuspendPause(QueueStateChangedEventArgs.FiniteStateEnum.Suspended, eArgs)

                    'StateAction "3 - Kör nu"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.RunResume
                        DoRunResume(QueueStateChangedEventArgs.FiniteStateEnum.Running, eArgs)

                    'StateAction "4 - Stoppa"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.StopAbort
                        DoStopAbort(QueueStateChangedEventArgs.FiniteStateEnum.Stopped, eArgs)

                End Select

                'Filed Suspended
            Case QueueStateChangedEventArgs.FiniteStateEnum.Suspended

                Select Case eArgs.Action

                    'StateAction "1 - Klar att köra"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.StartWait
                        ' Starting a suspended queue (Worker.StartWait after Worker.Suspend) resumes it.
                        DoRunResume(QueueStateChangedEventArgs.FiniteStateEnum.Running, eArgs)

                    'StateAction "4 - Stoppa"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.StopAbort
                        DoStopAbort(QueueStateChangedEventArgs.FiniteStateEnum.Stopped, eArgs)

                End Select

                'Filed Stopped
            Case QueueStateChangedEventArgs.FiniteStateEnum.Stopped

                Select Case eArgs.Action

                    'StateAction "1 - Klar att köra"
                    Case QueueStateChangedEventArgs.FiniteStateActionEnum.StartWait
                        ' A stopped queue accepts only StartWait, which returns it to Waiting;
                        ' other actions are ignored.
                        DoStartWait(QueueStateChangedEventArgs.FiniteStateEnum.Waiting, eArgs)

                End Select

            Case Else
                ' Only states outside the queue's own set reach the base state machine.
                MyBase.FiniteStateMachine(eArgs)

        End Select

    End Sub

#Region "Public function"

    ''' <summary>Starta jobbkörning.</summary>
    ''' <returns>True om förändringen har gått väl, annars false.</returns>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Public Function StartWait() As Boolean
        Return ChangeFiniteState(New CYNORIXFiniteStateChangedEventArgs(Me, QueueStateChangedEventArgs.FiniteStateActionEnum.StartWait, ""))
    End Function

    ''' <summary>Pausa jobbkörning.</summary>
    ''' <returns>True om förändringen har gått väl, annars false.</returns>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Public Function SuspendPause() As Boolean
        Return ChangeFiniteState(New CYNORIXFiniteStateChangedEventArgs(Me, QueueStateChangedEventArgs.FiniteStateActionEnum.SuspendPause, ""))
    End Function

    ''' <summary>Köra eller återuppta jobbkörning.</summary>
    ''' <returns>True om förändringen har gått väl, annars false.</returns>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Public Function RunResume() As Boolean
        Return ChangeFiniteState(New CYNORIXFiniteStateChangedEventArgs(Me, QueueStateChangedEventArgs.FiniteStateActionEnum.RunResume, ""))
    End Function

    ''' <summary>Stoppa eller avbryta jobbkörning.</summary>
    ''' <returns>True om förändringen har gått väl, annars false.</returns>
    ''' <remarks>
    ''' Dokumentationsnotering:
    ''' 
    ''' För att det skall vara möjligt att dokumentera individuella metoder enligt följande
    ''' struktur är det nödvändigt att alla rader dokumenteras.
    ''' 
    ''' </remarks>
    Public Function StopAbort() As Boolean
        Return ChangeFiniteState(New CYNORIXFiniteStateChangedEventArgs(Me, QueueStateChangedEventArgs.FiniteStateActionEnum.StopAbort, ""))
    End Function

#End Region

End Class

''' <summary>
''' Represents the strongly named DataTable class.
''' </summary>
Public Class CYNORIXBackgroundQueueDataTable
    Inherits CYNORIXDataTable(Of CYNORIXBackgroundQueueDataRow)

#Region "Public constants"

    ''' <summary>Tabell- och formulärnamn</summary>
    Public Const TXT_TABLENAME As String = "CYNORIXBackgroundQueue"

#End Region

#Region "Private local variables"

    ''' <summary>
    ''' Application logger som skriver till placering specifierad i "NLog.config".
    ''' </summary>
    Private Shared _logger As Logger = LogManager.GetCurrentClassLogger()

#End Region

#Region " Public properties"

    Public ReadOnly Property QueueIDColumn() As DataColumn
        Get
            ' The Columns indexer returns Nothing for an unknown name, so these getters return
            ' Nothing before InitClass has added the columns.
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_QUEUE_ID)
        End Get
    End Property

    Public ReadOnly Property QueueNameColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_QUEUE_NAME)
        End Get
    End Property

    Public ReadOnly Property QueueDescColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_QUEUE_DESC)
        End Get
    End Property

    Public ReadOnly Property StartDateTimeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_START_DATE_TIME)
        End Get
    End Property

    Public ReadOnly Property IntervalTimeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_INTERVAL_TIME)
        End Get
    End Property

    Public ReadOnly Property LatestDateTimeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_LATEST_DATE_TIME)
        End Get
    End Property

    Public ReadOnly Property LatestExecTimeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_LATEST_EXEC_TIME)
        End Get
    End Property

    Public ReadOnly Property NextDateTimeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_NEXT_DATE_TIME)
        End Get
    End Property

    Public ReadOnly Property StoppDateTimeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_STOP_DATE_TIME)
        End Get
    End Property

    ''' <summary>
    ''' Despite its name, this returns the PriorityCode column.
    ''' </summary>
    Public ReadOnly Property PropertyCodeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_PRIORITY_CODE)
        End Get
    End Property

    Public ReadOnly Property QueueActivityCodeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_QUEUE_ACTIVITY_CODE)
        End Get
    End Property

    Public ReadOnly Property QueueStateCodeColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_QUEUE_STATE_CODE)
        End Get
    End Property

    Public ReadOnly Property QueueErrorTextColumn() As DataColumn
        Get
            Return Columns(CYNORIXBackgroundQueueDataRow.COL_QUEUE_ERROR_TEXT)
        End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        ' The dataset looks this table up by TXT_TABLENAME, so the name must stay equal to that
        ' constant.
        MyBase.New(TXT_TABLENAME)
    End Sub

    Protected Sub New(ByVal table As DataTable)
        MyBase.New(table)
    End Sub

    ''' <summary>
    ''' DataTable deserialization calls this constructor.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                      ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#End Region

    Public Function AddRow(ByVal QueueID As Long,
                              ByVal QueueName As String,
                              ByVal QueueDesc As String,
                              ByVal StartDateTime As Date,
                              ByVal IntervalTime As Long,
                              ByVal LatestDateTime As Date,
                              ByVal LatestExecTime As Long,
                              ByVal NextDateTime As Date,
                              ByVal StopDateTime As Date,
                              ByVal PriorityCode As Integer,
                              ByVal QueueActivityCode As Short,
                              ByVal QueueStateCode As Integer,
                              ByVal QueueErrorText As String) As CYNORIXBackgroundQueueDataRow

        ' Both timestamps come from Date.Now and fill the two trailing values of the row. They may
        ' differ by a few ticks.
        Dim dtCreatedDate As Date = Date.Now
        Dim dtRevisionDate As Date = Date.Now

        Dim rowCYNORIXBackgroundQueue As CYNORIXBackgroundQueueDataRow = CType(NewRow(), CYNORIXBackgroundQueueDataRow)

        ' ItemArray assigns by position, so the values must follow the column order built in
        ' InitClass. The array holds fifteen values against the thirteen columns added there. The
        ' table must therefore have two more columns after them, or the assignment throws
        ' ArgumentException.
        rowCYNORIXBackgroundQueue.ItemArray = New Object() {QueueID, QueueName, QueueDesc, StartDateTime, IntervalTime, LatestDateTime, LatestExecTime,
                                                        NextDateTime, StopDateTime, PriorityCode, QueueActivityCode, QueueStateCode, QueueErrorText, dtCreatedDate, dtRevisionDate}
        ' The primary key constraint is enforced here, so a QueueID that is already in the table
        ' throws ConstraintException.
        Rows.Add(rowCYNORIXBackgroundQueue)

        Return rowCYNORIXBackgroundQueue

    End Function

    Public Overloads Function FindRow(ByVal QueueID As Long) As CYNORIXBackgroundQueueDataRow

        ' Rows.Find needs the primary key set up in InitClass and returns Nothing when no row has
        ' this QueueID.
        Return CType(Rows.Find(New Object() {QueueID}), CYNORIXBackgroundQueueDataRow)

    End Function

    Protected Overrides Sub InitClass()

        Try

            Dim QueueIDColumn As DataColumn

            'Key field,  Not Null
            QueueIDColumn = New CYNORIXSequenceCounterColumn(CYNORIXBackgroundQueueDataRow.COL_QUEUE_ID, "Jobbkö ID", GetType(Long), 1, 1)
            Columns.Add(QueueIDColumn)
            ' The True argument makes QueueID the table's primary key, which FindRow relies on.
            ' The column must be added before the constraint that refers to it.
            Constraints.Add(New UniqueConstraint("PK_CYNORIXBackgroundQueue", New DataColumn() {QueueIDColumn}, True))

            ' From here on the columns are added in the order AddRow's ItemArray expects.
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_QUEUE_NAME, "Jobbkö namn", GetType(String), 30, , False, True, True, False, True, CYNORIXDataRow.OrderByEnum.Asc))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_QUEUE_DESC, "Jobbkö beskrivning", GetType(String), 100))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_START_DATE_TIME, "Start datum/tid", GetType(Date)))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_INTERVAL_TIME, "Intervall datum/tid", GetType(Long)))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_LATEST_DATE_TIME, "Senaste datum/tid", GetType(Date)))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_LATEST_EXEC_TIME, "Senaste exekveringstid", GetType(Long)))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_NEXT_DATE_TIME, "Nästa datum/tid", GetType(Date)))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_STOP_DATE_TIME, "Stopp datum/tid", GetType(Date)))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_PRIORITY_CODE, "Prioritetskod", GetType(Threading.ThreadPriority), , Threading.ThreadPriority.Normal))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_QUEUE_ACTIVITY_CODE, "Aktivitetskod", GetType(Short)))
            Columns.Add(New CYNORIXFiniteStateColumn(CYNORIXBackgroundQueueDataRow.COL_QUEUE_STATE_CODE, "Statuskod", GetType(QueueStateChangedEventArgs.FiniteStateEnum), QueueStateChangedEventArgs.FiniteStateEnum.Unstarted))
            Columns.Add(New CYNORIXDataColumn(CYNORIXBackgroundQueueDataRow.COL_QUEUE_ERROR_TEXT, "Felmeddelande", GetType(String), 250))

            ' The base initialisation runs after all queue columns and the key exist.
            MyBase.InitClass()

        Catch ex As Exception
            _logger.ErrorException("Fel vid initiering av tabell CYNORIXBackgroundQueue.", ex)
            ' The exception is logged and then passed on to the caller, so initialisation failures
            ' are not hidden.
            Throw ex
        End Try
    End Sub

End Class

Imports NLog
Imports System.Threading

''' <summary>
''' Runs one background queue on its own thread. drRow must be assigned before StartWait, Suspend
''' or DoWork, because they dereference it immediately.
''' </summary>
Public Class Worker
    #Region "Datadeklarationer"
    ' Logger
    Private _logger As Logger = LogManager.GetCurrentClassLogger()

    Dim sServiceFileName As String
    Dim workThread As Thread = Nothing
    Dim bStop As Boolean = False
    Dim intRandom As New Random(Now.Millisecond)
    Dim iTick As Integer
    Dim eAction As QueueStateChangedEventArgs.FiniteStateActionEnum = QueueStateChangedEventArgs.FiniteStateActionEnum.None
    Public Property drRow As CYNORIXBackgroundQueueDataRow

    #Region "Egenskaper"
    'ServiceFile
    Public Property ServiceFileName As String
        Get
            Return sServiceFileName
        End Get
        Set(value As String)
            sServiceFileName = value
        End Set
    End Property

    Dim _service As Object
    Private Property service As Object
        Get
            Return _service
        End Get
        Set(value As Object)
            _service = value
        End Set
    End Property
    #End Region 'Egenskaper
    #End Region ' Datadeklarationer

    #Region "Funktioner"
    #Region "Publika funktioner"
    ''' <summary>
    ''' The thread object is created only while workThread is Nothing, so repeated calls reuse the
    ''' existing one.
    ''' </summary>
    Public Sub StartWait()
        If workThread Is Nothing Then
            workThread = New Thread(AddressOf DoWork)
        End If
        drRow.workThread = workThread
        drRow.StartWait()
    End Sub

    Public Sub Suspend()
        drRow.SuspendPause()
    End Sub

    ''' <summary>
    ''' Skall köra i ny tråd och bearbeta data
    ''' </summary>
    Public Sub DoWork()
        Try
            ' Talar om vilka åtgärder som skall ske på kön
            drRow.FiniteStateMachine(New CYNORIXFiniteStateChangedEventArgs(drRow, eAction, ""))

            bStop = False

            ' Spara tråden för att det är farligt att ta reda på den varje gång!
            workThread = Thread.CurrentThread
            ' The thread takes the queue name, so the log lines below identify which queue they
            ' refer to.
            workThread.Name = drRow.QueueName

            ' Logga att tråden startas
            _logger.Info("Bakgrundskön " + workThread.Name + " startades")

            ' A 60000 ms (one minute) wait. An Abort from StopWork during this wait ends in the
            ' ThreadAbortException handler.
            System.Threading.Thread.Sleep(60000)
        Catch ex As ThreadAbortException
            ' Genom StopWork avbryts tråden vilket kastar denna exception
            _logger.Info("Bakgrundskö " + workThread.Name + " stoppades normalt")
            Thread.ResetAbort()
        Catch ex As ThreadInterruptedException
        Catch ex As Exception
            ' Tråden avslutar med exception
            _logger.ErrorException("Fel vid körning av bakgrundskö " + workThread.Name, ex)
        End Try

        ' Clearing the field lets the next StartWait create a fresh thread object.
        workThread = Nothing
        GC.Collect()
    End Sub

    Public Sub StopWork()
        Try
            bStop = True

            ' Gives the thread up to 100 ms to end by itself before aborting it. Join on a thread
            ' that was never started throws ThreadStateException, which the catch below logs.
            If workThread IsNot Nothing AndAlso Not workThread.Join(100) Then
                workThread.Abort()
            End If
        Catch ex As Exception
            _logger.ErrorException("Fel i CYNORIXOfflineService::StopWork: ", ex)
        End Try
    End Sub
    #End Region 'Publika funktioner
    #End Region ' Funktioner
End Class

Imports System.Threading
Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports RennoRen.Helpers
Imports Xunit
Imports Xunit.Abstractions
Imports QueueState = RennoRen.Helpers.QueueStateChangedEventArgs.FiniteStateEnum

''' <summary>
''' Tests in this collection run one at a time, since they change the process-wide log configuration
''' and start queue threads.
''' </summary>
<CollectionDefinition("Queue threads", DisableParallelization:=True)>
Public Class QueueThreadsCollection
End Class

<Collection("Queue threads")>
Public Class WorkerTests
    Private ReadOnly _output As ITestOutputHelper

    Public Sub New(output As ITestOutputHelper)
        _output = output
    End Sub

    ''' <summary>
    ''' Polls the in-memory log every 20 ms until at least iCount lines contain the text, returning
    ''' False after 5 seconds. The worker logs from its own thread, so a single check could come too
    ''' early.
    ''' </summary>
    Private Shared Function CountLog(log As MemoryTarget, sText As String, iCount As Integer) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do Until log.Logs.Where(Function(l) l.Contains(sText)).Count() >= iCount
            If sw.ElapsedMilliseconds > 5000 Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>A log that takes its time, so an aborted worker takes a while to end.</summary>
    Private Class SlowTarget
        Inherits Target
        Protected Overrides Sub Write(logEvent As LogEventInfo)
            Thread.Sleep(300)
        End Sub
    End Class

    <Fact>
    Public Sub WorkerRunsTheQueueOnItsOwnThread()
        ' The layout puts the thread name first, so the expected lines also show that the worker
        ' thread is named after the queue, Export.
        Dim log As New MemoryTarget("queue") With {.Layout = "${threadname}|${logger}|${message}"}
        ' The previous configuration is saved and put back in Finally, because
        ' LogManager.Configuration is shared by all tests.
        Dim previous = LogManager.Configuration
        Dim cfg As New LoggingConfiguration()
        cfg.AddRuleForAllLevels(log)
        LogManager.Configuration = cfg
        Try
            Dim ds As New CYNORIXBackgroundQueueDataSet()
            Dim row = ds.CYNORIXBackgroundQueue.AddRow(1, "Export", "", Now, 60, Now, 0, Now, Now, ThreadPriority.Normal, 0, QueueState.Unstarted, "")
            Dim w As New Worker With {.drRow = row}

            ' After StartWait the row is Waiting and the start message is logged from the worker
            ' thread.
            w.StartWait()
            Assert.Equal(QueueState.Waiting, row.QueueStateCode)
            Assert.True(CountLog(log, "Export|RennoRen.Helpers.Worker|Bakgrundskön Export startades", 1))
            w.StopWork()
            Assert.True(CountLog(log, "Export|RennoRen.Helpers.Worker|Bakgrundskö Export stoppades normalt", 1))

            ' After a stop the worker gives the row a fresh thread; RunResume wakes it and it ends.
            row.StopAbort()
            w.StartWait()
            Assert.True(CountLog(log, "Bakgrundskön Export startades", 2))
            row.RunResume()
            ' Gives the woken thread time to run before it is aborted.
            Thread.Sleep(200)
            row.StopAbort()
            Assert.Equal(QueueState.Stopped, row.QueueStateCode)
            ' Only the earlier StopWork logged a normal stop; the abort ends the second run
            ' without that message.
            Assert.Equal(1, log.Logs.Where(Function(l) l.Contains("stoppades")).Count())
        Finally
            LogManager.Configuration = previous
            For Each l In log.Logs
                _output.WriteLine(l)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub QueueStoppedWhileItsWorkerSleepsStartsAgainAtOnce()
        Dim log As New MemoryTarget()
        Dim previous = LogManager.Configuration
        Dim cfg As New LoggingConfiguration()
        cfg.AddRuleForAllLevels(log)
        ' Every event also goes to SlowTarget, so each log write on the worker thread takes 300 ms
        ' and the second StartWait below is called while the old worker is still busy.
        cfg.AddRuleForAllLevels(New SlowTarget())
        LogManager.Configuration = cfg
        Try
            Dim row = New CYNORIXBackgroundQueueDataSet().CYNORIXBackgroundQueue.AddRow(1, "Export", "", Now, 60, Now, 0, Now, Now, ThreadPriority.Normal, 0, QueueState.Unstarted, "")
            Dim w As New Worker With {.drRow = row}
            w.StartWait()
            Assert.True(CountLog(log, "startades", 1))
            row.StopAbort()
            w.StartWait()
            ' StartWait returns with the row Waiting again, without first waiting for the old
            ' worker to end.
            Assert.Equal(QueueState.Waiting, row.QueueStateCode)
            Assert.True(CountLog(log, "startades", 2))
            row.StopAbort()
        Finally
            LogManager.Configuration = previous
        End Try
    End Sub

    <Fact>
    Public Sub SuspendPausesTheRunningQueueAndReturns()
        Dim row = New CYNORIXBackgroundQueueDataSet().CYNORIXBackgroundQueue.AddRow(1, "Export", "", Now, 60, Now, 0, Now, Now, ThreadPriority.Normal, 0, QueueState.Unstarted, "")
        Dim w As New Worker With {.drRow = row}
        w.StartWait()
        row.RunResume()

        ' Suspend runs on a pool task, so a hang fails the test after 5 seconds instead of
        ' blocking it.
        Assert.True(Task.Run(AddressOf w.Suspend).Wait(5000))
        Assert.Equal(QueueState.Suspended, row.QueueStateCode)
        ' Stops the queue so its thread does not outlive the test.
        row.StopAbort()
    End Sub
End Class

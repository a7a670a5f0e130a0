Imports System.Threading
Imports RennoRen.Helpers
Imports Xunit
Imports QueueState = RennoRen.Helpers.QueueStateChangedEventArgs.FiniteStateEnum

''' <summary>
''' Exercises the background queue table and row: storing rows and finding them by key, stepping
''' through queue states, rejecting actions a state does not allow, and failing table
''' initialisation.
''' </summary>
Public Class BackgroundQueueTests

    ''' <summary>
    ''' Creating the row through NewRow yields the table's own row type; only the name is set, so
    ''' every other column keeps its default before the row is added.
    ''' </summary>
    Private Shared Function NewQueueRow(tb As CYNORIXBackgroundQueueDataTable, sName As String) As CYNORIXBackgroundQueueDataRow
        Dim row = CType(tb.NewRow(), CYNORIXBackgroundQueueDataRow)
        row.QueueName = sName
        tb.Rows.Add(row)
        Return row
    End Function

    <Fact>
    Public Sub QueuesAreStoredAndFoundWithTheirScheduleLists()
        Dim ds As New CYNORIXBackgroundQueueDataSet()
        Dim tb = ds.CYNORIXBackgroundQueue
        Dim dStart = New Date(2026, 1, 5, 2, 0, 0)
        tb.AddRow(7, "Export", "Nattlig export", dStart, 3600, dStart, 12, dStart.AddHours(1), dStart.AddYears(1),
                  ThreadPriority.AboveNormal, 2, QueueState.Unstarted, "")

        ' Key 7 is the first value given to AddRow above.
        Dim row = tb.FindRow(7)
        Assert.Equal("Export", row.QueueName)
        Assert.Equal(dStart.AddHours(1), row.NextDateTime)
        Assert.Equal(ThreadPriority.AboveNormal, row.PriorityCode)
        Assert.Equal(QueueState.Unstarted, row.QueueStateCode)
        Assert.Null(tb.FindRow(8))
        ' A second row with key 7 breaks the table's unique key, so AddRow throws instead of
        ' adding it.
        Assert.Throws(Of ConstraintException)(Sub() tb.AddRow(7, "Igen", "", dStart, 0, dStart, 0, dStart, dStart, 2, 0, 0, ""))
    End Sub

    <Fact>
    Public Sub NewQueueStepsThroughItsStates()
        Dim tb As New CYNORIXBackgroundQueueDataTable()
        Dim row = NewQueueRow(tb, "Export")
        Dim lChanged As New List(Of QueueState)
        AddHandler row.FiniteStateChanged, Sub(e) lChanged.Add(CType(e.FiniteState, QueueState))

        Assert.Equal(QueueState.Unstarted, row.QueueStateCode)
        Assert.True(row.StartWait())
        Assert.True(row.RunResume())
        Assert.True(row.StopAbort())
        Assert.True(row.StartWait())
        ' Each successful action raises exactly one change event, so four actions give four states
        ' in order.
        Assert.Equal("Waiting Running Stopped Waiting", String.Join(" ", lChanged))
        Assert.Equal(QueueState.Waiting, row.QueueStateCode)
    End Sub

    <Fact>
    Public Sub RunningQueueIsSuspendedAndResumed()
        Dim row = NewQueueRow(New CYNORIXBackgroundQueueDataTable(), "Export")
        row.StartWait()
        row.RunResume()

        Assert.True(row.SuspendPause())
        Assert.Equal(QueueState.Suspended, row.QueueStateCode)
        ' StartWait from Suspended returns to Running rather than Waiting, so the same action
        ' leads to different states depending on the current one.
        Assert.True(row.StartWait())
        Assert.Equal(QueueState.Running, row.QueueStateCode)
    End Sub

    <Fact>
    Public Sub ActionTheStateDoesNotAllowRaisesFiniteStateErrorAndThrows()
        Dim tb As New CYNORIXBackgroundQueueDataTable()
        Dim row = NewQueueRow(tb, "Export")
        Dim iErrors = 0
        AddHandler row.FiniteStateError, Sub(e) iErrors += 1

        ' RunResume is not allowed on an Unstarted row: it throws, raises FiniteStateError once,
        ' leaves the state as it was and records the reason in RowError.
        Assert.Throws(Of ApplicationException)(Sub() row.RunResume())
        Assert.Equal(1, iErrors)
        Assert.Equal(QueueState.Unstarted, row.QueueStateCode)
        Assert.Contains("saknar åtgärd", row.RowError)
    End Sub

    Private Class QueueTableWithTakenName
        Inherits CYNORIXBackgroundQueueDataTable
        Protected Overrides Sub InitClass()
            ' Using the queue name column's name first makes the base InitClass fail when it adds
            ' its own column of that name.
            Columns.Add(CYNORIXBackgroundQueueDataRow.COL_QUEUE_NAME)
            MyBase.InitClass()
        End Sub
    End Class

    <Fact>
    Public Sub TableInitFailureIsPassedOnAsItself()
        Assert.Throws(Of DuplicateNameException)(Function() New QueueTableWithTakenName())
    End Sub

End Class

Imports RennoRen.Helpers
Imports Xunit

Namespace TypedData

    Public Class FiniteStateTests

        <Fact>
        Public Sub AllowedActionsMoveTheRowAndRaiseFiniteStateChanged()
            Dim table As New OrderDataTable()
            Dim row = CType(table.AddNewRow(), OrderDataRow)
            Dim seen As New List(Of OrderState)
            ' Each raised event is checked and its new state recorded, so the order of transitions
            ' can be asserted.
            AddHandler row.FiniteStateChanged, Sub(e)
                                                   Assert.True(e.StateChanged)
                                                   Assert.Same(row, e.Row)
                                                   seen.Add(CType(e.FiniteState, OrderState))
                                               End Sub
            ' Send moves the row from Created to Sent, then Close moves it from Sent to Closed;
            ' each step returns True and raises the event once.
            Assert.True(row.ChangeFiniteState(OrderAction.Send))
            Assert.True(row.ChangeFiniteState(OrderAction.Close))
            Assert.Equal(New OrderState() {OrderState.Sent, OrderState.Closed}, seen.ToArray())
            ' The State column holds the state as its Integer value.
            Assert.Equal(CInt(OrderState.Closed), row("State"))
        End Sub

        <Fact>
        Public Sub TableChangesARowsStateAndRaisesItsOwnEvent()
            Dim table As New OrderDataTable()
            Dim row = CType(table.AddNewRow(), OrderDataRow)
            Dim seen As New List(Of Object)
            AddHandler table.CYNORIXRowFiniteStateChanged, Sub(sender, e) seen.Add(e.Row)
            ' The table variant takes event args carrying the row and the action, then raises its
            ' own event with that row.
            table.ChangeFiniteState(New CYNORIXFiniteStateChangedEventArgs(row, OrderAction.Send))
            Assert.Equal(New Object() {row}, seen.ToArray())
            Assert.Equal(OrderState.Sent, CType(row.FiniteState, OrderState))
        End Sub

        <Fact>
        Public Sub ActionTheStateDoesNotAllowThrowsRaisesFiniteStateErrorAndKeepsTheState()
            Dim table As New OrderDataTable()
            Dim row = CType(table.AddNewRow(), OrderDataRow)
            Dim errors As New List(Of CYNORIXFiniteStateChangedEventArgs)
            AddHandler row.FiniteStateError, Sub(e) errors.Add(e)
            ' Any FiniteStateChanged call fails the test.
            AddHandler row.FiniteStateChanged, Sub(e) Assert.Fail("no change expected")

            Dim ex = Assert.Throws(Of ApplicationException)(Function() row.ChangeFiniteState(OrderAction.Close))
            ' The message gives the action by number, the state by name and the row's type name.
            Assert.Equal("Händelsen 2 saknar åtgärd vid status Created för rader av typen OrderDataRow.", ex.Message)
            ' The same text is left on the row as its RowError.
            Assert.Equal(ex.Message, row.RowError)
            Assert.Single(errors)
            ' FiniteStateError fires once with StateChanged False, and the row stays Created.
            Assert.False(errors(0).StateChanged)
            Assert.Equal(OrderState.Created, CType(row.FiniteState, OrderState))
        End Sub

    End Class

End Namespace

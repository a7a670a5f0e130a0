Imports System.Data
Imports RennoRen.Helpers
Imports RennoRen.Helpers.Tests.InvoiceDataSetTableAdapters
Imports Xunit

<Collection("Database")>
Public Class SequenceCounterTests

    <Fact>
    Public Sub J10_NewInvoicesGetDistinctNumbersFromTheCounterTable()
        Shop.NewDatabase()
        Dim ta As New InvoiceTableAdapter
        ' Seeds the counter row for the invoice number sequence by hand. The assertions below
        ' expect the saved rows to carry the numbers 1 to 5 and the counter to end at 5.
        ta.ExecuteNonQuery("INSERT INTO [CYNORIXSequenceCounter] VALUES ('Invoice.InvoiceNo', 2, 1, '2024-01-01 00:00:00', NULL)")
        Dim invoices As New InvoiceDataTable
        ta.Fill(invoices)
        For Each id As Integer In {12, 13}
            Dim row As DataRow = invoices.NewRow()
            ' InvoiceNo is left unset, so the numbers are filled in from the counter while Update
            ' saves the rows.
            row("InvoiceId") = id : row("CustomerId") = 1 : row("Amount") = 10.0
            invoices.Rows.Add(row)
        Next
        ' Update returns the count of rows written, two here.
        Assert.Equal(2, ta.Update(invoices))
        Dim row14 As DataRow = invoices.NewRow()
        row14("InvoiceId") = 14 : row14("CustomerId") = 2
        invoices.Rows.Add(row14)
        ' A second save continues from where the first left off, so invoice 14 gets the number
        ' after 13's.
        ta.Update(invoices)

        Assert.Equal({1L, 2L, 3L, 4L, 5L}, New InvoiceTableAdapter().GetData().Rows.Cast(Of DataRow).Select(Function(r) CLng(r("InvoiceNo"))).ToArray())
        Assert.Equal(5L, ta.ExecuteScalar("SELECT [CounterValue] FROM [CYNORIXSequenceCounter] WHERE [SequenceName] = 'Invoice.InvoiceNo'"))
    End Sub

    <Fact>
    Public Sub GetNextSequenceCounter_StartsANewSequence_OrContinuesFromTheColumnsMaximum()
        Shop.NewDatabase()
        Dim ta As New InvoiceTableAdapter
        Dim column As CYNORIXSequenceCounterColumn = New InvoiceDataTable().SequenceColumn
        Dim stepValue As Integer
        ' Asking for three numbers returns the first one, 1, sets the step to 1 and leaves the
        ' counter at 3, the last number reserved.
        Assert.Equal(1L, CYNORIXSequenceCounter.GetNextSequenceCounter(ta, column, 3, stepValue))
        Assert.Equal(1, stepValue)
        Assert.Equal(3L, ta.ExecuteScalar("SELECT [CounterValue] FROM [CYNORIXSequenceCounter] WHERE [SequenceName] = 'Invoice.InvoiceNo'"))

        ta.ExecuteNonQuery("UPDATE [Invoice] SET [InvoiceNo] = 40 WHERE [InvoiceId] = 11")
        ' With the last argument True, the next number follows the column's largest stored value:
        ' 40 gives 41, not the counter's next value.
        Assert.Equal(41L, CYNORIXSequenceCounter.GetNextSequenceCounter(ta, column, 1, stepValue, True))
    End Sub

    <Fact>
    Public Sub TwoThreadsDrawingAtOnceGetDistinctNumbers()
        Shop.NewDatabase()
        Dim column As CYNORIXSequenceCounterColumn = New InvoiceDataTable().SequenceColumn
        Dim numbers As New Concurrent.ConcurrentBag(Of Long)
        ' Each task creates its own adapter, so the two tasks draw through separate instances
        ' against the same counter row.
        Dim draw As Action = Sub()
                                 Dim ta As New InvoiceTableAdapter
                                 Dim stepValue As Integer
                                 For i = 1 To 100
                                     numbers.Add(CYNORIXSequenceCounter.GetNextSequenceCounter(ta, column, 1, stepValue))
                                 Next
                             End Sub
        Assert.True(Threading.Tasks.Task.WaitAll({Threading.Tasks.Task.Run(draw), Threading.Tasks.Task.Run(draw)}, 30000))
        ' 200 distinct values from 2 × 100 draws means no number was handed out twice.
        Assert.Equal(200, numbers.Distinct().Count())
    End Sub

End Class

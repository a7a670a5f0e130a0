Imports System.Collections.Specialized
Imports System.Data
Imports RennoRen.Helpers
Imports Xunit

Namespace TypedData

    Public Class TableRowTests

        ''' <summary>
        ''' Turns alternating names and values into an ordered dictionary, keeping the order given.
        ''' The argument count must be even, since each name is followed by its value.
        ''' </summary>
        Private Shared Function Values(ParamArray pairs As Object()) As OrderedDictionary
            Dim dic As New OrderedDictionary()
            For i As Integer = 0 To pairs.Length - 1 Step 2
                dic.Add(pairs(i), pairs(i + 1))
            Next
            Return dic
        End Function

        <Fact>
        Public Sub TypedTableAddsDateAndRowIndexColumnsAndNumbersNewRows()
            Dim table As New OrderDataTable()
            Dim names = table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
            ' The six declared columns come first, then the date and row index columns that the
            ' base table adds.
            Assert.Equal({"Id", "Customer", "Amount", "Shipped", "State", "Total", "CreatedDate", "RevisionDate", "RowIndexNumber"}, names)
            Assert.True(table.CreatedDateColumn.CreatedDate)
            Assert.True(table.RevisionDateColumn.RevisionDate)
            ' The row index column is mapped as Hidden, so it is left out of XML output.
            Assert.Equal(MappingType.Hidden, table.RowIndexNumberColumn.ColumnMapping)
            ' FiniteStateColumn is the column declared as CYNORIXFiniteStateColumn.
            Assert.Same(table.Columns("State"), table.FiniteStateColumn)

            Dim first = table.AddNewRow()
            Dim second = table.AddNewRow()
            Assert.IsType(Of OrderDataRow)(first)
            ' The auto-increment column numbers new rows from 1, one at a time.
            Assert.Equal({1, 2}, {first("Id"), second("Id")})
            Assert.Equal("Okänd", first("Customer"))
            Assert.Equal(OrderState.Created, CType(first.FiniteState, OrderState))
            Assert.Equal(2, table.Count)
        End Sub

        <Fact>
        Public Sub FindRowByKeyValuesOrNamedKeys()
            Dim table As New OrderDataTable()
            table.AddNewRow()
            Dim row = table.AddNewRow()
            Assert.Same(row, table.FindRow(New Object() {2}))
            ' Named values are matched on the key column only; the Customer value plays no part in
            ' the lookup.
            Assert.Same(row, table.FindRow(Values("Customer", "x", "Id", 2)))
            Assert.Null(table.FindRow(New Object() {9}))
            ' Without a value for the key Id the lookup throws, and the message names the missing
            ' key.
            Dim ex = Assert.Throws(Of ArgumentException)(Function() table.FindRow(Values("Customer", "x")))
            Assert.Contains("nyckel Id", ex.Message)
            ' No keys at all reach Rows.Find with an empty array, which throws.
            Assert.Throws(Of ArgumentException)(Function() table.FindRow(New OrderedDictionary()))
        End Sub

        <Fact>
        Public Sub UpdateRowWritesChangedValuesSkipsEqualOnesAndKeepsRejectedOnes()
            Dim table As New OrderDataTable()
            Dim row = table.AddNewRow()
            ' A null field is compared as text, so a value is written there.
            table.UpdateRow(row, Values("Shipped", "2019-05-06"))
            Assert.Equal(New Date(2019, 5, 6), row("Shipped"))
            row("Amount") = 5D
            row("Shipped") = New Date(2020, 1, 2)
            ' Accepting the changes makes the row Unchanged, so the next step can show whether
            ' UpdateRow modified it.
            table.AcceptChanges()

            ' Equal values (compared as text, dates parsed) leave the row untouched.
            table.UpdateRow(row, Values("Amount", "5", "Shipped", "2020-01-02", "NoSuchColumn", "x"))
            Assert.Equal(DataRowState.Unchanged, row.RowState)

            table.UpdateRow(row, Values("Customer", "Kalle", "Shipped", "2021-03-04"))
            Assert.Equal("Kalle", row("Customer"))
            Assert.Equal(New Date(2021, 3, 4), row("Shipped"))
            Assert.Equal(DataRowState.Modified, row.RowState)

            ' The row's CheckItem refuses a negative amount: the error is set and the old value stays.
            table.UpdateRow(row, Values("Amount", -1D))
            Assert.Equal(5D, row("Amount"))
            Assert.Equal("Beloppet får inte vara negativt.", row.GetColumnError("Amount"))
        End Sub

        <Fact>
        Public Sub ValidateItemSetsColumnErrorsForBrokenRules()
            Dim table As New OrderDataTable()
            Dim row = table.AddNewRow()
            ' "Alldeles för långt" has 18 characters, over the column's limit of 10, so the error
            ' is set and the default stays.
            table.UpdateRow(row, Values("Customer", "Alldeles för långt"))
            Assert.Equal("Värdet får bara innehålla 10 tecken.", row.GetColumnError("Customer"))
            Assert.Equal("Okänd", row("Customer"))

            ' An empty text is refused too, with its own message.
            table.UpdateRow(row, Values("Customer", ""))
            Assert.Equal("Värdet måste innehålla minst ett tecken.", row.GetColumnError("Customer"))

            ' A null for a non-null column takes the column default instead of an error.
            table.UpdateRow(row, Values("Customer", "Kalle"))
            table.UpdateRow(row, Values("Customer", Nothing))
            ' An empty column error means the row has no error for that column.
            Assert.Equal("", row.GetColumnError("Customer"))
            Assert.Equal("Okänd", row("Customer"))

            ' Text that is not a date is refused on a date column.
            row("Shipped") = New Date(2020, 1, 1)
            table.UpdateRow(row, Values("Shipped", "inte ett datum"))
            Assert.NotEqual("", row.GetColumnError("Shipped"))
            Assert.Equal(New Date(2020, 1, 1), row("Shipped"))

            ' A column without a maximum length takes text of any length.
            Dim invoices As New InvoiceDataTable()
            Dim invoice = invoices.AddNewRow()
            invoices.UpdateRow(invoice, Values("Customer", "Kalle"))
            Assert.Equal("", invoice.GetColumnError("Customer"))
            Assert.Equal("Kalle", invoice("Customer"))
        End Sub

        <Fact>
        Public Sub GuidAndBytesAreWrittenIntoNullFields()
            Dim table As New OrderDataTable()
            ' These are plain DataColumns added after the typed columns.
            table.Columns.Add("Ref", GetType(Guid))
            table.Columns.Add("Data", GetType(Byte()))
            Dim row = table.AddNewRow()
            Dim ref As Guid = Guid.NewGuid()
            row("Ref") = ref
            ' One field is written by name and one by ordinal; both start null in the new row.
            row(table.Columns("Data").Ordinal) = New Byte() {1, 2}
            Assert.Equal(ref, row("Ref"))
            Assert.Equal(New Byte() {1, 2}, row("Data"))
        End Sub

        <Fact>
        Public Sub CopyFromRowSkipsKeyAndNullsUnlessAsked()
            Dim table As New OrderDataTable()
            Dim source = table.AddNewRow()
            source("Customer") = "Kalle"
            source("Amount") = 3D
            Dim target = table.AddNewRow()
            target("Shipped") = New Date(2020, 1, 1)

            ' By default the copy leaves out the key, so the target keeps Id 2, and it leaves out
            ' the source's nulls, so the target keeps its Shipped date.
            target.CopyFromRow(source)
            Assert.Equal(2, target("Id"))
            Assert.Equal("Kalle", target("Customer"))
            Assert.Equal(3D, target("Amount"))
            Assert.Equal(New Date(2020, 1, 1), target("Shipped"))

            ' With True, the source's null Shipped is copied as well, clearing the target's date.
            target.CopyFromRow(source, True)
            Assert.Null(target("Shipped"))
        End Sub

    End Class

End Namespace

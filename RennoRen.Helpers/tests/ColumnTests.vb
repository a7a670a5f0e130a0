Imports System.Data
Imports RennoRen.Helpers
Imports Xunit

Namespace TypedData

    Public Class ColumnTests

        <Fact>
        Public Sub TypedTableColumnsCarryTheirMetadataAndSortOrder()
            Dim table As New OrderDataTable()
            ' Amount sorts first (position 1), Customer second (position 2).
            Assert.Equal("[Amount] Asc, [Customer] Desc", table.SortExpression)
        End Sub

        <Fact>
        Public Sub SourceExpressionDropsNvarcharMaxOnlyForNonSqlConnections()
            ' By the test's name, the Boolean index says whether the connection is a SQL one: True
            ' returns the source expression as given, while False returns Nothing for this one,
            ' which casts to nvarchar(max).
            Dim col As New CYNORIXDataColumn("Note", "Not", GetType(String), sSourceName:="NOTE", sSourceExpression:="CAST([NOTE] AS nvarchar(max))")
            Assert.Equal("CAST([NOTE] AS nvarchar(max))", col(True))
            Assert.Null(col(False))
            col.SourceExpression = "UPPER([NOTE])"
            ' An expression without nvarchar(max) comes back for False too.
            Assert.Equal("UPPER([NOTE])", col(False))
        End Sub

        <Fact>
        Public Sub DefaultValuesAreClampedToSqlDatesAndBooleansNeverNull()
            ' A default below the range of the SQL datetime type is raised to its lowest day, and
            ' one above it is lowered to its highest.
            Dim early As New CYNORIXDataColumn("D", "D", GetType(Date), -1, New Date(1, 1, 1))
            Assert.Equal(CObj(New Date(1753, 1, 1)), early.DefaultValue)
            Dim late As New CYNORIXDataColumn("D", "D", GetType(Date), -1, Date.MaxValue)
            Assert.Equal(CObj(New Date(9999, 12, 31)), late.DefaultValue)
            ' A Boolean column given no default still defaults to False instead of DBNull.
            Dim flag As New CYNORIXDataColumn("B", "B", GetType(Boolean))
            Assert.Equal(CObj(False), flag.DefaultValue)
        End Sub

        <Fact>
        Public Sub AutoIncrementNumbersUpwardsAndIdentityNumbersBelowZero()
            Dim table As New DataTable()
            ' Seed 10 with step 5 numbers the rows 10 and 15; the identity column, though given
            ' 100 and 2, numbers them -1 and -2.
            Dim auto As New CYNORIXAutoIncrementColumn("Nr", "Nr", GetType(Long), 10, 5)
            Dim ident As New CYNORIXAutoIdentityColumn("Ident", "Ident", GetType(Long), 100, 2)
            table.Columns.Add(auto)
            table.Columns.Add(ident)
            table.Rows.Add(table.NewRow())
            table.Rows.Add(table.NewRow())
            Assert.Equal({10L, 15L}, table.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("Nr"))).ToArray())
            Assert.Equal({-1L, -2L}, table.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("Ident"))).ToArray())
        End Sub

        <Fact>
        Public Sub ExpressionColumnIsSelectableOnlyWithASourceExpression()
            Dim computed As New CYNORIXExpressionColumn("Total", "Total", GetType(Decimal), sExpression:="Amount * 2")
            Dim fromDb As New CYNORIXExpressionColumn("Total", "Total", GetType(Decimal), sSourceExpression:="[A] * 2")
            ' Only the column with a source expression counts as selectable; the one with only
            ' sExpression does not.
            Assert.False(computed.Selectable)
            Assert.True(fromDb.Selectable)

            Dim table As New OrderDataTable()
            Dim row = table.AddNewRow()
            row("Amount") = 8D
            ' Total is recomputed when Amount is set; the 10 comes from the expression
            ' OrderDataTable gives Total, not from the columns built above.
            Assert.Equal(10D, CDec(row("Total")))
        End Sub

        <Fact>
        Public Sub FiniteStateColumnKeepsItsCaption()
            Dim col As New CYNORIXFiniteStateColumn("State", "Status", GetType(Integer))
            Assert.Equal("Status", col.Caption)
        End Sub

        <Fact>
        Public Sub SequenceColumnStoresStartBelowRequestedAndNumbersRowsNegative()
            ' Asked to start at 1, the column stores 0, one below, and a new row gets -1.
            Dim col As New CYNORIXSequenceCounterColumn("Nr", "Nummer", GetType(Long), 1, 2, sSequenceName:="Orders.Nr")
            Assert.Equal(0L, col.SequenceStart)
            Dim table As New DataTable()
            table.Columns.Add(col)
            table.Rows.Add(table.NewRow())
            Assert.Equal(-1L, CLng(table.Rows(0)("Nr")))
        End Sub

        <Fact>
        Public Sub GetCloneKeepsSettingsForBothColumnKinds()
            Dim auto As New CYNORIXAutoIncrementColumn("Nr", "Nummer", GetType(Integer), sSourceName:="NR_ID")
            ' A clone of a subclass comes back as a plain CYNORIXDataColumn, yet it keeps the
            ' caption, the source name and the increment flag, and it is not updateable.
            Dim clone = CYNORIXDataColumn.GetClone(auto)
            Assert.IsType(Of CYNORIXDataColumn)(clone)
            Assert.Equal("Nummer", clone.Caption)
            Assert.Equal("NR_ID", clone.SourceName)
            Assert.True(clone.IsIncrement)
            Assert.False(clone.Updateable)

            Dim plain As New DataColumn("Plain", GetType(String)) With {.Caption = "Vanlig", .MaxLength = 5}
            ' A plain DataColumn keeps the same settings in ExtendedProperties, keyed by the enum.
            plain.ExtendedProperties.Add(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName, "PLAIN")
            Dim plainClone = CYNORIXDataColumn.GetClone(CType(plain, DataColumn))
            ' Cloning a plain column gives a plain column, with MaxLength, Caption and extended
            ' properties carried over.
            Assert.IsNotType(Of CYNORIXDataColumn)(plainClone)
            Assert.Equal(5, plainClone.MaxLength)
            Assert.Equal("Vanlig", plainClone.Caption)
            Assert.Equal(CObj("PLAIN"), plainClone.ExtendedProperties(CYNORIXDataColumn.ExtendedPropertyEnum.SourceName))

            ' A null column gives Nothing rather than an exception.
            Assert.Null(CYNORIXDataColumn.GetClone(CType(Nothing, DataColumn)))
        End Sub

    End Class

End Namespace

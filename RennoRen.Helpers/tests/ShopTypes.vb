Imports System.Data
Imports RennoRen.Helpers

' A caller's typed tables, data set and table adapters for the database tests, written the way
' the library's own sequence counter types are: customers, and their invoices numbered from a
' sequence counter.

Public Class CustomerDataRow
    Inherits CYNORIXDataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

End Class

Public Class CustomerDataTable
    Inherits CYNORIXDataTable(Of CustomerDataRow)

    Public Sub New()
        MyBase.New("Customer")
    End Sub

    Protected Overrides Sub InitClass()
        ' Customer ids are entered by the caller, not generated, and bAllowDBNull False forbids a
        ' row without one.
        Dim id As New CYNORIXDataColumn("Id", "Kundnr", GetType(Integer), bAllowDBNull:=False, eOrderBy:=CYNORIXDataRow.OrderByEnum.Asc)
        Columns.Add(id)
        ' Id is the primary key, used by FindRow and by Rows.Find in the adapter tests.
        Constraints.Add(New UniqueConstraint("PK_Customer", New DataColumn() {id}, True))
        Columns.Add(New CYNORIXDataColumn("Name", "Namn", GetType(String), 40))
        ' City maps to the database column Town: the adapter tests query [Town] in SQL and read
        ' City in the filled table. A null Town, such as customer 2's, is filled in as "Okänd".
        Columns.Add(New CYNORIXDataColumn("City", "Ort", GetType(String), 40, "Okänd", sSourceName:="Town"))
        MyBase.InitClass()
    End Sub

End Class

Public Class InvoiceDataRow
    Inherits CYNORIXDataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

End Class

Public Class InvoiceDataTable
    Inherits CYNORIXDataTable(Of InvoiceDataRow)

    Public Sub New()
        MyBase.New("Invoice")
    End Sub

    Protected Overrides Sub InitClass()
        Dim id As New CYNORIXDataColumn("InvoiceId", "Faktura", GetType(Integer), bAllowDBNull:=False, eOrderBy:=CYNORIXDataRow.OrderByEnum.Asc)
        Columns.Add(id)
        Constraints.Add(New UniqueConstraint("PK_Invoice", New DataColumn() {id}, True))
        Columns.Add(New CYNORIXDataColumn("CustomerId", "Kund", GetType(Integer)))
        ' InvoiceNo is numbered from the CYNORIXSequenceCounter table under the name
        ' Invoice.InvoiceNo, table name then column name, as the counter tests query it. bGetMax
        ' False is the column's own setting; GetNextSequenceCounter can still be asked for the
        ' column maximum on a single call.
        Columns.Add(New CYNORIXSequenceCounterColumn("InvoiceNo", "Fakturanr", GetType(Long), bGetMax:=False))
        Columns.Add(New CYNORIXDataColumn("Amount", "Belopp", GetType(Double)))
        MyBase.InitClass()
    End Sub

End Class

Public Class CustomerDataSet
    Inherits CYNORIXDataSet

    Public Sub New()
        MyBase.New()
        ' Set after the base constructor has run; InvoiceDataSet overrides the property instead.
        TableName = "Customer"
    End Sub

    Public ReadOnly Property Customer As CustomerDataTable
        Get
            Return CType(Tables("Customer"), CustomerDataTable)
        End Get
    End Property

    Public ReadOnly Property Invoice As InvoiceDataTable
        Get
            Return CType(Tables("Invoice"), InvoiceDataTable)
        End Get
    End Property

    Protected Overrides Sub InitClass()
        ' Customer is registered first, with the data set's name and adapter, then Invoice with
        ' the invoice adapter, then the relation from Customer.Id to Invoice.CustomerId. The tests
        ' reach it as ds.Relations(0) to find an invoice's customer.
        InitClass("CustomerDataSet", New CustomerDataTable, New CustomerDataSetTableAdapters.CustomerTableAdapter)
        AddTable(New InvoiceDataTable, New InvoiceDataSetTableAdapters.InvoiceTableAdapter)
        AddRelation(Customer.Columns("Id"), Invoice.Columns("CustomerId"))
    End Sub

End Class

Namespace CustomerDataSetTableAdapters

    Public Class CustomerTableAdapter
        Inherits CYNORIXTableAdapter

        ''' <summary>A caller's own paged select, the paging values handed over in its parameters.</summary>
        Public Function AddPagedCommand(pagingParameters As Common.DbParameterCollection) As Common.DbCommand
            ' The window covers ids above @StartRowIndex, up to @StartRowIndex plus the page size.
            ' With a start of 0 and two rows a page it gives ids 1 and 2; with a start of 2 it
            ' gives id 3. ABS keeps the width positive whatever sign the page size has.
            Return AddCommand("SELECT [Id], [Name] FROM [Customer] WHERE [Id] > @StartRowIndex AND [Id] <= @StartRowIndex + ABS(@MaxPagingRows) ORDER BY [Id]", pagingParameters)
        End Function

        ''' <summary>A caller's export select, the date handed over as a parameter.</summary>
        Public Function AddExportCommandSince(since As DateTime) As Common.DbCommand
            ' Builds the export select with the date as a parameter rather than written into the
            ' SQL text. The export test fills with this command and gets the same customers as
            ' GetExportData.
            Return AddExportCommand(since, CreateExportCommand(since, bLatestDateAsParameter:=True), Nothing, True)
        End Function

        Public Function NewPagingParameters() As Common.DbParameterCollection
            ' The empty command serves only to supply a parameter collection from this adapter's
            ' provider.
            Dim cmd As Common.DbCommand = CreateCommand("")
            ' The paged select above refers to these two parameters as @StartRowIndex and
            ' @MaxPagingRows.
            cmd.Parameters.Add(NewParameter(PAR_START_ROW_INDEX, GetType(Long)))
            cmd.Parameters.Add(NewParameter(PAR_MAX_PAGING_ROWS, GetType(Long)))
            Return cmd.Parameters
        End Function

    End Class

End Namespace

Namespace InvoiceDataSetTableAdapters

    ''' <summary>
    ''' Adds nothing to the base adapter; CustomerDataSet uses it for the Invoice table, and the
    ''' sequence counter tests use it too.
    ''' </summary>
    Public Class InvoiceTableAdapter
        Inherits CYNORIXTableAdapter
    End Class

End Namespace

Namespace NoteDataSetTableAdapters

    ''' <summary>An adapter for ad hoc SQL, with no typed table of its name.</summary>
    Public Class NoteTableAdapter
        Inherits CYNORIXTableAdapter
    End Class

End Namespace

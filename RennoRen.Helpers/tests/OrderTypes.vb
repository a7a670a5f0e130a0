Imports System.Data
Imports RennoRen.Helpers

Namespace TypedData

    ' A caller's typed order table, row and data set, written the way the library's own typed
    ' tables (queue, navigator) are written.

    Public Enum OrderState
        ''' <summary>
        ''' OrderState values are stored as integers in the State column and read back through CType
        ''' in FiniteStateMachine; the row tests expect a fresh row to start in Created (0).
        ''' </summary>
        Created = 0
        Sent = 1
        Closed = 2
    End Enum

    ''' <summary>
    ''' OrderAction values arrive in the state-change event arguments as eArgs.Action; None (0)
    ''' matches no transition in FiniteStateMachine.
    ''' </summary>
    Public Enum OrderAction
        None = 0
        Send = 1
        Close = 2
    End Enum

    Public Class OrderDataRow
        Inherits CYNORIXDataRow

        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        ''' <summary>
        ''' Moves the order one step, and only for two pairs: Created with Send gives Sent, and Sent
        ''' with Close gives Closed. Any other pair falls through without calling DoSetState, so the
        ''' state stays as it was. Examples are Close on a Created order and any action on a Closed
        ''' one.
        ''' </summary>
        Protected Overrides Sub FiniteStateMachine(ByVal eArgs As CYNORIXFiniteStateChangedEventArgs)
            Select Case CType(FiniteState, OrderState)
                Case OrderState.Created
                    If eArgs.Action = OrderAction.Send Then DoSetState(OrderState.Sent, eArgs)
                Case OrderState.Sent
                    If eArgs.Action = OrderAction.Close Then DoSetState(OrderState.Closed, eArgs)
            End Select
        End Sub

        ''' <summary>
        ''' Returns an error text for the column, or whatever the base check returns. The row tests
        ''' show what a non-empty text does: UpdateRow sets it as the column error and keeps the old
        ''' value, as with an amount of -1.
        ''' </summary>
        Protected Overrides Function CheckItem(ByVal sColumnName As String, ByRef oValue As Object) As String
            If sColumnName = "Amount" AndAlso CDec(oValue) < 0 Then Return "Beloppet får inte vara negativt."
            Return MyBase.CheckItem(sColumnName, oValue)
        End Function

    End Class

    Public Class OrderDataTable
        Inherits CYNORIXDataTable(Of OrderDataRow)

        Public Sub New()
            MyBase.New("Orders")
        End Sub

        ''' <summary>
        ''' Declares the order columns in the order they appear in the table. MyBase.InitClass runs
        ''' last, and the tests expect CreatedDate, RevisionDate and RowIndexNumber to follow these
        ''' six columns.
        ''' </summary>
        Protected Overrides Sub InitClass()
            Dim id As New CYNORIXAutoIncrementColumn("Id", "Nummer", GetType(Integer))
            Columns.Add(id)
            ' The True flag makes Id the primary key, which FindRow looks rows up by.
            Constraints.Add(New UniqueConstraint("PK_Orders", New DataColumn() {id}, True))
            ' Customer takes at most 10 characters and defaults to "Okänd". The row tests expect
            ' longer text to be refused while the old value is kept.
            Columns.Add(New CYNORIXDataColumn("Customer", "Kund", GetType(String), 10, "Okänd", False, True, True, False, True, CYNORIXDataRow.OrderByEnum.Desc, 2))
            ' A length of -1 sets no maximum length, as the invoice table's Customer column shows
            ' in the row tests.
            Columns.Add(New CYNORIXDataColumn("Amount", "Belopp", GetType(Decimal), -1, 0D, True, True, True, False, True, CYNORIXDataRow.OrderByEnum.Asc, 1))
            Columns.Add(New CYNORIXDataColumn("Shipped", "Skickad", GetType(Date)))
            Columns.Add(New CYNORIXFiniteStateColumn("State", "Status", GetType(Integer)))
            ' Total is computed by the data table from Amount: an amount of 100 reads here as 125.
            Columns.Add(New CYNORIXExpressionColumn("Total", "Med moms", GetType(Decimal), sExpression:="Amount * 1.25"))
            MyBase.InitClass()
        End Sub

    End Class

    ''' <summary>
    ''' Invoice rows add nothing to the base row, so they use its CheckItem and state handling
    ''' unchanged.
    ''' </summary>
    Public Class InvoiceDataRow
        Inherits CYNORIXDataRow

        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

    End Class

    Public Class InvoiceDataTable
        Inherits CYNORIXDataTable(Of InvoiceDataRow)

        Public Sub New()
            MyBase.New("Invoices")
        End Sub

        Protected Overrides Sub InitClass()
            Dim id As New CYNORIXAutoIncrementColumn("InvoiceId", "Faktura", GetType(Integer))
            Columns.Add(id)
            Constraints.Add(New UniqueConstraint("PK_Invoices", New DataColumn() {id}, True))
            ' Customer passes -1 as its length, so unlike the order table it takes text of any
            ' length, which the row tests rely on.
            Columns.Add(New CYNORIXDataColumn("Customer", "Kund", GetType(String), -1, "Okänd"))
            Columns.Add(New CYNORIXFiniteStateColumn("State", "Status", GetType(Integer)))
            MyBase.InitClass()
        End Sub

    End Class

    Public Class LineDataRow
        Inherits CYNORIXDataRow

        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

    End Class

    Public Class LineDataTable
        Inherits CYNORIXDataTable(Of LineDataRow)

        Public Sub New()
            MyBase.New("Lines")
        End Sub

        Protected Overrides Sub InitClass()
            ' Lines get no unique constraint, so no primary key is declared for them.
            Columns.Add(New CYNORIXAutoIncrementColumn("LineId", "Rad", GetType(Integer)))
            ' InvoiceId is the child end of the relation built in InvoiceDataSet.InitClass.
            Columns.Add(New CYNORIXDataColumn("InvoiceId", "Faktura", GetType(Integer)))
            Columns.Add(New CYNORIXDataColumn("Article", "Artikel", GetType(String), 20))
            MyBase.InitClass()
        End Sub

    End Class

    <Serializable>
    Public Class InvoiceDataSet
        Inherits CYNORIXDataSet

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Hands deserialization to the base; together with the Serializable attribute, this lets
        ''' the data set be rebuilt from a stream.
        ''' </summary>
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ' Fixed rather than set in New, so the deserializing constructor of the base finds it too.
        Public Overrides Property TableName As String
            Get
                ' The empty setter discards any value assigned, so the name read back is always
                ' Invoices.
                Return "Invoices"
            End Get
            Set(value As String)
            End Set
        End Property

        Public ReadOnly Property Invoices As InvoiceDataTable
            Get
                ' The cast looks the table up by name, so it only works after InitClass has added
                ' a table named Invoices of this type.
                Return CType(Tables("Invoices"), InvoiceDataTable)
            End Get
        End Property

        Public ReadOnly Property Lines As LineDataTable
            Get
                Return CType(Tables("Lines"), LineDataTable)
            End Get
        End Property

        Protected Overrides Sub InitClass()
            ' The first table is registered with the data set's name and an adapter, then the
            ' second table, then the relation. The relation must come last because it reads both
            ' tables through the properties above, which find them by name.
            InitClass("InvoiceDataSet", New InvoiceDataTable, New InvoiceTableAdapter)
            AddTable(New LineDataTable, New InvoiceTableAdapter)
            ' Invoices.InvoiceId is the parent column and Lines.InvoiceId the child.
            AddRelation(Invoices.Columns("InvoiceId"), Lines.Columns("InvoiceId"))
        End Sub

    End Class

    ''' <summary>
    ''' Adds nothing to the base adapter; the data set gives one to each of its two tables.
    ''' </summary>
    Public Class InvoiceTableAdapter
        Inherits CYNORIXTableAdapter

    End Class

End Namespace

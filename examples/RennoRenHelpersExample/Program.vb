Imports System.Data
Imports System.IO
Imports RennoRen.Helpers

' The RennoRenHelpers example: a typed article table and its table adapter, written the way a
' caller of the library writes them, on a Jet-mode database. It fills the table, changes a price,
' adds an article whose number comes from the sequence counter, saves, and draws one more number.

Public Class ArticleDataRow
    Inherits CYNORIXDataRow

    ''' <summary>
    ''' Hands the builder to the base row so the table can construct article rows.
    ''' </summary>
    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

End Class

Public Class ArticleDataTable
    Inherits CYNORIXDataTable(Of ArticleDataRow)

    Public Sub New()
        MyBase.New("Article")
    End Sub

    ''' <summary>
    ''' Defines the schema in order Id, ArticleNo, Name, Price, then runs the base setup.
    ''' </summary>
    Protected Overrides Sub InitClass()
        Dim id As New CYNORIXDataColumn("Id", "Id", GetType(Integer), bAllowDBNull:=False, eOrderBy:=CYNORIXDataRow.OrderByEnum.Asc)
        Columns.Add(id)
        ' The third argument True makes this unique constraint the table's primary key on Id.
        Constraints.Add(New UniqueConstraint("PK_Article", New DataColumn() {id}, True))
        Columns.Add(New CYNORIXSequenceCounterColumn("ArticleNo", "Artikelnr", GetType(Long), bGetMax:=False))
        Columns.Add(New CYNORIXDataColumn("Name", "Benämning", GetType(String), 40))
        Columns.Add(New CYNORIXDataColumn("Price", "Pris", GetType(Double), -1, 0.0))
        MyBase.InitClass()
    End Sub

End Class

Namespace ArticleDataSetTableAdapters

    Public Class ArticleTableAdapter
        Inherits CYNORIXTableAdapter
    End Class

End Namespace

Module Program

    Sub Main(ByVal args As String())
        ' A relative or default "shop.mdb" path is resolved against the current directory.
        Dim file As String = Path.GetFullPath(If(args.Length > 0, args(0), "shop.mdb"))
        Dim ta As New ArticleDataSetTableAdapters.ArticleTableAdapter
        ' The full path is split so the directory and file name are passed separately.
        ta.SetDefaultConnectionString("Microsoft.Jet.OLEDB.4.0", Path.GetDirectoryName(file), Path.GetFileName(file))
        Console.WriteLine("Database: " & ta.ConnectionString)

        Dim articles As New ArticleDataTable
        Console.WriteLine("Filled {0} articles:", ta.Fill(articles))
        Print(articles)

        ' Needs at least one filled row; an empty table makes Rows(0) throw.
        Dim first As DataRow = articles.Rows(0)
        ' Raises the price by ten percent, e.g. 12.00 becomes 13.20.
        first("Price") = CDbl(first("Price")) * 1.1
        Console.WriteLine("Price of {0} raised to {1:0.00}", first("Name"), first("Price"))
        Dim added As DataRow = articles.NewRow()
        ' Count is read before the add, so three filled rows give Id 4; a clash with an existing
        ' Id fails the primary key.
        added("Id") = articles.Rows.Count + 1
        added("Name") = "Bricka M6"
        added("Price") = 0.2
        articles.Rows.Add(added)
        ' Arguments are evaluated left to right, so ArticleNo is read only after Update has run.
        Console.WriteLine("Saved {0} rows; the new article got number {1}", ta.Update(articles), added("ArticleNo"))

        Dim stepValue As Integer
        Dim column As CYNORIXSequenceCounterColumn = CType(articles.Columns("ArticleNo"), CYNORIXSequenceCounterColumn)
        ' Draws one further number through the adapter, apart from the saved row.
        Console.WriteLine("Next article number drawn: {0}", CYNORIXSequenceCounter.GetNextSequenceCounter(ta, column, 1, stepValue))

        Console.WriteLine("In the database now:")
        Print(ta.GetData())
    End Sub

    Private Sub Print(ByVal table As DataTable)
        For Each row As DataRow In table.Rows
            ' Pads Id, number and name to the left and right-aligns the price with two decimals.
            Console.WriteLine("  {0,-4} {1,-6} {2,-12} {3,8:0.00}  created {4:yyyy-MM-dd HH:mm}", row("Id"), row("ArticleNo"), row("Name"), row("Price"), row("CreatedDate"))
        Next
    End Sub

End Module

Imports System.Data
Imports System.Diagnostics
Imports System.IO
Imports RennoRen.Helpers
Imports RennoRen.Helpers.Tests.CustomerDataSetTableAdapters
Imports Xunit

' The adapters of every test class read the process-wide default connection, which the database
' tests set: no test classes run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh Jet-mode database (a SQLite file on the OLE DB stand-in) made from Data/shop.sql, in one
''' folder per test run; "shop" is set as the default connection of every adapter.
''' </summary>
Friend Module Shop
    ''' <summary>
    ''' One folder per test process, named with its process id, so separate runs do not share
    ''' database files.
    ''' </summary>
    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "RennoRenHelpers.Tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>
    ''' Builds the named database from the script and points the default connection at shop. A test
    ''' that needs a second database builds it first and shop last, as the connection test does.
    ''' </summary>
    Friend Sub NewDatabase(Optional name As String = "shop")
        Directory.CreateDirectory(Folder)
        Dim file As String = Path.Combine(Folder, name & ".mdb")
        ' Removes the old file first, so the script runs against an empty database rather than
        ' adding to the last test's data.
        IO.File.Delete(file)
        Dim script As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "shop.sql")
        ' The file path is quoted, and the whole .read command goes as one argument with the
        ' script path in single quotes. WaitForExit ensures the database is complete before the
        ' test connects.
        Process.Start(New ProcessStartInfo("sqlite3", """" & file & """ "".read '" & script & "'""") With {.UseShellExecute = False}).WaitForExit()
        ' The default is always shop, whatever name was built; setting it through any adapter
        ' instance changes it for all adapters.
        Call New CustomerTableAdapter().SetDefaultConnectionString("Microsoft.Jet.OLEDB.4.0", Folder, "shop")
    End Sub
End Module

<Collection("Database")>
Public Class TableAdapterTests

    <Fact>
    Public Sub J9_FillsEditsAndSavesThroughTheDefaultConnection()
        Shop.NewDatabase()
        ' One second of slack, so a stamp written in the same second as this reading still counts
        ' as later.
        Dim before As DateTime = DateTime.Now.AddSeconds(-1)
        ' The default connection is kept in the assembly settings under DefaultConnectionString.
        Assert.Contains("shop.mdb", CStr(New CYNORIXDataManagerSettings().AsmSettings("DefaultConnectionString")))

        Dim ta As New CustomerTableAdapter
        Dim customers As New CustomerDataTable
        ' Fill returns the number of rows read, as an unsigned long.
        Assert.Equal(3UL, ta.Fill(customers))
        Assert.Equal("Umeå", customers.FindRow({1})("City"))
        Assert.Equal("Okänd", customers.FindRow({2})("City"))

        customers.FindRow({1})("Name") = "Alfa Nord AB"
        Dim added As DataRow = customers.NewRow()
        added("Id") = 4 : added("Name") = "Delta AB" : added("City") = "Piteå"
        customers.Rows.Add(added)
        customers.FindRow({3}).Delete()
        ' Three rows reach the database: one modified, one added and one deleted.
        Assert.Equal(3, ta.Update(customers))

        Dim saved As DataTable = New CustomerTableAdapter().GetData()
        Assert.Equal({"Alfa Nord AB", "Beta HB", "Delta AB"}, saved.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        Assert.True(CDate(saved.Rows.Find(4)("CreatedDate")) >= before)
        Assert.True(CDate(saved.Rows.Find(1)("RevisionDate")) >= before)
        ' An existing row's creation date stays as the script set it, while its revision date is
        ' stamped on save.
        Assert.Equal(New DateTime(2024, 1, 10, 8, 0, 0), CDate(saved.Rows.Find(1)("CreatedDate")))
    End Sub

    <Fact>
    Public Sub ConnectionStrings_JetGoesThroughOleDb_SqlGetsTrustedOrLogin_UnknownThrows()
        Shop.NewDatabase("other")
        Shop.NewDatabase()
        ' Leaves one customer in shop while other keeps all three, so the counts below tell the
        ' two databases apart.
        Call New CustomerTableAdapter().ExecuteNonQuery("DELETE FROM [Customer] WHERE [Id] > 1")
        Dim ta As New CustomerTableAdapter
        ' Only this instance switches to other.mdb; a new adapter still uses the default, as the
        ' next two lines show.
        ta.SetConnectionString("Microsoft.Jet.OLEDB.4.0", Shop.Folder, "other.mdb")
        Assert.Equal(3L, ta.ExecuteScalar("SELECT COUNT(*) FROM [Customer]"))
        Assert.Equal(1L, New CustomerTableAdapter().ExecuteScalar("SELECT COUNT(*) FROM [Customer]"))

        ' With no user name the SQL client string uses Windows authentication; with a user name
        ' and password it uses a login.
        Dim trusted As String = CYNORIXTableAdapter.BuildConnectionString("SQLClient", "localhost", "Shop")
        Assert.Contains("Integrated Security=True", trusted)
        Dim login As String = CYNORIXTableAdapter.BuildConnectionString("", "localhost", "Shop", "sa", "hemligt", iConnectionTimeout:=5)
        Assert.Contains("Integrated Security=False;User ID=sa", login)
        Assert.Contains("Connect Timeout=5", login)
        ' An unknown provider name is refused with ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() CYNORIXTableAdapter.BuildConnectionString("Oracle", "localhost", "Shop"))
    End Sub

    <Fact>
    Public Sub Update_RowRowsAndDataSet_StampDates_StaleCreatedDateIsAConflict()
        Shop.NewDatabase()
        Dim before As DateTime = DateTime.Now.AddSeconds(-1)
        Dim ta As New CustomerTableAdapter
        Dim ds As New CustomerDataSet
        ta.Fill(ds.Customer)

        Dim row As DataRow = ds.Customer.NewRow()
        row("Id") = 5 : row("Name") = "Epsilon AB"
        ds.Customer.Rows.Add(row)
        ' Update takes a single row, an array of rows (here the two modified ones, selected by row
        ' state) or a whole data set, and each call returns the count saved.
        Assert.Equal(1, ta.Update(row))
        ds.Customer.FindRow({2})("Name") = "Beta AB"
        ds.Customer.FindRow({3})("Name") = "Gamma AB"
        Assert.Equal(2, ta.Update(ds.Customer.Select("", "", DataViewRowState.ModifiedCurrent)))
        ds.Customer.FindRow({1})("City") = "Skellefteå"
        Assert.Equal(1, ta.Update(ds))

        Dim saved As DataTable = New CustomerTableAdapter().GetData()
        Assert.True(CDate(saved.Rows.Find(5)("CreatedDate")) >= before)
        Assert.True(CDate(saved.Rows.Find(3)("RevisionDate")) >= before)
        Assert.Equal("Skellefteå", saved.Rows.Find(1)("City"))

        ' Changes the stored creation date outside the data set. The row in memory still holds the
        ' old date, so the next save of that row is treated as a concurrency conflict.
        ta.ExecuteNonQuery("UPDATE [Customer] SET [CreatedDate] = '2020-01-01 00:00:00' WHERE [Id] = 2")
        ds.Customer.FindRow({2})("Name") = "Beta igen"
        Assert.Throws(Of DBConcurrencyException)(Function() ta.Update(ds.Customer))
    End Sub

    <Fact>
    Public Sub GetDataKeepsRows_FillAllAndGetAllFillBothTables()
        Shop.NewDatabase()
        Dim ta As New CustomerTableAdapter
        Dim customers As New CustomerDataTable
        ta.Fill(customers)
        Dim local As DataRow = customers.NewRow()
        local("Id") = 9 : local("Name") = "Lokal"
        customers.Rows.Add(local)
        ta.ExecuteNonQuery("UPDATE [Customer] SET [Name] = 'Alfa Syd AB' WHERE [Id] = 1")
        ' GetData with a table refreshes its rows from the database but keeps the unsaved local
        ' row, so the count is the three stored customers plus row 9.
        ta.GetData(customers)
        Assert.Equal("Alfa Syd AB", customers.FindRow({1})("Name"))
        Assert.Equal(4, customers.Rows.Count)

        Dim ds As New CustomerDataSet
        ' FillAll fills both tables of the data set: three customers and two invoices make 5.
        Assert.Equal(5UL, ta.FillAll(ds))
        ' A refill clears the related tables first.
        Assert.Equal(5UL, ta.FillAll(ds))
        ' GetAll returns the filled data set, here holding both stored invoices.
        Dim all As CYNORIXDataSet = ta.GetAll(New CustomerDataSet)
        Assert.Equal(2, all.Tables("Invoice").Rows.Count)
        ' Invoice 11 belongs to customer 2 through the Customer to Invoice relation.
        Assert.Equal(2, CInt(ds.Invoice.FindRow({11}).GetParentRow(ds.Relations(0))("Id")))
    End Sub

    <Fact>
    Public Sub Paging_AutoEnables_CallersPagedCommandMovesForwardAndBack()
        Shop.NewDatabase()
        ' MaxPagingRows 2 is the page size; AutoEnablePaging turns paging on at the first fill,
        ' which EnablePaging then reports.
        Dim ta As New CustomerTableAdapter With {.AutoEnablePaging = True, .MaxPagingRows = 2}
        Dim ds As New CustomerDataSet
        ta.Fill(ds.Customer)
        Assert.True(ta.EnablePaging)
        ' Jet mode: the generated select has no paging window, so a page is the whole table.
        Assert.Equal(0UL, ta.GetNextDataPage(ds))
        Assert.Equal(3, ds.Customer.Rows.Count)

        ' Filling with the caller's paged command reads the first window, and the page calls after
        ' it move that same window. Next gives one row, id 3, and previous gives rows 1 and 2
        ' again; each call returns the count of rows read.
        Dim paged As Common.DbCommand = ta.AddPagedCommand(ta.NewPagingParameters())
        ta.Fill(ds.Customer, paged)
        Assert.Equal({1, 2}, Ids(ds.Customer))
        Assert.Equal(1UL, ta.GetNextDataPage(ds))
        Assert.Equal({3}, Ids(ds.Customer))
        Assert.Equal(2UL, ta.GetPrevDataPage(ds))
        Assert.Equal({1, 2}, Ids(ds.Customer))
    End Sub

    Private Shared Function Ids(table As DataTable) As Integer()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))).ToArray()
    End Function

    <Fact>
    Public Sub UpdateAll_SavesBothRelatedTablesInOneTransaction()
        Shop.NewDatabase()
        Dim ds As New CustomerDataSet
        ' The data set hands out the adapter registered for its Customer table, and UpdateAll on
        ' it saves both tables.
        Dim ta As CYNORIXTableAdapter = ds.TableAdapter(ds.Customer)
        Dim before As DateTime = DateTime.Now.AddSeconds(-1)
        ta.FillAll(ds)
        ds.Customer.FindRow({1})("Name") = "Alfa Nord AB"
        Dim invoice As DataRow = ds.Invoice.NewRow()
        invoice("InvoiceId") = 12 : invoice("CustomerId") = 3 : invoice("InvoiceNo") = 3 : invoice("Amount") = 30.0
        ds.Invoice.Rows.Add(invoice)
        ds.Invoice.FindRow({10}).Delete()
        ' Three changes across two tables: a renamed customer, a new invoice and a deleted one.
        Assert.Equal(3, ta.UpdateAll(ds))
        Assert.False(ds.HasChanges())
        Assert.Equal("Alfa Nord AB", ta.ExecuteScalar("SELECT [Name] FROM [Customer] WHERE [Id] = 1"))
        ' Leaving out the deleted 10, the highest stored invoice is the new 12.
        Assert.Equal(12L, ta.ExecuteScalar("SELECT MAX([InvoiceId]) FROM [Invoice] WHERE [InvoiceId] <> 10"))
        ' Saved rows get their dates, so a later export finds them.
        Assert.True(CDate(ta.ExecuteScalar("SELECT [RevisionDate] FROM [Customer] WHERE [Id] = 1")) >= before)
        Assert.True(CDate(ta.ExecuteScalar("SELECT [CreatedDate] FROM [Invoice] WHERE [InvoiceId] = 12")) >= before)

        ' An invoice the database refuses (its key is taken) takes the customer change back with it.
        Dim fresh As New CustomerDataSet
        ta = fresh.TableAdapter(fresh.Customer)
        ta.Fill(fresh.Customer)
        fresh.Customer.FindRow({2})("Name") = "Beta AB"
        invoice = fresh.Invoice.NewRow()
        ' Invoice 11 already exists, so this insert fails inside the transaction.
        invoice("InvoiceId") = 11 : invoice("CustomerId") = 2 : invoice("InvoiceNo") = 4
        fresh.Invoice.Rows.Add(invoice)
        Assert.ThrowsAny(Of Common.DbException)(Function() ta.UpdateAll(fresh))
        ' The customer name is still the script's, so the customer update was rolled back; the
        ' data set keeps its unsaved changes.
        Assert.Equal("Beta HB", ta.ExecuteScalar("SELECT [Name] FROM [Customer] WHERE [Id] = 2"))
        Assert.True(fresh.HasChanges())
    End Sub

    <Fact>
    Public Sub ExportSinceADate_TakesCreatedOrRevisedRows_AndChildrenOfChangedParents()
        Shop.NewDatabase()
        Dim ta As New CustomerTableAdapter
        Dim since As DateTime = New DateTime(2025, 1, 1)
        Dim before As DateTime = DateTime.Now.AddSeconds(-1)
        ' since is passed by reference, and the call moves it forward to the time of the export.
        ' That is why it is later than before afterwards and has to be reset below.
        Dim ds As CYNORIXDataSet = ta.GetExportData(since)
        ' Customers 2 and 3 were created or revised after the date; customer 1 was not.
        Assert.Equal({2, 3}, Ids(ds.Tables("Customer")))
        Assert.True(since >= before)

        since = New DateTime(2025, 1, 1)
        ds = ta.GetAllExportData(since)
        Assert.Equal({2, 3}, Ids(ds.Tables("Customer")))
        ' GetAllExportData also returns invoice 11, a child of the changed customer 2.
        Assert.Equal({11}, ds.Tables("Invoice").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("InvoiceId"))).ToArray())

        ' The same select with the date as a parameter.
        Dim customers As New CustomerDataTable
        ta.Fill(customers, ta.AddExportCommandSince(New DateTime(2025, 1, 1)))
        Assert.Equal({2, 3}, Ids(customers))
    End Sub

    <Fact>
    Public Sub AdHocSql_CommandNonQueryScalarAndCount()
        Shop.NewDatabase()
        Dim ta As New CustomerTableAdapter
        ' ExecuteNonQuery returns the number of rows affected.
        Assert.Equal(1, ta.ExecuteNonQuery("UPDATE [Customer] SET [Town] = 'Kiruna' WHERE [Id] = 3"))
        Dim table As DataTable = ta.ExecuteCommand("SELECT [Id], [Town] FROM [Customer] WHERE [Town] IS NOT NULL ORDER BY [Id]")
        ' Rows(1) is customer 3, since customer 2 has no town and customer 1 comes first.
        Assert.Equal("Kiruna", table.Rows(1)(1))
        ' The third argument is returned when the query yields null, as customer 2's town does.
        Assert.Equal("ingen", ta.ExecuteScalar("SELECT [Town] FROM [Customer] WHERE [Id] = 2", Nothing, "ingen"))
        ' Without SQL, ExecuteCount counts the rows of the adapter's own table.
        Assert.Equal(3L, ta.ExecuteCount())
        Assert.Equal(1L, ta.ExecuteCount("SELECT COUNT(*) FROM [Customer] WHERE [Town] = 'Umeå'"))
        ' The default select still fills the table after it was counted.
        Assert.Equal(3UL, ta.Fill(New CustomerDataTable))
        Assert.ThrowsAny(Of Common.DbException)(Function() ta.ExecuteScalar("SELECT [Nope] FROM [Customer]"))
        ' A failed query or statement closes its connection, so the next call opens it again.
        Assert.ThrowsAny(Of Common.DbException)(Function() ta.ExecuteNonQuery("INSERT INTO [Customer] ([Id]) VALUES (1)"))
        Assert.Equal(3L, ta.ExecuteCount())
        ' An adapter with no typed table of its name still runs ad hoc SQL.
        Assert.Equal(3, New NoteDataSetTableAdapters.NoteTableAdapter().ExecuteCommand("SELECT [Id] FROM [Customer]").Rows.Count)
    End Sub

End Class

Imports System.Data
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization
Imports RennoRen.Helpers
Imports Xunit

Namespace TypedData

    Public Class DataSetTests

        ''' <summary>
        ''' Invoice 10 carries a customer, a state and two nested Lines; invoice 11 has only its id,
        ''' so its other fields must come from column defaults.
        ''' </summary>
        Private Const InvoicesXml As String =
            "<InvoiceDataSet>" &
            "<Invoices><InvoiceId>10</InvoiceId><Customer>Kalle</Customer><State>1</State>" &
            "<Lines><LineId>1</LineId><Article>Skruv</Article></Lines>" &
            "<Lines><LineId>2</LineId><Article>Mutter</Article></Lines>" &
            "</Invoices>" &
            "<Invoices><InvoiceId>11</InvoiceId></Invoices>" &
            "</InvoiceDataSet>"

        <Fact>
        Public Sub TypedDataSetHoldsTablesAdaptersAndNestedRelation()
            Dim ds As New InvoiceDataSet()
            Assert.Equal({"Invoices", "Lines"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray())
            ' Both tables' adapters are of type InvoiceTableAdapter yet are separate objects; the
            ' call without a table gives the Invoices adapter, and a table outside the set gives
            ' Nothing.
            Assert.IsType(Of InvoiceTableAdapter)(ds.TableAdapter(ds.Lines))
            Assert.NotSame(ds.TableAdapter(ds.Invoices), ds.TableAdapter(ds.Lines))
            Assert.Same(ds.TableAdapter(ds.Invoices), ds.TableAdapter())
            ' A table's own TableAdapter property returns the same adapter the data set holds for
            ' it.
            Assert.Same(ds.TableAdapter(ds.Lines), ds.Lines.TableAdapter)
            Assert.Null(ds.TableAdapter(New InvoiceDataTable()))
            Dim relation = ds.Relations("FK_Lines_Invoices")
            ' Nested is what lets Lines elements sit inside their Invoices element in the XML.
            Assert.True(relation.Nested)
        End Sub

        <Fact>
        Public Sub SecondRelationBetweenTheSameTablesIsRefused()
            Dim ds As New InvoiceDataSet()
            ' Lines already has a relation to Invoices, so one over other columns is refused with
            ' DuplicateNameException.
            Assert.Throws(Of DuplicateNameException)(Sub() ds.AddRelation(ds.Invoices.Columns("InvoiceId"), ds.Lines.Columns("LineId")))
        End Sub

        <Fact>
        Public Sub ReadXmlLoadsRowsWithIndexDefaultsAndChildren()
            Dim ds As New InvoiceDataSet()
            Dim doc As New XmlDocument()
            doc.LoadXml(InvoicesXml)
            ds.ReadXml(doc)

            Assert.Equal(2, ds.Invoices.Count)
            ' FindRow takes the primary key values as an array.
            Dim kalle = ds.Invoices.FindRow(New Object() {10})
            Dim olle = ds.Invoices.FindRow(New Object() {11})
            ' Here the names passed are table names, "Lines" and "Invoices", not the relation's
            ' name.
            Assert.Equal({"Skruv", "Mutter"}, kalle.GetChildRows("Lines").Select(Function(r) CStr(r("Article"))).ToArray())
            Assert.Same(kalle, CType(kalle.GetChildRows(ds.Lines)(0), CYNORIXDataRow).GetParentRow("Invoices"))
            ' Row numbers are given while reading; defaults fill what the XML left out.
            Assert.Equal({1UL, 2UL}, {kalle.RowIndexNumber, olle.RowIndexNumber})
            Assert.Equal(1, kalle("State"))
            ' A missing state or customer takes the column's default.
            Assert.Equal(0, olle("State"))
            Assert.Equal("Okänd", olle("Customer"))
            ' Filling defaults during the read leaves the row Unchanged, not Modified.
            Assert.Equal(DataRowState.Unchanged, olle.RowState)
            ' Counts rows over all tables: two invoices plus two lines.
            Assert.Equal(4UL, ds.TotalRowsCount())
        End Sub

        <Fact>
        Public Sub NullFieldWhoseColumnHasADefaultTakesANewValue()
            Dim ds As New InvoiceDataSet()
            Dim row = ds.Invoices.AddNewRow()
            ' The field is emptied first; the next assignment still takes effect, rather than the
            ' column's default coming back.
            row("Customer") = Nothing
            row("Customer") = "Kalle"
            Assert.Equal("Kalle", row("Customer"))
        End Sub

        <Fact>
        Public Sub DataSetWithStateAndSequenceColumnsIsCopied()
            Dim ds As New InvoiceDataSet()
            ds.Invoices.AddNewRow()("Customer") = "Kalle"
            Dim copy As DataSet = ds.Copy()
            Assert.Equal("Kalle", copy.Tables("Invoices").Rows(0)("Customer"))
            ' Copy keeps the derived column classes, not just the data, and Clone does the same
            ' for the sequence column of another set.
            Assert.IsType(Of CYNORIXFiniteStateColumn)(copy.Tables("Invoices").Columns("State"))
            Assert.IsType(Of CYNORIXSequenceCounterColumn)(New CustomerDataSet().Clone().Tables("Invoice").Columns("InvoiceNo"))
        End Sub

        <Fact>
        Public Sub ReadXmlNodeReadsFromANodeAndIgnoresALeaf()
            Dim ds As New InvoiceDataSet()
            Dim doc As New XmlDocument()
            doc.LoadXml("<Export><Leaf/>" & InvoicesXml & "</Export>")
            ' A leaf element holds no table data, so nothing is read and no error is raised.
            ds.ReadXmlNode(doc.DocumentElement.SelectSingleNode("Leaf"))
            Assert.Equal(0UL, ds.TotalRowsCount())
            ' Given the InvoiceDataSet element, the same call reads both invoices and their two
            ' nested lines.
            ds.ReadXmlNode(doc.DocumentElement.SelectSingleNode("InvoiceDataSet"))
            Assert.Equal(2, ds.Invoices.Count)
            Assert.Equal(2, ds.Lines.Count)
        End Sub

        <Fact>
        Public Sub ReadXmlTakesElementsOutsideTheSchemaAsANewTable()
            Dim ds As New InvoiceDataSet()
            Dim doc As New XmlDocument()
            doc.LoadXml("<InvoiceDataSet><Invoices><InvoiceId>10</InvoiceId></Invoices><Notes><Text>Ring</Text></Notes></InvoiceDataSet>")
            ' The unknown Notes element becomes a new table with a Text column, while known rows
            ' still take their defaults.
            ds.ReadXml(doc)
            Assert.Equal("Okänd", ds.Invoices.FindRow({10})("Customer"))
            Assert.Equal("Ring", ds.Tables("Notes").Rows(0)("Text"))
        End Sub

        <Fact>
        Public Sub SerializedSetIsReadBackWithItsRows()
            Dim ds As New InvoiceDataSet()
            ds.Invoices.AddNewRow()("Customer") = "Kalle"
            ' Binary serialization goes through the deserializing constructor.
            Dim stream As New MemoryStream()
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(stream, ds)
            ' The stream is rewound so Deserialize starts at the first byte.
            stream.Position = 0
            Dim binary As DataSet = CType(formatter.Deserialize(stream), DataSet)
            ' XML serialization goes through ReadXmlSerializable.
            Dim serializer As New XmlSerializer(GetType(InvoiceDataSet))
            Dim text As New StringWriter()
            serializer.Serialize(text, ds)
            Dim xml As DataSet = CType(serializer.Deserialize(New StringReader(text.ToString())), DataSet)
            ' Each round trip keeps the row and the nested relation.
            For Each back As DataSet In {binary, xml}
                Assert.Equal("Kalle", back.Tables("Invoices").Rows(0)("Customer"))
                Assert.NotNull(back.Relations("FK_Lines_Invoices"))
            Next
        End Sub

    End Class

End Namespace

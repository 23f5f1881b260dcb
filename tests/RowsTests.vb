Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

' Order, invoice and supply rows, moving rows, and invoice row penalties.
Public Class RowsTests

    Private ReadOnly t As New TestServer()

    Public Sub New()
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType) VALUES ('A1', 'Bolt', 'G')")
    End Sub

    ''' <summary>Adds a row to document 1 through a rowSet of its rows, as a client does.</summary>
    Private Function AddRow(rows As ISAFObject, ParamArray fields() As Object) As ISAFObject
        ' Fields come as name/value pairs, and an odd count makes fields(i + 1) run past the
        ' array. IDDoc is set before the pairs, so a pair naming IDDoc would override it.
        rows.AddNew()
        rows("IDDoc") = 1
        For i = 0 To fields.Length - 1 Step 2
            rows(CStr(fields(i))) = fields(i + 1)
        Next
        ' IsValid is asserted before Update, so a refused row fails with the object's
        ' SAFErrorDescription as the message.
        Assert.True(rows.IsValid, CStr(rows.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
        Assert.True(rows.Update())
        Return rows
    End Function

    Private Function Rows(name As String) As ISAFObject
        Dim rowSet = t.Server.NewObject(name)
        rowSet.Filter = "IDDoc=1"
        rowSet.Init()
        Return rowSet
    End Function

    <Theory>
    <InlineData("SDOrderRow", "12.35")>
    <InlineData("SDInvoiceRow", "12.35")>
    <InlineData("SDSupplyRow", "12.3456")>
    Public Sub RowsAreNumberedTypedFromTheArticleAndOrderAndInvoiceRowsRounded(name As String, amount As String)
        ' Trace: row 2 gets SortNo 2. Moving row 1 to SortNo 5 puts row 2 first when the rows are
        ' reopened, and the third row then gets 6, one past the highest, giving "2 2 | 5 1 | 6 3".
        ' The amount 12.3456 is rounded to two places on order and invoice rows and kept to four
        ' places on supply rows.
        Dim rowSet = Rows(name)
        AddRow(rowSet, "IDGRArticle", 1, "Quantity", 1, "Amount", 12.3456)
        AddRow(rowSet, "IDGRArticle", 1, "Quantity", 2)
        t.Sql("UPDATE " & name & " SET SortNo = 5 WHERE ID = 1")
        rowSet = Rows(name)
        Same(2, rowSet("ID"))
        ' The third row passes IsValid with AltQuantity alone, without Quantity or Amount.
        AddRow(rowSet, "IDGRArticle", 1, "AltQuantity", 3)
        Same("2 2 | 5 1 | 6 3", t.Value("SELECT group_concat(SortNo || ' ' || ID, ' | ') FROM (SELECT * FROM " & name & " ORDER BY SortNo)"))
        Same("G", t.Value("SELECT group_concat(DISTINCT ArticleType) FROM " & name))
        Same(amount, t.Value("SELECT CAST(Amount AS TEXT) FROM " & name & " WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub RowNeedsAnAmountOrQuantityAndThenAnArticle()
        Dim rowSet = Rows("SDOrderRow")
        rowSet.AddNew()
        Assert.False(rowSet.IsValid)
        Same("Err_AOrQValueNeeded", rowSet.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Err_Description))
        rowSet("Amount") = 5
        Assert.False(rowSet.IsValid)
        Same("Err_ArticleIDNeeded", rowSet.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Err_Description))
        Assert.False(rowSet.Update())
        Same(0, t.Value("SELECT COUNT(*) FROM SDOrderRow"))
    End Sub

    <Fact>
    Public Sub MoveRowSwapsWithTheNeighbourAndStopsAtTheEnds()
        Dim rowSet = Rows("SDOrderRow")
        For i = 1 To 3
            AddRow(rowSet, "IDGRArticle", 1, "Quantity", i)
        Next
        Dim order = Function() CStr(t.Value("SELECT group_concat(ID) FROM (SELECT ID FROM SDOrderRow ORDER BY SortNo)"))
        ' After the loop the rowset stands on row 3. Each read of the
        ' ISAFObjectAttributeEnum_MoveFirst attribute swaps the current row with the one sorted
        ' before it and stays on that row, so 1,2,3 becomes 1,3,2 and then 3,1,2. At the top, the
        ' read returns False.
        Assert.True(CBool(rowSet.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_MoveFirst)))
        Assert.Equal("1,3,2", order())
        Same(3, rowSet("ID"))
        Assert.True(CBool(rowSet.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_MoveFirst)))
        Assert.False(CBool(rowSet.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_MoveFirst)))
        Assert.Equal("3,1,2", order())

        rowSet.LastRec()
        ' LastRec puts the rowset on row 2, last in SortNo order, so MoveRow with Direction
        ' ISAFObjectNext has no neighbour and returns False. From the first row, row 3, it swaps
        ' back to 1,3,2.
        Assert.False(CBool(rowSet.Execute("MoveRow", t.Params("OB", rowSet, "Direction", ISAFObjectAttributeEnum.ISAFObjectNext))))
        rowSet.FirstRec()
        Assert.True(CBool(rowSet.Execute("MoveRow", t.Params("OB", rowSet, "Direction", ISAFObjectAttributeEnum.ISAFObjectNext))))
        Assert.Equal("1,3,2", order())
    End Sub

    <Fact>
    Public Sub PenaltyRecordsAreStoredAndReadWithTheirLinks()
        Dim invoice = t.Add("SDInvoice", "IDPartner", 1, "DocNo", 42)
        Dim row = t.Add("SDInvoiceRow", "IDDoc", invoice, "IDSDInvoice", invoice, "IDGRArticle", 1, "Quantity", 1, "Name", "Bolt")
        Dim id = t.Add("SDInvoiceRowPenalty", "IDSDInvoiceRow", row, "IDSourceDoc", invoice, "Amount", 5.5, "BeginPeriod", #12/1/2026#, "EndPeriod", #12/10/2026#, "DayCount", 9)
        ' SDINVOICEROW.NAME and SOURCEDOC.DOCNO are read through the IDSDInvoiceRow and
        ' IDSourceDoc links to the row and invoice added above.
        Dim penalty = t.Open("SDInvoiceRowPenalty", id)
        Same(5.5, penalty("Amount"))
        Assert.Equal(#12/1/2026#, penalty("BeginPeriod"))
        Same("2026-12-10 00:00:00", penalty("EndPeriod"))
        Same("Bolt", penalty("SDINVOICEROW.NAME"))
        Same(42, penalty("SOURCEDOC.DOCNO"))
    End Sub

End Class

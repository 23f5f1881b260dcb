Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

' The shipment worklist.
Public Class SPShipmentTests

    ''' <summary>
    ''' xUnit makes a new instance per test, so the constructor's data is rebuilt on a fresh
    ''' database every time.
    ''' </summary>
    Private ReadOnly t As New TestServer()
    ''' <summary>
    ''' Starts answering Yes; the credit limit test switches it to No.
    ''' </summary>
    Private ReadOnly callBack As New RecordingCallback()
    Private order As Integer

    ''' <summary>An open order for 24 bolts in boxes of 12 from store 1, a finished order, and both
    ''' in session 555.</summary>
    Public Sub New()
        ' The credit limit of 1000 is what the credit limit test measures open invoices against.
        t.Sql("INSERT INTO GRCompany (Code, Name, CreditLimit) VALUES ('C1', 'Acme', 1000)")
        ' Unit 1 is the piece; unit 2 is a box of 12 pieces, which gives the base quantity
        ' conversions asserted below.
        t.Sql("INSERT INTO GRUnit (Code, IDFirst, Relation) VALUES ('PC', NULL, NULL), ('BOX', 1, 12)")
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType, IDGRUnit, QuantityType) VALUES ('A1', 'Bolt', 'G', 1, 'B')")
        order = t.Add("SDOrder", "IDPartner", 1)
        ' Saved right after the open order, so its ID is order + 1, as the header check relies on.
        Dim finished = t.Add("SDOrder", "IDPartner", 1, "DocState", "F")
        ' 24 base pieces are 2 boxes of 12.
        t.Add("SDOrderRow", "IDDoc", order, "IDSDOrder", order, "IDGRArticle", 1, "BaseQuantity", 24, "Quantity", 2, "IDGRUnit", 2, "Amount", 100)
        ' SortNo orders the headers: the open order comes first and the finished one second.
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName) VALUES (555, @p0, 1, 'SDOrder', 'SDConsignmD'), (555, @p1, 2, 'SDOrder', 'SDConsignmD')", order, finished)
    End Sub

    Private Sub Insert(ParamArray entries() As Object)
        ' Every call passes the same source, target, session 555 and store 1, and appends any
        ' extra name/value pairs such as a shipment mode flag.
        t.Server.NewObject("SPShipment").Execute("InsertShipmentRows", t.Params({"SourceDoc", "SDOrder", "TargetDoc", "SDConsignmD", "SessionID", 555, "StoreID", 1}.Concat(entries).ToArray()))
    End Sub

    Private Function Worklist() As String
        ' Each row reads "order row:article:shipped:quantity:store", with "-" for a missing store.
        Return CStr(t.Value("SELECT group_concat(R.IDSDOrderRow || ':' || R.IDGRArticle || ':' || R.ShippedQuantity || ':' || R.Quantity || ':' || IFNULL(R.IDDRStore, '-'), ' ') FROM SPShipmentRow R INNER JOIN SPShipment S ON S.ID = R.IDDoc"))
    End Function

    <Fact>
    Public Sub InsertShipmentRowsBuildsHeadersAndTheRemainderInBaseUnits()
        ' An earlier consignment already holds 6 base pieces of order row 1 and is linked to the
        ' order outside session 555.
        t.Sql("INSERT INTO GDocument (RefType) VALUES ('SDConsignmD')")
        t.Sql("INSERT INTO DDStoreDRow (IDDoc, OrderRowID, BaseQuantity) VALUES (last_insert_rowid(), 1, 6)")
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc) SELECT 0, @p0, MAX(IDDoc) FROM DDStoreDRow", order)
        Insert()
        Same(order & " 1 - | " & (order + 1) & " 1 Err_OrderFinished", t.Value("SELECT group_concat(IDSDOrder || ' ' || IDGRCompany || ' ' || IFNULL(NULLIF(Description, ''), '-'), ' | ') FROM (SELECT * FROM SPShipment ORDER BY SortNo)"))
        ' The remainder is 24 − 6 = 18 pieces, which is 18 / 12 = 1.5 boxes, taken from store 1.
        Assert.Equal("1:1:18.0:1.5:1", Worklist())
    End Sub

    <Fact>
    Public Sub PartialAndDirectShipmentTakeTheQuantityEnteredOnTheOrderAndKeepTheRows()
        t.Sql("UPDATE SDOrderRow SET ShippedQuantity = 12")
        ' With PartialShipment the row takes the 12 entered on the order, which is 1.0 box.
        Insert("PartialShipment", True)
        Assert.Equal("1:1:12.0:1.0:1", Worklist())
        t.Sql("UPDATE SPShipmentRow SET ShippedQuantity = 5")
        ' With DirectShipment the 5 already in the worklist stands, and the box quantity stays
        ' 1.0.
        Insert("DirectShipment", True)
        Assert.Equal("1:1:5.0:1.0:1", Worklist())
        ' The single row still points at its own header, so the second insert did not add a copy.
        Same(1, t.Value("SELECT COUNT(*) FROM SPShipmentRow WHERE IDSPShipment = IDDoc"))

        ' A direct shipment from a DDOrder reads its rows from PDOrderRow.
        t.Sql("CREATE TABLE PDOrderRow (ID INTEGER PRIMARY KEY, IDDoc INTEGER, IDFirst INTEGER, IDGRArticle INTEGER, IDGRUnit INTEGER)")
        t.Sql("INSERT INTO PDOrderRow (IDDoc, IDGRArticle) VALUES (@p0, 1)", order)
        ' Points the existing worklist row at the new PDOrderRow instead of the sales order row.
        t.Sql("UPDATE SPShipmentRow SET IDPDOrderRow = 1, IDSDOrderRow = NULL")
        t.Server.NewObject("SPShipment").Execute("InsertShipmentRows", t.Params("SourceDoc", "DDOrder", "TargetDoc", "DDStoreD", "SessionID", 555, "DirectShipment", True))
        ' The header's IDPDOrder is expected to match the order ID, which is the IDDoc of the
        ' PDOrderRow the row now points at.
        Same(order, t.Value("SELECT S.IDPDOrder FROM SPShipmentRow R INNER JOIN SPShipment S ON S.ID = R.IDSPShipment"))
    End Sub

    <Fact>
    Public Sub PartsOfAKitRowAreExplodedWhenTheTargetAsksForIt()
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType) VALUES ('K1', 'Kit', 'G'), ('P1', 'Part', 'G')")
        t.Sql("INSERT INTO GRArtCompletion (IDGRArticle) VALUES (2)")
        ' Completion 1 makes the kit, article 2, out of 2 pieces of the part, article 3.
        t.Sql("INSERT INTO GRArtCompletionRow (IDGRArtCompletion, IDGRArticle, BaseQuantity) VALUES (1, 3, 2)")
        t.UserOption("SDConsignmD", "UsePartsExplosion", 1)
        Dim kit = t.Add("SDOrderRow", "IDDoc", order, "IDSDOrder", order, "IDGRArticle", 2, "BaseQuantity", 3, "Quantity", 3)
        ' The kit's second row hangs under the first through IDFirst.
        t.Add("SDOrderRow", "IDDoc", order, "IDGRArticle", 2, "BaseQuantity", 3, "Quantity", 3, "IDFirst", kit)
        Insert()
        ' The third entry carries order row 3 with the part's article, and its 6 is 3 kits × 2
        ' parts.
        Assert.Equal("1:1:24.0:2.0:1 2:2:3.0:0.0:1 3:3:6.0:0.0:1", Worklist())
        ' Only the bolt row and the kit row have no IDFirst; the exploded part row is tied to its
        ' parent.
        Same(2, t.Value("SELECT COUNT(*) FROM SPShipmentRow WHERE IDFirst IS NULL"))
    End Sub

    <Fact>
    Public Sub CheckShipmentCountsTheStockOnceAndFlagsOnlyTheShortHeader()
        t.UserOption("SDConsignmD", "CheckStockReserve", 1)
        ' 30 bolts in store 1 against 24 + 10 ordered across the two open orders.
        t.Sql("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity) VALUES (1, 1, 30)")
        Dim second = t.Add("SDOrder", "IDPartner", 1)
        t.Add("SDOrderRow", "IDDoc", second, "IDSDOrder", second, "IDGRArticle", 1, "BaseQuantity", 10, "Quantity", 10, "Amount", 50)
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName) VALUES (555, @p0, 3, 'SDOrder', 'SDConsignmD')", second)
        Insert()
        t.Server.NewObject("SPShipment").Execute("CheckShipment", t.Params("CallBack", callBack))
        ' The finished order keeps its own error, and only the second open order runs short.
        Same("OK Err_OrderFinished Mes_PassiveInStockBalance", t.Value("SELECT group_concat(Description, ' ') FROM (SELECT * FROM SPShipment ORDER BY SortNo)"))
        ' The stock is used once as a running balance: 30 − 24 = 6, then 6 − 10 = −4.
        Same("6.0 -4.0", t.Value("SELECT group_concat(ReserveQuantity, ' ') FROM (SELECT * FROM SPShipmentRow ORDER BY SortNo)"))
        Assert.Empty(callBack.Messages)
    End Sub

    <Fact>
    Public Sub CheckShipmentOfACustomerOverTheLimitAnsweredNoDropsItsRows()
        t.UserOption("SDConsignmD", "CheckCreditLimit", 1)
        Dim paid = t.Add("SDInvoice", "IDPartner", 1, "TotalAmount", 1500)
        ' The two payments of 300 leave 1500 − 600 = 900 unpaid, below the limit of 1000.
        t.Sql("INSERT INTO VDVoucherRow (IDSourceDoc, DocAmount) VALUES (@p0, 300), (@p0, 300)", paid)
        Insert()
        t.Server.NewObject("SPShipment").Execute("CheckShipment", t.Params("CallBack", callBack))
        Assert.Empty(callBack.Messages)

        ' Another 500 brings the unpaid total to 1400, over the limit.
        t.Add("SDInvoice", "IDPartner", 1, "TotalAmount", 500)
        callBack.Answer = SAFMsgBoxResult.safNo
        t.Server.NewObject("SPShipment").Execute("CheckShipment", t.Params("CallBack", callBack))
        Assert.Single(callBack.Messages)
        Assert.StartsWith("Mes_OutOfCreditLimit!", callBack.Messages(0))
        ' Answering No marks every header with the limit message and removes all worklist rows.
        Same("Mes_OutOfCreditLimit", t.Value("SELECT group_concat(DISTINCT Description) FROM SPShipment"))
        Same(0, t.Value("SELECT COUNT(*) FROM SPShipmentRow"))
    End Sub

    <Fact>
    Public Sub ShipmentRowsAreStoredAndReadWithTheirLinks()
        Dim id = t.Add("SPShipmentRow", "Type", "A", "SortNo", 1, "ShippedQuantity", 2, "IDGRArticle", 1, "IDSDOrderRow", 1)
        Dim row = t.Open("SPShipmentRow", id)
        Same(2, row("ShippedQuantity"))
        ' The dotted names read joined fields: the name of article 1 and the 24 base pieces of the
        ' constructor's order row 1.
        Same("Bolt", row("GRARTICLE.NAME"))
        Same(24, row("SDORDERROW.BASEQUANTITY"))
    End Sub

End Class

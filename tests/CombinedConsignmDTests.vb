Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

' Combined delivery notes from several orders.
Public Class CombinedConsignmDTests

    Private ReadOnly t As New TestServer()
    Private ReadOnly callBack As New RecordingCallback()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets fresh seed rows here. Order
    ''' and the assertions refer to the seeded company, article and store as ID 1, and the user
    ''' options 3 and 4 are the doc type and series that the first test finds on the note.
    ''' </summary>
    Public Sub New()
        t.Sql("INSERT INTO GRCompany (Code, Name, LocationAddr) VALUES ('C1', 'Acme', 'Main St 1')")
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType) VALUES ('A1', 'Bolt', 'G')")
        t.Sql("INSERT INTO DRStore (Code) VALUES ('S1')")
        t.UserOption("SDConsignmD", "GRDocType", 3)
        t.UserOption("SDConsignmD", "GRDocSeries", 4)
    End Sub

    ''' <summary>An order of partner 1 with one row of the quantity, at 10 a piece.</summary>
    Private Function Order(quantity As Integer) As Integer
        Dim id = t.Add("SDOrder", "IDPartner", 1, "DocDate", #12/1/2026#, "IDDRStore", 1)
        t.Add("SDOrderRow", "IDDoc", id, "IDSDOrder", id, "IDGRArticle", 1, "Name", "Bolt", "BaseQuantity", quantity, "Quantity", quantity, "Amount", 10 * quantity, "IDDRStore", 1)
        Return id
    End Function

    ''' <summary>
    ''' The entries go to t.Params as the tests pass them, with keys such as "ID.1" followed by
    ''' their values. NoUI and the recording callback are always added, and the params are returned
    ''' so a test can read what the command wrote back, such as TargetID and ReturnID.
    ''' </summary>
    Private Function Combine(ParamArray entries() As Object) As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Dim params = t.Params(entries)
        params.ParamsValue("NoUI") = True
        params.ParamsValue("CallBack") = callBack
        t.Server.NewObject("SDOrder").Execute("CreateCombinedConsignmD", params)
        Return params
    End Function

    Private Function Notes() As Long
        Return CLng(t.Value("SELECT COUNT(*) FROM SDConsignmD"))
    End Function

    ''' <summary>
    ''' Both orders belong to partner 1, so they give one note. It carries both rows in ID order, 10
    ''' at 100 and 5 at 50, and one GDocRel link from each order to it. ReturnID is the first order.
    ''' </summary>
    <Fact>
    Public Sub TwoOrdersOfOnePartnerGiveOneNoteWithBothRows()
        Dim first = Order(10)
        Dim second = Order(5)
        Dim params = Combine("ID.1", first, "ID.2", second)
        Assert.Empty(callBack.Messages)
        Dim note = CInt(params.ParamsValue({"TargetID", "1"}))
        Same(first, params.ParamsValue("ReturnID"))
        Assert.Equal(1L, Notes())
        Same("1 3 4 Acme", t.Value("SELECT IDGRCompany || ' ' || IDGRDocType || ' ' || IDGRDocSeries || ' ' || CompanyName FROM SDConsignmD WHERE ID = @p0", note))
        Same("10.0 100.0 1, 5.0 50.0 1", t.Value("SELECT group_concat(Quantity || ' ' || Amount || ' ' || IDSenderStore, ', ') FROM (SELECT * FROM DDStoreDRow WHERE IDDoc = @p0 ORDER BY ID)", note))
        Same(2, t.Value("SELECT COUNT(*) FROM GDocRel WHERE SessionID = 0 AND IDNextDoc = @p0", note))
    End Sub

    ''' <summary>
    ''' The partners differ, so the orders give two notes. The prompt date is the DocDate plus the
    ''' 30 days of T30: 12/1 gives 12/31, and 12/2 gives 2027-01-01. The deal date comes from each
    ''' order.
    ''' </summary>
    <Fact>
    Public Sub EachNoteTakesTheDealDateOfItsOrdersAndThePromptDateOfTheTermCode()
        t.Sql("INSERT INTO GRCompany (Code, Name) VALUES ('C2', 'Bolts')")
        t.Sql("INSERT INTO GRTermPayment (Code) VALUES ('T30')")
        t.Sql("INSERT INTO GRTermPaymentRow (IDGRTermPayment, PromptTime) VALUES (1, 30)")
        Dim first = Order(10)
        ' At this point only the first order exists, so only its DealDate is set.
        t.Sql("UPDATE GDocument SET DealDate = '2026-12-01 00:00:00'")
        Dim second = t.Add("SDOrder", "IDPartner", 2, "DocDate", #12/2/2026#, "DealDate", #12/3/2026#, "IDDRStore", 1)
        t.Add("SDOrderRow", "IDDoc", second, "IDSDOrder", second, "IDGRArticle", 1, "BaseQuantity", 5, "Quantity", 5, "Amount", 50, "IDDRStore", 1)
        Combine("ID.1", first, "ID.2", second, "ODocDate", "FromSourceDoc", "OCountPDate", "T30")
        Assert.Empty(callBack.Messages)
        Same("1 2026-12-01 2026-12-31, 2 2026-12-03 2027-01-01", t.Value("SELECT group_concat(IDGRCompany || ' ' || date(DealDate) || ' ' || date(PromptDate), ', ') FROM (SELECT * FROM SDConsignmD ORDER BY ID)"))
    End Sub

    ''' <summary>
    ''' Unlike Combine, this call sets no NoUI. The GDocument row dated before 1900 and the
    ''' SDOrder-to-SDInvoice link must both survive it.
    ''' </summary>
    <Fact>
    Public Sub CancelledDialogLeavesOtherDocumentsAndLinksAlone()
        t.Sql("INSERT INTO GDocument (RefType, DealDate) VALUES ('SDConsignmD', '1899-12-30 00:00:00')")
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, PrevDocName, NextDocName) VALUES (0, 1, 'SDOrder', 'SDInvoice')")
        t.Server.NewObject("SDOrder").Execute("CreateCombinedConsignmD", t.Params("ID.1", Order(10), "CallBack", callBack))
        Assert.Empty(callBack.Messages)
        Same(1, t.Value("SELECT COUNT(*) FROM GDocument WHERE DealDate < '1900-01-01'"))
        Same(1, t.Value("SELECT COUNT(*) FROM GDocRel"))
    End Sub

    ''' <summary>
    ''' The first call lacks only the series. The second call lacks both, and it reports only the
    ''' doc type, so each call gives a single message.
    ''' </summary>
    <Fact>
    Public Sub MissingDocTypeOrSeriesGivesItsErrorAndNoNote()
        Dim id = Order(10)
        t.Sql("DELETE FROM SAFUserOption WHERE Name = 'GRDocSeries'")
        Combine("ID.1", id)
        t.Sql("DELETE FROM SAFUserOption")
        Combine("ID.1", id)
        Assert.Equal({"SDConsignmD - Err_DocSeriesMissing", "SDConsignmD - Err_DocTypeMissing"}, callBack.Messages)
        Assert.Equal(0L, Notes())
        Same(0, t.Value("SELECT COUNT(*) FROM GDocRel"))
    End Sub

    ''' <summary>
    ''' The first note delivers all 10, so the second call writes no TargetID, adds no link and
    ''' gives no message.
    ''' </summary>
    <Fact>
    Public Sub NothingLeftToDeliverGivesNoSecondNote()
        Dim id = Order(10)
        Combine("ID.1", id)
        Dim params = Combine("ID.1", id)
        Assert.Equal(1L, Notes())
        Assert.False(params.Exists("TargetID"))
        Assert.Empty(callBack.Messages)
        Same(1, t.Value("SELECT COUNT(*) FROM GDocRel WHERE SessionID = 0"))
    End Sub

    <Fact>
    Public Sub OrderAlreadyDeliveredToTwoNotesStops()
        Dim id = Order(10)
        ' The links point at notes 98 and 99, which don't exist as rows. Two existing links are
        ' enough to stop the command with Err_CombinedTarget.
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName) VALUES (0, @p0, 98, 'SDOrder', 'SDConsignmD'), (0, @p0, 99, 'SDOrder', 'SDConsignmD')", id)
        Combine("ID.1", id)
        Assert.Equal({"Err_CombinedTarget"}, callBack.Messages)
        Assert.Equal(0L, Notes())
    End Sub

    ''' <summary>
    ''' The stock of 20 is shared by both rows. The row for 4 fits, leaving 16, which is too little
    ''' for 18, so that row is left out with one message and the note has only the row for 4.
    ''' </summary>
    <Fact>
    Public Sub StockReserveCountsTheStockOnceAndLeavesTheShortRowOut()
        t.UserOption("SDConsignmD", "CheckStockReserve", 1)
        t.Sql("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity) VALUES (1, 1, 20)")
        Dim note = CInt(Combine("ID.1", Order(4), "ID.2", Order(18)).ParamsValue({"TargetID", "1"}))
        Assert.Equal({"Mes_ShipmentError: Mes_PassiveInStockBalance"}, callBack.Messages)
        Assert.Equal(1L, Notes())
        Same("4.0", t.Value("SELECT group_concat(Quantity) FROM DDStoreDRow WHERE IDDoc = @p0", note))
    End Sub

    ''' <summary>
    ''' The stock is -2, yet the PreReserved note reports nothing. It takes DealState P and the doc
    ''' type of GRDocTypeP, which is 5, not 3.
    ''' </summary>
    <Fact>
    Public Sub APreReservedNoteIsNotCheckedAgainstTheStock()
        t.UserOption("SDConsignmD", "CheckStockReserve", 1)
        t.UserOption("SDConsignmD", "GRDocTypeP", 5)
        t.UserOption("SDConsignmD", "GRDocSeriesP", 6)
        t.Sql("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity) VALUES (1, 1, -2)")
        Dim id = Order(3)
        t.Sql("UPDATE SDOrderRow SET ArticleType = 'G', CompletionType = 'K'")
        Combine("ID.1", id, "ODealState", "PreReserved")
        Assert.Empty(callBack.Messages)
        Same("P 5", t.Value("SELECT DealState || ' ' || IDGRDocType FROM SDConsignmD"))
    End Sub

    <Fact>
    Public Sub DirectAndPartialShipmentTakeTheirQuantities()
        Dim id = Order(10)
        t.Sql("INSERT INTO SPShipmentRow (IDSDOrderRow, ShippedQuantity, IDSAFUser, IDDRStore, IDGRArticle) VALUES (1, 4, 0, 1, 1)")
        ' No order ID is passed here. The note takes the 4 of the shipment row instead of the
        ' ordered 10, priced at 10 a piece to give 40.
        Dim direct = CInt(Combine("DirectShipment", True).ParamsValue({"TargetID", "1"}))
        Same("4.0 40.0", t.Value("SELECT Quantity || ' ' || Amount FROM DDStoreDRow WHERE IDDoc = @p0", direct))

        t.Sql("UPDATE SDOrderRow SET ShippedQuantity = 3")
        ' With PartialShipment the row's ShippedQuantity of 3 is used, giving 3 at 30.
        Dim partly = CInt(Combine("ID.1", id, "PartialShipment", True).ParamsValue({"TargetID", "1"}))
        Same("3.0 30.0", t.Value("SELECT Quantity || ' ' || Amount FROM DDStoreDRow WHERE IDDoc = @p0", partly))
        Assert.Empty(callBack.Messages)
    End Sub

End Class

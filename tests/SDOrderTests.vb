Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

' The sales order.
Public Class SDOrderTests

    ''' <summary>
    ''' xUnit creates the class anew for each test, so every test gets its own server seeded with
    ''' one company.
    ''' </summary>
    Private ReadOnly t As New TestServer()

    Public Sub New()
        t.Sql("INSERT INTO GRCompany (Code, Name, LocationAddr) VALUES ('C1', 'Acme', 'Main St 1')")
    End Sub

    <Fact>
    Public Sub SaveSetsRefTypeBlankContactAndGuidOnce()
        Dim order = t.Server.NewObject("SDOrder")
        order.Init()
        order.AddNew()
        Same("SDOrder", order("REFTYPE"))
        order("IDPartner") = 1
        Assert.True(order.IsValid)
        Assert.True(order.Update())
        Same(" ", order("SubscriberCPerson"))
        Dim guid = CStr(order("DocGUID"))
        Assert.NotEqual("", guid)
        Assert.Contains("DocUpdate: DocObj=SAFDataObject", t.Logged("GDocument"))
        order("Explanation") = "again"
        Assert.True(order.Update())
        Same(guid, t.Value("SELECT DocGUID FROM SDOrder"))
        Same(" ", t.Value("SELECT SubscriberCPerson FROM SDOrder"))
    End Sub

    <Fact>
    Public Sub IsValidRefusesMissingPartnerTaxWithoutTaxAndCertifiedChange()
        Dim order = t.Server.NewObject("SDOrder")
        order.Init()
        order.AddNew()
        Assert.False(order.IsValid)
        Same("Err_PartnerIDNeeded", order.Attributes(ISAFObjectAttributeEnum.SAFObjectAttrErrorDescription))
        order("IDPartner") = 1
        order("TaxAmount") = 5
        Assert.False(order.IsValid)
        Same("Err_TaxAmountWithoutTaxID", order.Attributes(ISAFObjectAttributeEnum.SAFObjectAttrErrorDescription))
        order("IDGRTax") = 2
        Assert.True(order.Update())

        t.Sql("UPDATE GDocument SET IsCertified = 1")
        Dim certified = t.Open("SDOrder", 1)
        certified("Explanation") = "changed"
        Assert.False(certified.Update())
        Same("Err_ChangeCertifiedDoc", certified.Attributes(ISAFObjectAttributeEnum.SAFObjectAttrErrorDescription))
        Same("", t.Value("SELECT Explanation FROM SDOrder"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesOrderAndUnlinksNotesAndInvoices()
        Dim id = t.Add("SDOrder", "IDPartner", 1)
        Dim invoice = t.Add("SDInvoice", "IDPartner", 1, "IDSDOrder", id)
        t.Sql("INSERT INTO GDocument (RefType) VALUES ('SDConsignmD')")
        t.Sql("INSERT INTO L_SDConsignmD (IDREF, IDSDOrder) VALUES (last_insert_rowid(), @p0)", id)
        Assert.True(t.Open("SDOrder", id).Delete())
        Same(0, t.Value("SELECT COUNT(*) FROM SDOrder"))
        Same(Nothing, t.Value("SELECT IDSDOrder FROM SDInvoice WHERE ID = @p0", invoice))
        Same(Nothing, t.Value("SELECT IDSDOrder FROM SDConsignmD"))
    End Sub

    <Fact>
    Public Sub DeleteOfCertifiedOrderRaisesAndKeepsIt()
        Dim id = t.Add("SDOrder", "IDPartner", 1)
        t.Sql("UPDATE GDocument SET IsCertified = 1")
        ' Deleting a certified order raises an exception with the error key as its message and
        ' keeps the row.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() t.Open("SDOrder", id).Delete())
        Assert.Equal("Err_DeleteCertifiedDoc", ex.Message)
        Same(1, t.Value("SELECT COUNT(*) FROM SDOrder"))
    End Sub

    ''' <summary>An order for 10 and 14 bolts packed two to a box at 0.125 a box.</summary>
    Private Function PackedOrder(usePackage As String) As Integer
        ' Article 1 carries package article 2 with TareMultiplier 2, and article 2 carries
        ' PackagePrice 0.125. Both order rows use store 1, and usePackage is stored on the order
        ' itself.
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType, IDPackageArticle, TareMultiplier) VALUES ('A1', 'Bolt', 'G', 2, 2)")
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType, PackagePrice) VALUES ('P1', 'Box', 'G', 0.125)")
        Dim id = t.Add("SDOrder", "IDPartner", 1, "UsePackage", usePackage)
        t.Add("SDOrderRow", "IDDoc", id, "IDSDOrder", id, "IDGRArticle", 1, "BaseQuantity", 10, "Quantity", 10, "IDDRStore", 1)
        t.Add("SDOrderRow", "IDDoc", id, "IDSDOrder", id, "IDGRArticle", 1, "BaseQuantity", 14, "Quantity", 14, "IDDRStore", 1)
        Return id
    End Function

    Private Function PackageRows() As List(Of Dictionary(Of String, Object))
        ' Package rows are the order rows for article 2, the box.
        Return t.Connect.Rows("SELECT Quantity, UnitPrice, Amount, Name FROM SDOrderRow WHERE IDGRArticle = 2")
    End Function

    <Fact>
    Public Sub AfterUpdateAddsPackageRowsNotifiesGDocumentAndFinishesSupply()
        ' UsePackage "" on the order defers to the user option set to 1. The two rows give one
        ' package row with quantity (10 + 14) × 2 = 48 at 0.125 each, an amount of 6. The 10-piece
        ' supply row is fully ordered, so the linked supply becomes 'F'.
        t.UserOption("SDOrder", "UsePackage", 1)
        Dim id = PackedOrder("")
        Dim supply = t.Add("SDSupply", "IDPartner", 1)
        Dim supplyRow = t.Add("SDSupplyRow", "IDDoc", supply, "IDSDSupply", supply, "IDGRArticle", 1, "Quantity", 10, "BaseQuantity", 10)
        t.Sql("UPDATE SDOrderRow SET IDSDSupplyRow = @p0 WHERE BaseQuantity = 10", supplyRow)
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName) VALUES (0, @p0, @p1, 'SDSupply', 'SDOrder')", supply, id)

        t.Open("SDOrder", id).Execute("AfterUpdate", t.Params("ID.1", id))

        Dim rows = PackageRows()
        Assert.Single(rows)
        Same(48, rows(0)("Quantity"))
        Same(6, rows(0)("Amount"))
        Same("Box", rows(0)("Name"))
        Assert.Contains("AfterUpdate: ID.1=" & id & "; DocObj=SDOrder", t.Logged("GDocument"))
        Same("F", t.Value("SELECT DocState FROM SDSupply"))
    End Sub

    <Fact>
    Public Sub PackageRowsFollowTheOptionUnlessUsePackageIsSetAndAreRebuilt()
        ' The order's 'Y' turns packages on without the option, and a second AfterUpdate rebuilds
        ' the package row rather than adding another. With 'N', the order overrides the option set
        ' to 1, and no package row comes back.
        Dim id = PackedOrder("Y")
        Dim order = t.Open("SDOrder", id)
        order.Execute("AfterUpdate", t.Params("ID.1", id))
        order.Execute("AfterUpdate", t.Params("ID.1", id))
        Assert.Single(PackageRows())

        order("UsePackage") = "N"
        order.Update()
        t.UserOption("SDOrder", "UsePackage", 1)
        t.Sql("DELETE FROM SDOrderRow WHERE IDGRArticle = 2")
        order.Execute("AfterUpdate", t.Params("ID.1", id))
        Assert.Empty(PackageRows())
    End Sub

    <Fact>
    Public Sub SupplyOrderedOnlyInPartStaysOpen()
        ' The order takes only 10 of the supply row's 20, so the supply's DocState stays empty.
        Dim id = t.Add("SDOrder", "IDPartner", 1)
        Dim supply = t.Add("SDSupply", "IDPartner", 1)
        t.Add("SDSupplyRow", "IDDoc", supply, "IDSDSupply", supply, "IDGRArticle", 1, "Quantity", 20, "BaseQuantity", 20)
        t.Add("SDOrderRow", "IDDoc", id, "IDSDOrder", id, "IDGRArticle", 1, "BaseQuantity", 10, "Quantity", 10, "IDSDSupplyRow", 1)
        t.Sql("INSERT INTO GDocRel (SessionID, IDPrevDoc, IDNextDoc, PrevDocName, NextDocName) VALUES (0, @p0, @p1, 'SDSupply', 'SDOrder')", supply, id)
        t.Open("SDOrder", id).Execute("AfterUpdate", t.Params("ID.1", id))
        Same("", t.Value("SELECT DocState FROM SDSupply"))
    End Sub

    <Fact>
    Public Sub FollowUpDocumentsGoToGDocument()
        ' CreateAPInvoice asks GDocument for an SDInvoice with ForAdvancePayment set and the
        ' order's TotalAmount 250 as AdvancePAmount.
        Dim id = t.Add("SDOrder", "IDPartner", 1, "TotalAmount", 250)
        Dim order = t.Open("SDOrder", id)
        order.Execute("CreateConsignmD", t.Params("ID.1", id))
        order.Execute("CreateSDInvoice", t.Params("ID.1", id))
        order.Execute("CreateAPInvoice", t.Params("ID.1", id))
        order.Execute("ChangeCurrency", t.Params("ID.1", id))
        Dim log = t.Logged("GDocument")
        Assert.Contains("CreateDocument: ID.1=1; SourceDoc=SDOrder; TargetDoc=SDConsignmD", log)
        Assert.Contains("CreateDocument: ID.1=1; SourceDoc=SDOrder; TargetDoc=SDInvoice", log)
        Assert.Contains("CreateDocument: ID.1=1; SourceDoc=SDOrder; TargetDoc=SDInvoice; ForAdvancePayment=True; AdvancePAmount=250", log)
        Assert.Contains("ChangeCurrency: ID.1=1", log)
    End Sub

    <Fact>
    Public Sub GatedCreatesNeedDebugModeAndTheLicence()
        Dim id = t.Add("SDOrder", "IDPartner", 1)
        Dim order = t.Open("SDOrder", id)
        Dim callBack As New RecordingCallback()
        For Each create In {"CreateDDProduction", "CreatePDOrder", "CreateMOOrder", "CreateDDOrder"}
            order.Execute(create, t.Params("CallBack", callBack))
        Next
        Assert.Equal({"Mes_NotEnabled", "Mes_NotEnabled", "Mes_NotEnabled", "Mes_NotEnabled"}, callBack.Messages)
        Assert.DoesNotContain(t.Logged("GDocument"), Function(l) l.StartsWith("CreateDocument"))

        t.Server.Attributes(SAFServerAttributeEnum.SAF_Debug_Mode) = True
        callBack.Messages.Clear()
        For Each create In {"CreateDDProduction", "CreatePDOrder", "CreateMOOrder", "CreateDDOrder"}
            order.Execute(create, t.Params("CallBack", callBack))
        Next
        Assert.Equal({"Mes_NotEnabled"}, callBack.Messages)
        ' Each create entry is cut from "TargetDoc=" onward, so only the targets are compared, in
        ' call order.
        Dim targets = t.Logged("GDocument").Where(Function(l) l.StartsWith("CreateDocument")).Select(Function(l) l.Substring(l.IndexOf("TargetDoc=")))
        Assert.Equal({"TargetDoc=DDProduction", "TargetDoc=PDOrder", "TargetDoc=MOOrder"}, targets)
    End Sub

    <Fact>
    Public Sub StructureMovesPayerColumnsToTheCompany()
        ' L_SDOrder is created here in its old shape with payer columns and IDReceiver, and
        ' LastStrucChange is stored before BuildStructure runs.
        Dim old As New TestServer(False)
        old.Sql("INSERT INTO GRCompany (Code, Name, LocationAddr) VALUES ('C1', 'Acme', 'Main St 1'), ('C2', 'Bolts Ltd', 'Dock 2')")
        old.Sql("INSERT INTO SAFOption (IDSAFUser, Section, Name, Value) VALUES (0, 'Database', 'LastStrucChange', 36000)")
        old.Sql("CREATE TABLE L_SDOrder (IDRef INTEGER PRIMARY KEY, PayerName TEXT, PayerAddr TEXT, IDReceiver INTEGER)")
        old.Sql("INSERT INTO GDocument (ID, IDPartner) VALUES (1, 1), (2, 1)")
        old.Sql("INSERT INTO L_SDOrder VALUES (1, '', '', 2), (2, 'Payer', 'Payer St', NULL)")
        old.BuildStructure()
        ' Row 1 had an empty payer and IDReceiver 2, so it takes company 2's name and address and
        ' keeps the partner's own. Row 2 had its own payer text and no IDReceiver, so it keeps
        ' that text under company 1. The temporary tmpL_SDOrder table is gone afterwards.
        Same("2 Bolts Ltd Dock 2 Acme Main St 1", old.Value("SELECT IDGRCompany || ' ' || CompanyName || ' ' || CompanyAddr || ' ' || PartnerName || ' ' || PartnerAddr FROM SDOrder WHERE ID = 1"))
        Same("1 Payer Payer St", old.Value("SELECT IDGRCompany || ' ' || CompanyName || ' ' || CompanyAddr FROM SDOrder WHERE ID = 2"))
        Assert.False(old.Connect.Exists("tmpL_SDOrder"))
    End Sub

End Class

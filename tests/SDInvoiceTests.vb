Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

' The sales invoice.
Public Class SDInvoiceTests

    Private ReadOnly t As New TestServer()
    ''' <summary>
    ''' Collects the messages the code sends. Tests hand it over either through the connection's
    ''' SAFConnectComm attribute or as the CallBack parameter, and set Answer to choose the reply.
    ''' </summary>
    Private ReadOnly callBack As New RecordingCallback()

    Public Sub New()
        t.Sql("INSERT INTO GRCompany (Code, Name, LocationAddr) VALUES ('C1', 'Acme', 'Main St 1'), ('C2', 'Bolts', 'Dock 2')")
    End Sub

    Private Function Invoice(ParamArray fields() As Object) As Integer
        ' The base pairs come first and the caller's pairs are appended. With TotalAmount -500 the
        ' balance test expects -300, so a later pair overrides an earlier one of the same name.
        Return t.Add("SDInvoice", {"IDPartner", 1, "TotalAmount", 1000, "TotalAmountBase", 1000, "TotalAmountRef", 1000}.Concat(fields).ToArray())
    End Function

    ''' <summary>A voucher of the partner with one row paying amount of the document.</summary>
    Private Function Voucher(docName As String, document As Integer, amount As Integer, Optional docDate As Object = Nothing) As Integer
        ' Creates a booked ('OK') payment document of partner 1 with one VDVoucherRow on bank
        ' account 5 paying amount to document. PAmount is 3 so that a later reset to zero is
        ' visible.
        t.Sql("INSERT INTO GDocument (DocName, IDPartner, BookState, DocDate) VALUES (@p0, 1, 'OK', @p1)", docName, docDate)
        ' last_insert_rowid gives the ID of the GDocument row just inserted on this connection.
        Dim id = CInt(t.Value("SELECT last_insert_rowid()"))
        t.Sql("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, IDBRAccount, Amount, DocAmount, AmountBase, AmountRef, PAmount) VALUES (@p0, @p1, 5, @p2, @p2, @p2, @p2, 3)", id, document, amount)
        Return id
    End Function

    <Fact>
    Public Sub SaveStampsGuidAndMovesPaymentsToANewBankAccount()
        Dim id = Invoice("IDBRAccount", 5)
        Same("SDInvoice", t.Value("SELECT RefType FROM SDInvoice"))
        Same(" ", t.Value("SELECT PartnerName FROM SDInvoice"))
        Dim guid = t.Value("SELECT DocGUID FROM SDInvoice")
        Dim booked = Voucher("VDBankIn", id, 400)
        Dim open = Voucher("VDCashIn", id, 100)
        t.Sql("UPDATE GDocument SET BookState = 'X' WHERE ID = @p0", open)
        t.Sql("INSERT INTO BBooking (IDDoc) VALUES (@p0)", booked)

        Dim inv = t.Open("SDInvoice", id)
        inv("IDBRAccount") = 7
        Assert.True(inv.Update())
        Same(guid, t.Value("SELECT DocGUID FROM SDInvoice"))
        Same("7,7", t.Value("SELECT group_concat(IDBRAccount) FROM VDVoucherRow"))
        Same("SE N", t.Value("SELECT (SELECT BookState FROM GDocument WHERE ID = @p0) || ' ' || (SELECT BookState FROM GDocument WHERE ID = @p1)", booked, open))
        Same(0, t.Value("SELECT COUNT(*) FROM BBooking"))
    End Sub

    <Fact>
    Public Sub IsValidRefusesMissingPartnerTaxWithoutTaxAndCertifiedChange()
        Dim inv = t.Server.NewObject("SDInvoice")
        inv.Init()
        inv.AddNew()
        Assert.False(inv.IsValid)
        Same("Err_PartnerIDNeeded", inv.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
        inv("IDPartner") = 1
        inv("TaxAmount") = 5
        Assert.False(inv.IsValid)
        Same("Err_TaxAmountWithoutTaxID", inv.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
        inv("IDGRTax") = 1
        Assert.True(inv.Update())
        t.Sql("UPDATE GDocument SET IsCertified = 1")
        inv = t.Open("SDInvoice", 1)
        inv("Explanation") = "changed"
        Assert.False(inv.Update())
        Same("Err_ChangeCertifiedDoc", inv.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
    End Sub

    <Fact>
    Public Sub PartnerChangeClearsStateAndDetachesPayments()
        Dim id = Invoice("DocState", "F")
        Dim paid = Voucher("VDBankIn", id, 400)
        Dim inv = t.Open("SDInvoice", id)
        inv("IDPartner") = 2
        Assert.True(inv.Update())
        Same("2 ", t.Value("SELECT IDPartner || ' ' || DocState FROM SDInvoice"))
        Same(" 1", t.Value("SELECT DocState || ' ' || IsChanged FROM GDocument WHERE ID = @p0", paid))
        Same(paid & " 400.0 0.0", t.Value("SELECT IDSourceDoc || ' ' || DocAmount || ' ' || PAmount FROM VDVoucherRow"))
    End Sub

    <Fact>
    Public Sub PartnerChangeRefusedWhileABalanceDocOfTheOldPartnerListsIt()
        Dim id = Invoice()
        Voucher("VDBalanceDoc", id, 0)
        Dim inv = t.Open("SDInvoice", id)
        inv("IDPartner") = 2
        Assert.False(inv.Update())
        Same(1, t.Value("SELECT IDPartner FROM SDInvoice"))
    End Sub

    <Fact>
    Public Sub DeleteDisconnectsPaymentsWhenAnsweredYesAndUnlinks()
        Dim id = Invoice()
        Dim paid = Voucher("VDBankIn", id, 400)
        t.Sql("INSERT INTO GDocument (RefType) VALUES ('SDConsignmD')")
        ' The note is a GDocument header plus an L_SDConsignmD row that shares its ID through
        ' IDREF; it is read back through SDConsignmD.
        t.Sql("INSERT INTO L_SDConsignmD (IDREF, IDSDInvoice) VALUES (last_insert_rowid(), @p0)", id)
        t.Sql("INSERT INTO CADocument (IDSDInvoice) VALUES (@p0)", id)
        t.Connect.Attributes(ISAFConnectAttributeEnum.SAFConnectComm) = callBack

        Assert.True(t.Open("SDInvoice", id).Delete())
        Assert.Equal({"Mes_DisconnectPayment"}, callBack.Messages)
        Same(0, t.Value("SELECT COUNT(*) FROM SDInvoice"))
        Same(paid, t.Value("SELECT IDSourceDoc FROM VDVoucherRow"))
        Assert.Contains("AfterUpdate: DocObj=SAFDataObject", t.Logged("VDBankIn"))
        Same(Nothing, t.Value("SELECT IDSDInvoice FROM SDConsignmD"))
        Same(Nothing, t.Value("SELECT IDSDInvoice FROM CADocument"))
    End Sub

    <Fact>
    Public Sub DeleteRefusedWhenCertifiedOrListedOnABalanceDoc()
        Dim certified = Invoice("DocNo", 1)
        Dim listed = Invoice("DocNo", 2)
        t.Sql("UPDATE GDocument SET IsCertified = 1 WHERE ID = @p0", certified)
        Voucher("VDBalanceDoc", listed, 0)
        Assert.Equal("Err_DeleteCertifiedDoc", Assert.ThrowsAny(Of Exception)(Sub() t.Open("SDInvoice", certified).Delete()).Message)
        Assert.Equal("Err_UsedOnVDBalanceDoc", Assert.ThrowsAny(Of Exception)(Sub() t.Open("SDInvoice", listed).Delete()).Message)
        Same(2, t.Value("SELECT COUNT(*) FROM SDInvoice"))
    End Sub

    <Fact>
    Public Sub AfterUpdateLinksTheOrderAndRebuildsTheNoteWhenAnsweredYes()
        Dim order = t.Add("SDOrder", "IDPartner", 1)
        Dim id = Invoice("IDSDOrder", order)
        ' This GDocRel row points at a previous document 77 rather than the order. After
        ' AfterUpdate, only the order's ID remains as previous document, so the stale link has
        ' been replaced.
        t.Sql("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, 'SDOrder', 'SDInvoice', 77, @p0)", id)
        t.Sql("INSERT INTO GDocument (RefType, IDPartner) VALUES ('SDConsignmD', 1)")
        t.Sql("INSERT INTO L_SDConsignmD (IDREF, IDSDInvoice) VALUES (last_insert_rowid(), @p0)", id)

        t.Open("SDInvoice", id).Execute("AfterUpdate", t.Params("ID.1", id, "CallBack", callBack))
        Same(order, t.Value("SELECT group_concat(IDPrevDoc) FROM GDocRel WHERE IDNextDoc = @p0", id))
        Assert.Equal({"Mes_RecreateSDConsignmD"}, callBack.Messages)
        Dim log = t.Logged("GDocument")
        ' The log line shows the parameters GDocument received, with DocObj naming the calling
        ' class. A second entry shows the note rebuilt from the invoice with NoUI set.
        Assert.Contains(log, Function(l) l.StartsWith("AfterUpdate: ID.1=" & id & "; CallBack=RecordingCallback; DocObj=SDInvoice"))
        Assert.Contains(log, Function(l) l.StartsWith("CreateDocument:") AndAlso l.EndsWith("NoUI=True; SourceDoc=SDInvoice; TargetDoc=SDConsignmD"))
    End Sub

    <Fact>
    Public Sub AfterUpdateDetachesANoteOfAnotherPartnerWhenAnsweredNoAndOnlyTellsOfACertifiedOne()
        Dim id = Invoice()
        t.Sql("INSERT INTO GDocument (RefType, IDPartner) VALUES ('SDConsignmD', 2)")
        t.Sql("INSERT INTO L_SDConsignmD (IDREF, IDSDInvoice) VALUES (last_insert_rowid(), @p0)", id)
        t.Sql("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, 'SDConsignmD', 'SDInvoice', 3, @p0)", id)
        callBack.Answer = SAFMsgBoxResult.SAFNoMsgBoxResult
        t.Open("SDInvoice", id).Execute("AfterUpdate", t.Params("ID.1", id, "CallBack", callBack))
        Assert.Equal({"Mes_RecreateSDConsignmD", "Mes_GRCompanyMismatch"}, callBack.Messages)
        Same(Nothing, t.Value("SELECT IDSDInvoice FROM SDConsignmD"))
        Same(0, t.Value("SELECT COUNT(*) FROM GDocRel"))

        t.Sql("UPDATE L_SDConsignmD SET IDSDInvoice = @p0", id)
        t.Sql("UPDATE GDocument SET IsCertified = 1 WHERE RefType = 'SDConsignmD'")
        callBack.Messages.Clear()
        t.Open("SDInvoice", id).Execute("AfterUpdate", t.Params("ID.1", id, "CallBack", callBack))
        Assert.Equal({"Mes_NoRecreate_IsCertified"}, callBack.Messages)
    End Sub

    <Fact>
    Public Sub AfterUpdateRechecksTheFinishedStateAndJoinsACreatedInvoiceToItsPayment()
        Dim id = Invoice("DocState", "F", "ReferenceNo", "R1")
        t.UserOption("VDVoucher", "JoinCreatedInvoice", 1)
        Dim payment = Voucher("VDBankIn", 0, 1000)
        t.Sql("UPDATE GDocument SET ReferenceNo = 'R1', TotalAmountBase = 1000 WHERE ID = @p0", payment)
        t.Sql("UPDATE VDVoucherRow SET IDSourceDoc = IDVDVoucher")

        t.Open("SDInvoice", id).Execute("AfterUpdate", t.Params("ID.1", id, "IsCreated", True))
        Dim log = t.Logged("GDocument")
        Assert.Contains(log, Function(l) l.StartsWith("SetStateToEmpty:"))
        Assert.Contains(log, Function(l) l.StartsWith("SetStateToFinished:"))
        Same(id, t.Value("SELECT IDSourceDoc FROM VDVoucherRow"))
    End Sub

    ''' <summary>
    ''' Sets the ID under the key pair ID and 1, then stores the return value of GetBalance as
    ''' Result, so a test reads both the output parameters and the return value from one object.
    ''' </summary>
    Private Function Balance(id As Integer, ParamArray entries() As Object) As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Dim params = t.Params(entries)
        params.ParamsValue({"ID", "1"}) = id
        Dim result = t.Server.NewObject("SDInvoice").Execute("GetBalance", params)
        params.ParamsValue("Result") = result
        Return params
    End Function

    <Fact>
    Public Sub GetBalanceWithoutPaymentRunsThePenaltyToToday()
        ' 1020 fits 1000 plus 1000 × 10% × 73 / 365 = 20 of penalty. With no payment, GetBalance
        ' fills DueAmount and returns Nothing.
        Dim id = Invoice("PromptDate", Today.AddDays(-73), "PenaltyPercent", 10)
        Dim result = Balance(id)
        Same(1020, result.ParamsValue("DueAmount"))
        Same(1020, result.ParamsValue("DueAmountRef"))
        Same(Nothing, result.ParamsValue("Result"))
    End Sub

    <Fact>
    Public Sub GetBalanceTakesPaymentsAndThePenaltyUpToEachPayment()
        Dim prompt = #11/1/2026#
        ' 36.5% a year is 0.1% a day. The 22 fits a penalty counted from the prompt date up to
        ' each payment on what was still owed: 1000 × 0.1% × 10 days = 10, then 600 × 0.1% × 20
        ' days = 12, on a fully paid total.
        Dim id = Invoice("PromptDate", prompt, "PenaltyPercent", 36.5)
        Voucher("VDBankIn", id, 400, prompt.AddDays(10))
        Voucher("VDBankIn", id, 600, prompt.AddDays(20))
        Same(22, Balance(id, "ComputePenalty", True).ParamsValue("DueAmount"))

        ' Without ComputePenalty, an invoice with payments leaves DueAmount unset and GetBalance
        ' returns True.
        Dim plain = Balance(id)
        Assert.False(plain.Exists("DueAmount"))
        Assert.True(CBool(plain.ParamsValue("Result")))

        ' With the fine exaction, each currency subtracts its own penalty amount.
        t.UserOption("SDInvoice", "CountFineExaction", 1)
        t.Sql("INSERT INTO SDInvoiceRowPenalty (IDSourceDoc, EndPeriod, Amount, AmountBase, AmountRef) VALUES (@p0, @p1, 50, 50, 20)", id, prompt.AddDays(5))
        Dim fined = Balance(id, "ComputePenalty", True)
        Same(-79, fined.ParamsValue("DueAmount"))
        Same(-18.4, fined.ParamsValue("DueAmountRef"))
    End Sub

    <Fact>
    Public Sub GetBalanceOfANegativeTotalSubtractsPaymentsWithoutPenalty()
        ' The base TotalAmount 1000 is overridden to -500. Subtracting the -200 payment gives
        ' -300, with no penalty added despite the 10% rate and a payment after the prompt date.
        Dim id = Invoice("TotalAmount", -500, "PromptDate", #1/1/2026#, "PenaltyPercent", 10)
        Voucher("VDBankIn", id, -200, #2/1/2026#)
        Same(-300, Balance(id, "ComputePenalty", True).ParamsValue("DueAmount"))
    End Sub

    <Fact>
    Public Sub ChangeDealStateTogglesStateTypeAndSeries()
        ' Options 11 and 12 give the type and series for DealState 'P', and 21 and 22 give them
        ' for the plain state.
        t.UserOption("SDInvoice", "GRDocTypeP", 11)
        t.UserOption("SDInvoice", "GRDocSeriesP", 12)
        t.UserOption("SDInvoice", "GRDocType", 21)
        t.UserOption("SDInvoice", "GRDocSeries", 22)
        Dim first = Invoice("DocNo", 5, "SourceDocNo", "S5")
        Dim second = Invoice()
        Dim params = t.Params("ID.1", first, "ID.2", second)
        Assert.True(CBool(t.Server.NewObject("SDInvoice").Execute("ChangeDealState", params)))
        Same(first, params.ParamsValue("ReturnID"))
        ' Both invoices switch to 'P' with type 11 and series 12, DocNo reset to 0 and SourceDocNo
        ' emptied, which leaves the trailing space. ReturnID is the first ID, and GDocument logs
        ' one AfterUpdate per invoice.
        Same("P 11 12 0 ,P 11 12 0 ", t.Value("SELECT group_concat(DealState || ' ' || IDGRDocType || ' ' || IDGRDocSeries || ' ' || DocNo || ' ' || SourceDocNo) FROM SDInvoice"))
        Assert.Equal(2, t.Logged("GDocument").Where(Function(l) l.StartsWith("AfterUpdate")).Count())
        t.Server.NewObject("SDInvoice").Execute("ChangeDealState", t.Params("ID.1", first))
        ' A second toggle of the first invoice clears DealState and restores type 21 and series
        ' 22.
        Same(" 21 22", t.Value("SELECT DealState || ' ' || IDGRDocType || ' ' || IDGRDocSeries FROM SDInvoice WHERE ID = @p0", first))
    End Sub

    <Fact>
    Public Sub FollowUpDocumentsGoToVoucherBalanceDocAndGDocument()
        Dim id = Invoice()
        Dim inv = t.Open("SDInvoice", id)
        ' CreateBankIncome and CreateCashIncome both go to VDVoucher with their voucher type,
        ' CreateVDBalanceDoc goes to VDBalanceDoc, and the remaining commands go to GDocument.
        For Each create In {"CreateBankIncome", "CreateCashIncome", "CreateConsignmD", "CreateVDBalanceDoc", "CreateBDBookingO", "ChangeCurrency"}
            inv.Execute(create, t.Params("ID.1", id))
        Next
        Assert.Equal({"CreateVoucher: ID.1=1; VTypeName=VDBankIn", "CreateVoucher: ID.1=1; VTypeName=VDCashIn"}, t.Logged("VDVoucher"))
        Assert.Equal({"CreateVDBalanceDoc: ID.1=1; RefType=SDInvoice"}, t.Logged("VDBalanceDoc"))
        Dim log = t.Logged("GDocument")
        Assert.Contains("CreateDocument: ID.1=1; SourceDoc=SDInvoice; TargetDoc=SDConsignmD", log)
        Assert.Contains("CreateDocument: ID.1=1; SourceDoc=SDInvoice; TargetDoc=BDBookingO", log)
        Assert.Contains("ChangeCurrency: ID.1=1", log)
    End Sub

    <Fact>
    Public Sub StructureMovesBuyerColumnsToTheCompany()
        ' L_SDInvoice is created here in its old shape with buyer columns, and LastStrucChange is
        ' stored before BuildStructure runs.
        Dim old As New TestServer(False)
        old.Sql("INSERT INTO GRCompany (Code, Name, LocationAddr) VALUES ('C1', 'Acme', 'Main St 1'), ('C2', 'Bolts Ltd', 'Dock 2')")
        old.Sql("INSERT INTO SAFOption (IDSAFUser, Section, Name, Value) VALUES (0, 'Database', 'LastStrucChange', 30000)")
        old.Sql("CREATE TABLE L_SDInvoice (IDRef INTEGER PRIMARY KEY, BuyerName TEXT, BuyerAddr TEXT, IDBuyer INTEGER)")
        old.Sql("INSERT INTO GDocument (ID, IDPartner) VALUES (1, 1), (2, 1)")
        old.Sql("INSERT INTO L_SDInvoice VALUES (1, '', '', 2), (2, 'Buyer', 'Buyer St', NULL)")
        old.BuildStructure()
        ' Row 1 had an empty buyer and IDBuyer 2, so it takes company 2's name and address
        ' alongside the partner's name. Row 2 had its own buyer text and no IDBuyer, so it keeps
        ' that text under company 1, its partner. The temporary tmpL_SDInvoice table is gone
        ' afterwards.
        Same("2 Bolts Ltd Dock 2 Acme", old.Value("SELECT IDGRCompany || ' ' || CompanyName || ' ' || CompanyAddr || ' ' || PartnerName FROM SDInvoice WHERE ID = 1"))
        Same("1 Buyer Buyer St", old.Value("SELECT IDGRCompany || ' ' || CompanyName || ' ' || CompanyAddr FROM SDInvoice WHERE ID = 2"))
        Assert.False(old.Connect.Exists("tmpL_SDInvoice"))
    End Sub

End Class

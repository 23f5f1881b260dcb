Imports Mellaria.SAF.SAFTypeLibNET
Imports Xunit

' The supply order.
Public Class SDSupplyTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own fresh in-memory
    ''' database.
    ''' </summary>
    Private ReadOnly t As New TestServer()

    <Fact>
    Public Sub SaveValidatesStampsAndDeleteUnlinksOrders()
        Dim supply = t.Server.NewObject("SDSupply")
        supply.Init()
        supply.AddNew()
        Assert.False(supply.IsValid)
        ' Same compares text here, so the check is on the error key left by the failed validation.
        Same("Err_PartnerIDNeeded", supply.Attributes(ISAFObjectAttributeEnum.ErrorDescription))
        supply("IDPartner") = 1
        Assert.True(supply.Update())
        ' The expected text is "SDSupply", a separator space and one more space, so RefType holds
        ' the object name and SubscriberCPerson is a single space, not NULL; a NULL would make the
        ' whole concatenation NULL.
        Same("SDSupply  ", t.Value("SELECT RefType || ' ' || SubscriberCPerson FROM SDSupply"))
        Dim guid = t.Value("SELECT DocGUID FROM SDSupply")
        Assert.NotEqual("", guid)
        supply("Explanation") = "again"
        Assert.True(supply.Update())
        ' The second save must keep the DocGUID that the first save filled.
        Same(guid, t.Value("SELECT DocGUID FROM SDSupply"))

        Dim id = CInt(supply("ID"))
        Dim order = t.Add("SDOrder", "IDPartner", 1, "IDSDSupply", id)
        ' The certified flag is read from the GDocument row that shares the supply's ID.
        t.Sql("UPDATE GDocument SET IsCertified = 1 WHERE ID = @p0", id)
        Assert.Equal("Err_DeleteCertifiedDoc", Assert.ThrowsAny(Of Exception)(Sub() t.Open("SDSupply", id).Delete()).Message)
        t.Sql("UPDATE GDocument SET IsCertified = 0 WHERE ID = @p0", id)
        Assert.True(t.Open("SDSupply", id).Delete())
        Same(0, t.Value("SELECT COUNT(*) FROM SDSupply"))
        ' Same turns Nothing and a database NULL into the same empty text, so this checks that the
        ' order survived with its link cleared.
        Same(Nothing, t.Value("SELECT IDSDSupply FROM SDOrder WHERE ID = @p0", order))
    End Sub

    <Fact>
    Public Sub AfterUpdateReloadsTheSupplyAndCreateSDOrderAsksGDocument()
        Dim id = t.Add("SDSupply", "IDPartner", 1)
        Dim supply = t.Open("SDSupply", id)
        supply.Execute("AfterUpdate", t.Params("ID.1", id))
        supply.Execute("CreateSDOrder", t.Params("ID.1", id))
        Dim log = t.Logged("GDocument")
        ' Both calls leave their trace in GDocument's log rather than the supply's, each carrying
        ' the supply ID.
        Assert.Contains("AfterUpdate: ID.1=" & id & "; DocObj=SDSupply", log)
        Assert.Contains("CreateDocument: ID.1=" & id & "; SourceDoc=SDSupply; TargetDoc=SDOrder", log)
    End Sub

End Class

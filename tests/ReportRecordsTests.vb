Imports Xunit

' The report parameter records.
Public Class ReportRecordsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from its own TestServer,
    ''' seeded by the constructor.
    ''' </summary>
    Private ReadOnly t As New TestServer()

    Public Sub New()
        t.Sql("INSERT INTO GRArticle (Code) VALUES ('A1'), ('A2'), ('A3')")
        t.Sql("INSERT INTO GRCompany (Code) VALUES ('C1'), ('C2')")
        t.Sql("INSERT INTO EREmployee (Code) VALUES ('E1')")
    End Sub

    <Theory>
    <InlineData("SPABC")>
    <InlineData("SPOrder")>
    <InlineData("SPTurnover")>
    Public Sub SaveNullsZeroIdsAndAfterUpdateFillsTheCodes(name As String)
        ' The ID lists are text. "3, 1" comes back as "A3, A1", so codes follow list order rather
        ' than ID order. IDSAFUSER 0 is stored as NULL, which IFNULL shows as '-'.
        Dim id = t.Add(name, "GRARTICLEIDS", "3, 1", "PARTNERIDS", "2", "WORKERIDS", "1", "IDSAFUSER", 0)
        Dim params = t.Params("ID.1", id)
        Dim report = t.Server.NewObject(name)
        Assert.Null(report.Execute("AfterUpdate", params))
        Same(id, params.ParamsValue("ReturnID"))
        Same("A3, A1|C2|E1|-", t.Value("SELECT ARTICLECODES || '|' || PARTNERCODES || '|' || WORKERCODES || '|' || IFNULL(IDSAFUSER, '-') FROM " & name))
        Assert.Null(report.Execute("MakeReport", params))
    End Sub

    <Fact>
    Public Sub AfterUpdateWithoutARecordGivesNoReturnID()
        Dim params = t.Params("ID.1", 9)
        t.Server.NewObject("SPABC").Execute("AfterUpdate", params)
        ' No SPABC record with ID 9 exists, so AfterUpdate leaves ReturnID absent from the
        ' parameters.
        Assert.False(params.Exists("ReturnID"))
    End Sub

End Class

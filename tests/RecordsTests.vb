Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Xunit

' The structure of every business object, and records through a class.
Public Class RecordsTests

    ''' <summary>
    ''' Runs over every name in TestServer.Objects and checks that the server builds an object whose
    ''' SAFType is that name, that it answers its own attribute from the table above, that a
    ''' database object of the same name exists, and that each index the class declares with a key
    ''' starting "I_" is present in SQLite.
    ''' </summary>
    <Fact>
    Public Sub StructureOfEveryObject()
        Dim t As New TestServer()
        ' One attribute each class answers itself, and the value it writes.
        Dim own As New Dictionary(Of String, KeyValuePair(Of ISAFObjectAttributeEnum, Object)) From {
            {"SDOrder", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.SAFPageSize, 12)},
            {"SDOrderRow", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_SAFDataType, 14)},
            {"SDInvoice", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.SAFObjectClass, 16)},
            {"SDInvoiceRow", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.ISAFObjectSAFTypeCode, 57)},
            {"SDInvoiceRowPenalty", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.SAFTraceability, False)},
            {"SDSupply", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.HelpContextID, 3181)},
            {"SDSupplyRow", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.SAFObjectAttributeCONTEXTID, 3182)},
            {"SPShipment", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.safAvailableAttributes, 124)},
            {"SPShipmentRow", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.MaxSize, 125)},
            {"SPABC", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.saf_VersionNumber, 3116)},
            {"SPOrder", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.safObjModule, 3117)},
            {"SPTurnover", New KeyValuePair(Of ISAFObjectAttributeEnum, Object)(ISAFObjectAttributeEnum.SAFAttr_NamesPropertySequence, 3118)}}
        ' The lookup own(name) throws KeyNotFoundException for any name in TestServer.Objects that
        ' has no entry above, so a class added there also needs its attribute pair here.
        For Each name In TestServer.Objects
            Dim obj = t.Server.NewObject(name)
            Assert.Equal(name, obj.SAFType)
            Same(own(name).Value, obj.Attributes(own(name).Key))
            Assert.True(t.Connect.Exists(name), name)
            ' The SAFIndexes attribute must hold a SAFParams; CType throws InvalidCastException
            ' for any other type, which stops the test before the index check.
            Dim indexes = CType(obj.Attributes(ISAFObjectAttributeEnum.SAFIndexes), Mellaria.SAF.SAFParamsTypeLib.SAFParams)
            For Each entry In indexes.Children.Where(Function(c) c.Key.StartsWith("I_"))
                ' sqlite_master lists each schema object by name with its type, so this check
                ' fails both when the index is missing and when the name belongs to a table or
                ' view.
                Same("index", t.Value("SELECT type FROM sqlite_master WHERE name = @p0", entry.Key))
            Next
        Next
        ' A document keeps its header in GDOCUMENT and its own columns in L_X.
        Same(1, t.Value("SELECT COUNT(*) FROM pragma_table_info('L_SDORDER') WHERE name = 'SUBSCRIBERCPERSON'"))
        Same(0, t.Value("SELECT COUNT(*) FROM pragma_table_info('L_SDORDER') WHERE name = 'IDPARTNER'"))
    End Sub

    <Fact>
    Public Sub RecordSavedReadChangedThroughLinkAndDeleted()
        Dim t As New TestServer()
        t.Sql("INSERT INTO GRArticle (Code, Name, ArticleType) VALUES ('A1', 'Bolt', 'G')")
        Dim id = t.Add("SDOrderRow", "IDDoc", 7, "IDGRArticle", 1, "Quantity", 3)

        ' The filter "IDDoc=7" selects the single row just added; the omitted argument keeps its
        ' default.
        Dim rows = t.Server.InitObject("SDOrderRow", , "IDDoc=7")
        Assert.Equal(1, rows.Count)
        Same(id, rows("ID"))
        Same("Bolt", rows("GRARTICLE.NAME"))
        ' GRARTICLE.NAME is read and written through the row's IDGRArticle link, and the check
        ' after Update finds the new name in GRArticle itself, not in the row.
        rows("GRARTICLE.NAME") = "Nut"
        rows("Quantity") = 4
        Assert.True(rows.Update())
        Same("Nut", t.Value("SELECT Name FROM GRArticle WHERE ID = 1"))
        Same(4, t.Value("SELECT Quantity FROM SDOrderRow WHERE ID = @p0", id))

        Assert.True(rows.Delete())
        Assert.True(rows.EOF)
        ' Requery rereads with the same filter, so a count of zero shows that the delete reached
        ' the table and not just the cursor.
        Assert.True(rows.Requery())
        Assert.Equal(0, rows.Count)
    End Sub

End Class

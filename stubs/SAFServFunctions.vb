' Stand-in for the framework's helper library (ServFunctions), which cannot be had: the members the
' business objects call, with their work done on the stand-in server's database.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.Server

Namespace ServFunctions

    Public Module SAFServFunctions

        Private Function Tree(params As ISAFParams, keys() As Object) As SAFParams
            Return DirectCast(params, SAFParams).Path(SAFParams.Flatten(keys), False)
        End Function

        ''' <summary>The value of the entry the keys name, given one by one or as one array; a
        ''' missing entry reads as Nothing. Setting creates the entries on the way.</summary>
        Public Property ParamsValue(params As ISAFParams, ParamArray keys() As Object) As Object
            Get
                Return params.ParamsValue(keys)
            End Get
            Set(value As Object)
                params.ParamsValue(keys) = value
            End Set
        End Property

        ''' <summary>How many entries the named entry holds.</summary>
        Public Function ParamsCount(params As ISAFParams, ParamArray keys() As Object) As Integer
            Dim node = Tree(params, keys)
            Return If(node Is Nothing, 0, node.Children.Count)
        End Function

        ''' <summary>The entries the named entry holds, in the order they were added.</summary>
        Public Function ParamsObject(params As ISAFParams, ParamArray keys() As Object) As List(Of ISAFParams)
            Dim node = Tree(params, keys)
            If node Is Nothing Then Return New List(Of ISAFParams)
            Return node.Children.Select(Function(c) DirectCast(c.Value, ISAFParams)).ToList()
        End Function

        <Extension>
        Public Sub let_Field(obj As ISAFObject, name As String, value As Object)
            obj.Field(name) = value
        End Sub

        <Extension>
        Public Sub let_Attributes(obj As ISAFObject, index As ISAFObjectAttributeEnum, value As Object)
            obj.Attributes(index) = value
        End Sub

        ''' <summary>A date, or an OLE day count, as a quoted SQL literal 'yyyy-MM-dd HH:mm:ss'. The
        ''' callers pass False for both flags, and the literal has this one form.</summary>
        Public Function SQLDate(value As Object, Optional flag1 As Boolean = False, Optional flag2 As Boolean = False) As String
            Dim d As Date = If(TypeOf value Is Date, CDate(value), If(IsNumeric(value), Date.FromOADate(CDbl(value)), CDate(value)))
            Return "'" & d.ToString(SAFDataObject.DateFormat, CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A number as an SQL literal, with a point as decimal separator.</summary>
        Public Function SQLDouble(value As Object) As String
            Return CDbl(If(value, 0)).ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Rounds half away from zero, so 12.345 gives 12.35.</summary>
        Public Function Round(value As Object, digits As Integer) As Decimal
            Return Math.Round(CDec(If(value, 0)), digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>The penalty on amount from promptDate to toDate at percent a year. The day count
        ''' is the number of calendar days between the two dates (times of day ignored), and a year
        ''' is taken as 365 days. Nothing is due when not overdue or without a prompt date.</summary>
        Public Function ComputePenalty(amount As Object, toDate As Object, promptDate As Object, percent As Object) As Decimal
            If promptDate Is Nothing OrElse toDate Is Nothing Then Return 0
            Dim days = (CDate(toDate).Date - CDate(promptDate).Date).Days
            If days <= 0 Then Return 0
            Return CDec(If(amount, 0)) * CDec(If(percent, 0)) / 100D * days / 365D
        End Function

        ''' <summary>Before a save, every ID field (a name starting with ID, other than ID) holding 0
        ''' becomes NULL.</summary>
        Public Sub CheckIDFields(data As ISAFObject)
            If data.EOF Then Return
            For Each f As SAFField In data.Fields
                If f.IsLink OrElse f.Name.Length <= 2 OrElse Not f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim value = data.Field(f.Name)
                If value IsNot Nothing AndAlso IsNumeric(value) AndAlso CDbl(value) = 0 Then data.Field(f.Name) = Nothing
            Next
        End Sub

        Public Function ExistsTable(conn As ISAFConnect, name As String) As Boolean
            Dim connect = DirectCast(conn, SAFConnect)
            Return connect.Exists(name) AndAlso Not connect.IsView(name)
        End Function

        ''' <summary>True when the query runs.</summary>
        Public Function RunQuery(conn As ISAFConnect, sql As String) As Boolean
            Dim connect = DirectCast(conn, SAFConnect)
            Try
                connect.Rows(connect.Translate(sql))
                Return True
            Catch ex As Microsoft.Data.Sqlite.SqliteException
                Return False
            End Try
        End Function

        ''' <summary>Adds parameter number index of a stored procedure call under "Params".</summary>
        Public Sub AddSPParams(params As ISAFParams, index As Integer, type As Integer, direction As Integer, value As Object, size As Integer)
            params.ParamsValue({"Params", index}) = value
            params.ParamsValue({"Params", index, "Type"}) = type
            params.ParamsValue({"Params", index, "Direction"}) = direction
            params.ParamsValue({"Params", index, "Size"}) = size
        End Sub

        ''' <summary>The current user's employee as an SQL literal, NULL when none.</summary>
        Public Function GetEmployeeID(conn As ISAFConnect) As String
            Dim id = DirectCast(conn, SAFConnect).Scalar("SELECT IDEREmployee FROM SAFUser WHERE ID = @p0", conn.UserID)
            Return If(id Is Nothing, "NULL", CStr(id))
        End Function

        ''' <summary>The stock of an article in a store. The callers pass only the defaults of the
        ''' other arguments, and they change nothing here.</summary>
        Public Function CountStockBalance(conn As ISAFConnect, articleID As Integer, storeID As Integer, Optional arg3 As Integer = 0, Optional arg4 As Boolean = False, Optional arg5 As Boolean = False, Optional arg6 As Boolean = False) As Double
            Return CDbl(DirectCast(conn, SAFConnect).Scalar("SELECT IFNULL(SUM(Quantity), 0) FROM DCurBalanceStore WHERE IDGRArticle = @p0 AND IDDRStore = @p1", articleID, storeID))
        End Function

        ''' <summary>Swaps SortNo of the current row of "OB" with its neighbour in "Direction" (the
        ''' move-previous or move-next attribute), saves both and leaves the moved row current. False
        ''' at either end.</summary>
        Public Function MoveRecord(params As ISAFParams) As Boolean
            Dim ob = TryCast(ParamsValue(params, "OB"), ISAFObject)
            Dim direction = CInt(If(ParamsValue(params, "Direction"), 0))
            If ob Is Nothing OrElse ob.EOF OrElse ob.BOF Then Return False
            If direction <> ISAFObjectAttributeEnum.ISAFObjectPrev AndAlso direction <> ISAFObjectAttributeEnum.ISAFObjectNext Then Return False
            Dim row = ob.Bookmark
            Dim id = ob.Field("ID")
            Dim sortNo = ob.Field("SortNo")
            If direction = ISAFObjectAttributeEnum.ISAFObjectPrev Then ob.PrevRec() Else ob.NextRec()
            If ob.EOF OrElse ob.BOF Then
                ob.Bookmark = row
                Return False
            End If
            Dim other = ob.Field("SortNo")
            ob.Field("SortNo") = sortNo
            ob.Update()
            ob.Bookmark = row
            ob.Field("SortNo") = other
            ob.Update()
            ob.Requery()
            ob.Find("ID=" & CStr(id))
            Return True
        End Function

        ' The ids lists of the report records, their codes fields and the table of the codes.
        Private ReadOnly CodeLists As String(,) = {
            {"GRARTICLEIDS", "ARTICLECODES", "GRArticle"}, {"PARTNERIDS", "PARTNERCODES", "GRCompany"},
            {"GRCOMPANYIDS", "COMPANYCODES", "GRCompany"}, {"DRSTOREIDS", "STORECODES", "DRStore"},
            {"GRPROJECTIDS", "PROJECTCODES", "GRProject"}, {"GRDEPARTMENTIDS", "DEPARTMENTCODES", "GRDepartment"},
            {"EREMPLOYEEIDS", "EMPLOYEECODES", "EREmployee"}, {"WORKERIDS", "WORKERCODES", "EREmployee"},
            {"SELLERIDS", "SELLERCODES", "EREmployee"}, {"GRTAXIDS", "TAXCODES", "GRTax"},
            {"GAREGISTER1IDS", "AREGISTER1CODES", "GARegister1"}, {"GAREGISTER2IDS", "AREGISTER2CODES", "GARegister2"},
            {"GAREGISTER3IDS", "AREGISTER3CODES", "GARegister3"}, {"GAREGISTER4IDS", "AREGISTER4CODES", "GARegister4"},
            {"GAREGISTER5IDS", "AREGISTER5CODES", "GARegister5"}, {"GBREGISTER1IDS", "BREGISTER1CODES", "GBRegister1"},
            {"GBREGISTER2IDS", "BREGISTER2CODES", "GBRegister2"}, {"GBREGISTER3IDS", "BREGISTER3CODES", "GBRegister3"},
            {"GBREGISTER4IDS", "BREGISTER4CODES", "GBRegister4"}, {"GBREGISTER5IDS", "BREGISTER5CODES", "GBRegister5"}}

        ''' <summary>Writes the codes of each ids list of the current record into its codes field,
        ''' where the record has both, and saves it. False when there is no record.</summary>
        Public Function FillCodes(obj As ISAFObject) As Boolean
            If obj Is Nothing OrElse obj.EOF Then Return False
            Dim connect = DirectCast(obj.SAFConnect, SAFConnect)
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In obj.Fields
                names.Add(f.Name)
            Next
            For i = 0 To CodeLists.GetLength(0) - 1
                If Not names.Contains(CodeLists(i, 0)) OrElse Not names.Contains(CodeLists(i, 1)) Then Continue For
                Dim codes As New List(Of String)
                For Each id In CStr(obj.Field(CodeLists(i, 0))).Split(","c)
                    If Not IsNumeric(id) Then Continue For
                    Dim code = connect.Scalar("SELECT Code FROM " & CodeLists(i, 2) & " WHERE ID = @p0", CInt(id))
                    If code IsNot Nothing Then codes.Add(CStr(code))
                Next
                obj.Field(CodeLists(i, 1)) = String.Join(", ", codes)
            Next
            Return obj.Update()
        End Function

    End Module

End Namespace

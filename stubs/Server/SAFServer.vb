' Stand-in for the framework's server, which loads the business objects and cannot be had. It opens
' a SQLite database file (a new one gets src/Schema.sql), creates the business objects by their
' ProgId, and hands them a SAFConnect.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Server

    Public Class SAFServer
        Implements ISAFServer

        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private Shared mClasses As Dictionary(Of String, Type)

        Public ReadOnly Property Connect As SAFConnect

        Public Sub New(databaseFile As String)
            Dim db As New SqliteConnection("Data Source=" & databaseFile)
            db.Open()
            db.CreateFunction(Of String, Object, Object, Object)("DATEADD", AddressOf DateAdd, True)
            Connect = New SAFConnect(Me, db)
            If CLng(Connect.Scalar("SELECT COUNT(*) FROM sqlite_master")) = 0 Then
                Connect.Run(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
                For Each table In Connect.Rows("SELECT name FROM sqlite_master WHERE type = 'table' AND name LIKE 'L\_%' ESCAPE '\'")
                    Connect.DocumentView(CStr(table("name")).Substring(2), CStr(table("name")))
                Next
            End If
        End Sub

        ''' <summary>DATEADD(day, n, date) for the given SQL; the rewrite hands the keyword on as 'day'.
        ''' A date part written as a string, e.g. 'd', is refused as SQL Server refuses it.</summary>
        Private Shared Function DateAdd(unit As String, n As Object, value As Object) As Object
            If unit <> "day" Then Throw New ArgumentException("Invalid parameter 1 specified for dateadd: '" & unit & "'.")
            If n Is Nothing OrElse TypeOf n Is DBNull OrElse value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            Dim d = Date.Parse(CStr(value), CultureInfo.InvariantCulture)
            Return d.AddDays(CDbl(n)).ToString(SAFDataObject.DateFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The licence flags always answer False and cannot be set; debug and customize mode
        ''' are False until the host sets them.</summary>
        Public Property Attributes(index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                If index = SAFServerAttributeEnum.SAFServerAttrLicSDOK OrElse index = SAFServerAttributeEnum.SAFServerAttrLicIsTalvazo Then Return False
                Dim value As Object = False
                mAttributes.TryGetValue(index, value)
                Return value
            End Get
            Set(value As Object)
                If index = SAFServerAttributeEnum.SAFServerAttrLicSDOK OrElse index = SAFServerAttributeEnum.SAFServerAttrLicIsTalvazo Then Return
                mAttributes(index) = value
            End Set
        End Property

        ''' <summary>UpdateTableStruc on the objects in its two steps (Action Update_Table, then
        ''' Update_View), then today's date serial as option Database/LastStrucChange.</summary>
        Public Sub UpdateStructure(names As IEnumerable(Of String))
            For Each action In {"Update_Table", "Update_View"}
                For Each name In names
                    Dim params = newISAFParams()
                    params.ParamsValue("Action") = action
                    NewObject(name).Execute("UpdateTableStruc", params)
                Next
            Next
            Connect.Run("DELETE FROM SAFOption WHERE IDSAFUser = 0 AND Section = @p0 AND Name = @p1; INSERT INTO SAFOption (IDSAFUser, Section, Name, Value) VALUES (0, @p0, @p1, @p2)",
                        "Database", "LastStrucChange", CInt(Date.Today.ToOADate()))
        End Sub

        ''' <summary>Classes with a ProgId among the loaded assemblies and those in the application folder.</summary>
        Private Shared Function Classes() As Dictionary(Of String, Type)
            If mClasses IsNot Nothing Then Return mClasses
            For Each file In IO.Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
                Try
                    Assembly.LoadFrom(file)
                Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is IO.FileLoadException
                End Try
            Next
            Dim found As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t In types
                    Dim progId = t.GetCustomAttribute(Of ProgIdAttribute)()
                    If progId IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(t) Then found(progId.Value) = t
                Next
            Next
            mClasses = found
            Return found
        End Function

        ''' <summary>The class whose ProgId is name_NET.name (any case) with SAFConnect set; GDocument
        ''' and DPInventoryB give their stand-ins; any other name a generic data object on that table
        ''' or view.</summary>
        Public Function NewObject(name As String) As ISAFObject Implements ISAFServer.NewObject
            If name.Equals("GDocument", StringComparison.OrdinalIgnoreCase) Then Return New GDocument(Connect)
            If name.Equals("DPInventoryB", StringComparison.OrdinalIgnoreCase) Then Return New DPInventoryB(Connect)
            Dim t As Type = Nothing
            If Classes().TryGetValue(name & "_NET." & name, t) Then
                Dim obj = DirectCast(Activator.CreateInstance(t), ISAFObject)
                obj.SAFConnect = Connect
                Return obj
            End If
            Return New SAFDataObject(Connect, name)
        End Function

        ''' <summary>A SELECT text gives a read-only record set; a name gives NewObject(name) with the
        ''' filter and order set and the rows loaded.</summary>
        Public Function InitObject(name As String, Optional query As String = "", Optional filter As String = "", Optional order As String = "", Optional rsType As SAFRecordSetType = 0) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As ISAFObject
            If name.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                obj = SAFDataObject.ForSql(Connect, name)
            Else
                obj = NewObject(name)
                obj.Filter = filter
                obj.Order = order
            End If
            obj.Init()
            Return obj
        End Function

        Public Function Translate(key As String, Optional fromLanguage As SAFLanguageEnum = 0, Optional toLanguage As SAFLanguageEnum = 0) As String Implements ISAFServer.Translate
            Return key
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams()
        End Function

    End Class

    ''' <summary>
    ''' Stand-in for the framework's GDocument object, which handles what all documents share and
    ''' cannot be had. Every call is written with its parameters to the log table; DocUpdate answers
    ''' True, the rest Nothing.
    ''' </summary>
    Public Class GDocument
        Inherits SAFDataObject

        Public Sub New(connect As SAFConnect)
            MyBase.New(connect, "GDocument")
        End Sub

        Public Overrides Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object
            mConnect.Log("GDocument", name, pID, SAFParams.Text(params))
            Return If(name.Equals("DocUpdate", StringComparison.OrdinalIgnoreCase), CObj(True), Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Stand-in for the framework's DPInventoryB stock report, which belongs to another module and
    ''' cannot be had. MakeReport fills DPInventoryBRow for the report record ID(1): one row per
    ''' article of its GRArticleIDs list and store, with the stock summed from DCurBalanceStore.
    ''' Every other command goes to the log.
    ''' </summary>
    Public Class DPInventoryB
        Inherits SAFDataObject

        Public Sub New(connect As SAFConnect)
            MyBase.New(connect, "DPInventoryB")
        End Sub

        Public Overrides Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object
            If Not name.Equals("MakeReport", StringComparison.OrdinalIgnoreCase) Then Return MyBase.Execute(name, params, pID)
            mConnect.Run("INSERT INTO DPInventoryBRow (IDDPInventoryB, IDGRArticle, IDDRStore, Quantity) SELECT P.ID, B.IDGRArticle, B.IDDRStore, SUM(B.Quantity) FROM DCurBalanceStore B, DPInventoryB P " &
                         "WHERE P.ID = @p0 AND B.IDGRArticle IN (SELECT value FROM json_each('[' || P.GRArticleIDs || ']')) GROUP BY B.IDGRArticle, B.IDDRStore", CInt(params.ParamsValue({"ID", "1"})))
            Return True
        End Function
    End Class

End Namespace

' The example host: it does the server's part for one verb per call on a database file.
'   SAFHost <file> [--user N] [--debug-mode] [--answer yes|no] <verb> …
'   structure                                 UpdateTableStruc on the twelve objects, then records
'                                             the date as LastStrucChange
'   add <Object> [ID=n] [Filter=…] F=V …      AddNew (or record n), fields, IsValid, Update; prints the
'                                             ID or the error
'   exec <Object> <Command> [ID] [K=V …]      Execute; prints the result and the params after the call
'   delete <Object> <ID>                      Delete
'   sql "<statement>"                         runs it; prints the rows of a SELECT
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.Server

Module Program

    ReadOnly Objects As String() = {"SDOrder", "SDOrderRow", "SDInvoice", "SDInvoiceRow", "SDInvoiceRowPenalty", "SDSupply",
        "SDSupplyRow", "SPShipment", "SPShipmentRow", "SPABC", "SPOrder", "SPTurnover"}

    Function Main(args As String()) As Integer
        Dim rest As New List(Of String)
        Dim user = 0, debugMode = False
        Dim answer As String = Nothing
        Dim i = 1
        While i < args.Length
            Select Case args(i)
                Case "--user" : i += 1 : user = CInt(args(i))
                Case "--debug-mode" : debugMode = True
                Case "--answer" : i += 1 : answer = args(i)
                Case Else : rest.Add(args(i))
            End Select
            i += 1
        End While
        If args.Length < 2 OrElse rest.Count = 0 Then
            Console.Error.WriteLine("usage: SAFHost <file> [--user N] [--debug-mode] [--answer yes|no] structure | add <Object> F=V … | exec <Object> <Command> [ID] [K=V …] | delete <Object> <ID> | sql ""<statement>""")
            Return 2
        End If
        Dim server As New SAFServer(args(0))
        server.Connect.UserID = user
        If debugMode Then server.Attributes(SAFServerAttributeEnum.SAF_Debug_Mode) = True
        Dim callBack As ConsoleCallback = If(answer Is Nothing, Nothing, New ConsoleCallback(answer = "yes"))
        server.Connect.Attributes(ISAFConnectAttributeEnum.SAFConnectComm) = callBack
        Try
            Select Case rest(0)
                Case "structure" : BuildStructure(server)
                Case "add" : Add(server, rest(1), rest.Skip(2))
                Case "exec" : Exec(server, rest(1), rest(2), rest.Skip(3), callBack)
                Case "delete" : Delete(server, rest(1), CInt(rest(2)))
                Case "sql" : Sql(server, rest(1))
                Case Else : Throw New ArgumentException("unknown verb " & rest(0))
            End Select
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    Private Function Pair(text As String) As String()
        Dim eq = text.IndexOf("="c)
        Return {text.Substring(0, eq), text.Substring(eq + 1)}
    End Function

    Sub BuildStructure(server As SAFServer)
        server.UpdateStructure(Objects)
        Console.WriteLine("structure of " & Objects.Length & " objects")
    End Sub

    ''' <summary>A first pair ID=n saves record n instead of a new one. Filter=… loads only the
    ''' records it names before the new one is added, as rows of one document are.</summary>
    Sub Add(server As SAFServer, name As String, fields As IEnumerable(Of String))
        Dim pairs = fields.Select(AddressOf Pair).ToList()
        Dim filter = pairs.Find(Function(p) p(0) = "Filter")
        pairs.Remove(filter)
        Dim obj As ISAFObject
        If pairs.Count > 0 AndAlso pairs(0)(0) = "ID" Then
            obj = server.InitObject(name, , "ID=" & CInt(pairs(0)(1)))
            If obj.EOF Then Throw New ArgumentException(name & " " & pairs(0)(1) & " not found")
            pairs.RemoveAt(0)
        Else
            obj = server.NewObject(name)
            If filter IsNot Nothing Then obj.Filter = filter(1)
            obj.Init()
            obj.AddNew()
        End If
        For Each p In pairs
            obj.Field(p(0)) = p(1)
        Next
        If obj.IsValid AndAlso obj.Update() Then
            Console.WriteLine(obj.Field("ID"))
        Else
            Console.WriteLine("error: " & CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
        End If
    End Sub

    ''' <summary>K=V pairs become params; a dotted key such as ID.2 names a child entry. Filter=…
    ''' filters the record set that the command runs on, which is also passed as OB.</summary>
    Sub Exec(server As SAFServer, name As String, command As String, args As IEnumerable(Of String), callBack As ConsoleCallback)
        Dim obj = server.NewObject(name)
        Dim params = server.newISAFParams()
        Dim id = 0
        For Each a In args
            If Not a.Contains("="c) Then
                id = CInt(a)
                params.ParamsValue({"ID", "1"}) = id
                Continue For
            End If
            Dim p = Pair(a)
            If p(0) = "Filter" Then
                obj.Filter = p(1)
            Else
                params.ParamsValue(p(0).Split("."c)) = p(1)
            End If
        Next
        obj.Init()
        If id <> 0 Then obj.Find("ID=" & id)
        params.ParamsValue("OB") = obj
        If callBack IsNot Nothing Then params.ParamsValue("CallBack") = callBack
        Dim result = obj.Execute(command, params)
        Console.WriteLine("result: " & If(result Is Nothing, "Nothing", SAFParams.Describe(result)))
        For Each entry In DirectCast(params, SAFParams).Entries()
            Console.WriteLine(entry)
        Next
    End Sub

    Sub Delete(server As SAFServer, name As String, id As Integer)
        Dim obj = server.NewObject(name)
        obj.Init()
        If Not obj.Find("ID=" & id) Then Throw New ArgumentException(name & " " & id & " not found")
        Console.WriteLine("deleted: " & obj.Delete())
    End Sub

    Sub Sql(server As SAFServer, statement As String)
        If Not statement.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
            server.Connect.ExecuteSQL(statement)
            Console.WriteLine("done")
            Return
        End If
        Dim rows = server.Connect.Rows(server.Connect.Translate(statement))
        If rows.Count = 0 Then
            Console.WriteLine("(no rows)")
            Return
        End If
        Console.WriteLine(String.Join(vbTab, rows(0).Keys))
        For Each row In rows
            Console.WriteLine(String.Join(vbTab, row.Values.Select(Function(v) If(v Is Nothing, "NULL", SAFParams.Describe(v)))))
        Next
    End Sub

End Module

''' <summary>The console callback: MsgBox prints and gives the answer chosen with --answer,
''' Notify prints, InputBox accepts the defaults.</summary>
Public Class ConsoleCallback
    Implements ISAFCallback

    Private ReadOnly mYes As Boolean

    Public Sub New(yes As Boolean)
        mYes = yes
    End Sub

    Public Function MsgBox(id As Integer, text As String, Optional style As SAFMsgBoxStyle = 0, Optional title As String = "", Optional helpFile As String = "", Optional helpContext As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Console.WriteLine("MsgBox: " & text & " -> " & If(mYes, "yes", "no"))
        Return If(mYes, SAFMsgBoxResult.SAFYesMsgBoxResult, SAFMsgBoxResult.SAFNoMsgBoxResult)
    End Function

    Public Function Notify(id As Integer, notification As enuSAFNotifies, text As String, value As Object) As Object Implements ISAFCallback.Notify
        Console.WriteLine("Notify: " & notification.ToString() & If(value Is Nothing, "", " " & SAFParams.Describe(value)))
        Return Nothing
    End Function

    Public Function InputBox(id As Integer, params As ISAFParams, Optional style As SAFMsgBoxStyle = 0, Optional title As String = "") As Boolean Implements ISAFCallback.InputBox
        For Each entry In DirectCast(params, SAFParams).Children
            Dim defaultValue = entry.Value.Child("DefaultValue", False)
            If defaultValue IsNot Nothing Then entry.Value.Value = defaultValue.Value
        Next
        Return True
    End Function
End Class

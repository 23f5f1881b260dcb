Imports Xunit
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.Server

''' <summary>A server on a new in-memory database with the structure of the twelve objects built
''' as the host builds it, and the SQL the tests need to make their data.</summary>
Public Class TestServer

    Public Shared ReadOnly Objects As String() = {"SDOrder", "SDOrderRow", "SDInvoice", "SDInvoiceRow", "SDInvoiceRowPenalty", "SDSupply",
        "SDSupplyRow", "SPShipment", "SPShipmentRow", "SPABC", "SPOrder", "SPTurnover"}

    Public ReadOnly Server As New SAFServer(":memory:")

    Public Sub New(Optional withStructure As Boolean = True)
        If withStructure Then BuildStructure()
    End Sub

    Public Sub BuildStructure()
        Server.UpdateStructure(Objects)
    End Sub

    Public ReadOnly Property Connect As SAFConnect
        Get
            Return Server.Connect
        End Get
    End Property

    Public Sub Sql(statement As String, ParamArray args() As Object)
        Connect.Run(statement, args)
    End Sub

    Public Function Value(query As String, ParamArray args() As Object) As Object
        Return Connect.Scalar(query, args)
    End Function

    Public Sub UserOption(section As String, name As String, optionValue As Object, Optional user As Integer = 0)
        Sql("INSERT INTO SAFUserOption (IDSAFUser, Section, Name, Value) VALUES (@p0, @p1, @p2, @p3)", user, section, name, optionValue)
    End Sub

    ''' <summary>The log rows of a call, as "Action: Text".</summary>
    Public Function Logged(objectName As String) As List(Of String)
        Return Connect.Rows("SELECT Action, Text FROM SAFLog WHERE ObjectName = @p0 ORDER BY ID", objectName).
            Select(Function(r) CStr(r("Action")) & ": " & CStr(r("Text"))).ToList()
    End Function

    ''' <summary>Saves a new record of the object with the fields given as name, value pairs and
    ''' returns its ID, or raises with the error text.</summary>
    Public Function Add(name As String, ParamArray fields() As Object) As Integer
        Dim obj = Server.NewObject(name)
        obj.Init()
        obj.AddNew()
        For i = 0 To fields.Length - 1 Step 2
            obj.Field(CStr(fields(i))) = fields(i + 1)
        Next
        If Not obj.IsValid Then Throw New InvalidOperationException(CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
        If Not obj.Update() Then Throw New InvalidOperationException("Update refused")
        Return CInt(obj.Field("ID"))
    End Function

    ''' <summary>The object with its record of the given ID current.</summary>
    Public Function Open(name As String, id As Integer) As ISAFObject
        Return Server.InitObject(name, , "ID=" & id)
    End Function

    Public Function Params(ParamArray entries() As Object) As ISAFParams
        Dim p = Server.newISAFParams()
        For i = 0 To entries.Length - 1 Step 2
            p.ParamsValue(CStr(entries(i)).Split("."c)) = entries(i + 1)
        Next
        Return p
    End Function

End Class

''' <summary>A callback that records what it is shown and gives a fixed answer.</summary>
Public Class RecordingCallback
    Implements ISAFCallback

    Public ReadOnly Messages As New List(Of String)
    Public Answer As SAFMsgBoxResult = SAFMsgBoxResult.SAFYesMsgBoxResult

    Public Function MsgBox(id As Integer, text As String, Optional style As SAFMsgBoxStyle = 0, Optional title As String = "", Optional helpFile As String = "", Optional helpContext As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(text)
        Return Answer
    End Function

    Public Function Notify(id As Integer, notification As enuSAFNotifies, text As String, value As Object) As Object Implements ISAFCallback.Notify
        Return Nothing
    End Function

    Public Function InputBox(id As Integer, params As ISAFParams, Optional style As SAFMsgBoxStyle = 0, Optional title As String = "") As Boolean Implements ISAFCallback.InputBox
        Return False
    End Function
End Class

Public Module Check
    ''' <summary>Compares numbers by value and other values by their text.</summary>
    Public Sub Same(expected As Object, actual As Object)
        If TypeOf expected Is ValueType AndAlso Not TypeOf expected Is Boolean AndAlso IsNumeric(actual) Then
            Assert.Equal(CDec(expected), CDec(actual))
            Return
        End If
        Assert.Equal(Convert.ToString(expected, Globalization.CultureInfo.InvariantCulture), Convert.ToString(actual, Globalization.CultureInfo.InvariantCulture))
    End Sub
End Module

' Dispatches Execute calls by name. AfterUpdate and CreateSDOrder are handled here by delegating
' to a GDocument object, and every other name goes on to mData.Execute. Option Compare Text makes
' the name match case-insensitive, so "aftERupdate" is handled here too.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SDSupply
#Region "Methods"


    ' Performs the specific methods for SDSupply (both defined in the interface and new ones)
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Because params is ByRef, a collection created here is handed back to the caller. A
        ' nonzero pID is stored under ID before dispatch, which is why mData.Execute below gets 0
        ' instead of pID.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateSDOrder"
                Return CreateSDOrder(params)
        End Select
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Reading DocObj under Resume Next leaves doc as Nothing when the key is missing or
    ''' unreadable. In that case the record is loaded by the ID in params as a dynaset, so
    ''' GDocument's AfterUpdate always gets a DocObj. No return value is assigned, so Execute
    ''' returns Nothing here.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) 'From AMB or user-defined
        Dim doc As ISAFObject

        On Error Resume Next
        doc = ParamsValue(pParams, "DocObj")

        On Error GoTo 0
        If doc Is Nothing Then
            'DocObj
            ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(Me.ISAFObject_SAFType, "", "ID=" & CStr(ParamsValue(pParams, "ID", "1")), "", SAFRecordSetType.Dynaset)
        End If

        doc = mSAFConnect.Parent.NewObject("GDocument")
        doc.Execute("AfterUpdate", pParams, 0)
        doc = Nothing

    End Function

    ''' <summary>
    ''' Marks the request as going from SDSupply to SDOrder and lets GDocument create the order. The
    ''' added keys stay in the caller's params, and no return value is assigned.
    ''' </summary>
    Public Function CreateSDOrder(ByRef pParams As ISAFParams)
        Dim doc As ISAFObject

        doc = mSAFConnect.Parent.NewObject("GDocument")

        ParamsValue(pParams, "SourceDoc") = "SDSupply"
        ParamsValue(pParams, "TargetDoc") = "SDOrder"
        doc.Execute("CreateDocument", pParams, 0)

        doc = Nothing
    End Function

#End Region

End Class

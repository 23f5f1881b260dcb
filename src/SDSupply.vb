' Declares the COM-visible SDSupply class and the state its parts share. It also handles deletion:
' certified records are refused, and orders are unlinked after a successful delete.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET

<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("SDSupply_NET.SDSupply"), ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class SDSupply
    Implements ISAFObject


    Private mSAFConnect           As ISAFConnect
    Private mData                 As ISAFObject
    Private mParent               As ISAFObject
    Private mErrorDescription     As String
    ''' <summary>
    ''' Set by Update from IsCertified and read by IsValid.
    ''' </summary>
    Private WasCertified As Boolean

    Public Sub New()
        mErrorDescription = ""
    End Sub

#Region "Event procedures"

    ''' <summary>
    ''' Raising here stops Delete before mData.Delete is reached, so a certified record is not
    ''' removed and the error reaches the caller.
    ''' </summary>
    Private Sub OnDelete()
        If mData.Field("ISCertified") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.Langu, SAFLanguageEnum.Langs)
            Err.Raise(vbObjectError + 612)
        End If
    End Sub

    Private Sub OnAddNew()
        mData.Field("REFTYPE") = "SDSupply"
    End Sub


    Private Sub OnUpdate()
    End Sub


    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Dim ID As Integer
        ' The ID is read before deleting, because the current record is gone afterwards.
        ID = mData.Field("ID")
        OnDelete()
        ISAFObject_Delete = mData.Delete
        ' A refused delete keeps the supply, so the orders stay linked to it.
        If Not ISAFObject_Delete Then Exit Function
        ' Errors from the unlinking SQL are ignored, so the return value stays the one from
        ' mData.Delete.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("UPDATE L_SDOrder SET IDSDSupply=NULL WHERE IDSDSupply=" & ID, SQLExecuteEnum.sqlDefault)
    End Function

#End Region

End Class

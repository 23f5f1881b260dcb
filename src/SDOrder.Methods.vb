' Handles named commands for a sales order object: Execute is the single entry point and routes
' each command name to a method of this class, or passes unknown names on to mData. The three
' Create methods for other document types share one pattern. When the server runs in debug or
' customize mode, they tag the parameters with source and target document types and hand them to a
' newly created GDocument object. Otherwise they only show a not-enabled message through an
' optional callback. Text comparison makes the Select Case in Execute match command names without
' regard to case.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET


Partial Public Class SDOrder
    Implements ISAFObject

    ''' <summary>
    ''' Always returns Nothing, so a caller learns of success only through GDocument's side effects
    ''' or the callback message.
    ''' </summary>
    Public Function CreateDDProduction(ByRef pParams As ISAFParams) As Object
        Dim mGD As ISAFObject
        Dim mCallBack As ISAFCallback

        ' Or does not short-circuit, so both server attributes are read even when the first is
        ' already true.
        If CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_Debug_Mode)) Or CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_CustomizeMD_Mode)) Then

            mGD = mSAFConnect.Parent.NewObject("GDocument")

            ' Written into the caller's parameter set before GDocument sees it, so these keys stay
            ' set on pParams after the call returns.
            ParamsValue(pParams, "SourceDoc") = "SDOrder"
            ParamsValue(pParams, "TargetDoc") = "DDProduction"
            mGD.Execute("CreateDocument", pParams, 0)
            mGD = Nothing
        Else
            ' With no CallBack entry, the disabled case does nothing and returns Nothing without
            ' any message.
            If pParams.Exists("CallBack") Then
                mCallBack = ParamsValue(pParams, "CallBack")
                ' The message text is translated from the Mes_NotEnabled key, with 1001 passed as
                ' the message number.
                mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_NotEnabled", SAFLanguageEnum.SAF_Language_ENU, SAFLanguageEnum.SAF_Language_DES), SAFMsgBoxStyle.SAF_MsgBox_Exclamation, "", "", 0)
                mCallBack = Nothing
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same gate and delegation as CreateDDProduction, but with PDOrder as the target document
    ''' type.
    ''' </summary>
    Public Function CreatePDOrder(ByRef pParams As ISAFParams) As Object
        Dim mGD As ISAFObject
        Dim mCallBack As ISAFCallback

        If CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_Debug_Mode)) Or CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_CustomizeMD_Mode)) Then

            mGD = mSAFConnect.Parent.NewObject("GDocument")

            ParamsValue(pParams, "SourceDoc") = "SDOrder"
            ParamsValue(pParams, "TargetDoc") = "PDOrder"
            mGD.Execute("CreateDocument", pParams, 0)
            mGD = Nothing
        Else
            If pParams.Exists("CallBack") Then
                mCallBack = ParamsValue(pParams, "CallBack")
                mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_NotEnabled", SAFLanguageEnum.SAF_Language_ENU, SAFLanguageEnum.SAF_Language_DES), SAFMsgBoxStyle.SAF_MsgBox_Exclamation, "", "", 0)
                mCallBack = Nothing
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Not gated by debug or customize mode, unlike the Create methods: the parameters are always
    ''' passed unchanged to GDocument's ChangeCurrency.
    ''' </summary>
    Public Function ChangeCurrency(ByRef pParams As ISAFParams) As Object
        Dim mGD As ISAFObject

        mGD = mSAFConnect.Parent.NewObject("GDocument")
        mGD.Execute("ChangeCurrency", pParams, 0)
        mGD = Nothing

        Return Nothing
    End Function

    ''' <summary>
    ''' Same gate and delegation as CreateDDProduction, but with MOOrder as the target document
    ''' type.
    ''' </summary>
    Public Function CreateMOOrder(ByRef pParams As ISAFParams) As Object
        Dim mGD As ISAFObject
        Dim mCallBack As ISAFCallback

        If CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_Debug_Mode)) Or CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_CustomizeMD_Mode)) Then

            mGD = mSAFConnect.Parent.NewObject("GDocument")

            ParamsValue(pParams, "SourceDoc") = "SDOrder"
            ParamsValue(pParams, "TargetDoc") = "MOOrder"
            mGD.Execute("CreateDocument", pParams, 0)
            mGD = Nothing
        Else
            If pParams.Exists("CallBack") Then
                mCallBack = ParamsValue(pParams, "CallBack")
                mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_NotEnabled", SAFLanguageEnum.SAF_Language_ENU, SAFLanguageEnum.SAF_Language_DES), SAFMsgBoxStyle.SAF_MsgBox_Exclamation, "", "", 0)
                mCallBack = Nothing
            End If
        End If

        Return Nothing
    End Function
    Private Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Because params is ByRef, the parameter set created here is handed back to a caller that
        ' passed a variable holding Nothing.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is only used when no params were supplied: Execute("AfterUpdate", Nothing, 7)
            ' builds new params with ID 7, while a zero pID leaves them without an ID.
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Execute = AfterUpdate(params)
            Case "ChangeCurrency"
                Execute = ChangeCurrency(params)
            Case "CreateAPInvoice"
                Execute = CreateAPInvoice(params)
            Case "CreateCombinedConsignmD"
                Execute = CreateCombinedConsignmD(params)
            Case "CreateConsignmD"
                Execute = CreateConsignmD(params)
            Case "CreateDDOrder"
                Execute = CreateDDOrder(params)
            Case "CreateDDProduction"
                Execute = CreateDDProduction(params)
            Case "CreateMOOrder"
                Execute = CreateMOOrder(params)
            Case "CreatePDOrder"
                Execute = CreatePDOrder(params)
            Case "CreateSDInvoice"
                Execute = CreateSDInvoice(params)
            Case "UpdateTableStruc"
                Execute = UpdateTableStruc(params)
            ' Any name not listed here goes to mData with a fixed ID argument of 0, whatever pID
            ' was.
            Case Else
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

End Class

' Wraps an inner framework data object (mData) as the COM-visible ISAFObject for sales invoices,
' forwarding storage, navigation and most attributes to it while adding invoice rules around
' delete, save and follow-up processing. Assigning SAFConnect must come first: it creates mData
' and builds the field list in InitFields, and every other member dereferences mData or
' mSAFConnect. Update runs a GDocument "DocUpdate" step, guards partner changes against balance
' documents, moves the account on linked payment rows, saves, and detaches payments when the
' partner changed. AfterUpdate then maintains order and consignment links, recomputes the balance
' through GetBalance and can join a matching payment, and named actions reach the public methods
' through Execute. Option Compare Text makes every string comparison here case-insensitive,
' including that dispatch and the state-letter checks.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' object only through ISAFObject; the ProgId is the name under which it is created late-bound.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
<ComVisible(True)>
<ProgId("SDInvoice_NET.SDInvoice")>
Public Class SDInvoice
    Implements ISAFObject

    ''' <summary>
    ''' Connection handed in through the SAFConnect property; its Parent supplies InitObject,
    ''' NewObject, newISAFParams and Translate for every query, helper object and message in this
    ''' class, so it must be set before any other member runs.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the record set, fields and cursor; it is created once in the
    ''' SAFConnect setter, given this instance as Parent, and receives every ISAFObject call this
    ''' class does not handle itself.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only so the Parent property can return it; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message from the last failing IsValid check; the Attributes getter returns it for
    ''' SAFErrorDescription instead of asking mData.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' IsCertified value read at the start of the latest Update; IsValid refuses the record while
    ''' it is True. Before the first Update it is False, so through IsValid a certified record is
    ''' only blocked once an Update has run.
    ''' </summary>
    Private WasCertified As Boolean

    ''' <summary>
    ''' Runs the delete guards before mData.Delete: a certified invoice, or one already referenced
    ''' by a VDBalanceDoc row, raises an error that leaves ISAFObject_Delete before anything is
    ''' removed. Past the guards, an interactive session can choose to detach payment rows so they
    ''' point at their own vouchers, the same shape AfterUpdate later searches for when joining
    ''' payments.
    ''' </summary>
    Private Sub OnDelete()

        If mData.Field("ISCertified") Then
            ' Err is cleared and then filled with source and translated text before Raise, so the
            ' raised error carries this message rather than leftovers from an earlier error; the
            ' balance-document guard below repeats the same three steps.
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.SAFEngLanguage,
                                                           SAFLanguageEnum.SAFLocalLanguage)
            Err.Raise(-2147220892)
        End If


        Dim bCheck As ISAFObject
        ' Looks for any voucher row on a VDBalanceDoc whose IDSourceDoc is this invoice; only the
        ' EOF test matters, so a forward-only set is enough. Example: invoice ID 500 with one such
        ' row gives a non-empty result and the delete is refused.
        bCheck =
            mSAFConnect.Parent.InitObject(
                "SELECT A.ID FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " &
                 mData.Field("ID"), , , , SAFRecordSetType.SAFOpenForwardOnlyRS)

        If Not bCheck.EOF Then
            ' The recordset is released before raising because Err.Raise leaves the method at once
            ' and the release after the If would not run.
            bCheck = Nothing
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc", SAFLanguageEnum.SAFEngLanguage,
                                                           SAFLanguageEnum.SAFLocalLanguage)
            Err.Raise(-2147220892)
        End If

        bCheck = Nothing

        ' If user wants to disconnect payment on delete then assign payment amount to the related VDVoucherRows

        Dim tCallBack As ISAFCallback
        Dim sSql As String
        Dim bRes As ISAFObject
        Dim bParams As ISAFParams
        Dim bDoc As ISAFObject

        ' The SAFConnectComm attribute holds the callback used to question the user; without it no
        ' prompt can be shown and payment rows are left unchanged before the delete.
        If Not mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectComm) Is Nothing Then
            tCallBack = mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectComm)
            ' Reads every voucher row that points at this invoice together with its voucher's
            ' DocName; the DocName is needed below to open each voucher as its own document type.
            sSql =
                "SELECT R.ID, R.IDVDVoucher, V.DocName FROM VDVoucher V INNER JOIN VDVoucherRow R ON V.ID=R.IDVDVoucher WHERE R.IDSourceDoc=" &
                mData.Field("ID")
            bRes = mSAFConnect.Parent.InitObject(sSql, , , , SAFRecordSetType.SAFOpenForwardOnlyRS)
            If Not bRes.EOF Then
                ' Only an explicit Yes detaches payments; any other answer leaves the rows
                ' pointing at the invoice.
                If tCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_DisconnectPayment"), SAFMsgBoxStyle.SAFYesNoMsgBox + SAFMsgBoxStyle.SAFQuestionMsgBox) = SAFMsgBoxResult.SAFYesMsgBoxResult Then
                    Do Until bRes.EOF

                        ' Detaches one payment row: IDSourceDoc is pointed at the row's own
                        ' voucher, DocAmount is reset to the row Amount and every rate-difference,
                        ' approximation and penalty column is zeroed, so none of this invoice's
                        ' settlement data stays on the row. Update applies the same reset when the
                        ' partner changes.
                        mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=IDVDVoucher, DocAmount=Amount, RateDiffProfit=0, RatediffProfitRef=0, RateDiffLoss=0, RateDiffLossRef=0, ApproxDifference=0, ApproxDifferenceBase=0, ApproxDifferenceRef=0, PAmount=0, PAmountBase=0, PAmountRef=0, DocPenalty=0 WHERE ID=" & bRes.Field("ID"))

                        ' The voucher's DocState is emptied through SQLDirect before the voucher
                        ' is reloaded, so its AfterUpdate sees the cleared state.
                        mSAFConnect.ExecuteSQL("UPDATE GDocument SET DocState=N'' WHERE ID=" & bRes.Field("IDVDVoucher"), SQLExecuteEnum.SQLDirect)

                        ' The voucher is opened by its DocName with a fixed ID filter and runs its
                        ' own AfterUpdate with DocObj set to itself, so its follow-up logic works
                        ' on the changed row; params and object are released on each pass.
                        bDoc = mSAFConnect.Parent.InitObject(bRes.Field("DocName"), , "ID=" & bRes.Field("IDVDVoucher"),
                                                             , SAFRecordSetType.SAFFixedParamsQuerryRS)
                        bParams = mSAFConnect.Parent.newISAFParams
                        ParamsValue(bParams, "DocObj") = bDoc
                        Call bDoc.Execute("AfterUpdate", bParams)
                        bParams = Nothing
                        bDoc = Nothing

                        ' Advances to the next payment row; the loop ends at EOF, so each row of
                        ' the query is handled once.
                        bRes.NextRec()

                    Loop
                End If
            End If

            bRes = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Stamps REFTYPE with "SDInvoice" on each new record; ISAFObject_AddNew calls it after
    ''' mData.AddNew so the new row exists, and REFTYPE is declared NotNull in InitFields.
    ''' ChangeDealState falls back to RefType when DocName is blank.
    ''' </summary>
    Private Sub OnAddNew()
        mData.Field("REFTYPE") = "SDInvoice"
    End Sub

#Region " Class Members "

    ''' <summary>
    ''' Checks run in a fixed order and the first failure wins: inner object validity, then an empty
    ''' set (valid), then a certified record, then a missing partner, then a tax amount without a
    ''' tax code. Each failure stores a message in mErrorDescription, which the Attributes getter
    ''' returns for SAFErrorDescription.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' The inner object's message is copied so callers reading the error through this
                ' wrapper see why mData failed.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                IsValid = False
                Exit Property
            End If
            ' With no current record there is nothing to validate, so an empty result counts as
            ' valid.
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If
            ' A certified invoice may not be changed; WasCertified is filled from IsCertified at
            ' the start of Update.
            If WasCertified Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.SAFEngLanguage,
                                                                 SAFLanguageEnum.SAFLocalLanguage)
                IsValid = False
                Exit Property
            End If

            ' A partner ID of 0 means no partner is chosen, and the tax check after it is reached
            ' only when a partner exists. Example for that check: TaxAmount 23.50 with IDGRTax 0
            ' fails, TaxAmount 0 with IDGRTax 0 passes. And does not short-circuit, so both fields
            ' are converted on every tax check.
            If CInt(mData.Field("IDPartner")) = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", SAFLanguageEnum.SAFEngLanguage,
                                                                 SAFLanguageEnum.SAFLocalLanguage)
                IsValid = False
                Exit Property
            ElseIf CDec(mData.Field("TaxAmount")) <> 0 And CInt(mData.Field("IDGRTax")) = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID", SAFLanguageEnum.SAFEngLanguage,
                                                                 SAFLanguageEnum.SAFLocalLanguage)
                IsValid = False
                Exit Property
            End If

            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Deletion runs in three stages: OnDelete guards, which raise and abort before anything
    ''' changes, then mData.Delete, then unlinking of consignments and cash documents. The ID is
    ''' captured first because the unlink statements need it after the record is gone.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Dim DocID As Integer

        DocID = mData.Field("ID")

        Call OnDelete()
        ISAFObject_Delete = mData.Delete
        ' A refused delete keeps the invoice, so its consignments and cash documents stay linked.
        If Not ISAFObject_Delete Then Exit Function

        ' From here on, errors are ignored. A failure in either unlink statement does not change
        ' the result.
        On Error Resume Next

        ' InitFields declares the SDCONSIGNMD and CADOCUMENT links one-to-many without cascade
        ' delete; these statements set IDSDInvoice to NULL on rows still pointing at the deleted
        ' ID while keeping the rows themselves.
        Call mSAFConnect.ExecuteSQL("UPDATE SDConsignmD SET IDSDInvoice = NULL WHERE IDSDInvoice = " & DocID)

        Call mSAFConnect.ExecuteSQL("UPDATE CADocument SET IDSDInvoice=NULL WHERE IDSDInvoice=" & DocID)


    End Function

    ''' <summary>
    ''' Saves in a fixed order: capture added and certified state, run GDocument "DocUpdate", read
    ''' the stored partner, refuse a partner change already used on a balance document, ensure a
    ''' DocGUID, move linked payment rows to the new account, save through mData, then detach
    ''' payments if the partner changed. Every step before mData.Update reads the stored GDocument
    ''' row, which still holds the values from before this edit.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim IDBRAccount As Integer
        Dim IDLastPartner As Integer
        Dim IsNewAdded As Boolean

        Dim tmpRSFIND As ISAFObject
        Dim Params As ISAFParams
        Dim bDocument As ISAFObject

        With mData
            ' SAFIsAdded tells a new record from an edit; for new records the stored-partner
            ' lookup is skipped and IDLastPartner stays 0.
            IsNewAdded = mData.Attributes(ISAFObjectAttributeEnum.SAFIsAdded)
            ' Remembered for IsValid, which rejects the record while this is True.
            WasCertified = .Field("IsCertified")
            'Save by other classes
            If IsNewAdded Then
                ' For a new record an empty PartnerName is replaced by a single space before
                ' saving.
                If (.Field("PartnerName") = "") Then .let_Field("PartnerName", " ")
                'moze sie tak zdarzyc, ze nie ma partnera i jest typ " ", wtedy nie wiele By nas interesowa³o typ dokumentu
                'dlatego tworzymy najpierw dok.ksiêgow¹, a sprawdzamy trzy(£) linijki poni¿ej
            End If
        End With

        'Tworzenie dokumentu æiêgowego

        bDocument = mSAFConnect.Parent.NewObject("GDocument")         'bind main table
        ' GDocument's DocUpdate receives this invoice's inner object as DocObj and runs before
        ' anything else is written; when it returns False the pending edit is cancelled, the
        ' editing flag cleared, and Update returns False without any later step.
        Params = mSAFConnect.Parent.newISAFParams
        ParamsValue(Params, "DocObj") = mData
        If bDocument.Execute("DocUpdate", Params) = False Then
            Call ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.SAFIsEditing, False)
            Return False
        End If
        Params = Nothing
        bDocument = Nothing

        'jesli nie dodajemy dokumentu to sprawdzamy czy zmienã kontrahenta
        If IsNewAdded = False Then

            ' The edit has not been saved yet, so the stored GDocument row yields the partner from
            ' before this edit. Example: stored partner 12 edited to 15 makes IDLastPartner 12 and
            ' triggers the checks below.
            tmpRSFIND = mSAFConnect.Parent.InitObject(
                "SELECT IDBRAccount, IDPartner FROM GDocument WHERE ID=" & mData.Field("ID"),
                , , , SAFRecordSetType.SAFOpenForwardOnlyRS)

            ' Without a stored row both values stay 0, which behaves like a new record in the
            ' partner comparison.
            If Not tmpRSFIND.EOF Then
                IDBRAccount = tmpRSFIND.Field("IDBRAccount") 'check
                IDLastPartner = tmpRSFIND.Field("IDPartner") 'rzutowanie jest niezbedne, zmienna jest inna niz ISAFField (Variant)
            End If
            tmpRSFIND.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
            tmpRSFIND = Nothing
        End If
        'jest przyklad bledu w tym miejscu - jesli mamy liste (browser) i dodajemy nowy dokument, pozniej znow nowy dokument

        'checking, if penalty is already on, if partner was changed
        If IDLastPartner <> mData.Field("IDPartner") Then
            ' For new records IDLastPartner is 0, so any partner enters this block and the query
            ' looks for balance rows with IDPartner 0. For edits it asks whether a VDBalanceDoc of
            ' the previous partner already uses this invoice as a source.
            tmpRSFIND = mSAFConnect.Parent.InitObject("SELECT A.ID" & vbCrLf & "FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher=B.ID " & vbCrLf & "WHERE B.DocName=N'VDBalanceDoc' AND A.IDSourceDoc=" & mData.Field("ID") & " AND B.IDPartner=" & CStr(IDLastPartner), , , , SAFRecordSetType.SAFOpenForwardOnlyRS)

            ' A match refuses the change: the edit is cancelled, editing cleared, the translated
            ' message is stored on mData's SAFErrorDescription attribute, and Update returns False
            ' before mData.Update runs.
            If Not tmpRSFIND.EOF Then
                Call ISAFObject_CancelUpdate()
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFIsEditing, False)
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFErrorDescription, mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc", SAFLanguageEnum.SAFEngLanguage, SAFLanguageEnum.SAFLocalLanguage))
                Return False
            End If
            tmpRSFIND.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
            tmpRSFIND = Nothing
        End If

        '-=====================================================================================================================-
        If mData.Field("DocGUID") = "" Then
            ' DOCGUID is declared NotNull, so a record reaching this point without one gets a
            ' freshly generated GUID string.
            mData.let_Field("DocGUID", System.Guid.NewGuid.ToString)
        End If
        'N.B. BookState propagation on documents connected to changed SDInvoice is handled via trigger on IDBractAccount field
        tmpRSFIND = mSAFConnect.Parent.InitObject("select R.IDVDVoucher, R.ID, V.BookState" & vbCrLf & _
                                                  "from GDocument D with (nolock) inner join VDVoucherRow R with (nolock) on D.ID=R.IDSourceDoc" & vbCrLf & _
                                                  vbTab & "inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf & _
                                                  "where D.ID=" & mData.Field("ID") & vbCrLf & _
                                                  vbTab & "and V.IsCertified=0" & vbCrLf & _
                                                  vbTab & "and (D.IDBRAccount=R.IDBRAccount or (D.IDBRAccount is null and R.IDBRAccount is null))" & vbCrLf & _
                                                  vbTab & "and isnull(D.IDBRAccount,0)<>" & CStr(CLng(mData.Field("IDBRAccount"))), , , , SAFRecordSetType.SAFOpenForwardOnlyRS)

        ' The query above runs before the save and selects payment rows that point at this
        ' invoice, sit on uncertified vouchers and still carry the invoice's stored account (NULL
        ' matching NULL), but only when the stored account differs from the edited one. Example:
        ' stored IDBRAccount 7 edited to 9 moves each such row from 7 to 9; editing 7 to 7 selects
        ' nothing.
        Do While Not tmpRSFIND.EOF
            ' An account of 0 is written as NULL, matching the NULL-equals-NULL test in the
            ' selecting query on the next edit.
            mSAFConnect.ExecuteSQL("update VDVoucherRow set IDBRAccount=" & If(CLng(mData.Field("IDBRAccount")) = 0, "NULL", CStr(mData.Field("IDBRAccount"))) & " where ID=" & CStr(tmpRSFIND.Field("ID")))
            ' A voucher booked as "OK" is marked "SE" and any other state becomes "N". AfterUpdate
            ' later runs GDocument_EnterDocuments for vouchers in state "SE" that point at this
            ' invoice.
            If tmpRSFIND.Field("BookState") = "OK" Then
                mSAFConnect.ExecuteSQL("update GDocument set BookState=N'SE' where ID=" & CStr(tmpRSFIND.Field("IDVDVoucher")))
            Else
                mSAFConnect.ExecuteSQL("update GDocument set BookState=N'N' where ID=" & CStr(tmpRSFIND.Field("IDVDVoucher")))
            End If
            ' The voucher's BBooking rows are removed through SQLDirect in the same pass, whatever
            ' its previous BookState was.
            mSAFConnect.ExecuteSQL("delete from BBooking where IDDoc=" & CStr(tmpRSFIND.Field("IDVDVoucher")), SQLExecuteEnum.SQLDirect)
            tmpRSFIND.NextRec()
        Loop

        tmpRSFIND.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
        tmpRSFIND = Nothing

        'tworzenie dokumentu sprzeda¿y-update data for LcSDocument from GDocument


        ISAFObject_Update = mData.Update()
        '-----------------------------------------------------------------------------------------------------------------------
        '- Update all tables connected to SDInvoice ----------------------------------------------------------------------------
        '-----------------------------------------------------------------------------------------------------------------------
        If ISAFObject_Update = True And mData.IsValid = True Then

            ' The block below applies only to edits, since IDLastPartner holds a stored value only
            ' then.
            If IsNewAdded = False Then

                If IDLastPartner <> mData.Field("IDPartner") Then
                    'if partner change then update dealstate
                    mData.Field("DocState") = ""
                    ' DocState is emptied and saved a second time before the SQL below, so the
                    ' invoice itself also loses its state when its partner changes.
                    Call mData.Update()
                    ' Must run before the next statement: it finds the vouchers through
                    ' R.IDSourceDoc equal to this invoice and sets DocState '' and IsChanged 1,
                    ' while the next statement rewrites IDSourceDoc so this join would no longer
                    ' match.
                    Call mSAFConnect.ExecuteSQL("UPDATE D  SET DocState=N'', IsChanged=1 " +
                                                "from GDocument D, VDVoucherRow R " +
                                                "WHERE D.ID=R.IDVDVoucher AND R.IDSourceDoc=" & mData.Field("ID"))
                    ' Every payment row on this invoice is detached the same way OnDelete does it:
                    ' IDSourceDoc becomes its own voucher, DocAmount takes Amount, and the
                    ' rate-difference, approximation and penalty columns are zeroed, so GetBalance
                    ' no longer counts those payments for this invoice.
                    Call mSAFConnect.ExecuteSQL("UPDATE R  SET IDSourceDoc=D.ID , PAmount=0, RateDiffProfit=0, " +
                                                "RateDiffLoss=0, ApproxDifference=0, DocPenalty=0, DocAmount=R.Amount , " +
                                                "PAmountBase=0, ApproxDifferenceBase=0 , PAmountRef=0, " +
                                                "RateDiffProfitRef=0, RateDiffLossRef=0, ApproxDifferenceRef=0 " +
                                                "from GDocument D, VDVoucherRow R " +
                                                "WHERE D.ID=R.IDVDVoucher AND R.IDSourceDoc=" & mData.Field("ID"))
                End If

            End If

        End If

    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Creates a bank income voucher from the caller's params: VTypeName is set to "VDBankIn" on
    ''' the same ByRef params object and VDVoucher's CreateVoucher does the work. The result is
    ''' always Nothing.
    ''' </summary>
    Public Function CreateBankIncome(ByRef Params As ISAFParams)
        Dim bDocument As ISAFObject
        bDocument = mSAFConnect.Parent.NewObject("VDVoucher")
        bDocument.Init
        ParamsValue(Params, "VTypeName") = "VDBankIn"
        bDocument.Execute("CreateVoucher", Params)
        bDocument = Nothing

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as CreateBankIncome with VTypeName "VDCashIn" written into the caller's params;
    ''' the result is always Nothing.
    ''' </summary>
    Public Function CreateCashIncome(ByRef Params As ISAFParams)
        Dim bDocument As ISAFObject
        bDocument = mSAFConnect.Parent.NewObject("VDVoucher")
        ParamsValue(Params, "VTypeName") = "VDCashIn"
        bDocument.Execute("CreateVoucher", Params)
        bDocument = Nothing

        Return Nothing
    End Function

    ''' <summary>
    ''' Asks GDocument to create an SDConsignmD from this invoice by setting SourceDoc and TargetDoc
    ''' on the caller's params; AfterUpdate calls it with NoUI set to True after the consignment
    ''' prompt.
    ''' </summary>
    Public Function CreateConsignmD(ByRef Params As ISAFParams)
        Dim bDocument As ISAFObject
        bDocument = mSAFConnect.Parent.NewObject("GDocument")
        ParamsValue(Params, "SourceDoc") = "SDInvoice"
        ParamsValue(Params, "TargetDoc") = "SDConsignmD"
        bDocument.Execute("CreateDocument", Params)
        bDocument = Nothing

        Return Nothing
    End Function

    ''' <summary>
    ''' For each ID in the "ID" list, flips DealState between "P" and empty and renumbers the
    ''' document into the type and series that the user options give for the new state. Entries with
    ''' ID 0, missing records or a zero option are not saved; the first ID is returned as ReturnID
    ''' and progress goes through an optional callback.
    ''' </summary>
    Public Function ChangeDealState(ByRef Params As ISAFParams) As Object
        On Error GoTo ErrorHandler
        Dim curDoc As String
        Dim lngDocID As Integer
        Dim i As Integer
        Dim NextStep As Integer
        Dim bDoc As ISAFObject
        Dim Inc As Integer
        Dim DocType As Integer
        Dim DocSeries As Integer
        Dim tmpParams As ISAFParams
        Dim tCallBack As ISAFCallback = Nothing

        ' A callback is optional; every progress notification below is guarded by a Nothing check.
        If Params.Exists("CallBack") = True Then
            tCallBack = ParamsValue(Params, "CallBack")
        End If


        If Not tCallBack Is Nothing Then
            Call tCallBack.Notify(1001, enuSAFNotifies.SAFStartProgress, "", 11)
        End If
        ' Progress is throttled to about ten steps. Example: 100 IDs give Inc 10, so notifications
        ' fire at items 1, 11, 21 up to 91; with 10 or fewer IDs Inc stays 0 and every item
        ' notifies.
        If ParamsCount(Params, "ID") > 10 Then
            Inc = CInt(ParamsCount(Params, "ID") / 10)
        End If

        ' Each entry of the "ID" collection is itself an ISAFParams whose unnamed value is a
        ' document ID; entries holding 0 are skipped but still counted for progress.
        For Each tmpParams In ParamsObject(Params, "ID")
            lngDocID = ParamsValue(tmpParams, "")
            If Not lngDocID = 0 Then
                ' Loads the document by the type name from SAFType with a fixed ID filter, so each
                ' ID is opened as its own object.
                bDoc = mSAFConnect.Parent.InitObject(Me.SAFType, , "ID=" & lngDocID, , SAFRecordSetType.SAFFixedParamsQuerryRS)
                If Not bDoc Is Nothing Then
                    With bDoc
                        If Not .EOF Then
                            ' The option lookup key is DocName, falling back to RefType when
                            ' DocName is blank.
                            If Trim(.Field("DocName")) = "" Then
                                curDoc = .Field("RefType")
                            Else
                                curDoc = .Field("DocName")
                            End If
                            ' Leaving state "P" reads options GRDocType and GRDocSeries; entering
                            ' it reads GRDocTypeP and GRDocSeriesP. Under Option Compare Text a
                            ' stored "p" is treated as "P".
                            If .Field("DealState") = "P" Then
                                'oznacza, ze zastepujemy taki juz dokument
                                DocType = mSAFConnect.GetUserOption(mSAFConnect.UserID, curDoc, "GRDocType", 0)
                                DocSeries = mSAFConnect.GetUserOption(mSAFConnect.UserID, curDoc, "GRDocSeries", 0)
                                .Field("DealState") = ""
                            Else
                                DocType = mSAFConnect.GetUserOption(mSAFConnect.UserID, curDoc, "GRDocTypeP", 0)
                                DocSeries = mSAFConnect.GetUserOption(mSAFConnect.UserID, curDoc, "GRDocSeriesP", 0)
                                .Field("DealState") = "P"
                            End If
                            ' Only when both options are non-zero does the change reach the
                            ' database: DocNo is reset to 0 and SourceDocNo emptied before type
                            ' and series are assigned, then the record is saved and its
                            ' AfterUpdate runs with its own ID. Otherwise the DealState change
                            ' stays on the loaded object only.
                            If DocType <> 0 And DocSeries <> 0 Then
                                .Field("DocNo") = 0
                                .Field("SourceDocNo") = ""
                                .Field("IDGRDocType") = DocType
                                .Field("IDGRDocSeries") = DocSeries

                                Call .Update()
                                Call .Execute("AfterUpdate", , .Field("ID"))
                            End If

                        End If
                    End With
                End If
            End If
            i = i + 1
            If i > NextStep Then
                If Not tCallBack Is Nothing Then
                    Call tCallBack.Notify(1001, enuSAFNotifies.SAFAddProgress, "", Nothing)
                End If
                NextStep = NextStep + Inc
            End If
        Next
        ' ReturnID is the first entry of the ID list, whether or not that document was changed.
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", 1)

        If Not tCallBack Is Nothing Then
            Call tCallBack.Notify(1001, enuSAFNotifies.SAFAddProgress, "", Nothing)
            Call tCallBack.Notify(1001, enuSAFNotifies.SAFEndProgress, "", Nothing)
        End If

        ' True is set only when the loop finishes; an error jumps to ErrorHandler with the result
        ' still Nothing.
        ChangeDealState = True

' Both the normal path and the error path end here, releasing the last loaded document with errors
' suppressed.
ErrorHandler:
        On Error Resume Next
        bDoc = Nothing
    End Function

    ''' <summary>
    ''' Follow-up work after an invoice is saved, run on the params of that save: it keeps the
    ''' SDOrder link in GDocRel, runs GDocument's AfterUpdate, may offer to recreate a linked
    ''' consignment, reopens an "F" invoice whose balance is not zero, can join a matching payment
    ''' row, and re-enters vouchers left in BookState "SE". Order and partner fields come from
    ''' mData's current record, while DocumentID comes from the first "ID" param.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As ISAFParams) As Object
        Dim DocumentID As Integer
        Dim tmpOBJ As ISAFObject
        Dim tmpDoc As ISAFObject
        Dim tmpRSFIND As ISAFObject
        Dim tmpParams As ISAFParams
        Dim bDoc As ISAFObject
        Dim tCallBack As ISAFCallback = Nothing

        ' DocObj is read with errors suppressed, so a missing or unreadable entry leaves bDocObj
        ' Nothing and the invoice is loaded by ID below instead.
        On Error Resume Next
        Dim bDocObj As ISAFObject = ParamsValue(Params, "DocObj")
        On Error GoTo 0

        If Params.Exists("CallBack") = True Then
            tCallBack = ParamsValue(Params, "CallBack")
        End If
        DocumentID = ParamsValue(Params, "ID", 1)

        ' Relations from other SDOrders to this invoice are removed first; the count then checks
        ' whether the current order already reaches the invoice directly or through one
        ' intermediate document, and a direct link is inserted only when it does not. Example:
        ' order 40, consignment 55, invoice 70 with rows 40-55 and 55-70 gives C = 1 through
        ' EXISTS, so no 40-70 row is added. The delete only touches rows whose PrevDocName is
        ' 'SDOrder', so 55-70 survives.
        If mData.Field("IDSDOrder") <> 0 Then
            mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName=N'SDOrder' AND NextDocName=N'SDInvoice' AND IDNextDoc=" & CStr(DocumentID) & " AND IDPrevDoc<>" & mData.Field("IDSDOrder"))
            tmpRSFIND = mSAFConnect.Parent.InitObject("SELECT COUNT(REL.ID) AS C FROM GDocRel REL WHERE REL.IDNextDoc=" & DocumentID & " AND (REL.IDPrevDoc=" & mData.Field("IDSDOrder") & " OR EXISTS (SELECT * FROM GDocRel X WHERE X.IDNextDoc=REL.IDPrevDoc AND X.IDPrevDoc=" & mData.Field("IDSDOrder") & "))", , , , SAFRecordSetType.SAFFixedParamsQuerryRS)
            If tmpRSFIND.Field("C") = 0 Then
                mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, 'SDOrder', 'SDInvoice', " & mData.Field("IDSDOrder") & ", " & CStr(DocumentID) & ")")
            End If
            tmpRSFIND.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
            tmpRSFIND = Nothing
        End If

        tmpOBJ = Nothing

        ' Without a caller-supplied DocObj the invoice is loaded by ID and placed into Params, so
        ' GDocument's AfterUpdate and the DocState check below see it; tmpOBJ marks that it was
        ' loaded here, and it is removed from Params and released near the end.
        If bDocObj Is Nothing Then
            tmpOBJ = mSAFConnect.Parent.InitObject(Me.SAFType, , "ID=" & CStr(ParamsValue(Params, "ID", 1)), , SAFRecordSetType.SAFFixedParamsQuerryRS)
            ParamsValue(Params, "DocObj") = tmpOBJ
        End If

        bDoc = mSAFConnect.Parent.NewObject("GDocument") ' bind object

        ' GDocument's AfterUpdate works on the same Params object, so anything it adds is visible
        ' to the steps below.
        Call bDoc.Execute("AfterUpdate", Params)

        ' The consignment check is skipped when any of IsCreated, CreatedBySDInvoice or
        ' CreateSDInvoice is true, and it runs only when a callback exists to show messages.
        If Not (CBool(ParamsValue(Params, "IsCreated")) Or CBool(ParamsValue(Params, "CreatedBySDInvoice")) Or CBool(ParamsValue(Params, "CreateSDInvoice"))) Then
            '-=======================================================================================================
            ' Sprawdzamy, czy dany dokument sprzeda¿y (SDInvoice) zawiera jakis dokument dostawy (SDConsignmD)
            '-=======================================================================================================
            If Not tCallBack Is Nothing Then
                ' Only the first consignment referencing this invoice is examined.
                tmpRSFIND = mSAFConnect.Parent.InitObject("SELECT TOP 1 ID, IDGRCompany, IDPartner, IsCertified FROM SDConsignmD WHERE IDSDInvoice = " & CStr(DocumentID), , , , SAFRecordSetType.SAFOpenForwardOnlyRS)
                If Not tmpRSFIND.EOF Then
                    ' A certified consignment is never recreated; the user only gets a message.
                    If tmpRSFIND.Field("ISCertified") Then
                        Call tCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_IsCertified"), SAFMsgBoxStyle.SAFExclamationMsgBox)
                    ElseIf mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDInvoice", "AskDocRel", "") = "" Then
                        ' On No, a consignment whose partner differs from the invoice's is
                        ' unlinked in L_SDConsignmD and its GDocRel row removed after a message,
                        ' while a matching partner leaves everything as is. On Yes, NoUI is set
                        ' and CreateConsignmD runs with the same params.
                        If tCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_RecreateSDConsignmD"), (SAFMsgBoxStyle.SAFYesNoMsgBox + SAFMsgBoxStyle.SAFQuestionMsgBox + 256)) = SAFMsgBoxResult.SAFNoMsgBoxResult Then
                            'uzytkownik przycisnal NO
                            If mData.Field("IDPartner") <> tmpRSFIND.Field("IDPartner") Then
                                'informacja, ze Partner jest rozny i dlatego nie mozna utworzyæ (kontrahent w dostawie != kontrahent w faktyrze)
                                Call tCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_GRCompanyMismatch"), SAFMsgBoxStyle.SAFExclamationMsgBox)
                                'rozlaczamy dostawe z faktura
                                mSAFConnect.ExecuteSQL("UPDATE L_SDConsignmD  SET IDSDInvoice = Null WHERE IDSDInvoice = " & CStr(DocumentID))
                                'usuwanie powiazania dokumentu dostawy z faktura
                                mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'SDConsignmD' AND NextDocName = 'SDInvoice' AND IDNextDoc = " & CStr(DocumentID))
                            End If
                        Else
                            ' YES
                            ParamsValue(Params, "NoUI") = True
                            Call CreateConsignmD(Params)
                        End If
                    ElseIf mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDInvoice", "AskDocRel", "") = "AlwaysNo" Then
                        ' Same handling as a No answer in the prompting branch, without the
                        ' prompt.
                        If mData.Field("IDPartner") <> tmpRSFIND.Field("IDPartner") Then
                            'informacja, ze Partner jest rozny i dlatego nie mozna utworzyæ (kontrahent w dostawie != kontrahent w faktyrze)
                            Call tCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_GRCompanyMismatch"), SAFMsgBoxStyle.SAFExclamationMsgBox)
                            'rozlaczamy dostawe z faktura
                            mSAFConnect.ExecuteSQL("UPDATE L_SDConsignmD  SET IDSDInvoice = Null WHERE IDSDInvoice = " & CStr(DocumentID))
                            'usuwanie powiazania dokumentu dostawy z faktura
                            mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'SDConsignmD' AND NextDocName = 'SDInvoice' AND IDNextDoc = " & CStr(DocumentID))
                        End If
                    Else
                        ' Any other AskDocRel value recreates without prompting, setting NoUI on
                        ' the shared params first.
                        ParamsValue(Params, "NoUI") = True
                        Call CreateConsignmD(Params)
                    End If
                End If
                tmpRSFIND = Nothing
            End If
        End If

        ' Either the caller's DocObj or the one loaded above; its DocState decides whether the
        ' balance is checked.
        tmpDoc = ParamsValue(Params, "DocObj")

        ' For an invoice in DocState "F", GetBalance runs with penalty computation taken from the
        ' user's CheckPenalty option; when it does not report a zero balance, GDocument's
        ' SetStateToEmpty runs. GetBalance reuses these Params, so DocObj and the due amounts are
        ' shared with the caller.
        If tmpDoc.Field("DocState") = "F" Then
            ParamsValue(Params, "ComputePenalty") = CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "CheckPenalty", False))
            If Not CBool(GetBalance(Params)) Then
                bDoc.Execute("SetStateToEmpty", Params)
            End If
        End If

        ' Joining runs only when IsCreated is true, the user's JoinCreatedInvoice option is on and
        ' ReferenceNo is not empty. The query looks for one voucher row that points at its own
        ' voucher, on a voucher not in state "F", with the same ReferenceNo, with row and voucher
        ' base totals equal to the invoice's TotalAmountBase, and whose voucher is not used as a
        ' source by any other voucher's row. Quotes in ReferenceNo are doubled.
        If (CBool(ParamsValue(Params, "IsCreated")) And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "JoinCreatedInvoice", 0)) And Not (mData.Field("ReferenceNo") = "")) Then
            '- ####################################################################################################################

            tmpRSFIND = mSAFConnect.Parent.InitObject("SELECT TOP 1 R.ID" & vbCrLf & _
                                                      "FROM VDVoucher V INNER JOIN VDVoucherRow R ON V.ID=R.IDVDVoucher" & vbCrLf & _
                                                      "WHERE V.ID=R.IDSourceDoc AND V.DocState<>'F' AND V.ReferenceNo=N'" & Replace(CStr(mData.Field("ReferenceNo")), "'", "''") & "' AND R.AmountBase=" & SAFServFunctions.SQLDouble(mData.Field("TotalAmountBase")) & " AND V.TotalAmountBase=" & SAFServFunctions.SQLDouble(mData.Field("TotalAmountBase")) & vbCrLf & _
                                                      vbTab & "and not exists (select * from VDVoucherRow X where V.ID=X.IDSourceDoc and V.ID<>X.IDVDVoucher)", , , , SAFRecordSetType.SAFOpenForwardOnlyRS + 8)


            ' A match is attached by pointing its IDSourceDoc at this invoice; when penalty
            ' checking is off, GDocument's SetStateToFinished runs, and when it is on the state is
            ' left as it is.
            If Not tmpRSFIND.EOF Then
                mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=" & CStr(DocumentID) & " WHERE ID=" & tmpRSFIND.Field("ID"), SQLExecuteEnum.SQLDirect)
                If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "CheckPenalty", False)) Then
                    bDoc.Execute("SetStateToFinished", Params)
                End If
            End If
            tmpRSFIND.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
            tmpRSFIND = Nothing
        End If

        ' Removes the DocObj placed into Params above and releases it, so the caller's params do
        ' not keep an object this method loaded.
        If Not tmpOBJ Is Nothing Then
            ParamsValue(Params, "DocObj") = Nothing
            tmpOBJ.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
            tmpOBJ = Nothing
        End If

        'call back voucher header
        tmpRSFIND = mSAFConnect.Parent.InitObject("select V.ID" & vbCrLf & _
                                                  "from VDVoucherRow R with (nolock)" & vbCrLf & _
                                                  vbTab & "inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf & _
                                                  "where R.IDSourceDoc=" & CStr(DocumentID) & " and V.BookState=N'SE'", , , , SAFRecordSetType.SAFOpenForwardOnlyRS)

        ' The query above finds vouchers with BookState "SE" that have a row pointing at this
        ' invoice, which includes those Update marked "SE" after an account change. For each one
        ' the stored procedure GDocument_EnterDocuments is called with the voucher ID first, an
        ' empty string second, the current user third and a fourth parameter whose value is
        ' Nothing.
        Do While Not tmpRSFIND.EOF
            tmpParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(tmpParams, "Name") = "GDocument_EnterDocuments"
            AddSPParams(tmpParams, 1, 3, 1, CInt(tmpRSFIND.Field("ID")), 0)
            AddSPParams(tmpParams, 2, 202, 1, "", 5)
            AddSPParams(tmpParams, 3, 3, 1, mSAFConnect.UserID, 0)
            AddSPParams(tmpParams, 4, 3, 2, Nothing, 0)
            mSAFConnect.Execute("ExecuteSP", tmpParams)
            tmpParams = Nothing
            tmpRSFIND.NextRec()
        Loop
        tmpRSFIND.Attributes(ISAFObjectAttributeEnum.SAFIsEditable) = True
        tmpRSFIND = Nothing

        ' Releases the GDocument helper used for AfterUpdate and the state changes.
        bDoc = Nothing ' release object

    End Function

    ''' <summary>
    ''' Computes what is still owed on the invoice in document, base and reference amounts: totals
    ''' minus the payment rows pointing at it on vouchers in state '' or 'F', taken in date order,
    ''' plus penalty where it applies. Returns True when all three are zero or when the document
    ''' amount alone is zero; otherwise the result stays Nothing. Non-zero results are written into
    ''' Params as DueAmount, DueAmountBase and DueAmountRef.
    ''' </summary>
    Public Function GetBalance(ByRef Params As ISAFParams) As Object
        On Error GoTo CleanUp

        Dim DueAmount As Decimal
        Dim DueAmountBase As Decimal
        Dim DueAmountRef As Decimal
        Dim LPen As Decimal
        Dim LPenBase As Decimal
        Dim LPenRef As Decimal
        Dim DocDate As Date

        Dim bDoc As ISAFObject

        ' A DocObj already in Params is reused; otherwise the invoice is loaded by the first ID.
        If TypeOf ParamsValue(Params, "DocObj") Is ISAFObject Then
            bDoc = ParamsValue(Params, "DocObj")
        Else
            bDoc = mSAFConnect.Parent.InitObject(Me.SAFType, , "ID=" & CStr(ParamsValue(Params, "ID", 1)), , SAFRecordSetType.SAFFixedParamsQuerryRS)
        End If

        With bDoc
            DueAmount = .Field("TotalAmount")
            DueAmountBase = .Field("TotalAmountBase")
            DueAmountRef = .Field("TotalAmountRef")

            ' Base and reference payment amounts include approximation differences and rate
            ' differences whose sign depends on IsOutgo: profit minus loss for outgoing rows, loss
            ' minus profit otherwise. Example: an incoming row with AmountBase 100, RateDiffLoss
            ' 3, RateDiffProfit 1 and no approximation counts as 102.
            Dim tmpPayments As ISAFObject = mSAFConnect.Parent.InitObject("SELECT V.DocDate AS DocDate, R.DocAmount AS Amount, (R.AmountBase+R.ApproxDifferenceBase+(case when R.IsOutgo=1 then (R.RateDiffProfit-R.RateDiffLoss) else (R.RateDiffLoss-R.RateDiffProfit) end)) AS AmountBase, (R.AmountRef+R.ApproxDifferenceRef+(case when R.IsOutgo=1 then (R.RateDiffProfitRef-R.RateDiffLossRef) else (R.RateDiffLossRef-R.RateDiffProfitRef) end)) AS AmountRef, R.DocPenalty, R.PAmount, R.PAmountBase, R.PAmountRef FROM VDVoucherRow R, VDVoucher V WHERE R.IDSourceDoc=" &
                .Field("ID") &
                                                                  " AND V.ID=R.IDVDVoucher AND V.DocState IN ('','F') ORDER BY V.DocDate", , , , SAFRecordSetType.SAFFixedParamsQuerryRS)

            ' When any total is negative, payments are simply subtracted and no penalty is
            ' computed.
            If DueAmount < 0 Or DueAmountBase < 0 Or DueAmountRef < 0 Then

                Do Until tmpPayments.EOF
                    DueAmount = DueAmount - tmpPayments.Field("Amount")
                    DueAmountBase = DueAmountBase - tmpPayments.Field("AmountBase")
                    DueAmountRef = DueAmountRef - tmpPayments.Field("AmountRef")
                    tmpPayments.NextRec()
                Loop
            Else
                ' With no payments, penalty runs on the full totals from PromptDate to today in
                ' each currency; this branch does not consult the ComputePenalty param.
                If tmpPayments.EOF Then
                    LPen = ComputePenalty(DueAmount, Today, .Field("PromptDate"), .Field("PenaltyPercent"))
                    LPenBase = ComputePenalty(DueAmountBase, Today, .Field("PromptDate"), .Field("PenaltyPercent"))
                    LPenRef = ComputePenalty(DueAmountRef, Today, .Field("PromptDate"), .Field("PenaltyPercent"))
                Else
                    Do Until tmpPayments.EOF
                        ' With ComputePenalty set and an amount still owed, penalty accrues on the
                        ' outstanding amount up to each payment's date before that payment is
                        ' subtracted. Example: 1000 owed, 400 paid on a first date and 600 on a
                        ' later one: penalty on 1000 to the first date, then on 600 to the second,
                        ' leaving 0 plus both penalties. Once DueAmount drops to 0 or below, later
                        ' payments take the plain branch. The base penalty rounds the running sum;
                        ' the other two round each term.
                        If CBool(ParamsValue(Params, "ComputePenalty")) And DueAmount > 0 Then
                            DocDate = tmpPayments.Field("DocDate")
                            LPen = LPen + Round(ComputePenalty(DueAmount, DocDate, .Field("PromptDate"), .Field("PenaltyPercent")), 2)
                            LPenBase = Round(LPenBase + ComputePenalty(DueAmountBase, DocDate, .Field("PromptDate"), .Field("PenaltyPercent")), 2)
                            LPenRef = LPenRef + Round(ComputePenalty(DueAmountRef, DocDate, .Field("PromptDate"), .Field("PenaltyPercent")), 2)

                            ' With the CountFineExaction option, which is read for user 0 on every
                            ' payment, amounts recorded in SDInvoiceRowPenalty for periods ending
                            ' on or before the payment date are subtracted as well.
                            If mSAFConnect.GetUserOption(0, "SDInvoice", "CountFineExaction", 0) Then
                                Dim tmpPenalties As ISAFObject
                                tmpPenalties = mSAFConnect.Parent.InitObject("SELECT SUM(Amount) AS A, SUM(AmountBase) AS ABase, SUM(AmountRef) AS ARef FROM SDInvoiceRowPenalty WHERE IDSourceDoc=" & .Field("ID") & " AND EndPeriod<=" & SAFServFunctions.SQLDate(DocDate), , , , SAFRecordSetType.SAFOpenForwardOnlyRS)
                                If Not tmpPenalties.EOF Then
                                    ' The document amount also drops by the payment row's
                                    ' DocPenalty; base and reference amounts do not.
                                    DueAmount = DueAmount - tmpPayments.Field("Amount") - tmpPayments.Field("DocPenalty") - tmpPenalties.Field("A")
                                    DueAmountBase = DueAmountBase - tmpPayments.Field("AmountBase") - tmpPenalties.Field("ABase")
                                    DueAmountRef = DueAmountRef - tmpPayments.Field("AmountRef") - tmpPenalties.Field("ARef")
                                End If
                                tmpPenalties = Nothing
                            Else
                                DueAmount = DueAmount - tmpPayments.Field("Amount") - tmpPayments.Field("DocPenalty")
                                DueAmountBase = DueAmountBase - tmpPayments.Field("AmountBase")
                                DueAmountRef = DueAmountRef - tmpPayments.Field("AmountRef")
                            End If
                        Else
                            ' Without penalty accrual the payment is subtracted, while PAmountBase
                            ' and PAmountRef are added back to the base and reference amounts.
                            DueAmount = DueAmount - tmpPayments.Field("Amount")
                            DueAmountBase = DueAmountBase - tmpPayments.Field("AmountBase") + tmpPayments.Field("PAmountBase")
                            DueAmountRef = DueAmountRef - tmpPayments.Field("AmountRef") + tmpPayments.Field("PAmountRef")
                        End If
                        tmpPayments.NextRec()
                    Loop
                End If
                ' Accrued penalties add to what is owed.
                DueAmount = DueAmount + LPen
                DueAmountBase = DueAmountBase + LPenBase
                DueAmountRef = DueAmountRef + LPenRef
            End If
        End With
        ' Example: document 0 and base 0.01 write the three amounts and return True, because only
        ' DueAmount decides; document 50 writes the amounts and leaves the result Nothing, which
        ' AfterUpdate's CBool reads as False. All three at zero return True without writing
        ' anything.
        If DueAmount <> 0 Or DueAmountBase <> 0 Or DueAmountRef <> 0 Then
            ParamsValue(Params, "DueAmount") = DueAmount
            ParamsValue(Params, "DueAmountBase") = DueAmountBase
            ParamsValue(Params, "DueAmountRef") = DueAmountRef
            If DueAmount = 0 Then GetBalance = True
        Else
            GetBalance = True
        End If

' Any error lands here with the result as far as it was set, which before the final test is
' Nothing.
CleanUp:
        On Error Resume Next

    End Function

    ''' <summary>
    ''' Two-phase table migration driven by the Action param, active only when the stored
    ''' LastStrucChange is non-zero and below 36998. "Update_Table" copies BuyerName, BuyerAddr and
    ''' IDBuyer per invoice into tmpL_SDInvoice while L_SDInvoice still has them; "Update_View" uses
    ''' that copy to fill GDocument.IDGRCompany and the partner and company name and address
    ''' columns, then drops the copy. mData's own UpdateTableStruc runs in every case.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef Params As ISAFParams) As Object
        Dim LastStrucChange As Integer

        LastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0)

        If LastStrucChange <> 0 And LastStrucChange < 36998 Then
            If ParamsValue(Params, "Action") = "Update_Table" Then
                ' The copy is made only when RunQuery reports success for a select of the three
                ' columns.
                If RunQuery(mSAFConnect, "SELECT BuyerName, BuyerAddr, IDBuyer FROM L_SDInvoice") Then
                    ' An existing copy table is emptied instead of recreated, so repeated runs do
                    ' not duplicate rows.
                    If ExistsTable(mSAFConnect, "tmpL_SDInvoice") Then
                        mSAFConnect.ExecuteSQL("DELETE FROM tmpL_SDInvoice")
                    Else
                        mSAFConnect.ExecuteSQL("CREATE TABLE tmpL_SDInvoice (ID int, BuyerName nvarchar(255), BuyerAddr nvarchar(255), IDBuyer int)")
                    End If
                    mSAFConnect.ExecuteSQL("INSERT INTO tmpL_SDInvoice (ID, BuyerName, BuyerAddr, IDBuyer) SELECT IDRef, BuyerName, BuyerAddr, IDBuyer FROM L_SDInvoice")
                End If
            ElseIf ParamsValue(Params, "Action") = "Update_View" Then
                If ExistsTable(mSAFConnect, "tmpL_SDInvoice") Then
                    ' IDGRCompany takes the saved IDBuyer and falls back to the invoice's partner
                    ' when it is NULL; the next statement depends on this value, so the order must
                    ' stay.
                    mSAFConnect.ExecuteSQL("UPDATE D SET IDGRCompany=ISNULL(T.IDBuyer,D.IDPartner) FROM L_SDInvoice L, tmpL_SDInvoice T, GDocument D WHERE T.ID=L.IDRef AND D.ID=L.IDRef")

                    ' Partner name and address come from the partner's GRCompany row; company name
                    ' and address keep the saved buyer text unless it is empty, in which case they
                    ' come from the GRCompany row of the IDGRCompany set just above.
                    mSAFConnect.ExecuteSQL("UPDATE L SET PartnerName=P.Name, PartnerAddr=P.LocationAddr, CompanyName=(case when T.BuyerName=N'' then C.Name else T.BuyerName end), CompanyAddr=(case when T.BuyerAddr=N'' then C.LocationAddr else T.BuyerAddr end) FROM L_SDInvoice L, tmpL_SDInvoice T, GDocument D, GRCompany P, GRCompany C WHERE T.ID=L.IDRef AND D.ID=L.IDRef AND P.ID=D.IDPartner AND C.ID=D.IDGRCompany")

                    ' The copy is dropped only if it exists, checked through OBJECT_ID.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpL_SDInvoice', N'U') IS NOT NULL DROP TABLE tmpL_SDInvoice")
                End If
            End If
        End If

        ' The inner object's own table-structure update always runs, whatever the version and
        ' Action.
        Call mData.Execute("UpdateTableStruc", Params)

    End Function

    ''' <summary>
    ''' Hands the caller's params to a new VDBalanceDoc object's CreateVDBalanceDoc with RefType set
    ''' to "SDInvoice"; the result is always Nothing.
    ''' </summary>
    Public Function CreateVDBalanceDoc(ByRef pParams As ISAFParams)
        Dim bDocument As ISAFObject
        bDocument = mSAFConnect.Parent.NewObject("VDBalanceDoc")
        ParamsValue(pParams, "RefType") = "SDInvoice"
        Call bDocument.Execute("CreateVDBalanceDoc", pParams)
        bDocument = Nothing
        Return Nothing
    End Function


    ''' <summary>
    ''' Creates BDBookingO for current SDInvoice Doc
    ''' </summary>
    Public Function CreateBDBookingO(ByRef pParams As ISAFParams)
        ' GDocument's CreateDocument does the work, with SourceDoc and TargetDoc written into the
        ' caller's params; the result is always Nothing.
        Dim bDocument As ISAFObject
        bDocument = mSAFConnect.Parent.NewObject("GDocument")
        ParamsValue(pParams, "SourceDoc") = "SDInvoice"
        ParamsValue(pParams, "TargetDoc") = "BDBookingO"
        Call bDocument.Execute("CreateDocument", pParams)
        bDocument = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the params unchanged to GDocument's ChangeCurrency; the result is always Nothing.
    ''' </summary>
    Public Function ChangeCurrency(ByRef pParams As ISAFParams)
        Dim bDocument As ISAFObject
        bDocument = mSAFConnect.Parent.NewObject("GDocument")
        Call bDocument.Execute("ChangeCurrency", pParams)
        bDocument = Nothing
        Return Nothing
    End Function


#End Region

#Region " ISAFObject "

    ''' <summary>
    ''' Dispatches a named action: listed names go to this class's public methods and any other name
    ''' is passed to mData.Execute. When no params are given, a new set is created and a non-zero
    ''' pID becomes its first "ID" entry, which AfterUpdate, GetBalance and ChangeDealState read.
    ''' Name matching is case-insensitive under Option Compare Text.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef Params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If Params Is Nothing Then
            Params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(Params, "ID", 1) = pID
            End If
        End If

        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(Params)
            Case "ChangeCurrency"
                Return ChangeCurrency(Params)
            Case "ChangeDealState"
                Return ChangeDealState(Params)
            Case "CreateBankIncome"
                Return CreateBankIncome(Params)
            Case "CreateBDBookingO"
                Return CreateBDBookingO(Params)
            Case "CreateCashIncome"
                Return CreateCashIncome(Params)
            Case "CreateConsignmD"
                Return CreateConsignmD(Params)
            Case "CreateVDBalanceDoc"
                Return CreateVDBalanceDoc(Params)
            Case "GetBalance"
                Return GetBalance(Params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(Params)
        End Select

        ' Names not listed above fall through to the inner object with the same params.
        Return mData.Execute(name, Params)
    End Function

    ''' <summary>
    ''' Rebuilds mData's field list from scratch, then sets the table name, table query and default
    ''' query. Fields flagged SAFFieldInherited come from GDocument through the join; the others
    ''' belong to L_SDINVOICE. Link fields name a related object, a query with a &lt;?&gt; slot and
    ''' a LinkProperty pairing the related column (Name) with this record's column (Value).
    ''' </summary>
    Private Sub InitFields()
        Dim tmpField As ISAFField

        With mData.Fields
            ' Clearing first keeps a repeated call from adding every field twice.
            .Clear()

            ' ID is inherited from GDocument and NotNull; the table query's join makes it equal to
            ' IDREF.
            tmpField = .newField
            With tmpField
                .Name = "ID"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Columns from here to PRINTEDTS carry no Inherited flag and so belong to
                ' L_SDINVOICE itself; most strings among them are 127 characters and Unicode.
                .Name = "APINVOICE"
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "COMPANYADDR"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "COMPANYNAME"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "COUNTRY"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DELIVERYDATE"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DELIVERYLOCATION"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "E_MAIL"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' EINVOICESENDSTATUS is a memo field, declared without a Size.
                .Name = "EINVOICESENDSTATUS"
                .FType = SAFDataType.SAFDataTypeMemo
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EINVOICESENTTS"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EINVOICETS"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EMAILEDTS"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "FACTORING"
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "FILESOURCE"
                .FType = SAFDataType.SAFDataTypeString
                ' FILESOURCE is sized 512, the largest string here, and is not flagged Unicode.
                .Size = 512
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IMPORTEDTS"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "INREGIONFLOW"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "KMDINF"
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PARTNERADDR"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PARTNERNAME"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PRICECUT"
                .FType = SAFDataType.SAFDataTypeDecimal
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PRICELIST"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PRINTEDTS"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' From SYS_FLAGS through TS every column is flagged Inherited, so these are
                ' GDocument columns read through the join.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFDataTypeInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "APPROXDIFFERENCE"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "APPROXDIFFERENCEBASE"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "APPROXDIFFERENCEREF"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "BOOKSTATE"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 2
                ' BOOKSTATE defaults to "N", the same letter Update writes to a voucher whose
                ' state was not "OK".
                .DefaultValue = "N"
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DEALDATE"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' DEALSTATE holds one character; ChangeDealState toggles it between "P" and empty.
                .Name = "DEALSTATE"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFDataTypeMemo
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' DOCGUID is NotNull; Update generates a value when it is empty.
                .Name = "DOCGUID"
                .FType = SAFDataType.SAFDataTypeGUID
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DOCNAME"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DOCNO"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' DOCSTATE holds one character; AfterUpdate tests it for "F", and Update empties
                ' it when the partner changes.
                .Name = "DOCSTATE"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EXCHANGERATE"
                .FType = SAFDataType.SAFDataTypeDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EXCHANGERATEREF"
                .FType = SAFDataType.SAFDataTypeDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EXPLANATION"
                .FType = SAFDataType.SAFDataTypeMemo
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EXTERNALID"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GROSS_NET"
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "ISAPPROXIMATED"
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' ISCERTIFIED is read-only here; OnDelete reads it to refuse deletion and Update
                ' copies it into WasCertified for IsValid.
                .Name = "ISCERTIFIED"
                .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "ISCHANGED"
                .FType = SAFDataType.SAFDataTypeBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' PENALTYPERCENT and PROMPTDATE are the rate and start date GetBalance passes to
                ' ComputePenalty.
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.SAFDataTypeDecimal
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PROMPTDATE"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' REFERENCENO (20 characters, indexed) is what AfterUpdate matches against a
                ' voucher's ReferenceNo when joining a payment.
                .Name = "REFERENCENO"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "REXCHANGERATE"
                .FType = SAFDataType.SAFDataTypeDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "REXCHANGERATEREF"
                .FType = SAFDataType.SAFDataTypeDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUnicode) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' The three total amounts are GetBalance's starting values; the base total is also
                ' matched in AfterUpdate's payment join.
                .Name = "TOTALAMOUNT"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.SAFDataTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TS"
                .FType = SAFDataType.SAFDataTypeDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' From here through IDSDORDER the foreign keys are NotNull and not inherited; each
                ' has a many-to-one link field further down that uses it.
                .Name = "IDGRCOMPCONTPERSON"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDDRINTRTRANSPORT"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDDRINTRTERMDELIVERY"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDDRINTRCUSTOMSPROC"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRPRICELIST"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRTERMPAYMENT"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRTERMDELIVERY"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' IDSDORDER is indexed, matching the I_SDInvoice_IDSDORDER entry reported for
                ' SAFIndexes; AfterUpdate keeps GDocRel in line with it.
                .Name = "IDSDORDER"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' IDREF is this table's primary key and the column the table query joins to
                ' GDocument.ID; the Attributes getter also reports it as clustered and primary.
                .Name = "IDREF"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexPrimary
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' The master link ties each invoice row one-to-one to its GDocument row by
                ' ID=IDREF, with cascading delete and update.
                .Name = "GDOCUMENT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMasterLink) = True
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne Or LinkAttributeEnum.SAFLinkCascadeDelete Or LinkAttributeEnum.SAFLinkCascadeUpdate
                .LinkQuery = "ID=<?>"
                .LinkObject = "GDOCUMENT"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' CADOCUMENT, like SDCONSIGNMD further down, carries no cascade flags;
                ' ISAFObject_Delete sets IDSDInvoice to NULL on those rows itself.
                .Name = "CADOCUMENT"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "CADOCUMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDSDINVOICE=<?>"
                With .LinkProperty
                    .Name = "IDSDINVOICE"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Voucher rows can point at the invoice through IDFACTINVOICE, separate from the
                ' IDSOURCEDOC link declared later as SOURCEDOCVDVROW.
                .Name = "VDVOUCHERROW_FACTINVOICE"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDFACTINVOICE=<?>"
                With .LinkProperty
                    .Name = "IDFACTINVOICE"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Invoice rows cascade delete and update with the invoice; DOCSDINVOICEROW below
                ' reaches the same table through IDDOC without cascading.
                .Name = "SDINVOICEROW"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "SDINVOICEROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete Or LinkAttributeEnum.SAFLinkCascadeUpdate
                .LinkQuery = "IDSDINVOICE=<?>"
                With .LinkProperty
                    .Name = "IDSDINVOICE"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DOCSDINVOICEROW"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "SDINVOICEROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' GetBalance sums this table by IDSOURCEDOC when the CountFineExaction option is
                ' on.
                .Name = "SDINVOICEROWPENALTY_SOURCEDOC"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "SDINVOICEROWPENALTY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Prompt dates are linked by IDSDINVOICE and cascade on delete only.
                .Name = "GDPROMPTDATE"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "GDPROMPTDATE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDSDINVOICE=<?>"
                With .LinkProperty
                    .Name = "IDSDINVOICE"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Many-to-one links from here resolve the foreign keys declared above, each by
                ' ID=<?> with the key column as the value.
                .Name = "GRCOMPCONTPERSON"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "GRCOMPCONTPERSON"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPCONTPERSON"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DRINTRTRANSPORT"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "DRINTRTRANSPORT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRTRANSPORT"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DRINTRTERMDELIVERY"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "DRINTRTERMDELIVERY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRTERMDELIVERY"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DRINTRCUSTOMSPROC"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "DRINTRCUSTOMSPROC"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRCUSTOMSPROC"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRPRICELIST"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPRICELIST"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRTERMPAYMENT"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "GRTERMPAYMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMPAYMENT"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRTERMDELIVERY"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "GRTERMDELIVERY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMDELIVERY"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' SDORDER is the only one of these many-to-one links whose query uses IDREF on the
                ' linked side, pairing SDOrder.IDREF with IDSDORDER.
                .Name = "SDORDER"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "SDORDER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDORDER"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SDCONSIGNMD"
                .FType = SAFDataType.SAFDataTypeLink
                .LinkObject = "SDCONSIGNMD"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDSDINVOICE=<?>"
                With .LinkProperty
                    .Name = "IDSDINVOICE"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' From IDPARTNERBACC on, foreign keys are flagged Inherited and belong to
                ' GDocument; IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE are also indexed.
                .Name = "IDPARTNERBACC"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDOWNERBACC"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRTAX"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDOWNER"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' IDPARTNER is what IsValid requires to be non-zero and what Update compares with
                ' the stored value to detect a partner change.
                .Name = "IDPARTNER"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "IDSAFFILE"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Changes to IDBRACCOUNT are copied by Update to linked voucher rows on
                ' uncertified vouchers, writing NULL for 0.
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFDataTypeLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' REFTYPE (30 characters, NotNull) is set to "SDInvoice" by OnAddNew for every new
                ' record.
                .Name = "REFTYPE"
                .FType = SAFDataType.SAFDataTypeString
                .Size = 30
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexNormal
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Inherited links use ID as the local column while the invoice's own links use
                ' IDREF; the table query's join gives both the same value. OnDelete, Update,
                ' AfterUpdate and GetBalance query this IDSOURCEDOC relation directly in SQL.
                .Name = "SOURCEDOCVDVROW"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PARTNERBACC"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNERBACC"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "OWNERBACC"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNERBACC"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRDOCSERIES"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCSERIES"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCTYPE"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRCOMMENT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRCOMMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' PREVDOCREL and NEXTDOCREL cascade delete the GDocRel rows where this document is
                ' on either side; AfterUpdate also edits those rows directly.
                .Name = "PREVDOCREL"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDPREVDOC=<?>"
                With .LinkProperty
                    .Name = "IDPREVDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "NEXTDOCREL"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDNEXTDOC=<?>"
                With .LinkProperty
                    .Name = "IDNEXTDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GDTAX"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GDTAX"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' The journal entry is a one-to-one BBooking link by IDDOC with cascading delete;
                ' Update removes voucher BBooking rows through the same IDDOC column.
                .Name = "JOURNALENTRY"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "BBOOKING"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' GAREGISTER1 to 5 and GBREGISTER1 to 5 follow one pattern, each resolving its own
                ' foreign key declared above.
                .Name = "GAREGISTER1"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER3"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER4"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER5"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRPROJECT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRTAX"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRCURRENCY"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' OWNER, PARTNER and GRCOMPANY all resolve to GRCOMPANY through different keys,
                ' and WORKER and EREMPLOYEE both resolve to EREMPLOYEE.
                .Name = "OWNER"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNER"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "PARTNER"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNER"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "WORKER"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "BDBOOKINGORDER"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "BDBOOKINGO"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "TJOURNALENTRY"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "BTBOOKING"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SOURCEDOCSAFBT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SAFBTRANSACTION"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "GDCONTRACT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Stored rows linked by IDGDOCUMENT cascade with the document; DOCDDSDROW reaches
                ' the same table by IDDOC without cascading.
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany Or LinkAttributeEnum.SAFLinkCascadeDelete Or LinkAttributeEnum.SAFLinkCascadeUpdate
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DOCDDSDROW"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SAFFILE"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "SAFNOTEROW"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "SAFNOTEROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                ' Drafts can reference the document in either of two columns, so there is one link
                ' per column.
                .Name = "DOC1DRAFT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDCREATEDDOC1=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC1"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "DOC2DRAFT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany
                .LinkQuery = "IDCREATEDDOC2=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC2"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)

            tmpField = .newField
            With tmpField
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFDataTypeLink
                .Attributes(ISAFFieldAttributeEnum.SAFFieldInherited) = True
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkManyToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(tmpField)
        End With

        ' SAFTableName is set to the invoice's own table, SAFTableQuery joins it to GDOCUMENT on
        ' IDREF = ID, and the default Query selects from SDINVOICE.
        mData.Attributes(ISAFObjectAttributeEnum.SAFTableName) = "L_SDINVOICE"
        mData.Attributes(ISAFObjectAttributeEnum.SAFTableQuery) = "SELECT * FROM L_SDINVOICE INNER JOIN GDOCUMENT ON L_SDINVOICE.IDREF = GDOCUMENT.ID"
        mData.Query = "SELECT * FROM SDINVOICE"
    End Sub

    ''' <summary>
    ''' Type name used whenever this class opens invoices by ID, in ChangeDealState, AfterUpdate and
    ''' GetBalance.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "SDInvoice"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' mData.AddNew creates the row and OnAddNew stamps REFTYPE on it; OnAddNew runs whatever
    ''' AddNew returned.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
        Call OnAddNew()
    End Function

    ''' <summary>
    ''' Also used by Update to drop pending edits when DocUpdate or the balance-document check
    ''' refuses the save.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Navigation members from here down forward unchanged to mData, so the cursor lives in the
    ''' inner object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Requery, Find and ChangeStructure pass their arguments straight through to mData.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' GetRows forwards every option, so row paging and bookmarks follow mData.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData. Writes split three ways: object values other than strings are
    ''' assigned by reference; a dotted name such as "Partner.Name" marks mData modified and sets
    ''' the part after the first dot on the object named before it; anything else is a plain value
    ''' write through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types in .NET, so they are excluded explicitly and take the
            ' value path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFIsModified, True)
                ' Only the first dot splits the name; for "A.B.C" the object A receives "B.C"
                ' through its own Field.
                Dim DotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim SubObject As ISAFObject = mData.Field(Left(pIndex, DotPos - 1))
                SubObject.Field(Mid(pIndex, DotPos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query live only on mData; Query starts as set in InitFields.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' A few attributes are answered here and the rest forwarded to mData; SAFErrorDescription
    ''' always comes from mErrorDescription, which only IsValid sets.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim tmpParams As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.SAFIndexes
                    ' Describes one named index on IDSDORDER and IDREF as clustered and primary
                    ' key, matching the fields in InitFields; a new params object is built on
                    ' every read.
                    tmpParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(tmpParams, "I_SDInvoice_IDSDORDER", "Field_1") = "IDSDORDER"
                    ParamsValue(tmpParams, "Clustered") = "IDREF"
                    ParamsValue(tmpParams, "Primary") = "IDREF"
                    Return tmpParams
                Case ISAFObjectAttributeEnum.SAFDependentTables
                    ' A 42-by-3 array: each row names a table, the column in it that holds this
                    ' document's ID, and a flag. A table appears once per referencing column, so
                    ' VDVoucherRow, SDInvoiceRow, GDocRel, SAFBTransaction, DDStoreDRow and
                    ' GDDraft appear twice and VPIBalanceDoc three times; adding a row means
                    ' raising the first bound of 41.
                    Dim DepTables(41, 2) As Object
                    DepTables(0, 0) = "CADocument"
                    DepTables(0, 1) = "IDSDINVOICE"
                    DepTables(0, 2) = False
                    DepTables(1, 0) = "VDVoucherRow"
                    DepTables(1, 1) = "IDFACTINVOICE"
                    DepTables(1, 2) = True
                    DepTables(2, 0) = "SDInvoiceRow"
                    DepTables(2, 1) = "IDSDINVOICE"
                    DepTables(2, 2) = False
                    DepTables(3, 0) = "SDInvoiceRow"
                    DepTables(3, 1) = "IDDOC"
                    DepTables(3, 2) = False
                    DepTables(4, 0) = "SDInvoiceRowPenalty"
                    DepTables(4, 1) = "IDSOURCEDOC"
                    DepTables(4, 2) = True
                    DepTables(5, 0) = "GDPromptDate"
                    DepTables(5, 1) = "IDSDINVOICE"
                    DepTables(5, 2) = False
                    DepTables(6, 0) = "SDConsignmD"
                    DepTables(6, 1) = "IDSDINVOICE"
                    DepTables(6, 2) = False
                    DepTables(7, 0) = "VDVoucherRow"
                    DepTables(7, 1) = "IDSOURCEDOC"
                    DepTables(7, 2) = True
                    DepTables(8, 0) = "GRComment"
                    DepTables(8, 1) = "IDGDOCUMENT"
                    DepTables(8, 2) = False
                    DepTables(9, 0) = "GDocRel"
                    DepTables(9, 1) = "IDPREVDOC"
                    DepTables(9, 2) = False
                    DepTables(10, 0) = "GDocRel"
                    DepTables(10, 1) = "IDNEXTDOC"
                    DepTables(10, 2) = False
                    DepTables(11, 0) = "GDTax"
                    DepTables(11, 1) = "IDGDOCUMENT"
                    DepTables(11, 2) = False
                    DepTables(12, 0) = "BBooking"
                    DepTables(12, 1) = "IDDOC"
                    DepTables(12, 2) = False
                    DepTables(13, 0) = "BDBookingO"
                    DepTables(13, 1) = "IDSOURCEDOC"
                    DepTables(13, 2) = True
                    DepTables(14, 0) = "BTBooking"
                    DepTables(14, 1) = "IDDOC"
                    DepTables(14, 2) = False
                    DepTables(15, 0) = "BPBookingRow"
                    DepTables(15, 1) = "IDDOC"
                    DepTables(15, 2) = False
                    DepTables(16, 0) = "BPDaybookRow"
                    DepTables(16, 1) = "IDGDOCUMENT"
                    DepTables(16, 2) = False
                    DepTables(17, 0) = "VPBalanceVoucher"
                    DepTables(17, 1) = "IDGDOCUMENT"
                    DepTables(17, 2) = False
                    DepTables(18, 0) = "VPBalanceDoc"
                    DepTables(18, 1) = "IDGDOCUMENT"
                    DepTables(18, 2) = False
                    DepTables(19, 0) = "VPIBalanceRow"
                    DepTables(19, 1) = "IDGDOCUMENT"
                    DepTables(19, 2) = False
                    DepTables(20, 0) = "VPIBalanceDoc"
                    DepTables(20, 1) = "IDGDOCUMENT"
                    DepTables(20, 2) = False
                    DepTables(21, 0) = "VPIBalanceDoc"
                    DepTables(21, 1) = "IDSOURCEDOC"
                    DepTables(21, 2) = False
                    DepTables(22, 0) = "VPIBalanceDoc"
                    DepTables(22, 1) = "IDSDINVOICE"
                    DepTables(22, 2) = False
                    DepTables(23, 0) = "VPIMadeOutVoucher"
                    DepTables(23, 1) = "IDGDOCUMENT"
                    DepTables(23, 2) = False
                    DepTables(24, 0) = "VPIMadeOutDoc"
                    DepTables(24, 1) = "IDGDOCUMENT"
                    DepTables(24, 2) = False
                    DepTables(25, 0) = "VPIMadeOutPenalty"
                    DepTables(25, 1) = "IDGDOCUMENT"
                    DepTables(25, 2) = False
                    DepTables(26, 0) = "VPFlowRow"
                    DepTables(26, 1) = "IDGDOCUMENT"
                    DepTables(26, 2) = False
                    DepTables(27, 0) = "VPFlowDoc"
                    DepTables(27, 1) = "IDGDOCUMENT"
                    DepTables(27, 2) = False
                    DepTables(28, 0) = "VPSettlVoucher"
                    DepTables(28, 1) = "IDGDOCUMENT"
                    DepTables(28, 2) = False
                    DepTables(29, 0) = "VPSettlDoc"
                    DepTables(29, 1) = "IDGDOCUMENT"
                    DepTables(29, 2) = False
                    DepTables(30, 0) = "SAFBTransaction"
                    DepTables(30, 1) = "IDSOURCEDOC"
                    DepTables(30, 2) = False
                    DepTables(31, 0) = "SAFBTransaction"
                    DepTables(31, 1) = "IDGDOCUMENT"
                    DepTables(31, 2) = False
                    DepTables(32, 0) = "VPTelebankRow"
                    DepTables(32, 1) = "IDGDOCUMENT"
                    DepTables(32, 2) = False
                    DepTables(33, 0) = "DOPosition"
                    DepTables(33, 1) = "IDGDOCUMENT"
                    DepTables(33, 2) = True
                    DepTables(34, 0) = "DDStoreDRow"
                    DepTables(34, 1) = "IDGDOCUMENT"
                    DepTables(34, 2) = False
                    DepTables(35, 0) = "DDStoreDRow"
                    DepTables(35, 1) = "IDDOC"
                    DepTables(35, 2) = False
                    DepTables(36, 0) = "SAFNoteRow"
                    DepTables(36, 1) = "IDGDOCUMENT"
                    DepTables(36, 2) = False
                    DepTables(37, 0) = "SAFNote"
                    DepTables(37, 1) = "IDGDOCUMENT"
                    DepTables(37, 2) = False
                    DepTables(38, 0) = "GDDraft"
                    DepTables(38, 1) = "IDCREATEDDOC1"
                    DepTables(38, 2) = False
                    DepTables(39, 0) = "GDDraft"
                    DepTables(39, 1) = "IDCREATEDDOC2"
                    DepTables(39, 2) = False
                    DepTables(40, 0) = "BPGLedgerRow"
                    DepTables(40, 1) = "IDGDOCUMENT"
                    DepTables(40, 2) = False
                    DepTables(41, 0) = "VPIKMDInf"
                    DepTables(41, 1) = "IDGDOCUMENT"
                    DepTables(41, 2) = False
                    Return DepTables
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' The object always reports itself as writable and as a document, with object
                ' class 16, whatever mData would answer.
                Case ISAFObjectAttributeEnum.SAFIsReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.SAFIsDocument
                    Return True
                Case ISAFObjectAttributeEnum.SAFObjectClass
                    Return 16
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Same reference-versus-value split as the Field setter, with strings treated as
            ' values.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is kept on mData.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter always stores the connection, but only the first assignment creates mData, wires
    ''' it back to this instance and builds its fields; later assignments leave mData and its
    ''' connection as they were.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parent is stored on this wrapper only; mData's Parent was set to this instance when mData
    ''' was created.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class

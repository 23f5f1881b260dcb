' Turns one or more sales orders into combined consignment notes, where orders that agree on the
' chosen header fields share a single note. A random session number tags the order links in
' GDocRel. Turned into a date, the same number also marks every new note's DealDate, so later SQL
' steps can find this run's notes and cleanup can delete any that were not finished. Data passes
' through option resolution and an optional prompt, then the per-user SPShipmentRow staging rows
' and an optional reserve check. It then goes on to note headers, link matching, note rows and a
' final pass over each note. Every exit runs through the shared cleanup block at the end.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Partial Public Class SDOrder
	Implements ISAFObject
	
	''' <summary>
	''' Options come from pParams keys such as ODocDate or ORate when these are non-empty, otherwise
	''' from the user's saved options, and a dialog may then override them. Orders arrive as the ID
	''' entries unless DirectShipment is set. Created note IDs go back to the caller as TargetID
	''' entries plus ReturnID. Errors reach the user only through the callback's message box.
	''' </summary>
	Public Function CreateCombinedConsignmD(ByRef pParams As ISAFParams) As Object
        Dim vDocDate As Date
        Dim vRealDealDate As Date
        Dim lResult As Integer
        Dim sError As String = ""
        Dim oCallBack As ISAFCallback
        Dim sDocDate As String
        Dim sReferenceNo As String
        Dim sDocNo As String
        Dim sSourceDocNo As String
        Dim sDealState As String
        Dim vExchRate As String
        Dim sEREmployee As String
        Dim sWorker As String
        Dim lDocTypeID As Integer
        Dim lDocSeriesID As Integer
        Dim sPType As String
        Dim lPID As Integer
        Dim sIsApproximated As String
        Dim oDocumentX As ISAFObject
        Dim oDocX As ISAFObject
        Dim oTermPaymentX As ISAFObject
        Dim lSessionID As Integer
        Dim sTxt As String
        Dim oRS As ISAFObject
        Dim oNoteRS As ISAFObject
        Dim oStockRS As ISAFObject
        Dim oParams1 As ISAFParams
        Dim sDealStateCode As String
        Dim sTmpTableName As String
        Dim sQueryIn As String
        Dim sQueryOut As String
        Dim sJoin As String
        Dim sArticleIDs As String
        Dim sMatchConditions As String
        Dim lResID As Integer
        Dim oResRS As ISAFObject
        Dim bCompleted As Boolean
        Dim lUserID As Integer
        Dim lDRStore As Integer
        Dim sNoteDate As String
        Dim bNoteDateColumn As Boolean
        ' Maps each new note ID, as text, to the deal date that note must get in the final pass.
        Dim cRealDealDate As New Collection

        ' Any runtime error jumps to the cleanup block, which deletes marker-dated notes and shows
        ' a message; bCompleted stays False there, so the generic message is used when sError is
        ' empty.
        On Error GoTo Err_Init
        oCallBack = Nothing
        ' Without a CallBack entry no dialog, progress or message is shown at all.
        If pParams.Exists("CallBack") Then
            oCallBack = ParamsValue(pParams, "CallBack")
        End If
        lUserID = mSAFConnect.UserID
        sDocNo = ""
        oParams1 = mSAFConnect.Parent.newISAFParams
        ' This date is used only when the date choice ends up empty, as one fixed date for all
        ' notes.
        If IsDate(ParamsValue(pParams, "ODocDateValue")) Then
            vDocDate = ParamsValue(pParams, "ODocDateValue")
        End If
        ' An explicit document number applies only when exactly one ID entry is passed; with two
        ' or more, sDocNo stays empty.
        If ParamsCount(pParams, "ID") = 1 And Len(ParamsValue(pParams, "DocNoValue")) > 0 Then
            sDocNo = ParamsValue(pParams, "DocNoValue")
        End If
        ' Each option below takes the non-empty caller value as given, else the saved user option
        ' in upper case. Option Compare Text makes the later VB comparisons with values such as
        ' FROMSOURCEDOC case-insensitive either way.
        If Len(ParamsValue(pParams, "OCountPDate")) > 0 Then
            sPType = ParamsValue(pParams, "OCountPDate")
        Else
            sPType = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "PromptDate", "Count", False)))
        End If
        If Len(ParamsValue(pParams, "ODocDate")) > 0 Then
            sDocDate = ParamsValue(pParams, "ODocDate")
        Else
            sDocDate = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "DocDate", "Current", False)))
        End If
        If Len(ParamsValue(pParams, "ODocNo")) > 0 Then
            sSourceDocNo = ParamsValue(pParams, "ODocNo")
        Else
            sSourceDocNo = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "DocNo", "Current", False)))
        End If
        If Len(ParamsValue(pParams, "ORefNo")) > 0 Then
            sReferenceNo = ParamsValue(pParams, "ORefNo")
        Else
            sReferenceNo = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "ReferenceNo", "Current", False)))
        End If
        If Len(ParamsValue(pParams, "ODealState")) > 0 Then
            sDealState = ParamsValue(pParams, "ODealState")
        Else
            sDealState = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "DealState", "SDConsignmD", False)))
        End If
        If Len(ParamsValue(pParams, "OEmployee")) > 0 Then
            sEREmployee = ParamsValue(pParams, "OEmployee")
        Else
            sEREmployee = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "EREmployee", "EREmployee", False)))
        End If
        If Len(ParamsValue(pParams, "OWorker")) > 0 Then
            sWorker = ParamsValue(pParams, "OWorker")
        Else
            sWorker = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "Worker", "FromSourceDoc", False)))
        End If
        If Len(ParamsValue(pParams, "ORate")) > 0 Then
            vExchRate = ParamsValue(pParams, "ORate")
        Else
            vExchRate = UCase(CStr(mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "ExchangeRate", "FromSourceDoc", False)))
        End If
        ' The prompt-date list starts with the two translated fixed choices, followed by every
        ' non-empty payment term code in code order. Picking a code uses that term's shortest
        ' PromptTime as the offset.
        Dim sPromptChoices(1) As String
        sPromptChoices(0) = mSAFConnect.Parent.Translate("Count", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
        sPromptChoices(1) = mSAFConnect.Parent.Translate("FromSourceDoc", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
        oTermPaymentX = mSAFConnect.Parent.InitObject("SELECT Code FROM GRTermPayment ORDER BY Code", "", "", "", SAFRecordSetType.Forward)
        While oTermPaymentX.EOF = False
            If CStr(oTermPaymentX.Field("Code")) <> "" Then
                ReDim Preserve sPromptChoices(UBound(sPromptChoices) + 1)
                sPromptChoices(UBound(sPromptChoices)) = oTermPaymentX.Field("Code")
            End If
            oTermPaymentX.NextRec()
        End While
        oTermPaymentX = Nothing
        ' The dialog opens only with a callback and when NoUI is false; its defaults are the
        ' values resolved above, and DocDateValue starts at today.
        If Not oCallBack Is Nothing And Not CBool(ParamsValue(pParams, "NoUI")) Then
            ' DocDate offers an empty choice, which means the date typed into DocDateValue is used
            ' for all notes.
            ParamsValue(oParams1, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
            ParamsValue(oParams1, New String() {"DocDate", "DefaultValue"}) = sDocDate
            ParamsValue(oParams1, New String() {"DocDate", "Translate"}) = True
            ParamsValue(oParams1, "DocDateValue") = Today
            ParamsValue(oParams1, New String() {"DocDateValue", "DateFormat"}) = True
            ParamsValue(oParams1, New String() {"DocDateValue", "DefaultValue"}) = Today
            ParamsValue(oParams1, New String() {"DocNo", "DefaultValue"}) = sSourceDocNo
            ParamsValue(oParams1, New String() {"DocNo", "Translate"}) = True
            ParamsValue(oParams1, "DocNo") = New Object() {"", "Current", "FromSourceDoc"}
            ParamsValue(oParams1, "DocNoValue") = ""
            ParamsValue(oParams1, New String() {"DocNoValue", "DefaultValue"}) = ""
            ParamsValue(oParams1, "ReferenceNo") = New Object() {"Current", "FromSourceDoc"}
            ParamsValue(oParams1, New String() {"ReferenceNo", "DefaultValue"}) = sReferenceNo
            ParamsValue(oParams1, New String() {"ReferenceNo", "Translate"}) = True
            ParamsValue(oParams1, "PromptDate") = sPromptChoices
            ParamsValue(oParams1, New String() {"PromptDate", "DefaultValue"}) = mSAFConnect.Parent.Translate(sPType, SAFLanguageEnum.Current, SAFLanguageEnum.Base)
            ParamsValue(oParams1, "DealState") = New Object() {"SDConsignmD", "PreReserved", "Reserved"}
            ParamsValue(oParams1, New String() {"DealState", "DefaultValue"}) = sDealState
            ParamsValue(oParams1, New String() {"DealState", "Translate"}) = True
            ParamsValue(oParams1, "EREmployee") = New Object() {"EREmployee", "FromSourceDoc"}
            ParamsValue(oParams1, New String() {"EREmployee", "DefaultValue"}) = sEREmployee
            ParamsValue(oParams1, New String() {"EREmployee", "Translate"}) = True
            ParamsValue(oParams1, "Worker") = New Object() {"Worker", "FromSourceDoc"}
            ParamsValue(oParams1, New String() {"Worker", "DefaultValue"}) = sWorker
            ParamsValue(oParams1, New String() {"Worker", "Translate"}) = True
            ParamsValue(oParams1, "ExchangeRate") = New Object() {"FromSourceDoc", "Current"}
            ParamsValue(oParams1, New String() {"ExchangeRate", "DefaultValue"}) = vExchRate
            ParamsValue(oParams1, New String() {"ExchangeRate", "Translate"}) = True
            ' Cancelling sets bCompleted, so the cleanup block adds no error message and the run
            ' ends quietly.
            If oCallBack.InputBox(1001, oParams1, SAFMsgBoxStyle.OkCancel, "") Then
                If IsDate(ParamsValue(oParams1, "DocDateValue")) Then
                    vDocDate = ParamsValue(oParams1, "DocDateValue")
                End If
                ' Dialog results are upper-cased, except the typed document number, to match the
                ' forms compared further down.
                sDocDate = UCase(CStr(ParamsValue(oParams1, "DocDate")))
                sSourceDocNo = UCase(CStr(ParamsValue(oParams1, "DocNo")))
                sDocNo = ParamsValue(oParams1, "DocNoValue")
                sReferenceNo = UCase(CStr(ParamsValue(oParams1, "ReferenceNo")))
                ' The chosen prompt-date text is translated, so it is mapped back to COUNT or
                ' FROMSOURCEDOC; any other value stays as the upper-cased payment term code.
                sPType = UCase(CStr(ParamsValue(oParams1, "PromptDate")))
                If sPType = UCase(mSAFConnect.Parent.Translate("Count", SAFLanguageEnum.Current, SAFLanguageEnum.Base)) Then
                    sPType = "COUNT"
                ElseIf sPType = UCase(mSAFConnect.Parent.Translate("FromSourceDoc", SAFLanguageEnum.Current, SAFLanguageEnum.Base)) Then
                    sPType = "FROMSOURCEDOC"
                End If
                sDealState = UCase(CStr(ParamsValue(oParams1, "DealState")))
                sEREmployee = UCase(CStr(ParamsValue(oParams1, "EREmployee")))
                sWorker = UCase(CStr(ParamsValue(oParams1, "Worker")))
                vExchRate = UCase(CStr(ParamsValue(oParams1, "ExchangeRate")))
            Else
                bCompleted = True
                GoTo Err_Init
            End If
        End If
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessBeg, "", 14)
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' Example: Rnd giving 0.5 yields Int(50000.5)=50000, formatted 50000, so the session is
        ' 950000. The range is 900001 to 999999, never 0, which is the SessionID of permanent
        ' links.
        Randomize()
        lSessionID = "9" & Format(Int(99999 * Rnd() + 1), "00000")
        ' lResult serves here as the SortNo counter for the linked orders, in the order the ID
        ' entries arrive.
        lResult = 1
        ' A direct shipment keeps this user's existing SPShipmentRow rows as its source; the
        ' rebuild steps further down skip this case.
        If ParamsValue(pParams, "DirectShipment") Then
            ' A direct shipment uses this user's shipment rows not yet assigned, all with SortNo 0.
            mSAFConnect.ExecuteSQL("UPDATE SPShipmentRow SET IDDoc=NULL, IDSPShipment=NULL WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            ' Old shipment headers of this user are removed. One session link is added per
            ' distinct order that has unassigned rows with a non-zero shipped quantity.
            mSAFConnect.ExecuteSQL("DELETE FROM SPShipment WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName) SELECT DISTINCT " & lSessionID & ", R.IDDoc, 0, 'SDOrder', 'SDConsignmD' FROM SDOrderRow R, SPShipmentRow S WHERE R.ID=S.IDSDOrderRow AND S.ShippedQuantity<>0 AND S.IDSPShipment IS NULL AND S.IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
        Else
            ' oParams1 is reused as the loop variable over the ID entries, each read through the
            ' empty key; later steps assign a fresh params object before using it again.
            For Each oParams1 In ParamsObject(pParams, "ID")
                lPID = ParamsValue(oParams1, "")
                ' IDs of 0 are skipped and do not advance the SortNo.
                If lPID <> 0 Then
                    ' Counts the permanent links (SessionID 0) from this order to consignment
                    ' notes. None gives a plain link. One gives a link that also records the
                    ' earlier note. Two or more abort the run with Err_CombinedTarget.
                    oRS = mSAFConnect.Parent.InitObject("SELECT Count(*) AS C FROM GDocRel WHERE IDPrevDoc=" & lPID & " AND SessionID=0 AND PrevDocName=N'SDOrder' AND NextDocName=N'SDConsignmD'", "", "", "", SAFRecordSetType.Forward)
                    If CInt(oRS.Field("C")) = 0 Then
                        mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName) VALUES (" & lSessionID & ", " & lPID & ", " & lResult & ",'SDOrder', 'SDConsignmD')", SQLExecuteEnum.SQLExecute)
                    ElseIf CInt(oRS.Field("C")) < 2 Then
                        ' PrevTargetID takes the earlier note and PrevCreated counts the orders
                        ' permanently linked to it: an order earlier combined with two others into
                        ' note 50 gives PrevCreated 3 and PrevTargetID 50.
                        mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, SortNo, PrevDocName, NextDocName, PrevCreated, PrevTargetID) SELECT " & lSessionID & ", D.ID, " & lResult & ",'SDOrder', 'SDConsignmD', (SELECT COUNT(*) FROM GDocRel X WHERE X.IDNextDoc=REL.IDNextDoc AND X.SessionID=0 AND X.PrevDocName=N'SDOrder' AND X.NextDocName=N'SDConsignmD'), (SELECT MAX(X.IDNextDoc) FROM GDocRel X WHERE X.IDNextDoc=REL.IDNextDoc AND X.SessionID=0 AND X.PrevDocName=N'SDOrder' AND X.NextDocName=N'SDConsignmD') FROM GDocument D, GDocRel REL WHERE D.ID=" & lPID & " AND D.ID=REL.IDPrevDoc AND REL.SessionID=0 AND REL.PrevDocName=N'SDOrder' AND REL.NextDocName=N'SDConsignmD'", SQLExecuteEnum.SQLExecute)
                    Else
                        sError = mSAFConnect.Parent.Translate("Err_CombinedTarget", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
                        GoTo Err_Init
                    End If
                    oRS = Nothing
                    lResult = lResult + 1
                End If
            Next
        End If
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' A default store of 0 means none and becomes SQL NULL wherever it is spliced into the
        ' queries below.
        lDRStore = mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "DRStore", 0, False)
        ' Direct shipments keep the rows already staged; the other two modes first clear this
        ' user's staging tables and rebuild them from the linked orders.
        If ParamsValue(pParams, "DirectShipment") Then
        ElseIf ParamsValue(pParams, "PartialShipment") Then
            ' Partial shipment stages each row's ShippedQuantity. A row with IDFirst set scales
            ' with that row: Quantity 10 with 4 shipped and a dependent row of Quantity 5 gives
            ' 4*5*(1/10)=2, and a Quantity of 0 gives 0. Rows with no IDSDOrder whose IDFirst row
            ' is in the same order are kept even at 0. Rows with an empty CompletionType take
            ' their own store or the default; others get no store.
            mSAFConnect.ExecuteSQL("DELETE FROM SPShipment WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("DELETE FROM SPShipmentRow WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("INSERT INTO SPShipmentRow (IDSDOrderRow, SortNo, IDSAFUser, IDGRArticle, ShippedQuantity, SourceIDFirst, IDDRstore) SELECT R.ID, REL.SortNo, " _
                            & lUserID _
                            & ", R.IDGRArticle, (case when R.IDFirst IS NULL then R.ShippedQuantity else ISNULL(R1.ShippedQuantity,0)*R.Quantity*(case when R1.Quantity=0 then 0 else 1/R1.Quantity end) end), ISNULL(R.IDFirst,R.ID), (case when R.CompletionType=N'' then (case when R.IDDRStore is null then " _
                            & If(lDRStore = 0, "NULL", CStr(lDRStore)) & " else R.IDDRStore end ) else NULL end) FROM (GDocRel REL INNER JOIN SDOrderRow R ON REL.IDPrevDoc=R.IDDoc) LEFT JOIN SDOrderRow R1 on R1.ID=R.IDFirst WHERE REL.SessionID=" _
                            & lSessionID & " AND (R.ShippedQuantity<>0 OR (R.IDSDOrder IS NULL AND EXISTS(SELECT * FROM SDOrderRow X WHERE REL.IDPrevDoc=X.IDDoc AND X.ID=R.IDFirst)))", SQLExecuteEnum.SQLCommitExecute)
        Else
            ' Full shipment stages what is still undelivered: BaseQuantity minus base quantities
            ' already on consignment rows for that order row. Ordered 10 with 6 delivered gives 4,
            ' and with 12 delivered gives 0. An ordered -3 with nothing delivered keeps -3. Rows
            ' whose amounts and base quantity are all zero are not staged.
            mSAFConnect.ExecuteSQL("DELETE FROM SPShipment WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("DELETE FROM SPShipmentRow WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("INSERT INTO SPShipmentRow (IDSDOrderRow, SortNo, IDSAFUser, IDGRArticle, ShippedQuantity, SourceIDFirst, IDDRstore) SELECT R.ID, REL.SortNo, " _
                            & lUserID _
                            & ", R.IDGRArticle, (case when ((R.BaseQuantity-ISNULL(SUM(TR.BaseQuantity),0))<=0 AND R.BaseQuantity>=0) then 0 else R.BaseQuantity-ISNULL(SUM(TR.BaseQuantity),0) end), ISNULL(R.IDFirst,R.ID), (case when R.CompletionType=N'' then ISNULL(R.IDDRStore," _
                            & If(lDRStore = 0, "NULL", CStr(lDRStore)) _
                            & ") else NULL end) FROM (GDocRel REL INNER JOIN SDOrderRow R ON REL.IDPrevDoc=R.IDDoc) LEFT JOIN (SELECT RR.OrderRowID, RR.BaseQuantity FROM DDStoreDRow RR INNER JOIN SDConsignmD DD ON DD.ID=RR.IDDoc) TR ON R.ID=TR.OrderRowID WHERE REL.SessionID=" _
                            & lSessionID & " AND NOT(R.Amount=0 AND R.AmountBase=0 AND R.AmountRef=0 AND R.BaseQuantity=0) GROUP BY R.ID, REL.SortNo, R.IDGRArticle, R.BaseQuantity, ISNULL(R.IDFirst,R.ID), (case when R.CompletionType=N'' then ISNULL(R.IDDRStore," _
                            & If(lDRStore = 0, "NULL", CStr(lDRStore)) & ") else NULL end)", SQLExecuteEnum.SQLCommitExecute)
        End If
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        sArticleIDs = ""
        ' The reserve check runs when the user option is nonzero or the caller passes
        ' CheckStockReserve "Yes"; otherwise every staged row counts as fully reserved.
        If CInt(mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "CheckStockReserve", 0, False)) <> 0 Or CStr(ParamsValue(pParams, "CheckStockReserve")) = "Yes" Then
            ' The name carries the session number, so runs with different session numbers use
            ' separate tables.
            sTmpTableName = "tmpShipmentRow_" & CStr(lSessionID)
            mSAFConnect.ExecuteSQL("CREATE TABLE " & sTmpTableName & " (IsRow tinyint, RecID int, Description nvarchar(100), IDGRArticle int, IDDRStore int, IDGRCompany int, CurrentSum decimal(19,5), SumLimit decimal(19,5), Quantity decimal(19,5), Due decimal(19,5), DSum decimal(19,5), VSum decimal(19,5))", SQLExecuteEnum.SQLExecute)
            ' Article IDs with a positive staged quantity form a comma-separated list, such as
            ' "12, 15", handed to the inventory report.
            oRS = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRArticle FROM SPShipmentRow WHERE ShippedQuantity>0 AND IDSAFUser=" & lUserID, "", "", "", SAFRecordSetType.FastForwardOnly)
            While oRS.EOF = False
                sArticleIDs = sArticleIDs & If(sArticleIDs = "", "", ", ") & CStr(oRS.Field("IDGRArticle"))
                oRS.NextRec()
            End While
            oRS = Nothing
            ' A new DPInventoryB record for this user and article list is saved, and MakeReport is
            ' run on it by ID. The following queries read the report rows through
            ' DPInventoryBRow.IDDPInventoryB.
            oResRS = mSAFConnect.Parent.InitObject("DPInventoryB", "", "", "", SAFRecordSetType.FastForwardOnly)
            oParams1 = mSAFConnect.Parent.newISAFParams
            With oResRS
                .AddNew()
                .Field("IDSAFUser") = lUserID
                .Field("GRArticleIDs") = sArticleIDs
                .Update()
                lResID = .Field("ID")
                ParamsValue(oParams1, New String() {"ID", "1"}) = lResID
                .Execute("MakeReport", oParams1, 0)
            End With
            ' One aggregate row per article and store. CurrentSum totals the staged quantity, and
            ' SumLimit takes the report quantity, which is 0 when the report has no matching row.
            ' Articles of type 'S' are left out.
            mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpTableName & " (IDGRArticle, IDDRStore, CurrentSum, SumLimit) SELECT R.IDGRArticle, R.IDDRStore, SUM((case when DR.IDDPInventoryB=" & lResID & " then R.ShippedQuantity else 0 end)), MAX((case when DR.IDDPInventoryB=" & lResID & " then DR.Quantity else 0 end)) FROM (SPShipmentRow R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle) LEFT JOIN DPInventoryBRow DR ON R.IDGRArticle=DR.IDGRArticle AND R.IDDRStore=DR.IDDRStore WHERE R.IDSAFUser=" & lUserID & " AND A.ArticleType<>'S' GROUP BY R.IDGRArticle, R.IDDRStore", SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("CREATE INDEX IDGRArticle ON " & sTmpTableName & " (IDGRArticle)", SQLExecuteEnum.SQLCommitExecute)
            ' For each staged row, CurrentSum becomes SumLimit minus the running total of staged
            ' quantity for the same article and store, up to and including that row's SortNo. With
            ' 10 available and orders sorted 1 and 2 shipping 4 and 5, the results are 6 and 1.
            ' Rows without a store find no match.
            mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpTableName & " (RecID, IDGRArticle, IDDRStore, CurrentSum) SELECT R.ID, R.IDGRArticle, R.IDDRStore, (T.SumLimit-(SELECT SUM(X.ShippedQuantity) FROM SPShipmentRow X WHERE X.IDSAFUser=" & lUserID & " AND X.SortNo<=R.SortNo AND X.IDGRArticle=R.IDGRArticle AND X.IDDRStore=R.IDDRStore)) FROM SPShipmentRow R, " & sTmpTableName & " T WHERE R.IDGRArticle=T.IDGRArticle AND R.IDDRStore=T.IDDRStore AND R.IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
            ' The remainder is stored as ReserveQuantity. A row fails when that is below its own
            ' shipped quantity, so in the example the second row fails (1 < 5) and the first
            ' passes (6 >= 4).
            mSAFConnect.ExecuteSQL("UPDATE R SET ReserveQuantity=T.CurrentSum from SPShipmentRow R, " & sTmpTableName & " T WHERE R.IDSAFUser=" & lUserID & " AND R.ID=T.RecID", SQLExecuteEnum.SQLExecute)
            ' Rows whose order row has a CompletionType are exempt and count as fully reserved.
            mSAFConnect.ExecuteSQL("UPDATE R  SET ReserveQuantity=R.ShippedQuantity from SPShipmentRow R, SDOrderRow O WHERE R.IDSAFUser=" & lUserID & " AND O.ID=R.IDSDOrderRow AND O.CompletionType<>''", SQLExecuteEnum.SQLExecute)
            ' The table is dropped as soon as it is used; the cleanup block drops it again only if
            ' it still exists.
            If Trim(sTmpTableName) <> "" Then
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpTableName & "', N'U') IS NOT NULL DROP TABLE " & sTmpTableName, SQLExecuteEnum.SQLCommitExecute)
            End If
            ' A shortfall only sets the message and the run goes on. The short rows are left out
            ' of the note rows later, because those inserts require
            ' ReserveQuantity>=ShippedQuantity.
            oRS = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM SPShipmentRow WHERE ReserveQuantity<ShippedQuantity AND IDSAFUser=" & lUserID, "", "", "", SAFRecordSetType.FastForwardOnly)
            If CInt(oRS.Field("C")) > 0 Then
                sError = mSAFConnect.Parent.Translate("Mes_ShipmentError", SAFLanguageEnum.Current, SAFLanguageEnum.Base) & ": " & mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
            End If
            oRS = Nothing
            oParams1 = Nothing
        Else
            mSAFConnect.ExecuteSQL("UPDATE SPShipmentRow SET ReserveQuantity=ShippedQuantity WHERE IDSAFUser=" & lUserID, SQLExecuteEnum.SQLExecute)
        End If
        sQueryIn = ""
        sQueryOut = ""
        sMatchConditions = ""
        sDealStateCode = ""
        ' sQueryIn holds the selected note fields and sQueryOut the extra GROUP BY columns.
        ' sMatchConditions holds the conditions that later match orders to their note. A
        ' "FromSourceDoc" choice adds the field to all three, so orders that differ in it get
        ' separate notes. A fixed choice only selects a constant.
        sJoin = "((L_SDOrder LD INNER JOIN GDocument D ON LD.IDRef=D.ID) INNER JOIN GDocRel REL ON LD.IDRef=REL.IDPrevDoc) LEFT JOIN GRCompany C ON C.ID=D.IDPartner"
        ' FromSourceDoc keeps orders apart by their own flag. Current writes the consignment
        ' option as a constant 1 or 0. Anything else writes 0.
        sIsApproximated = mSAFConnect.GetUserOption(lUserID, "SDOrder.SDConsignmD", "IsApproximated", "", False)
        If sIsApproximated = "FromSourceDoc" Then
            sQueryIn = sQueryIn & ", D.IsApproximated AS IsApproximated"
            sQueryOut = sQueryOut & ", D.IsApproximated"
            sMatchConditions = sMatchConditions & " AND D.IsApproximated=T.IsApproximated"
        ElseIf sIsApproximated = "Current" Then
            If mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "IsApproximated", 0, False) Then
                sQueryIn = sQueryIn & ", 1 AS IsApproximated"
            Else
                sQueryIn = sQueryIn & ", 0 AS IsApproximated"
            End If
        Else
            sQueryIn = sQueryIn & ", 0 AS IsApproximated"
        End If
        ' A typed document number is used only when the DocNo choice is empty, with quotes doubled
        ' for the SQL literal.
        If sDocNo <> "" And sSourceDocNo = "" Then
            sQueryIn = sQueryIn & ", '" & Replace(sDocNo, "'", "''") & "' AS SourceDocNo"
        ElseIf sSourceDocNo = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.SourceDocNo AS SourceDocNo"
            sQueryOut = sQueryOut & ", D.SourceDocNo"
            sMatchConditions = sMatchConditions & " AND D.SourceDocNo=T.SourceDocNo"
        Else
            ' With neither a typed number nor FROMSOURCEDOC, the source number is blank.
            sQueryIn = sQueryIn & ", '' AS SourceDocNo"
        End If
        If sReferenceNo = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.ReferenceNo AS ReferenceNo"
            sQueryOut = sQueryOut & ", D.ReferenceNo"
            sMatchConditions = sMatchConditions & " AND D.ReferenceNo=T.ReferenceNo"
        Else
            sQueryIn = sQueryIn & ", '' AS ReferenceNo"
        End If
        If sDealState = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.DealState AS DealState"
            sQueryOut = sQueryOut & ", D.DealState"
            sMatchConditions = sMatchConditions & " AND D.DealState=T.DealState"
        ElseIf sDealState = "PreReserved" Then
            sQueryIn = sQueryIn & ", 'P' AS DealState"
            sDealStateCode = "P"
        ElseIf sDealState = "Reserved" Then
            sQueryIn = sQueryIn & ", 'R' AS DealState"
            sDealStateCode = "R"
        Else
            ' Any other state, including the default SDConsignmD, gives an empty state and no
            ' option suffix.
            sQueryIn = sQueryIn & ", '' AS DealState"
        End If
        If vExchRate = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.ExchangeRate AS ExchangeRate"
            sQueryOut = sQueryOut & ", D.ExchangeRate"
            sMatchConditions = sMatchConditions & " AND D.ExchangeRate=T.ExchangeRate"
        Else
            ' Otherwise every note gets a fixed exchange rate of 0.
            sQueryIn = sQueryIn & ", 0 AS ExchangeRate"
        End If
        ' VB's default Date lies before 1900, so with no date given the empty choice falls through
        ' to today. DELIVERYDATE keeps orders apart by delivery date. FROMSOURCEDOC keeps them
        ' apart by document and deal date. CURRENT or anything else uses today. sNoteDate holds
        ' the SQL form later used for the prompt date, and bNoteDateColumn marks it as a column.
        If sDocDate = "" And vDocDate > #1/1/1900# Then
            sQueryIn = sQueryIn & ", " & SQLDate(vDocDate, False, False) & " AS DocDate, " & SQLDate(vDocDate, False, False) & " AS RealDealDate"
            sNoteDate = SQLDate(vDocDate, False, False)
        ElseIf sDocDate = "DELIVERYDATE" Then
            sQueryIn = sQueryIn & ", LD.DeliveryDate AS DocDate, LD.DeliveryDate AS RealDealDate"
            sQueryOut = sQueryOut & ", LD.DeliveryDate"
            sMatchConditions = sMatchConditions & " AND LD.DeliveryDate=T.DocDate"
            sNoteDate = "LD.DeliveryDate"
            bNoteDateColumn = True
        ElseIf sDocDate = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.DocDate AS DocDate, D.DealDate AS RealDealDate"
            sQueryOut = sQueryOut & ", D.DocDate, D.DealDate"
            sMatchConditions = sMatchConditions & " AND D.DocDate=T.DocDate"
            sNoteDate = "D.DocDate"
            bNoteDateColumn = True
        Else
            sQueryIn = sQueryIn & ", " & SQLDate(Today, False, False) & " AS DocDate, " & SQLDate(Today, False, False) & " AS RealDealDate"
            sNoteDate = SQLDate(Today, False, False)
        End If
        ' FROMSOURCEDOC copies the prompt date and payment term from each order and keeps orders
        ' apart when these differ; a null term matches a null term.
        If sPType = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.PromptDate AS PromptDate, LD.IDGRTermPayment AS IDGRTermPayment"
            sQueryOut = sQueryOut & ", D.PromptDate, LD.IDGRTermPayment"
            sMatchConditions = sMatchConditions & " AND D.PromptDate=T.PromptDate AND (LD.IDGRTermPayment=LT.IDGRTermPayment OR (LD.IDGRTermPayment IS NULL AND LT.IDGRTermPayment IS NULL))"
        ElseIf sPType <> "" Then
            If sPType = "COUNT" Then
                ' The prompt date is the note date plus the shortest PromptTime of the order's
                ' payment term. Without term rows the 12/30/1899 base date stands for "no date".
                ' sNoteDate is either a date literal or the date column chosen above.
                sQueryIn = sQueryIn & ", LD.IDGRTermPayment AS IDGRTermPayment, (case when PR.PromptTime is null then " & SQLDate(#12/30/1899#, False, False) & " else DATEADD(day,PR.PromptTime," & sNoteDate & ") end) AS PromptDate"
                sJoin = "((" & sJoin & ") LEFT JOIN GRTermPayment P ON P.ID=LD.IDGRTermPayment) LEFT JOIN (SELECT RR.IDGRTermPayment, MIN(RR.PromptTime) AS PromptTime FROM GRTermPaymentRow RR GROUP BY RR.IDGRTermPayment) PR ON P.ID=PR.IDGRTermPayment"
                sQueryOut = sQueryOut & ", LD.IDGRTermPayment, (case when PR.PromptTime is null then " & SQLDate(#12/30/1899#, False, False) & " else DATEADD(day,PR.PromptTime," & sNoteDate & ") end)"
            Else
                ' A specific term code is looked up together with its shortest PromptTime. An
                ' unknown code jumps to cleanup without its own message, so the generic creation
                ' error appears.
                oRS = mSAFConnect.Parent.InitObject("SELECT P.ID AS IDGRTermPayment, MIN(PR.PromptTime) AS PromptTime FROM GRTermPayment P LEFT JOIN GRTermPaymentRow PR ON P.ID=PR.IDGRTermPayment WHERE P.Code=N'" & Replace(sPType, "'", "''") & "' GROUP BY P.ID", "", "", "", SAFRecordSetType.Forward)
                If oRS Is Nothing Then GoTo Err_Init
                If oRS.EOF Then
                    GoTo Err_Init
                Else
                    sQueryIn = sQueryIn & "," & CStr(oRS.Field("IDGRTermPayment")) & " AS IDGRTermPayment"
                    ' With PromptTime 30 and the note date D.DocDate, this gives
                    ' DATEADD(day,30,D.DocDate). The expression joins the grouping only when the
                    ' note date is a column, since with a literal date it is constant. A
                    ' PromptTime of 0 or less gives the base date from SQLDate(0).
                    If CInt(oRS.Field("PromptTime")) > 0 Then
                        sQueryIn = sQueryIn & ", DATEADD(day," & CStr(oRS.Field("PromptTime")) & "," & sNoteDate & ") AS PromptDate"
                        If bNoteDateColumn = True Then
                            sQueryOut = sQueryOut & ", DATEADD(day," & CStr(oRS.Field("PromptTime")) & "," & sNoteDate & ")"
                        End If
                    Else
                        sQueryIn = sQueryIn & ", " & SQLDate(0, False, False) & " AS PromptDate"
                    End If
                End If
                oRS = Nothing
            End If
        End If
        ' FROMSOURCEDOC copies the order's employee and keeps orders apart when it differs, with
        ' null matching null. Otherwise every note gets the ID GetEmployeeID returns. The worker
        ' below follows the same rule.
        If sEREmployee = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.IDEREmployee AS IDEREmployee"
            sQueryOut = sQueryOut & ", D.IDEREmployee"
            sMatchConditions = sMatchConditions & " AND (D.IDEREmployee=T.IDEREmployee OR (D.IDEREmployee IS NULL AND T.IDEREmployee IS NULL))"
        Else
            sQueryIn = sQueryIn & ", " & GetEmployeeID(mSAFConnect) & " AS IDEREmployee"
        End If
        If sWorker = "FROMSOURCEDOC" Then
            sQueryIn = sQueryIn & ", D.IDWorker AS IDWorker"
            sQueryOut = sQueryOut & ", D.IDWorker"
            sMatchConditions = sMatchConditions & " AND (D.IDWorker=T.IDWorker OR (D.IDWorker IS NULL AND T.IDWorker IS NULL))"
        Else
            sQueryIn = sQueryIn & ", " & GetEmployeeID(mSAFConnect) & " AS IDWorker"
        End If
        ' Option names take the deal-state code as a suffix: GRDocType for the plain state,
        ' GRDocTypeP or GRDocTypeR for the other two. A missing type or series stops the run
        ' before any note is created.
        lDocTypeID = mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "GRDocType" & sDealStateCode, 0, False)
        lDocSeriesID = mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "GRDocSeries" & sDealStateCode, 0, False)
        If lDocTypeID = 0 Then
            sError = mSAFConnect.Parent.Translate("SDConsignmD" & sDealStateCode, SAFLanguageEnum.Current, SAFLanguageEnum.Base) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
            GoTo Err_Init
        ElseIf lDocSeriesID = 0 Then
            sError = mSAFConnect.Parent.Translate("SDConsignmD" & sDealStateCode, SAFLanguageEnum.Current, SAFLanguageEnum.Base) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
            GoTo Err_Init
        End If
        ' One row per note. This session's orders are grouped by deal date, store (the default
        ' store when the order has none), and partner with its name and address, plus the
        ' sQueryOut columns.
        oNoteRS = mSAFConnect.Parent.InitObject("SELECT ISNULL(D.IDDRStore," & If(lDRStore = 0, "NULL", CStr(lDRStore)) & ") AS IDDRStore, D.IDPartner, C.Name AS PartnerName, C.LocationAddr AS PartnerAddr" _
                            & sQueryIn _
                            & " FROM " _
                            & sJoin _
                            & " WHERE REL.SessionID=" & lSessionID _
                            & " GROUP BY D.DealDate, ISNULL(D.IDDRStore," & If(lDRStore = 0, "NULL", CStr(lDRStore)) _
                            & "), D.IDPartner, C.LocationAddr, C.Name" _
                            & sQueryOut, "", "", "", SAFRecordSetType.Forward)
        ' No row means no order got linked in this session, so nothing is created.
        If oNoteRS.EOF Then
            sError = mSAFConnect.Parent.Translate("Err_ExistsSDConsignmD", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
            GoTo Err_Init
        End If
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' The filter 0=1 opens an empty set used only to add notes.
        oDocumentX = mSAFConnect.Parent.InitObject("SDConsignmD", "", "0=1", "", SAFRecordSetType.FastForwardOnly)
        With oDocumentX
            While oNoteRS.EOF = False
                ' A note date before 1900 stops the run. Notes added so far carry the marker date
                ' and are deleted by the cleanup block.
                If CDate(oNoteRS.Field("DocDate")) < #1/1/1900# Then
                    sError = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.Current, SAFLanguageEnum.Base) & vbNewLine & mSAFConnect.Parent.Translate("Err_DocDateMissing", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
                    GoTo Err_Init
                End If
                ' DealDate receives the marker date built from the session number, not a real
                ' date. The real one goes into cRealDealDate, keyed by the new ID, and is written
                ' back in the final pass.
                .AddNew()
                .Execute("DisableLogging", Nothing, 0)
                .Field("DealDate") = Date.FromOADate(lSessionID)
                .Field("IDSAFUser") = lUserID
                .Field("IDGRDocType") = lDocTypeID
                .Field("IDGRDocSeries") = lDocSeriesID
                .Field("IsApproximated") = oNoteRS.Field("IsApproximated")
                .Field("SourceDocNo") = oNoteRS.Field("SourceDocNo")
                .Field("ReferenceNo") = oNoteRS.Field("ReferenceNo")
                .Field("DealState") = oNoteRS.Field("DealState")
                .Field("ExchangeRate") = oNoteRS.Field("ExchangeRate")
                .Field("DocDate") = oNoteRS.Field("DocDate")
                .Field("PromptDate") = oNoteRS.Field("PromptDate")
                .Field("IDGRTermPayment") = oNoteRS.Field("IDGRTermPayment")
                .Field("IDEREmployee") = oNoteRS.Field("IDEREmployee")
                .Field("IDWorker") = oNoteRS.Field("IDWorker")
                .Field("IDDRStore") = oNoteRS.Field("IDDRStore")
                .Field("IDGRCompany") = oNoteRS.Field("IDPartner")
                .Field("CompanyName") = oNoteRS.Field("PartnerName")
                .Field("CompanyAddr") = oNoteRS.Field("PartnerAddr")
                .Field("PartnerName") = oNoteRS.Field("PartnerName")
                .Field("PartnerAddr") = oNoteRS.Field("PartnerAddr")
                ' The real deal date is the order's DealDate only for FROMSOURCEDOC; otherwise it
                ' equals the note date.
                If sDocDate = "FROMSOURCEDOC" Then
                    vRealDealDate = oNoteRS.Field("RealDealDate")
                Else
                    vRealDealDate = oNoteRS.Field("DocDate")
                End If
                .Update()
                ' The key is the ID assigned by Update, so it is read only after the save.
                cRealDealDate.Add(vRealDealDate, CStr(.Field("ID")))
                .Execute("EnableLogging", Nothing, 0)
                oNoteRS.NextRec()
            End While
        End With
        oNoteRS = Nothing
        oDocumentX = Nothing
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' Each session link gets the marker-dated note that has the same partner (null matching
        ' null) and passes every condition in sMatchConditions. A link that matches no note keeps
        ' IDNextDoc null and gets no rows.
        mSAFConnect.ExecuteSQL("UPDATE REL SET IDNextDoc=T.ID FROM L_SDOrder LD, GDocument D, L_SDConsignmD LT, GDocument T, GDocRel REL WHERE LD.IDRef=D.ID AND LT.IDRef=T.ID AND LD.IDRef=REL.IDPrevDoc AND REL.SessionID=" _
                            & lSessionID & " AND T.DealDate=" & SQLDate(lSessionID, False, False) & " AND NOT EXISTS(SELECT * FROM GDocRel Z WHERE Z.PrevTargetID=T.ID AND Z.SessionID=" _
                            & lSessionID & ") AND (D.IDPartner=T.IDGRCompany OR (D.IDPartner IS NULL AND T.IDGRCompany IS NULL))" _
                            & sMatchConditions, SQLExecuteEnum.SQLCommitExecute)
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' These are the shared value columns for both row inserts. OrderedQuantity and
        ' BaseQuantity take the staged quantity, while Quantity divides it by the unit's Relation,
        ' or by 1 without a unit. Amount is the row Amount when Quantity is 0 but Amount is not;
        ' otherwise it is the staged share: BaseQuantity 10, Amount 200 and 4 staged give 80. Cost
        ' is 0.
        sQueryIn = ", SR.ShippedQuantity, (SR.ShippedQuantity/ISNULL(U.Relation,1)), SR.ShippedQuantity, (case when (R.Quantity=0 AND R.Amount<>0) then R.Amount else ((SR.ShippedQuantity/(case when R.BaseQuantity=0 then 1 else R.BaseQuantity end))*R.Amount) end)"
        sQueryIn = sQueryIn & ", 0"
        sJoin = "((GDocRel REL INNER JOIN SDOrderRow R ON R.IDDoc=REL.IDPrevDoc) INNER JOIN SPShipmentRow SR ON R.ID=SR.IDSDOrderRow) LEFT JOIN GRUnit U ON U.ID=R.IDGRUnit"
        ' Rows with a CompletionType go in first and record their own order row ID as
        ' SourceIDFirst. IDGDocument is set only for rows without IDFirst. Their sender store is
        ' the row's own store.
        mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (DealState, OrderRowID, IDGDocument, IDDoc, SourceIDFirst, IDGRArticle, IDGRTax, IDGRUnit, IDGRCompany, IDWorker, IDGRBarCode, Name, ArticleType, CompletionType, UnitPrice, DeliveryDate, Explanation, IDSenderStore, OrderedQuantity, Quantity, BaseQuantity, Amount, Cost) SELECT 'P', R.ID, (case when R.IDFirst is null then REL.IDNextDoc else NULL end), REL.IDNextDoc, R.ID, R.IDGRArticle, R.IDGRTax, R.IDGRUnit, R.IDGRCompany, R.IDWorker, R.IDGRBarCode, R.Name, R.ArticleType, R.CompletionType, R.UnitPrice, R.DeliveryDate, R.Explanation, R.IDDRStore" & sQueryIn & " FROM " & sJoin & " WHERE REL.SessionID=" & lSessionID & " AND REL.IDNextDoc IS NOT NULL AND SR.IDSAFUser=" & lUserID & " AND R.CompletionType <> '' AND SR.ReserveQuantity>=SR.ShippedQuantity", SQLExecuteEnum.SQLCommitExecute)
        ' Rows without a CompletionType must come second. Their IDFirst is found through the row
        ' the first insert made from their IDFirst order row (SourceIDFirst equal to R.IDFirst)
        ' among this run's marker-dated notes. Their sender store falls back to the default. Both
        ' inserts take only this user's staged rows that passed the reserve check, on links
        ' matched to a note.
        mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (DealState, OrderRowID, IDGDocument, IDDoc, IDFirst, IDGRArticle, IDGRTax, IDGRUnit, IDGRCompany, IDWorker, IDGRBarCode, Name, ArticleType, CompletionType, UnitPrice, DeliveryDate, Explanation, IDSenderStore, OrderedQuantity, Quantity, BaseQuantity, Amount, Cost) SELECT 'P', R.ID, (case when R.IDFirst is null then REL.IDNextDoc else NULL end), REL.IDNextDoc, X.ID, R.IDGRArticle, R.IDGRTax, R.IDGRUnit, R.IDGRCompany, R.IDWorker, R.IDGRBarCode, R.Name, R.ArticleType, R.CompletionType, R.UnitPrice, R.DeliveryDate, R.Explanation, ISNULL(R.IDDRStore," & If(lDRStore = 0, "NULL", CStr(lDRStore)) & ")" & sQueryIn & " FROM " & sJoin & " LEFT JOIN (SELECT RR.ID, RR.SourceIDFirst FROM DDStoreDRow RR INNER JOIN SDConsignmD DD ON DD.ID=RR.IDGDocument WHERE DD.DealDate=" & SQLDate(lSessionID, False, False) & ") X ON X.SourceIDFirst=R.IDFirst WHERE REL.SessionID=" & lSessionID & " AND REL.IDNextDoc IS NOT NULL AND SR.IDSAFUser=" & lUserID & " AND R.CompletionType = '' AND SR.ReserveQuantity>=SR.ShippedQuantity", SQLExecuteEnum.SQLCommitExecute)
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' A marker note with a row that has an empty CompletionType, a type other than 'S' and no
        ' sender store raises the message.
        oRS = mSAFConnect.Parent.InitObject("SELECT DISTINCT D.ID FROM GDocument D INNER JOIN DDStoreDRow R ON D.ID=R.IDDoc WHERE D.DealDate=" & SQLDate(lSessionID, False, False) & " AND R.IDSenderStore IS NULL AND R.CompletionType=N'' AND R.ArticleType<>'S'", "", "", "", SAFRecordSetType.Forward)
        If oRS.EOF = False Then
            sError = mSAFConnect.Parent.Translate("Mes_ShipmentError", SAFLanguageEnum.Current, SAFLanguageEnum.Base) & " - " & mSAFConnect.Parent.Translate("Err_StoreIDMissing", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
        End If
        oRS = Nothing
        ' Rows whose quantities and amounts are all zero are dropped from this run's notes.
        mSAFConnect.ExecuteSQL("DELETE R FROM DDStoreDRow R WHERE EXISTS (SELECT T.ID FROM GDocument T WHERE T.DealDate=" & SQLDate(lSessionID, False, False) & " AND T.ID=R.IDGDocument) AND R.Quantity=0 AND R.BaseQuantity=0 AND R.Amount=0 AND R.AmountBase=0 AND R.AmountRef=0", SQLExecuteEnum.SQLExecute)
        ' Notes left without rows, or still holding a storeless row as above, are deleted.
        mSAFConnect.ExecuteSQL("DELETE A FROM GDocument A WHERE A.DealDate=" & SQLDate(lSessionID, False, False) & " AND (NOT EXISTS (SELECT * FROM DDStoreDRow R WHERE A.ID=R.IDDoc) OR EXISTS (SELECT * FROM  DDStoreDRow Y WHERE A.ID=Y.IDDoc AND Y.IDSenderStore IS NULL AND Y.CompletionType=N''))", SQLExecuteEnum.SQLExecute)
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        Dim sNotEnoughStock As String = ""
        ' The final pass reopens the notes that survived; they still carry the marker DealDate.
        oDocumentX = mSAFConnect.Parent.InitObject("SDConsignmD", "", "DealDate=" & SQLDate(lSessionID, False, False), "", SAFRecordSetType.FastForwardOnly)
        oDocX = mSAFConnect.Parent.NewObject("GDocument")
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        With oDocumentX
            ' lResult now numbers the TargetID entries. It advances for skipped notes too, so a
            ' note rejected for stock leaves a gap.
            lResult = 1
            While .EOF = False
                .Execute("DisableLogging", Nothing, 0)
                ' The temporary 'P' state set on insert is cleared for all rows of this note.
                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'' WHERE IDDoc=" & CStr(.Field("ID")), SQLExecuteEnum.SQLExecute)
                ' The stock check runs only for notes that are not pre-reserved, when
                ' CheckStockReserve is on and CreatePreReservation is off. A balance below zero
                ' after rounding to 10 places rejects the note.
                If sDealStateCode <> "P" And CInt(mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "CheckStockReserve", 0, False)) <> 0 And CInt(mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "CreatePreReservation", 0, False)) = 0 Then
                    ' Sums base quantities per article and sender store over this note's type G
                    ' rows, keeping only non-zero totals.
                    oStockRS = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDSenderStore as StoreID, SUM(R.BaseQuantity) AS Q FROM DDStoreDRow R WHERE R.IDDoc=" & CStr(.Field("ID")) & " AND R.ArticleType=N'G' AND R.IDSenderStore IS NOT NULL GROUP BY R.IDGRArticle, R.IDSenderStore HAVING SUM(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.FastForwardOnly)
                    While oStockRS.EOF = False
                        If CDbl(Round(CountStockBalance(mSAFConnect, CInt(oStockRS.Field("IDGRArticle")), CInt(oStockRS.Field("StoreID")), 0, False, False, False), 10)) < 0 Then
                            oStockRS = Nothing
                            sError = mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
                            ' With fewer than two ID entries, the message also lists each short
                            ' article and store by code.
                            If ParamsCount(pParams, "ID") < 2 Then
                                oStockRS = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDSenderStore as StoreID, SUM(R.BaseQuantity) AS Q, A.Code AS ArticleCode, S.Code AS StoreCode FROM DDStoreDRow R, GRArticle A, DRStore S WHERE R.IDDoc=" & CStr(.Field("ID")) & " AND R.ArticleType=N'G' AND R.IDSenderStore IS NOT NULL  AND R.IDGRArticle=A.ID AND R.IDSenderStore=S.ID GROUP BY R.IDGRArticle, R.IDSenderStore, A.Code, S.Code HAVING SUM(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.FastForwardOnly)
                                With oStockRS
                                    While .EOF = False
                                        If CDbl(Round(CountStockBalance(mSAFConnect, CInt(.Field("IDGRArticle")), CInt(.Field("StoreID")), 0, False, False, False), 10)) < 0 Then
                                            sNotEnoughStock = sNotEnoughStock & vbNewLine & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.Current, SAFLanguageEnum.Base) & ": " & CStr(.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.Current, SAFLanguageEnum.Base) & ": " & CStr(.Field("StoreCode"))
                                        End If
                                        .NextRec()
                                    End While
                                End With
                                sError = sError & vbNewLine & sNotEnoughStock
                            End If
                            ' Jumping past the save leaves the marker date on the note, so the
                            ' cleanup block deletes it.
                            GoTo NoStock
                        End If
                        oStockRS.NextRec()
                    End While
                    oStockRS = Nothing
                End If
                oParams1 = mSAFConnect.Parent.newISAFParams
                ' GetExplanation receives this note's source orders, taken from the session links,
                ' plus the option group name, and returns the explanation text.
                ParamsValue(oParams1, "DocObj") = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDPrevDoc AS ID FROM GDocRel WHERE IDNextDoc=" & CStr(.Field("ID")) & " AND SessionID=" & lSessionID, "", "", "", SAFRecordSetType.Forward)
                ParamsValue(oParams1, "OptionName") = "SDOrder.SDConsignmD"
                sTxt = oDocX.Execute("GetExplanation", oParams1, 0)
                oParams1 = Nothing
                .Field("Explanation") = sTxt
                ' The real date is the one kept for this note when the creation loop made it.
                .Field("DealDate") = cRealDealDate(CStr(.Field("ID")))
                ' Saving replaces the marker with the real date, which keeps the note out of
                ' cleanup and lets its links become permanent.
                .Update()
                .Execute("EnableLogging", Nothing, 0)
                oParams1 = mSAFConnect.Parent.newISAFParams
                ParamsValue(oParams1, New String() {"ID", "1"}) = .Field("ID")
                ParamsValue(oParams1, "IsCreated") = True
                ParamsValue(oParams1, "CreatedBySDOrder") = True
                ParamsValue(oParams1, "CombinedConsignmD") = True
                ' AfterUpdate runs with flags marking the note as newly created from orders in
                ' combined mode.
                .Execute("AfterUpdate", oParams1, 0)
                ' The log entry is written only when GetAudit returns 8 for these arguments.
                If mSAFConnect.GetAudit(0, "Document", "SDConsignmD", 0, 8) = 8 Then mSAFConnect.WriteLog(LogActionEnum.LogDocCreateUpdate, "SDConsignmD", CInt(.Field("ID")), "SDConsignmD Created/Updated (from: SDOrder)", CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
                ' Each saved note's ID is returned as a TargetID entry under the running index.
                ParamsValue(pParams, New String() {"TargetID", CStr(lResult)}) = .Field("ID")
NoStock:
                oParams1 = Nothing
                lResult = lResult + 1
                .NextRec()
            End While
        End With
        oDocumentX = Nothing
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
        End If
        ' ReturnID copies the first ID entry passed in.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, New String() {"ID", "1"})
        ' Setting SessionID to 0 makes the links permanent. Later runs count SessionID=0 rows to
        ' see whether an order was already delivered, so only links to notes that were kept (no
        ' longer marker-dated) become permanent.
        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & lSessionID & " AND IDNextDoc IN (SELECT ID FROM GDocument WHERE DealDate<>" & SQLDate(lSessionID, False, False) & ")", SQLExecuteEnum.SQLExecute)
        ' Reaching this point marks success; the cleanup block below still runs.
        bCompleted = True
Err_Init:
        ' For this error number, the error's own description becomes the message.
        If Err.Number = -2147220883 Then
            sError = Err.Description
        End If
        ' From here on errors are ignored, so every cleanup step is attempted.
        On Error Resume Next
        ' A failure without its own message gets the generic creation error; cancelling and
        ' success set bCompleted and add none.
        If bCompleted = False And sError = "" Then
            sError = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.Current, SAFLanguageEnum.Base)
        End If
        ' sTmpTableName is set only when the reserve check ran, and OBJECT_ID keeps a missing
        ' table from being dropped.
        If Trim(sTmpTableName) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpTableName & "', N'U') IS NOT NULL DROP TABLE " & sTmpTableName, SQLExecuteEnum.SQLExecute)
        End If
        ' This removes every note still dated with the session marker. That covers notes skipped
        ' through NoStock and all notes when an earlier step failed. A run that stopped before
        ' its session number was drawn (still 0) has nothing of its own to remove.
        If lSessionID <> 0 Then
            mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE DealDate=" & SQLDate(lSessionID, False, False), SQLExecuteEnum.SQLExecute)
            mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE IDPrevDoc IS NULL OR IDNextDoc IS NULL AND SessionID=" & lSessionID, SQLExecuteEnum.SQLCommitExecute)
        End If
        oNoteRS = Nothing
        oDocumentX = Nothing
        oParams1 = Nothing
        oDocX = Nothing
        oRS = Nothing
        ' The message box appears only with a callback, after the last progress step and before
        ' the end notification.
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessChg, "", Nothing)
            If sError <> "" Then
                oCallBack.MsgBox(1001, sError, SAFMsgBoxStyle.Exclamation, "", "", 0)
            End If
            oCallBack.Notify(1001, enuSAFNotifies.SAFNProcessEnd, "", Nothing)
        End If
    End Function
End Class

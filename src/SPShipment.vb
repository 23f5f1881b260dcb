' A COM-visible shipment-preparation object over the SPShipment header table; it adds two
' SQL-heavy commands to a generic ISAFObject that it wraps. Nearly every interface member forwards
' to mData, which is created and given its field layout when SAFConnect is first set, so
' SAFConnect must be assigned before any other member is used. Execute routes "InsertShipmentRows"
' and "CheckShipment" to this class, and both work only on rows whose IDSAFUser is the connected
' user. InsertShipmentRows builds SPShipment headers and SPShipmentRow lines from the documents
' linked in a GDocRel session, and CheckShipment then writes a status text into each header's
' Description. Option Compare Text makes the string tests here, such as SourceDoc = "DDOrder",
' Left(SourceDoc, 2) = "SD" and the Select Case names, case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib


''' <summary>
''' With no class interface and ISAFObject as the default interface, COM clients reach this object
''' only through ISAFObject, created by the ProgId below.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
<ProgId("SPShipment_NET.SPShipment")> _
Public Class SPShipment
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

	''' <summary>
	''' Supplies the user ID, SQL execution, user options, translations and the factory for the
	''' inner object; it is assigned through the SAFConnect property.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Generic implementation that does the real record work; it is created once, on the first
	''' SAFConnect assignment, and stays Nothing until then.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property; the class's own logic does not read it.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Filled by InsertShipmentRows on a runtime error and by IsValid on failure, and read back
	''' through Attributes(safErrorDescription); nothing here resets it, so an older message stays
	''' until it is overwritten.
	''' </summary>
	Private mErrorDescription As String = ""

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		ISAFObject_Update = mData.Update
	End Function

	''' <summary>
	''' Accepts only identifier-shaped text: a letter or underscore followed by letters, digits or
	''' underscores, so "SDOrder" passes while "SD Order", "1Doc" and an empty or Nothing value
	''' fail. SourceDoc is checked with it because it is spliced into table and column names.
	''' </summary>
	Private Shared Function IsSqlName(ByVal value As String) As Boolean
		Return Not String.IsNullOrEmpty(value) AndAlso System.Text.RegularExpressions.Regex.IsMatch(value, "^[A-Za-z_][A-Za-z0-9_]*$")
	End Function

	''' <summary>
	''' Rebuilds the current user's headers and rows from a document session, and returns True on
	''' success or Nothing on any failure. Params supply SourceDoc, TargetDoc, SessionID, StoreID,
	''' one of the DirectShipment or PartialShipment flags, and UserStore.
	''' </summary>
	Public Function InsertShipmentRows(ByRef Params As ISAFParams)
		' Every failure, including a failed ParamsValue conversion, jumps to the cleanup;
		' tmpDocRows is still Nothing at that point, Trim returns "" for it, and no drop is tried.
		On Error GoTo SetError
		Dim SessionID As Integer
		Dim StoreID As Integer

		' Every statement below filters on this ID, so concurrent users each keep their own rows
		' in the shared tables.
		Dim UserID As Integer = mSAFConnect.UserID
		Dim SourceDoc As String = SAFServFunctions.ParamsValue(Params, "SourceDoc")
		Dim SourceDocRow As String
		Dim tmpDocRows As String
		Dim TargetDoc As String = SAFServFunctions.ParamsValue(Params, "TargetDoc")
		SessionID = SAFServFunctions.ParamsValue(Params, "SessionID")
		StoreID = SAFServFunctions.ParamsValue(Params, "StoreID")
		' A rejected name reaches SetError with Err.Number 0, so no error text is recorded and the
		' function returns Nothing.
		If Not IsSqlName(SourceDoc) Then GoTo SetError

		' DDOrder documents use the PDOrder tables, so "DDOrder" gives "PDOrderRow" and "SDOrder"
		' gives "SDOrderRow"; the same mapping picks the ID<doc> columns below.
		SourceDocRow = IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "Row"

		' Clears the user's old headers first; without this, each run would add a duplicate set.
		mSAFConnect.ExecuteSQL("DELETE FROM SPShipment WHERE IDSAFUser=" & UserID)
		' Creates one header for each previous document in the session that is not in state 'F';
		' finished documents get their headers only at the end, with a message and no rows.
		mSAFConnect.ExecuteSQL("INSERT INTO SPShipment (IDSAFUser, ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & ", IDGRCompany, SortNo) SELECT " & UserID & ", D.ID, D.IDPartner, REL.SortNo FROM GDocument D, GDocRel REL WHERE REL.SessionID=" & SessionID & " AND D.ID=REL.IDPrevDoc AND D.DocState<>'F'")

		' Three ways to fill the rows: DirectShipment re-links rows that already exist,
		' PartialShipment copies the shipped figures already on the source rows, and the default
		' computes what is still left to deliver.
		If SAFServFunctions.ParamsValue(Params, "DirectShipment") Then
			' Rows whose source row belongs to a header's document get that header as IDDoc; only
			' top-level rows (source IDFirst NULL) also get IDSPShipment, and component rows are
			' left NULL to be linked to their parent row later.
			mSAFConnect.ExecuteSQL("UPDATE SR SET IDDoc=S.ID, IDSPShipment=(case when R.IDFirst IS NULL then S.ID else NULL end) FROM SPShipmentRow SR, SPShipment S, " & SourceDocRow & " R WHERE S.ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "=R.IDDoc AND R.ID=SR.ID" & SourceDocRow & " AND S.IDSAFUser=" & UserID & " AND SR.IDSAFUser=" & UserID)
			' Rows still without IDSPShipment are attached when they have no SourceIDFirst or when
			' it points at their own source row, so they count as top-level rows.
			mSAFConnect.ExecuteSQL("UPDATE SR SET IDDoc=S.ID, IDSPShipment=S.ID FROM SPShipmentRow SR, SPShipment S WHERE SR.IDSPShipment IS NULL AND S.IDSAFUser=" & UserID & " AND (SR.SourceIDFirst IS NULL OR SR.SourceIDFirst=SR.ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "Row) AND SR.IDSAFUser=" & UserID, SQLExecuteEnum.SQLNoMessages)
		ElseIf SAFServFunctions.ParamsValue(Params, "PartialShipment") Then
			' Only this branch and the default branch delete and recreate the user's rows;
			' DirectShipment keeps them.
			mSAFConnect.ExecuteSQL("DELETE FROM SPShipmentRow WHERE IDSAFUser=" & UserID)
			' Top-level rows copy ShippedQuantity, while a component row scales its parent's
			' shipped quantity by its own Quantity over the parent's, so a parent with Quantity 4
			' and 2 shipped gives a child with Quantity 8 a value of 2*8*(1/4)=4; a parent
			' Quantity of 0 gives 0. ShippedAmount is copied only for PDOrder. Only rows with an
			' empty CompletionType get a store, using StoreID when the row has none, or NULL when
			' StoreID is 0.
			mSAFConnect.ExecuteSQL("INSERT INTO SPShipmentRow (IDDoc, IDSPShipment, ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "Row, SortNo, IDSAFUser, IDGRArticle, ShippedQuantity" & IIf(SourceDoc = "PDOrder", ", ShippedAmount", "") & ", SourceIDFirst, IDDRstore) SELECT S.ID, (case when R.IDFirst IS NULL then S.ID else NULL end), R.ID, S.SortNo, " & UserID & ", R.IDGRArticle, (case when R.IDFirst IS NULL then R.ShippedQuantity else ISNULL(R1.ShippedQuantity,0)*R.Quantity*(case when R1.Quantity=0 then 0 else 1/R1.Quantity end) end)" & IIf(SourceDoc = "PDOrder", ", (case when R.IDFirst IS NULL then R.ShippedAmount else R1.ShippedAmount end)", "") & ", ISNULL(R.IDFirst,R.ID), (case when R.CompletionType=N'' then ISNULL(R.IDDRStore," & IIf(StoreID = 0, "NULL", StoreID) & ") else NULL end) FROM (SPShipment S INNER JOIN " & SourceDocRow & " R ON S.ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "=R.IDDoc) LEFT JOIN " & SourceDocRow & " R1 on R1.ID=R.IDFirst WHERE S.IDSAFUser=" & UserID & " AND (R.ShippedQuantity<>0 OR (R.ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & " IS NULL AND EXISTS(SELECT * FROM " & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "Row X WHERE S.ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "=X.IDDoc AND X.ID=R.IDFirst)))", SQLExecuteEnum.SQLNoMessages)
		Else
			' Decides which DDStoreDRow lines already count as delivered against an order row.
			Dim CheckExistsExpr As String
			' For production and movement targets, a line counts when exactly one of IDFirst and
			' IDReceiverStore is set.
			If TargetDoc = "DDProduction" Or TargetDoc = "DDMovement" Then
				CheckExistsExpr = "(RR.IDFirst IS NOT NULL AND RR.IDReceiverStore IS NULL) OR (RR.IDFirst IS NULL AND RR.IDReceiverStore IS NOT NULL)"
			Else
				' Sales-side sources ("SD…") count lines with no receiver store, and all other
				' sources count lines with no sender store.
				If Left(SourceDoc, 2) = "SD" Then
					CheckExistsExpr = "RR.IDReceiverStore IS NULL"
				Else
					CheckExistsExpr = "RR.IDSenderStore IS NULL"
				End If
			End If
			mSAFConnect.ExecuteSQL("DELETE FROM SPShipmentRow WHERE IDSAFUser=" & UserID, SQLExecuteEnum.SQLNoMessages)
			' The remaining quantity is BaseQuantity minus the delivered base quantity, floored at
			' 0 for a non-negative order: 10 ordered with 4 delivered gives 6, and 10 with 12
			' delivered gives 0. When nothing has been delivered and the article's QuantityType is
			' not 'B', OrderedQuantity is subtracted instead. A negative order such as -5 with
			' nothing delivered stays -5. Rows whose amounts and base quantity are all zero are
			' skipped, and a UserStore flag forces StoreID on every row.
			mSAFConnect.ExecuteSQL("INSERT INTO SPShipmentRow (IDDoc, IDSPShipment, ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "Row, SortNo, IDSAFUser, IDGRArticle, ShippedQuantity, SourceIDFirst, IDDRstore) SELECT S.ID, (case when R.IDFirst IS NULL then S.ID else NULL end), R.ID, S.SortNo, " & UserID & ", R.IDGRArticle, (case when ((R.BaseQuantity-ISNULL(TR.BaseQuantity,0))<=0 AND R.BaseQuantity>=0) then 0 else (case when ISNULL(TR.BaseQuantity,0)=0 AND A.QuantityType<>'B' then R.BaseQuantity-ISNULL(TR.OrderedQuantity,0) else R.BaseQuantity-ISNULL(TR.BaseQuantity,0) end) end), ISNULL(R.IDFirst,R.ID)" & IIf(SAFServFunctions.ParamsValue(Params, "UserStore"), ", " & StoreID, ", (case when R.CompletionType=N'' then ISNULL(R.IDDRStore," & IIf(StoreID = 0, "NULL", StoreID) & ") else NULL end)") & " FROM ((SPShipment S INNER JOIN " & SourceDocRow & " R ON S.ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & "=R.IDDoc) INNER JOIN GRArticle A ON A.ID=R.IDGRArticle) LEFT JOIN (SELECT RR.OrderRowID, REL.IDPrevDoc, SUM(RR.BaseQuantity) AS BaseQuantity, SUM(RR.OrderedQuantity) AS OrderedQuantity FROM DDStoreDRow RR INNER JOIN GDocRel REL ON REL.IDNextDoc=RR.IDDoc WHERE " & CheckExistsExpr & " GROUP BY RR.OrderRowID, REL.IDPrevDoc) TR ON R.ID=TR.OrderRowID AND R.IDDoc=TR.IDPrevDoc WHERE S.IDSAFUser=" & UserID & " AND NOT(R.Amount=0 AND R.AmountBase=0 AND R.AmountRef=0 AND R.BaseQuantity=0)", SQLExecuteEnum.SQLNoMessages)
		End If

		Randomize()
		' Rnd is in [0,1), so the suffix runs from 1 to 100000.
		tmpDocRows = "tmpDocRows_" & Int(100000 * Rnd() + 1)

		mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpDocRows & " (ID1 int, ID2 int, IDFirst int)")
		' For each component row not yet under a header, the highest row ID in the same header
		' with the same SourceIDFirst, which is the parent shipment row, is staged as its IDFirst.
		mSAFConnect.ExecuteSQL("INSERT INTO " & tmpDocRows & " (ID1, IDFirst, ID2) SELECT NULL, (case when SR.IDSPShipment is null then (SELECT MAX(X.ID) FROM SPShipmentRow X WHERE X.SourceIDFirst=SR.SourceIDFirst AND X.IDSPShipment=S.ID) else NULL end), SR.ID FROM SPShipmentRow SR, SPShipment S WHERE S.IDSAFUser=" & UserID & " AND S.ID=SR.IDDoc")
		mSAFConnect.ExecuteSQL("CREATE INDEX ID2 ON " & tmpDocRows & " (ID2)")
		mSAFConnect.ExecuteSQL("CREATE INDEX IDFirst ON " & tmpDocRows & " (IDFirst)")
		' Writing the values back from the staged table keeps the lookup subquery off the table
		' that is being updated.
		mSAFConnect.ExecuteSQL("UPDATE R SET IDFirst=T.IDFirst FROM SPShipmentRow R, " & tmpDocRows & " T WHERE R.ID=T.ID2 AND T.IDFirst IS NOT NULL")
		' Parts explosion runs only when the target document type uses it and the source type does
		' not; both options are read for the current user.
		If Not CBool(mSAFConnect.GetUserOption(UserID, SourceDoc, "UsePartsExplosion")) And CBool(mSAFConnect.GetUserOption(UserID, TargetDoc, "UsePartsExplosion")) Then
			' Marks component rows that have shipped figures and whose article has GRArtCompletion
			' entries, using the SYS_FLAGS value 16350 as a tag that the next two steps select on.
			mSAFConnect.ExecuteSQL("UPDATE R
SET SYS_FLAGS=16350
FROM SPShipment S with (nolock) inner join SPShipmentRow R ON S.ID=R.IDDoc
WHERE S.IDSAFUser=" & UserID & " AND R.IDFirst IS NOT NULL
 and not (R.ShippedAmount=0 AND R.ShippedQuantity=0)
 and exists(select * from GRArtCompletion X with (nolock) where R.IDGRArticle=X.IDGRArticle)", SQLExecuteEnum.SQLNoMessages + SQLExecuteEnum.SQLNoCursor)
			Dim Rows As ISAFObject
			' Reads every tagged row together with its source row's CompletionType, so the loop
			' can replace each one with its bill-of-materials parts.
			Rows = mSAFConnect.Parent.InitObject("SELECT R.ID, S.ID as S_ID, SR.IDFirst, S.SortNo, SR.IDGRArticle, R.CompletionType, SR.IDDRStore, SR.ShippedQuantity FROM SPShipment S INNER JOIN SPShipmentRow SR ON S.ID=SR.IDDoc INNER JOIN " & SourceDocRow & " R ON R.ID=SR.ID" & SourceDocRow & " WHERE S.IDSAFUser=" & UserID & " AND SR.SYS_FLAGS=16350", , , , SAFRecordSetType.safDynaset + SAFRecordSetType.safDataSetSnapshot)
			With Rows
				While Not .EOF
					' Adds one row for each part returned by dbo.BillOfMaterialsArticle, with
					' quantity equal to shipped times the part's BaseQuantity (1 when null), so 3
					' shipped with a BaseQuantity of 2 gives 6. The parent's article fills in a
					' null part article. SourceIDFirst points at the source row, and the row's own
					' store is used as a fallback only when CompletionType is empty and a store is
					' set. The insert lists no SYS_FLAGS column.
					mSAFConnect.ExecuteSQL("INSERT INTO SPShipmentRow (ID" & SourceDocRow & ", IDDoc, IDFirst, SourceIDFirst, SortNo, IDSAFUser, IDGRArticle, IDGRUnit, IDGRArtCompletionRow, IDDRStore, ShippedQuantity) SELECT " & .Field("ID") & ", " & .Field("S_ID") & ", " & .Field("IDFirst") & ", " & .Field("ID") & ", " & .Field("SortNo") & ", " & UserID & ", isnull(IDGRArticle," & .Field("IDGRArticle") & "), IDGRUnit, IDGRArtCompletionRow" & IIf(CStr(.Field("CompletionType")) = "" And CInt(.Field("IDDRStore")) <> 0, ", isnull(IDDRStore," & CStr(.Field("IDDRStore")) & ")", ", IDDRStore") & ", " & SQLDouble(.Field("ShippedQuantity")) & "*isnull(BaseQuantity,1) FROM dbo.BillOfMaterialsArticle(" & .Field("IDGRArticle") & ")", SQLExecuteEnum.SQLNoMessages Or SQLExecuteEnum.SQLNoCursor)
					.NextRec()
				End While
			End With
			Rows = Nothing
			' Removes the tagged rows, which have now been replaced by their parts.
			mSAFConnect.ExecuteSQL("DELETE R
FROM SPShipment S INNER JOIN SPShipmentRow R ON S.ID=R.IDDoc
WHERE S.IDSAFUser=" & UserID & " AND R.SYS_FLAGS=16350", SQLExecuteEnum.SQLNoMessages Or SQLExecuteEnum.SQLNoCursor)
		End If

		' Fills Quantity for rows that have shipped figures but no Quantity yet, converting from
		' the source row's unit to the article's unit. It copies the value when there is no
		' relation, when the units match, or when the row's article differs from the source row's,
		' as with exploded parts. When the article's unit is the parent of the source unit it
		' divides, so 24 shipped with a Relation of 12 gives 2. Otherwise it multiplies by a child
		' unit's relation, or goes through a sibling unit's relation when there is no child unit.
		mSAFConnect.ExecuteSQL("update SR
set Quantity=case when U.Relation is null or U.ID=A.IDGRUnit or R.IDGRArticle<>SR.IDGRArticle
 then SR.ShippedQuantity
 else case when U.IDFirst=A.IDGRUnit
 then SR.ShippedQuantity/U.Relation
 else isnull((SR.ShippedQuantity*(SELECT MAX(X.Relation) FROM GRUnit X WHERE X.IDFirst=U.ID AND A.IDGRUnit=X.ID)),(SR.ShippedQuantity/U.Relation*(SELECT MAX(XB.Relation) FROM GRUnit X INNER JOIN GRUnit XB ON X.ID=XB.IDFirst WHERE A.IDGRUnit=XB.ID AND X.ID=U.IDFirst))) end end
from SPShipment S with (nolock) inner join SPShipmentRow SR ON S.ID=SR.IDDoc
 inner join GRArticle A with (nolock) on A.ID=SR.IDGRArticle
 inner join " & SourceDocRow & " R with (nolock) on R.ID=SR.ID" & SourceDocRow & "
 inner join GRUnit U with (nolock) on U.ID=R.IDGRUnit
where S.IDSAFUser=" & UserID & "
 and SR.Quantity=0 and SR.ShippedQuantity<>0", SQLExecuteEnum.SQLNoMessages + SQLExecuteEnum.SQLNoCursor)

		Dim NoFinished As String
		NoFinished = mSAFConnect.Parent.Translate("Err_OrderFinished", SAFLanguageEnum.safLngNeutral, SAFLanguageEnum.safLanguage)
		' Adds headers for finished documents after all row building is done, so no rows attach to
		' them; the translated text has its quotes doubled for the SQL literal.
		mSAFConnect.ExecuteSQL("INSERT INTO SPShipment (IDSAFUser, ID" & IIf(SourceDoc = "DDOrder", "PDOrder", SourceDoc) & ", IDGRCompany, SortNo, Description) SELECT " & UserID & ", D.ID, D.IDPartner, REL.SortNo, '" & Replace(NoFinished, "'", "''") & "' FROM GDocument D, GDocRel REL WHERE REL.SessionID=" & SessionID & " AND D.ID=REL.IDPrevDoc AND D.DocState=N'F'")

		InsertShipmentRows = True
' Every failure ends here without raising an error: the function then returns Nothing and keeps the
' error text for Attributes(safErrorDescription). The temporary table is dropped either way.
SetError:
		' A jump from the SourceDoc check carries Err.Number 0, so only real runtime errors
		' overwrite the stored text.
		If Err.Number <> 0 Then mErrorDescription = Err.Description
		' The cleanup must not fail, so its own errors are ignored.
		On Error Resume Next
		If Trim(tmpDocRows) <> "" Then
			' OBJECT_ID guards the drop, which covers a failure that comes after the name is set
			' but before CREATE TABLE succeeds.
			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpDocRows & "', N'U') IS NOT NULL DROP TABLE " & tmpDocRows, SQLExecuteEnum.SQLNoMessages)
		End If
	End Function

	''' <summary>
	''' Reads the headers and rows written by InsertShipmentRows and sets each header's Description
	''' to a credit-limit message, a stock message or N'OK'. The function never assigns a return
	''' value, so it returns Nothing, and its result is only the Description column.
	''' </summary>
	Public Function CheckShipment(ByRef Params As ISAFParams)
		Dim tmpOrderItemIDs As String = ""
		Dim CallBack As ISAFCallback = Nothing
		Dim UserID As Integer
		On Error GoTo SetError
		UserID = mSAFConnect.UserID
		' Without a callback, the credit check only marks headers and never asks the user or
		' deletes anything.
		If Params.Exists("CallBack") Then
			CallBack = SAFServFunctions.ParamsValue(Params, "CallBack")
		End If

		Dim CustReserveStock As Boolean, CustProdBalance As Boolean, BookedOrder As Boolean, CheckArtType As String

		Randomize()
		tmpOrderItemIDs = "tmpSDOrderIDs_" & Int(100000 * Rnd() + 1)

		' One scratch table serves two checks: per-company credit sums with IDGRArticle left NULL,
		' and per-article/store balances plus per-row remainders.
		mSAFConnect.ExecuteSQL("CREATE TABLE " & tmpOrderItemIDs & " (IsRow tinyint, RecID int, Description nvarchar(100), IDGRArticle int, IDDRStore int, IDGRCompany int, CurrentSum decimal(19,5), SumLimit decimal(19,5), Quantity decimal(19,5), Due decimal(19,5), DSum decimal(19,5), VSum decimal(19,5))", SQLExecuteEnum.SQLNoMessages)

		'Check Credit limits
		If CInt(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckCreditLimit")) <> 0 Then
			' For each company on the user's headers that has a non-zero limit, the open debt is
			' the total of its invoices not in state 'F' minus the voucher DocAmount booked
			' against them, so invoices of 1000 and 500 with 300 paid give 1200.
			mSAFConnect.ExecuteSQL("INSERT INTO " & tmpOrderItemIDs & " (IDGRCompany, SumLimit, CurrentSum) SELECT C.ID, C.CreditLimit, (SUM(I.TotalAmount)-SUM(ISNULL(R.DocAmount,0))) FROM (((SELECT DISTINCT IDGRCompany FROM SPShipment WHERE IDSAFUser=" & UserID & ") S INNER JOIN GRCompany C ON C.ID=S.IDGRCompany) INNER JOIN SDInvoice I ON S.IDGRCompany=I.IDPartner) LEFT JOIN (SELECT IDSourceDoc, SUM(DocAmount) AS DocAmount FROM VDVoucherRow GROUP BY IDSourceDoc) R ON I.ID=R.IDSourceDoc WHERE C.CreditLimit IS NOT NULL AND C.CreditLimit<>0 AND I.DocState<>'F' GROUP BY C.ID, C.CreditLimit")
			Dim sNotAcceptable As String = Replace(mSAFConnect.Parent.Translate("Mes_OutOfCreditLimit", SAFLanguageEnum.safLngNeutral, SAFLanguageEnum.safLanguage), "'", "''")
			' Only debt strictly above the limit is marked, so a debt exactly at the limit passes.
			mSAFConnect.ExecuteSQL("UPDATE S SET Description='" & sNotAcceptable & "' FROM SPShipment S, " & tmpOrderItemIDs & " T WHERE S.IDSAFUser=" & UserID & " AND S.IDGRCompany=T.IDGRCompany AND T.CurrentSum>T.SumLimit")
			Dim OverLimitCount As ISAFObject
			' Counts the marked headers by matching the exact message text that was just written.
			OverLimitCount = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM SPShipment WHERE IDSAFUser=" & mSAFConnect.UserID & " AND Description='" & sNotAcceptable & "'")
			If CInt(OverLimitCount.Field("C")) > 0 And Not CallBack Is Nothing Then
				' Yes keeps everything as it is. No deletes the rows under the over-limit headers,
				' leaves the headers with their message, and skips the stock check and the OK
				' marking by going straight to cleanup.
				If CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_OutOfCreditLimit", SAFLanguageEnum.safLngNeutral, SAFLanguageEnum.safLanguage) & "!" & vbCrLf & mSAFConnect.Parent.Translate("CreateConsignmD", SAFLanguageEnum.safLngNeutral, SAFLanguageEnum.safLanguage) & "?", SAFMsgBoxStyle.safYesNo) = SAFMsgBoxResult.safNo Then
					mSAFConnect.ExecuteSQL("delete R
from SPShipment S inner join SPShipmentRow R on S.ID=R.IDDoc
where S.IDSAFUser=" & UserID & " AND S.Description=N'" & sNotAcceptable & "'")
					GoTo SetError
				End If
			End If
			OverLimitCount = Nothing
		End If

		Dim sIDGRArticle As String
		Dim Articles As ISAFObject
		sIDGRArticle = ""
		CheckArtType = ""

		' Read with user 0; when it is set, booked quantities (BQuantity) are subtracted from the
		' stock balance.
		BookedOrder = CBool(mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder"))
		CustReserveStock = CBool(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve"))
		CustProdBalance = CBool(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckProductionBalance"))

		' Chooses which article types can trigger the stock message: with both options set every
		' type except 'S', with reserve only 'G', and with production only 'P'.
		If CustReserveStock And CustProdBalance Then
			CheckArtType = " AND A.ArticleType<>N'S'"
		ElseIf CustReserveStock Then
			CheckArtType = " AND A.ArticleType=N'G'"
		ElseIf CustProdBalance Then
			CheckArtType = " AND A.ArticleType=N'P'"
		End If

		' A "No" parameter skips the stock check altogether; "Yes" forces it even when both
		' options are off, and then uses every type except 'S'.
		If CStr(SAFServFunctions.ParamsValue(Params, "CheckStockReserve")) = "No" Then
		ElseIf CheckArtType <> "" Or CStr(SAFServFunctions.ParamsValue(Params, "CheckStockReserve")) = "Yes" Then
			If CheckArtType = "" Then
				CheckArtType = " AND A.ArticleType<>'S'"
			End If
			Articles = mSAFConnect.Parent.InitObject("SELECT DISTINCT R.IDGRArticle AS IDGRArticle FROM SPShipment S INNER JOIN SPShipmentRow R ON S.ID=R.IDDoc WHERE S.IDSAFUser=" & UserID, , , , SAFRecordSetType.safForwardOnlyReadOnly)
			While Not Articles.EOF
				sIDGRArticle = sIDGRArticle & IIf(sIDGRArticle = "", "", ", ") & CStr(Articles.Field("IDGRArticle"))
				Articles.NextRec()
			End While
			Articles = Nothing

			' For each article and store, SumLimit is the available balance, or 0 when no balance
			' row exists, and CurrentSum is the total shipped, counted only when a balance row
			' exists. Articles of type 'S' are left out.
			mSAFConnect.ExecuteSQL("insert into " & tmpOrderItemIDs & " (IDGRArticle, IDDRStore, CurrentSum, SumLimit)
select R.IDGRArticle, R.IDDRStore, sum(case when S.Q is null then 0 else R.ShippedQuantity end), max(isnull(S.Q,0))
from SPShipmentRow R with (nolock)
	inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle
	left join (select IDGRArticle, IDDRStore, sum(Quantity" & IIf(BookedOrder, "-BQuantity", "") & ") as Q
		from DCurBalanceStore with (nolock)
		group by IDGRArticle, IDDRStore) S on R.IDGRArticle=S.IDGRArticle and R.IDDRStore=S.IDDRStore
where R.IDSAFUser=" & UserID & "
	and A.ArticleType<>N'S'
group by R.IDGRArticle, R.IDDRStore", SQLExecuteEnum.SQLNoMessages)
			' Gives each row the balance left after all rows of the same article and store with a
			' SortNo up to its own: with a balance of 10 and two rows shipping 6 each, the rows
			' get 4 and -2. Rows with a NULL store or article do not join and get no remainder.
			mSAFConnect.ExecuteSQL("insert into " & tmpOrderItemIDs & " (RecID, IDGRArticle, IDDRStore, CurrentSum)
select R.ID, R.IDGRArticle, R.IDDRStore
	, T.SumLimit-isnull((select sum(X.ShippedQuantity) from SPShipmentRow X where X.IDSAFUser=" & UserID & " and X.IDGRArticle=R.IDGRArticle and X.IDDRStore=R.IDDRStore and X.SortNo<=R.SortNo),0)
from SPShipmentRow R with (nolock) inner join " & tmpOrderItemIDs & " T on R.IDGRArticle=T.IDGRArticle and R.IDDRStore=T.IDDRStore
where R.IDSAFUser=" & UserID, SQLExecuteEnum.SQLNoMessages)
			' Only the per-row entries carry RecID; the aggregate and credit entries have a NULL
			' RecID and match nothing.
			mSAFConnect.ExecuteSQL("UPDATE R
SET ReserveQuantity=T.CurrentSum
FROM SPShipmentRow R, " & tmpOrderItemIDs & " T
WHERE R.IDSAFUser=" & UserID & " AND R.ID=T.RecID", SQLExecuteEnum.SQLNoMessages)

			Dim sNotAcceptable As String = Replace(mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.safLngNeutral, SAFLanguageEnum.safLanguage), "'", "''")
			' A header is marked when any of its rows has a negative remainder and an article type
			' allowed by CheckArtType; this overwrites a credit message written earlier.
			mSAFConnect.ExecuteSQL("UPDATE S SET Description='" & sNotAcceptable & "' FROM SPShipment S  WHERE S.IDSAFUser=" & UserID & " AND EXISTS(SELECT * FROM SPShipmentRow R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle WHERE S.ID=R.IDDoc AND R.ReserveQuantity<0" & CheckArtType & ")", SQLExecuteEnum.SQLNoMessages)
		End If

		' Headers that no check marked are given N'OK'.
		mSAFConnect.ExecuteSQL("UPDATE SPShipment SET Description=N'OK' WHERE IDSAFUser=" & UserID & " AND (Description IS NULL OR Description='')", SQLExecuteEnum.SQLNoMessages)
' Reached from the credit-limit decline as well as by falling through; the scratch table is
' dropped either way.
SetError:
		On Error Resume Next
		If Trim(tmpOrderItemIDs) <> "" Then
			mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpOrderItemIDs & "', N'U') IS NOT NULL DROP TABLE " & tmpOrderItemIDs, SQLExecuteEnum.SQLNoMessages)
		End If
		Articles = Nothing
	End Function

	''' <summary>
	''' Missing params are created and given pID under "ID" when pID is non-zero; because params is
	''' ByRef, the caller receives the created object. Unknown command names are passed on to mData.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams()
			If pID <> 0 Then
				SAFServFunctions.ParamsValue(params, "ID", "1") = pID
			End If
		End If
		Select Case name
			Case "CheckShipment" : Return CheckShipment(params)
			Case "InsertShipmentRows" : Return InsertShipmentRows(params)
			Case Else : Return mData.Execute(name, params)
		End Select
	End Function

	''' <summary>
	''' Defines the SPSHIPMENT layout on mData and is called once from the SAFConnect setter; Clear
	''' first keeps a repeat call from adding the fields twice.
	''' </summary>
	Private Sub InitFields()
		Dim Fld As ISAFField
		Dim F As ISAFFields = mData.Fields
		F.Clear()

		Fld = F.newField()
		With Fld
			.Name = "ID"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safHidden) = True
			.Attributes(ISAFFieldAttributeEnum.safProtected) = True
			.IndexType = IndexTypeEnum.safKey
		End With
		F.Add(Fld)

		Fld = F.newField()
		With Fld
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.safInteger
			.Attributes(ISAFFieldAttributeEnum.safProtected) = True
		End With
		F.Add(Fld)

		Fld = F.newField()
		With Fld
			.Name = "SORTNO"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safNullable) = True
			.IndexType = IndexTypeEnum.safIndex
		End With
		F.Add(Fld)

		Fld = F.newField()
		With Fld
			.Name = "PROMPTDATE"
			.FType = SAFDataType.safDate
			.Attributes(ISAFFieldAttributeEnum.safNullable) = True
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "DOCDATE"
			.FType = SAFDataType.safDate
			.Attributes(ISAFFieldAttributeEnum.safNullable) = True
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "DESCRIPTION"
			.FType = SAFDataType.safVarchar
			' Holds N'OK' or one of the translated status messages, up to 127 characters.
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.safNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.safNullable) = True
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "IDSDORDER"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safProtected) = True
			.Attributes(ISAFFieldAttributeEnum.safInvisible) = True
			.IndexType = IndexTypeEnum.safIndex
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "IDPDORDER"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safProtected) = True
			.Attributes(ISAFFieldAttributeEnum.safInvisible) = True
			.IndexType = IndexTypeEnum.safIndex
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "IDSAFUSER"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safProtected) = True
			.Attributes(ISAFFieldAttributeEnum.safInvisible) = True
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.safLong
			.Attributes(ISAFFieldAttributeEnum.safProtected) = True
			.Attributes(ISAFFieldAttributeEnum.safInvisible) = True
			.IndexType = IndexTypeEnum.safIndex
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			' Lookup links that load the source order through IDREF from the stored order ID, and
			' are not initialised along with the header.
			.Name = "SDORDER"
			.FType = SAFDataType.safObject
			.LinkObject = "SDORDER"
			.LinkAttributes = LinkAttributeEnum.safAttrNoInit
			.LinkQuery = "IDREF=<?>"
			With .LinkProperty
				.Name = "IDREF"
				.Value = "IDSDORDER"
			End With
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "PDORDER"
			.FType = SAFDataType.safObject
			.LinkObject = "PDORDER"
			.LinkAttributes = LinkAttributeEnum.safAttrNoInit
			.LinkQuery = "IDREF=<?>"
			With .LinkProperty
				.Name = "IDREF"
				.Value = "IDPDORDER"
			End With
		End With
		F.Add(Fld)

		Fld = F.newField()
		With Fld
			.Name = "SAFUSER"
			.FType = SAFDataType.safObject
			.LinkObject = "SAFUSER"
			.LinkAttributes = LinkAttributeEnum.safAttrNoInit
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFUSER"
			End With
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			.Name = "GRCOMPANY"
			.FType = SAFDataType.safObject
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.safAttrNoInit
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANY"
			End With
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			' Lists only top-level rows, because InsertShipmentRows sets IDSPShipment on those
			' alone.
			.Name = "SPSHIPMENTROW"
			.FType = SAFDataType.safObject
			.LinkObject = "SPSHIPMENTROW"
			.LinkAttributes = LinkAttributeEnum.safListDefault Or LinkAttributeEnum.safListAscending Or LinkAttributeEnum.safListAssociated
			.LinkQuery = "IDSPSHIPMENT=<?>"
			With .LinkProperty
				.Name = "IDSPSHIPMENT"
				.Value = "ID"
			End With
		End With
		F.Add(Fld)
		Fld = F.newField()
		With Fld
			' Lists every row of the header, components included, through IDDoc, which every row
			' receives.
			.Name = "DOCSPSHIPMENTROW"
			.FType = SAFDataType.safObject
			.LinkObject = "SPSHIPMENTROW"
			.LinkAttributes = LinkAttributeEnum.safListAscending
			.LinkQuery = "IDDOC=<?>"
			With .LinkProperty
				.Name = "IDDOC"
				.Value = "ID"
			End With
		End With
		F.Add(Fld)
		mData.Query = "SELECT * FROM SPSHIPMENT"
	End Sub

	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			Return "SPShipment"
		End Get
	End Property

	''' <summary>
	''' Init and the record members below add nothing and forward to mData.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		Return mData.Init
	End Function
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete
	End Function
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
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindBestMatch) As Boolean Implements ISAFObject.Find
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
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	''' <summary>
	''' The setter sends object values (other than strings) through reference assignment. A dotted
	''' name such as "GRCOMPANY.Name" sets the property after the first dot on the linked object
	''' once safTargetSelf is enabled, and any other name is set on mData by value.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get

		Set(ByVal Value As Object)
			'Atach The name of object to use Lhs
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then 'is a property of an object
					mData.let_Attributes(ISAFObjectAttributeEnum.safTargetSelf, True)
					Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
					CType(mData.Field(Left(pIndex, dotPos - 1)), ISAFObject).Field(Mid(pIndex, dotPos + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property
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

	''' <summary>
	''' On failure, copies the inner error text so that Attributes(safErrorDescription) can report
	''' it; otherwise it returns True, also at EOF.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			ISAFObject_IsValid = mData.IsValid
			If Not ISAFObject_IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.safErrorDescription)
				Return False
			End If
			If mData.EOF Then
				Return True
			End If
			Return ISAFObject_IsValid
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

	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim p As ISAFParams
			Select Case index
				Case ISAFObjectAttributeEnum.safClustered
					' Describes the physical indexes: clustered and primary on ID, plus
					' single-field indexes on the four columns that InitFields marks as indexed.
					p = mSAFConnect.Parent.newISAFParams()
					SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(p, "Primary") = "ID"
					SAFServFunctions.ParamsValue(p, "I_SPShipment_SORTNO", "Field_1") = "SORTNO"
					SAFServFunctions.ParamsValue(p, "I_SPShipment_IDSDORDER", "Field_1") = "IDSDORDER"
					SAFServFunctions.ParamsValue(p, "I_SPShipment_IDPDORDER", "Field_1") = "IDPDORDER"
					SAFServFunctions.ParamsValue(p, "I_SPShipment_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
					Return p
				Case ISAFObjectAttributeEnum.safRelationMaps
					' Two relations to SPShipmentRow, one through IDSPSHIPMENT and one through
					' IDDOC, matching the two list links in InitFields.
					Dim RelMaps(,) As Object
					ReDim RelMaps(1, 2)
					RelMaps(0, 0) = "SPShipmentRow" : RelMaps(0, 1) = "IDSPSHIPMENT" : RelMaps(0, 2) = False
					RelMaps(1, 0) = "SPShipmentRow" : RelMaps(1, 1) = "IDDOC" : RelMaps(1, 2) = False
					Return RelMaps
				Case ISAFObjectAttributeEnum.safErrorDescription : Return mErrorDescription
				Case ISAFObjectAttributeEnum.safIsAddchangeSource : Return False
				Case ISAFObjectAttributeEnum.safIsAddchangeTarget : Return False
				Case ISAFObjectAttributeEnum.safAvailableAttributes : Return 124
				Case Else : Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Uses the same split as the Field setter: object references are assigned, and all
			' other values go through let_Attributes.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			Return mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			' Only the first assignment creates mData, gives it this object as parent and the
			' connection, and builds its fields; a later assignment changes mSAFConnect but not
			' the connection that mData already holds.
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	''' <summary>
	''' Stores the parent reference for callers.
	''' </summary>
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property

End Class

' Business object for sales orders (SDOrder): it checks, saves and deletes the order held in mData
' and, after a save, rebuilds its package rows. The GDocument object does the shared document
' work: the pre-save step ("DocUpdate"), follow-up documents ("CreateDocument") and post-save
' processing ("AfterUpdate"). Extra SQL runs through mSAFConnect. The certified flag is shared
' state: ISAFObject_Update stores it in WasCertified, and SAFIsValid then refuses to accept a
' certified order.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

<ProgId("SDOrder_NET.SDOrder")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Partial Public Class SDOrder
	Implements ISAFObject
	''' <summary>
	''' Connection used for SQL, user and database options, translations, and for creating or
	''' loading other objects.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Holds the translated reason for the last failed SAFIsValid check.
	''' </summary>
	Private mErrorDescription As String = ""
	
	
	
	''' <summary>
	''' Set by ISAFObject_Update from IsCertified before the record is written. It stays False until
	''' the first update.
	''' </summary>
	Private WasCertified As Boolean
	
	''' <summary>
	''' Err.Raise throws, so a certified order stops ISAFObject_Delete before mData.Delete is
	''' reached.
	''' </summary>
	Private Sub OnDelete()
		
		If mData.Field("ISCertified") Then
			Err.Clear()
			Err.Source = "SAFServer"
			Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageLocal)
			Err.Raise(-2147220892)
		End If
		
	End Sub
	
	
	Private Sub OnUpdate()
	End Sub
	
	Private Sub OnAddNew()
		' Marks each new record as a sales order.
		mData.Field("REFTYPE") = "SDOrder"
	End Sub
	
	
	''' <summary>
	''' The checks run in order and the first failure sets mErrorDescription. A record at EOF is
	''' valid. For example, TaxAmount 12.50 with IDGRTax 0 fails with Err_TaxAmountWithoutTaxID.
	''' TaxAmount 0 with IDGRTax 0 passes.
	''' </summary>
	Private ReadOnly Property SAFIsValid() As Boolean Implements ISAFObject.IsValid
		Get
			If Not (mData.IsValid) Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttrErrorDescription)
				Return False
			ElseIf mData.EOF Then 
				Return True
			ElseIf WasCertified Then 
				mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageLocal)
				Return False
			ElseIf CInt(mData.Field("IDPartner")) = 0 Then 
				mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageLocal)
				Return False
			ElseIf Not (CDec(mData.Field("TaxAmount")) = 0) And CInt(mData.Field("IDGRTax")) = 0 Then 
				mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageLocal)
				Return False
			Else
				Return True
			End If
		End Get
	End Property
	
	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		
		Dim lID As Integer
		' The ID is read before the delete so the cleanup SQL below can still use it.
		lID = mData.Field("ID")
		Call OnDelete()
		ISAFObject_Delete = mData.Delete
		' A refused delete keeps the order, so its deliveries and invoices stay linked.
		If Not ISAFObject_Delete Then Exit Function
		
		' Failures while unlinking deliveries and invoices are ignored.
		On Error Resume Next 
		' Deliveries and invoices that pointed at the removed order get a NULL order link.
		Call mSAFConnect.ExecuteSQL("UPDATE SDConsignmD SET IDSDOrder=NULL WHERE IDSDOrder=" & lID, SQLExecuteEnum.SQLExecuteDefault)
		Call mSAFConnect.ExecuteSQL("UPDATE SDInvoice SET IDSDOrder=NULL WHERE IDSDOrder=" & lID, SQLExecuteEnum.SQLExecuteDefault)
		
	End Function
	
	
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		
		Dim Params As ISAFParams
		Dim mGD As ISAFObject
		Dim PrevCertified As Boolean
		With mData
			
			' The modify-flags attribute is converted to Boolean, so any nonzero value counts as
			' True.
			PrevCertified = .Attributes(ISAFObjectAttributeEnum.SAFObjectAttrModifyFlags)
			WasCertified = .Field("IsCertified")
			' When the flag is set and SubscriberCPerson is empty, a single space is written into
			' it.
			If PrevCertified AndAlso (CStr(.Field("SubscriberCPerson")) = "") Then .let_Field("SubscriberCPerson", " ")
		End With
		
		mGD = mSAFConnect.Parent.NewObject("GDocument")
		Params = mSAFConnect.Parent.newISAFParams
		' GDocument receives the live mData record. If its DocUpdate fails, the edit is cancelled
		' and UpdateOK is cleared before the record is written.
		ParamsValue(Params, "DocObj") = mData
		If Not CBool(mGD.Execute("DocUpdate", Params, 0)) Then
			CancelUpdate()
			mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttrUpdateOK, False)
			ISAFObject_Update = False
			Exit Function
		End If
		Params = Nothing
		mGD = Nothing
		' A GUID is added only to documents that have none, so an existing DocGUID is kept across
		' saves.
		If CStr(mData.Field("DocGUID")) = "" Then mData.let_Field("DocGUID", System.Guid.NewGuid().ToString())
		ISAFObject_Update = mData.Update
		
	End Function
	
	''' <summary>
	''' Stamps the source and target types onto the caller's Params, which are passed ByRef, and
	''' leaves the build to GDocument. The function returns Nothing.
	''' </summary>
	Public Function CreateConsignmD(ByRef Params As ISAFParams) As Object
		
		Dim mGD As ISAFObject
		mGD = mSAFConnect.Parent.NewObject("GDocument")
		ParamsValue(Params, "SourceDoc") = "SDOrder"
		ParamsValue(Params, "TargetDoc") = "SDConsignmD"
		Call mGD.Execute("CreateDocument", Params, 0)
		mGD = Nothing
		
	End Function
	
	Public Function CreateSDInvoice(ByRef Params As ISAFParams) As Object
		
		Dim mGD As ISAFObject
		mGD = mSAFConnect.Parent.NewObject("GDocument")
		ParamsValue(Params, "SourceDoc") = "SDOrder"
		ParamsValue(Params, "TargetDoc") = "SDInvoice"
		Call mGD.Execute("CreateDocument", Params, 0)
		mGD = Nothing
		
	End Function
	
	''' <summary>
	''' The target is also SDInvoice but flagged as an advance payment. The order's TotalAmount is
	''' passed only when a current record exists.
	''' </summary>
	Public Function CreateAPInvoice(ByRef Params As ISAFParams) As Object
		
		Dim mGD As ISAFObject
		mGD = mSAFConnect.Parent.NewObject("GDocument")
		ParamsValue(Params, "SourceDoc") = "SDOrder"
		ParamsValue(Params, "TargetDoc") = "SDInvoice"
		ParamsValue(Params, "ForAdvancePayment") = True
		If Not (mData Is Nothing) Then If Not (mData.EOF) Then ParamsValue(Params, "AdvancePAmount") = mData.Field("TotalAmount")
		Call mGD.Execute("CreateDocument", Params, 0)
		mGD = Nothing
		
	End Function
	
	Public Function AfterUpdate(ByRef Params As ISAFParams) As Object
		
		Dim lID As Integer
		Dim mGARow As ISAFObject
		Dim mSOData As ISAFObject = Nothing
		Dim mGD As ISAFObject
		Dim SOID As Integer
		SOID = mSAFConnect.UserID
		' The ID is taken from Params, with "1" as the default value.
		lID = ParamsValue(Params, "ID", "1")
		' And binds tighter than Or. UsePackage "Y" always rebuilds. A blank UsePackage rebuilds
		' only when the user option is nonzero, so option 1 with "N" skips. Option Compare Text
		' lets "y" match as well.
		If Not (CInt(mSAFConnect.GetUserOption(SOID, "SDOrder", "UsePackage", 0, False)) = 0) And Trim(mData.Field("UsePackage")) = "" Or Trim(mData.Field("UsePackage")) = "Y" Then
			' Existing package rows are removed first so the rebuild does not add them twice.
			mSAFConnect.ExecuteSQL("DELETE A FROM SDOrderRow A WHERE Exists (SELECT * FROM GRArticle X WHERE X.ID = A.IDGRArticle AND X.PackagePrice <> 0) AND A.IDSDOrder = " & lID, SQLExecuteEnum.SQLExecuteDefault)
			' Order rows are grouped by package article and store. Q is the summed base quantity
			' times TareMultiplier, where 0 counts as 1. For example, 10 units with multiplier 0
			' give Q 10, and with multiplier 2 give Q 20. Groups that sum to 0 are dropped.
			mGARow = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, D.IDDRStore, Sum(D.BaseQuantity) * (case when B.TareMultiplier = 0 then 1 else B.TareMultiplier end) AS Q FROM (GRArticle A INNER JOIN GRArticle B ON A.ID = B.IDPackageArticle) INNER JOIN SDOrderRow D ON D.IDGRArticle = B.ID WHERE A.PackagePrice <> 0 AND D.IDSDOrder = " & lID & " GROUP BY A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, B.TareMultiplier, D.IDDRStore HAVING Sum(D.BaseQuantity) <> 0", "", "", "", SAFRecordSetType.SAFRecordSetTypeReadOnly)
			If Not (mGARow.EOF) Then
				' Header values are loaded only if there is at least one package row to insert.
				mSOData = mSAFConnect.Parent.InitObject("SELECT IDDRStore, IDPartner, IDGRDepartment, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 FROM GDocument WHERE ID = " & lID, "", "", "", SAFRecordSetType.SAFRecordSetTypeReadOnly)
			End If
			Do While Not (mGARow.EOF)
				With mSOData
					' Both IDSDOrder and IDDoc get the order ID, and IDGRCompany gets the header's
					' IDPartner. IDBRAccount stays Null unless the FillBRAccount option is
					' nonzero. Quantity and BaseQuantity are both Q. Amount is PackagePrice times
					' Q rounded to 2 places, for example 1.25 × 3 = 3.75. Quotes in text are
					' doubled.
					Call mSAFConnect.ExecuteSQL("INSERT INTO SDOrderRow (IDSDOrder, IDDoc, IDGRArticle, IDDRStore, IDGRUnit, IDBRAccount, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDGRTax, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5, ArticleType, Name, Quantity, BaseQuantity, UnitPrice, Amount) VALUES (" & lID & ", " & lID & ", " & IDNull(mGARow.Field("ID")) & ", " & IDNull(mGARow.Field("IDDRStore")) & ", " & IDNull(mGARow.Field("IDGRUnit")) & ", " & If(CInt(mSAFConnect.GetUserOption(SOID, "SDOrder", "FillBRAccount", 0, False)) = 0, "Null", IDNull(mGARow.Field("IDRealAccount"))) & ", " & IDNull(.Field("IDPartner")) & ", " & IDNull(.Field("IDGRDepartment")) & ", " & IDNull(.Field("IDGRProject")) & ", " & IDNull(.Field("IDWorker")) & ", " & IDNull(mGARow.Field("IDGRTax")) & ", " & IDNull(.Field("IDGARegister1")) & ", " & IDNull(.Field("IDGARegister2")) & ", " & IDNull(.Field("IDGARegister3")) & ", " & IDNull(.Field("IDGARegister4")) & ", " & IDNull(.Field("IDGARegister5")) & ", " & IDNull(.Field("IDGBRegister1")) & ", " & IDNull(.Field("IDGBRegister2")) & ", " & IDNull(.Field("IDGBRegister3")) & ", " & IDNull(.Field("IDGBRegister4")) & ", " & IDNull(.Field("IDGBRegister5")) & ", '" & Replace(CStr(mGARow.Field("ArticleType")), "'", "''") & "', '" & Replace(CStr(mGARow.Field("Name")), "'", "''") & "', " & SQLDouble(mGARow.Field("Q")) & ", " & SQLDouble(mGARow.Field("Q")) & ", " & SQLDouble(mGARow.Field("PackagePrice")) & ", " & SQLDouble(Round(CDec(mGARow.Field("PackagePrice")) * CDec(mGARow.Field("Q")), 2)) & ")", SQLExecuteEnum.SQLExecuteDefault)
				End With
				Call mGARow.NextRec()
			Loop 
			mGARow = Nothing
			mSOData = Nothing
		End If
		' Reading DocObj may fail when the key is absent, so errors are tolerated only for this
		' read.
		On Error Resume Next 
		mGD = ParamsValue(Params, "DocObj")
		On Error GoTo 0
		If mGD Is Nothing Then 
			' Without a DocObj, the order is reloaded by ID so that GDocument's AfterUpdate has a
			' record to work on.
			ParamsValue(Params, "DocObj") = mSAFConnect.Parent.InitObject(Me.SAFType, "", "ID=" & CStr(ParamsValue(Params, "ID", "1")), "", SAFRecordSetType.SAFRecordSetTypeDisconnectedClientSide)
		End If
		mGD = mSAFConnect.Parent.NewObject("GDocument")
		Call mGD.Execute("AfterUpdate", Params, 0)
		mGD = Nothing
		' Preceding SDSupply documents are set to DocState 'F' once no supply row's BaseQuantity
		' is larger than the total taken by linked order rows. A row of 10 with 10 ordered allows
		' this, but 6 ordered does not. Errors here are ignored.
		Call mSAFConnect.ExecuteSQL("UPDATE D SET DocState=N'F' FROM SDSupply D WHERE D.ID IN (SELECT IDPrevDoc FROM GDocRel WHERE IDNextDoc=" & CStr(mData.Field("ID")) & ") AND NOT EXISTS(SELECT R.ID, R.BaseQuantity, SUM(ISNULL(R2.BaseQuantity,0)) FROM (SDSupplyRow R LEFT JOIN GDocRel GR on R.IDDoc=GR.IDPrevDoc) LEFT JOIN SDOrderRow R2 on R.ID=R2.IDSDSupplyrow WHERE D.ID=R.IDDoc AND (R2.IDDoc=GR.IDNextDoc OR R2.IDDoc IS NULL) GROUP BY R.ID, R.BaseQuantity HAVING R.BaseQuantity>SUM(ISNULL(R2.BaseQuantity,0)))", SQLExecuteEnum.SQLExecuteIgnoreErrors)
	End Function
	
	
	Private Function IDNull(ByVal pID As Integer) As String
		
		' An ID of 0 becomes the SQL literal Null, and any other ID becomes its number as text.
		IDNull = If(pID = 0, "Null", CStr(pID))
	End Function
	
	'********************************************************
	' This function should be called only to update the structure of the 
	' L_<Object Name> view
	Public Function UpdateTableStruc(ByRef Params As ISAFParams) As Object
		Dim LastStrucChange As Integer
		LastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
		' The migration runs only when LastStrucChange is nonzero and below 36998. It works in two
		' phases selected by Action.
		If (LastStrucChange <> 0) And (LastStrucChange < 36998) Then
			If CStr(ParamsValue(Params, "Action")) = "Update_Table" Then
				' The query succeeding shows that L_SDOrder still has the payer columns. Their
				' values are kept in tmpL_SDOrder, which is created or emptied first.
				If RunQuery(mSAFConnect, "SELECT PayerName, PayerAddr, IDReceiver FROM L_SDOrder") Then
					If ExistsTable(mSAFConnect, "tmpL_SDOrder") Then
						mSAFConnect.ExecuteSQL("DELETE FROM tmpL_SDOrder", SQLExecuteEnum.SQLExecuteDefault)
					Else
						mSAFConnect.ExecuteSQL("CREATE TABLE tmpL_SDOrder (ID int, PayerName nvarchar(255), PayerAddr nvarchar(255), IDReceiver int)", SQLExecuteEnum.SQLExecuteDefault)
					End If
					mSAFConnect.ExecuteSQL("INSERT INTO tmpL_SDOrder (ID, PayerName, PayerAddr, IDReceiver) " & "SELECT IDRef, PayerName, PayerAddr, IDReceiver FROM L_SDOrder", SQLExecuteEnum.SQLExecuteDefault)
				End If
			ElseIf CStr(ParamsValue(Params, "Action")) = "Update_View" Then 
				If ExistsTable(mSAFConnect, "tmpL_SDOrder") Then
					' After the view changes, IDGRCompany is set to the saved receiver, or to the
					' partner when there is no receiver. Names and addresses are refilled from
					' GRCompany, and blank payer fields fall back to the company values. The temp
					' table is then dropped.
					mSAFConnect.ExecuteSQL("UPDATE D SET IDGRCompany=ISNULL(T.IDReceiver,D.IDPartner) " & "FROM L_SDOrder L, tmpL_SDOrder T, GDocument D WHERE T.ID=L.IDRef AND D.ID=L.IDRef", SQLExecuteEnum.SQLExecuteDefault)
					mSAFConnect.ExecuteSQL("UPDATE L SET PartnerName=P.Name, PartnerAddr=P.LocationAddr, " & "CompanyName=(case when T.PayerName=N'' then C.Name else T.PayerName end), " & "CompanyAddr=(case when T.PayerAddr=N'' then C.LocationAddr else T.PayerAddr end) " & "FROM L_SDOrder L, tmpL_SDOrder T, GDocument D, GRCompany P, GRCompany C " & "WHERE T.ID=L.IDRef AND D.ID=L.IDRef AND P.ID=D.IDPartner AND C.ID=D.IDGRCompany", SQLExecuteEnum.SQLExecuteDefault)
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpL_SDOrder', N'U') IS NOT NULL DROP TABLE tmpL_SDOrder", SQLExecuteEnum.SQLExecuteDefault)
				End If
			End If
		End If
		' Runs on every call, whether or not a migration phase ran.
		Call mData.Execute("UpdateTableStruc", Params, 0)
	End Function
	
	
	Public Function CreateDDOrder(ByRef pParams As ISAFParams) As Object
		Dim mGD As ISAFObject
		Dim mCallBack As ISAFCallback
		' Either license flag allows creation. Without a license, the user sees a message only
		' when a CallBack was supplied; otherwise nothing happens.
		If CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServerAttrLicSDOK)) Or CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServerAttrLicIsTalvazo)) Then
			mGD = mSAFConnect.Parent.NewObject("GDocument")
			ParamsValue(pParams, "SourceDoc") = "SDOrder"
			ParamsValue(pParams, "TargetDoc") = "DDOrder"
			Call mGD.Execute("CreateDocument", pParams, 0)
			mGD = Nothing
		ElseIf pParams.Exists("CallBack") Then 
			mCallBack = ParamsValue(pParams, "CallBack")
			Call mCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_NotEnabled", SAFLanguageEnum.SAFLanguageDefault, SAFLanguageEnum.SAFLanguageLocal), SAFMsgBoxStyle.SAFIconExclamation, "", "", 0)
			mCallBack = Nothing
		End If
	End Function
End Class

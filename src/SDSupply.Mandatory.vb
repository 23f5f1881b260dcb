' Implements the ISAFObject contract for SDSupply by forwarding nearly every member to mData, the
' generic object obtained from the connection, and adding supply-specific behaviour on top. Update
' first hands the record to a GDocument object for its DocUpdate step, and only then commits
' mData. IsValid adds business checks after mData's own validation. Attributes answers several
' attributes itself, including the table of objects that refer to a supply. mData exists only
' after SAFConnect has been assigned, so that must happen before any other member is used.
' WasCertified and mErrorDescription carry state from Update and IsValid to later calls.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SDSupply

#Region "Methods implementation"

    ''' <summary>
    ''' Commits the current record in two stages. A GDocument object runs DocUpdate on this record
    ''' first, and only when that returns True is mData.Update called; its result becomes the return
    ''' value. On failure, pending edits are cancelled, InUpdate is cleared and False is returned,
    ''' so nothing reaches mData.Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim doc As ISAFObject
        Dim params As ISAFParams
        Dim isNew As Boolean
        With mData
            isNew = .Attributes(ISAFObjectAttributeEnum.IsNew)
            ' Captured before the save so that IsValid can refuse changes to a record that was
            ' already certified when this update began. The value stays in the field until the
            ' next call to Update.
            WasCertified = .Field("IsCertified")
            ' A new record with no SubscriberCPerson gets a single space, so that field is not
            ' blank when the record is saved.
            If isNew AndAlso CStr(.Field("SubscriberCPerson")) = "" Then
                .let_Field("SubscriberCPerson", " ")
            End If
        End With

        doc = mSAFConnect.Parent.NewObject("GDocument")
        params = mSAFConnect.Parent.newISAFParams
        ' DocUpdate receives this object's data object itself under the DocObj key, not separate
        ' field values.
        ParamsValue(params, "DocObj") = mData
        If Not CBool(doc.Execute("DocUpdate", params, 0)) Then
            ISAFObject_CancelUpdate()
            ' InUpdate is cleared explicitly after cancelling, which leaves the object out of
            ' update mode before False is returned.
            mData.let_Attributes(ISAFObjectAttributeEnum.InUpdate, False)
            ISAFObject_Update = False
        Else
            params = Nothing
            doc = Nothing
            ' A GUID is assigned only after DocUpdate succeeds and only when DocGUID is blank, so
            ' an existing GUID is kept across later updates.
            If CStr(mData.Field("DocGUID")) = "" Then
                mData.let_Field("DocGUID", System.Guid.NewGuid().ToString())
            End If
            ISAFObject_Update = mData.Update
        End If
    End Function


    ''' <summary>
    ''' Runs mData's own validation first, then the supply rules in a fixed order. The first rule
    ''' that fails sets mErrorDescription, which callers read through Attributes(ErrorDescription).
    ''' An empty recordset (EOF) passes without any supply check.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription)
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            ElseIf WasCertified Then
                ISAFObject_IsValid = False
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.Langu, SAFLanguageEnum.Langs)
            ElseIf CInt(mData.Field("IDPartner")) = 0 Then
                ISAFObject_IsValid = False
                mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", SAFLanguageEnum.Langu, SAFLanguageEnum.Langs)
            ElseIf CDec(mData.Field("TaxAmount")) <> 0 And CInt(mData.Field("IDGRTax")) = 0 Then
                ISAFObject_IsValid = False
                mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID", SAFLanguageEnum.Langu, SAFLanguageEnum.Langs)
            End If
        End Get
    End Property

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "SDSupply"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' OnAddNew stamps REFTYPE after the new record is created, and it runs whatever mData.AddNew
    ''' returned.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
        OnAddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' This member and the navigation, query, field-list and cursor members below pass their
    ''' arguments straight to mData and return its results unchanged.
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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FindForward) As Boolean Implements ISAFObject.Find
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

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned with property semantics, and
            ' everything else goes through let_Field. A dotted name is split at its first dot. For
            ' "Partner.Name", pos is 8, the child comes from Field("Partner") and receives
            ' Field("Name"). Only the first dot splits, so "A.B.C" hands "B.C" to child A.
            Dim pos As Integer
            Dim child As ISAFObject
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The value is written to the child object, not to mData, so this record is marked
                ' dirty by hand to show that it changed.
                mData.let_Attributes(ISAFObjectAttributeEnum.IsDirty, True)
                pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                child = mData.Field(Left(pIndex, pos - 1))
                child.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Dim refs(,) As Object
            ' Most attributes are answered here without asking mData. Any other attribute falls
            ' through to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.ClusteredKeys
                    ' Foreign key fields which are clustered as one-to-one
                    params = mSAFConnect.Parent.newISAFParams
                    ' Both keys name IDREF.
                    ParamsValue(params, "Clustered") = "IDREF"
                    ParamsValue(params, "Primary") = "IDREF"
                    Return params
                Case ISAFObjectAttributeEnum.ReferencingObjects
                    ' The array has 39 rows and 3 columns. Each row holds an object type, the
                    ' field in that type that refers to this object, and a Boolean flag. A type
                    ' can appear in more than one row with different fields: SDSupplyRow appears
                    ' via both IDSDSUPPLY and IDDOC.
                    ReDim refs(38, 2)
                    refs(0, 0) = "SDSupplyRow"
                    refs(0, 1) = "IDSDSUPPLY"
                    refs(0, 2) = False
                    refs(1, 0) = "SDSupplyRow"
                    refs(1, 1) = "IDDOC"
                    refs(1, 2) = False
                    refs(2, 0) = "SDOrder"
                    refs(2, 1) = "IDSDSUPPLY"
                    refs(2, 2) = True
                    refs(3, 0) = "GDPromptDate"
                    refs(3, 1) = "IDSDSUPPLY"
                    refs(3, 2) = False
                    refs(4, 0) = "VDVoucherRow"
                    refs(4, 1) = "IDSOURCEDOC"
                    refs(4, 2) = True
                    refs(5, 0) = "GRComment"
                    refs(5, 1) = "IDGDOCUMENT"
                    refs(5, 2) = False
                    refs(6, 0) = "GDocRel"
                    refs(6, 1) = "IDPREVDOC"
                    refs(6, 2) = False
                    refs(7, 0) = "GDocRel"
                    refs(7, 1) = "IDNEXTDOC"
                    refs(7, 2) = False
                    refs(8, 0) = "GDTax"
                    refs(8, 1) = "IDGDOCUMENT"
                    refs(8, 2) = False
                    refs(9, 0) = "BBooking"
                    refs(9, 1) = "IDDOC"
                    refs(9, 2) = False
                    refs(10, 0) = "BDBookingO"
                    refs(10, 1) = "IDSOURCEDOC"
                    refs(10, 2) = True
                    refs(11, 0) = "BTBooking"
                    refs(11, 1) = "IDDOC"
                    refs(11, 2) = False
                    refs(12, 0) = "BPBookingRow"
                    refs(12, 1) = "IDDOC"
                    refs(12, 2) = False
                    refs(13, 0) = "BPDaybookRow"
                    refs(13, 1) = "IDGDOCUMENT"
                    refs(13, 2) = False
                    refs(14, 0) = "VPBalanceVoucher"
                    refs(14, 1) = "IDGDOCUMENT"
                    refs(14, 2) = False
                    refs(15, 0) = "VPBalanceDoc"
                    refs(15, 1) = "IDGDOCUMENT"
                    refs(15, 2) = False
                    refs(16, 0) = "VPIBalanceRow"
                    refs(16, 1) = "IDGDOCUMENT"
                    refs(16, 2) = False
                    refs(17, 0) = "VPIBalanceDoc"
                    refs(17, 1) = "IDGDOCUMENT"
                    refs(17, 2) = False
                    refs(18, 0) = "VPIBalanceDoc"
                    refs(18, 1) = "IDSOURCEDOC"
                    refs(18, 2) = False
                    refs(19, 0) = "VPIBalanceDoc"
                    refs(19, 1) = "IDSDINVOICE"
                    refs(19, 2) = False
                    refs(20, 0) = "VPIMadeOutVoucher"
                    refs(20, 1) = "IDGDOCUMENT"
                    refs(20, 2) = False
                    refs(21, 0) = "VPIMadeOutDoc"
                    refs(21, 1) = "IDGDOCUMENT"
                    refs(21, 2) = False
                    refs(22, 0) = "VPIMadeOutPenalty"
                    refs(22, 1) = "IDGDOCUMENT"
                    refs(22, 2) = False
                    refs(23, 0) = "VPFlowRow"
                    refs(23, 1) = "IDGDOCUMENT"
                    refs(23, 2) = False
                    refs(24, 0) = "VPFlowDoc"
                    refs(24, 1) = "IDGDOCUMENT"
                    refs(24, 2) = False
                    refs(25, 0) = "VPSettlVoucher"
                    refs(25, 1) = "IDGDOCUMENT"
                    refs(25, 2) = False
                    refs(26, 0) = "VPSettlDoc"
                    refs(26, 1) = "IDGDOCUMENT"
                    refs(26, 2) = False
                    refs(27, 0) = "SAFBTransaction"
                    refs(27, 1) = "IDSOURCEDOC"
                    refs(27, 2) = False
                    refs(28, 0) = "SAFBTransaction"
                    refs(28, 1) = "IDGDOCUMENT"
                    refs(28, 2) = False
                    refs(29, 0) = "VPTelebankRow"
                    refs(29, 1) = "IDGDOCUMENT"
                    refs(29, 2) = False
                    refs(30, 0) = "DOPosition"
                    refs(30, 1) = "IDGDOCUMENT"
                    refs(30, 2) = True
                    refs(31, 0) = "DDStoreDRow"
                    refs(31, 1) = "IDGDOCUMENT"
                    refs(31, 2) = False
                    refs(32, 0) = "DDStoreDRow"
                    refs(32, 1) = "IDDOC"
                    refs(32, 2) = False
                    refs(33, 0) = "SAFNoteRow"
                    refs(33, 1) = "IDGDOCUMENT"
                    refs(33, 2) = False
                    refs(34, 0) = "SAFNote"
                    refs(34, 1) = "IDGDOCUMENT"
                    refs(34, 2) = False
                    refs(35, 0) = "GDDraft"
                    refs(35, 1) = "IDCREATEDDOC1"
                    refs(35, 2) = False
                    refs(36, 0) = "GDDraft"
                    refs(36, 1) = "IDCREATEDDOC2"
                    refs(36, 2) = False
                    refs(37, 0) = "BPGLedgerRow"
                    refs(37, 1) = "IDGDOCUMENT"
                    refs(37, 2) = False
                    refs(38, 0) = "VPIKMDInf"
                    refs(38, 1) = "IDGDOCUMENT"
                    refs(38, 2) = False
                    Return refs
                Case ISAFObjectAttributeEnum.ErrorDescription
                    Return mErrorDescription
                ' These answers are fixed. A set of either attribute still reaches mData through
                ' the setter, but this getter never reads it back.
                Case ISAFObjectAttributeEnum.IsReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.IsVirtual
                    Return False
                Case ISAFObjectAttributeEnum.HelpContextID
                    Return 3181
                ' Every other attribute, such as IsNew, IsDirty and InUpdate, comes from mData.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' As in the Field setter, non-string object references use property assignment, while
            ' scalars and strings go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The first assignment creates mData from the connection, makes this object its parent
            ' and calls InitFields. Later assignments only replace mSAFConnect, and mData keeps
            ' the connection it was given first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

#End Region

End Class

' Implements the ISAFObject interface for SDOrder by forwarding most calls to mData, a generic
' data object that the connection creates. mData is shared by every member, and it exists only
' after SAFConnect has been assigned, so that assignment has to come before any other call. A few
' members answer on their own instead of forwarding: SAFType returns a fixed name, and the
' Attributes getter builds child metadata and fixed settings for six indexes. AddNew runs the
' OnAddNew hook after the data object adds its record. The Field setter sends a dotted name
' through a linked object.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class SDOrder
    Implements ISAFObject

    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            ' A fixed name that does not depend on mData or on the connection.
            SAFType = "SDOrder"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        ' The result of mData.AddNew is stored first. OnAddNew then runs whether that result is
        ' True or False.
        AddNew = mData.AddNew()
        OnAddNew()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' off and start reach mData unchanged, so a Nothing start keeps whatever default mData
    ''' applies.
    ''' </summary>
    Private Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults here (memberQuery True, deep False, localQuery False) are what callers get when
    ''' they omit an argument, and they are passed on as they are.
    ''' </summary>
    Private Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' direction defaults to the enum value 0 and is passed on without change.
    ''' </summary>
    Private Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1, and it reaches mData with start, fields and includeBookmarks unchanged.
    ''' </summary>
    Private Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Property FieldAccess(pIndex As String) As Object Implements ISAFObject.Field
        Get
            FieldAccess = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' IsReference is also True for String, so strings are excluded here. Only true objects
            ' are assigned whole, with no dotted-name handling.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Value types and strings with a dot in the name are split at the first dot.
                ' "Customer.Name", for example, reads field "Customer" of this object and writes
                ' "Name" on the object held there. "A.B.C" writes "B.C" on the object held in "A".
                If InStr(1, pIndex, ".") > 0 Then
                    ' Before each dotted write, this object's SAFDynamicProperty attribute is set
                    ' to True, even if the write that follows fails.
                    mData.Attributes(SAFDynamicPropertyEnum.SAFDynamicProperty) = True
                    Dim dotPos As Integer = InStr(1, pIndex, ".")
                    ' The field value is converted to ISAFObject. A non-object value makes this
                    ' conversion throw, and Nothing makes the next line throw
                    ' NullReferenceException.
                    Dim linkedObj As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                    linkedObj.Field(Mid(pIndex, dotPos + 1)) = value
                Else
                    ' A name without a dot is written directly to this object's own field.
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property Order As String Implements ISAFObject.Order
        Get
            Order = mData.Order()
        End Get
        Set(value As String)
            ' Order is forwarded to mData unchanged in both directions.
            mData.Order() = value
        End Set
    End Property

    Private Property Filter As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property AttributesAccess(index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Six indexes are answered here without asking mData, and every other index is
            ' forwarded. A value written to one of these six is not returned by this getter.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFChildInfos
                    ' A new parameter set is built on each read from the connection's parent, so
                    ' mSAFConnect must already be assigned. It holds IDSDSUPPLY under the path
                    ' I_SDOrder_IDSDSUPPLY / Field_1, and IDREF under both Clustered and Primary.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ServFunctions.SAFServFunctions.ParamsValue(params, {"I_SDOrder_IDSDSUPPLY", "Field_1"}) = "IDSDSUPPLY"
                    ServFunctions.SAFServFunctions.ParamsValue(params, {"Clustered"}) = "IDREF"
                    ServFunctions.SAFServFunctions.ParamsValue(params, {"Primary"}) = "IDREF"
                    AttributesAccess = params
                Case ISAFObjectAttributeEnum.SAFChildsRelations
                    ' The bounds are inclusive, so the array has 43 rows of 3 untyped columns.
                    ' Each row holds a child type name, the child column that refers to this
                    ' order, and a Boolean flag. A new row needs the first bound raised, or the
                    ' assignment throws IndexOutOfRangeException.
                    Dim SAFChildsInfo(42, 2)
                    SAFChildsInfo(0, 0) = "MOOrder"
                    SAFChildsInfo(0, 1) = "IDSDORDER"
                    SAFChildsInfo(0, 2) = True
                    SAFChildsInfo(1, 0) = "MOOperation"
                    SAFChildsInfo(1, 1) = "IDSDORDER"
                    SAFChildsInfo(1, 2) = True
                    SAFChildsInfo(2, 0) = "SDOrderRow"
                    SAFChildsInfo(2, 1) = "IDSDORDER"
                    SAFChildsInfo(2, 2) = False
                    ' The same child type can appear in more than one row when it refers to this
                    ' order through different columns. SDOrderRow uses both IDSDORDER and IDDOC.
                    SAFChildsInfo(3, 0) = "SDOrderRow"
                    SAFChildsInfo(3, 1) = "IDDOC"
                    SAFChildsInfo(3, 2) = False
                    SAFChildsInfo(4, 0) = "GDPromptDate"
                    SAFChildsInfo(4, 1) = "IDSDORDER"
                    SAFChildsInfo(4, 2) = False
                    SAFChildsInfo(5, 0) = "SDConsignmD"
                    SAFChildsInfo(5, 1) = "IDSDORDER"
                    SAFChildsInfo(5, 2) = False
                    SAFChildsInfo(6, 0) = "SDInvoice"
                    SAFChildsInfo(6, 1) = "IDSDORDER"
                    SAFChildsInfo(6, 2) = False
                    SAFChildsInfo(7, 0) = "SPShipment"
                    SAFChildsInfo(7, 1) = "IDSDORDER"
                    SAFChildsInfo(7, 2) = False
                    SAFChildsInfo(8, 0) = "VDVoucherRow"
                    SAFChildsInfo(8, 1) = "IDSOURCEDOC"
                    SAFChildsInfo(8, 2) = True
                    SAFChildsInfo(9, 0) = "GRComment"
                    SAFChildsInfo(9, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(9, 2) = False
                    ' GDocRel appears twice, once through IDPREVDOC and once through IDNEXTDOC.
                    SAFChildsInfo(10, 0) = "GDocRel"
                    SAFChildsInfo(10, 1) = "IDPREVDOC"
                    SAFChildsInfo(10, 2) = False
                    SAFChildsInfo(11, 0) = "GDocRel"
                    SAFChildsInfo(11, 1) = "IDNEXTDOC"
                    SAFChildsInfo(11, 2) = False
                    SAFChildsInfo(12, 0) = "GDTax"
                    SAFChildsInfo(12, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(12, 2) = False
                    SAFChildsInfo(13, 0) = "BBooking"
                    SAFChildsInfo(13, 1) = "IDDOC"
                    SAFChildsInfo(13, 2) = False
                    SAFChildsInfo(14, 0) = "BDBookingO"
                    SAFChildsInfo(14, 1) = "IDSOURCEDOC"
                    SAFChildsInfo(14, 2) = True
                    SAFChildsInfo(15, 0) = "BTBooking"
                    SAFChildsInfo(15, 1) = "IDDOC"
                    SAFChildsInfo(15, 2) = False
                    SAFChildsInfo(16, 0) = "BPBookingRow"
                    SAFChildsInfo(16, 1) = "IDDOC"
                    SAFChildsInfo(16, 2) = False
                    SAFChildsInfo(17, 0) = "BPDaybookRow"
                    SAFChildsInfo(17, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(17, 2) = False
                    SAFChildsInfo(18, 0) = "VPBalanceVoucher"
                    SAFChildsInfo(18, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(18, 2) = False
                    SAFChildsInfo(19, 0) = "VPBalanceDoc"
                    SAFChildsInfo(19, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(19, 2) = False
                    SAFChildsInfo(20, 0) = "VPIBalanceRow"
                    SAFChildsInfo(20, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(20, 2) = False
                    SAFChildsInfo(21, 0) = "VPIBalanceDoc"
                    SAFChildsInfo(21, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(21, 2) = False
                    ' VPIBalanceDoc has three rows here, through IDGDOCUMENT, IDSOURCEDOC and
                    ' IDSDINVOICE.
                    SAFChildsInfo(22, 0) = "VPIBalanceDoc"
                    SAFChildsInfo(22, 1) = "IDSOURCEDOC"
                    SAFChildsInfo(22, 2) = False
                    SAFChildsInfo(23, 0) = "VPIBalanceDoc"
                    SAFChildsInfo(23, 1) = "IDSDINVOICE"
                    SAFChildsInfo(23, 2) = False
                    SAFChildsInfo(24, 0) = "VPIMadeOutVoucher"
                    SAFChildsInfo(24, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(24, 2) = False
                    SAFChildsInfo(25, 0) = "VPIMadeOutDoc"
                    SAFChildsInfo(25, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(25, 2) = False
                    SAFChildsInfo(26, 0) = "VPIMadeOutPenalty"
                    SAFChildsInfo(26, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(26, 2) = False
                    SAFChildsInfo(27, 0) = "VPFlowRow"
                    SAFChildsInfo(27, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(27, 2) = False
                    SAFChildsInfo(28, 0) = "VPFlowDoc"
                    SAFChildsInfo(28, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(28, 2) = False
                    SAFChildsInfo(29, 0) = "VPSettlVoucher"
                    SAFChildsInfo(29, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(29, 2) = False
                    SAFChildsInfo(30, 0) = "VPSettlDoc"
                    SAFChildsInfo(30, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(30, 2) = False
                    SAFChildsInfo(31, 0) = "SAFBTransaction"
                    SAFChildsInfo(31, 1) = "IDSOURCEDOC"
                    SAFChildsInfo(31, 2) = False
                    ' SAFBTransaction is listed through IDSOURCEDOC and again through IDGDOCUMENT.
                    SAFChildsInfo(32, 0) = "SAFBTransaction"
                    SAFChildsInfo(32, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(32, 2) = False
                    SAFChildsInfo(33, 0) = "VPTelebankRow"
                    SAFChildsInfo(33, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(33, 2) = False
                    SAFChildsInfo(34, 0) = "DOPosition"
                    SAFChildsInfo(34, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(34, 2) = True
                    SAFChildsInfo(35, 0) = "DDStoreDRow"
                    SAFChildsInfo(35, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(35, 2) = False
                    SAFChildsInfo(36, 0) = "DDStoreDRow"
                    SAFChildsInfo(36, 1) = "IDDOC"
                    SAFChildsInfo(36, 2) = False
                    SAFChildsInfo(37, 0) = "SAFNoteRow"
                    SAFChildsInfo(37, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(37, 2) = False
                    SAFChildsInfo(38, 0) = "SAFNote"
                    SAFChildsInfo(38, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(38, 2) = False
                    SAFChildsInfo(39, 0) = "GDDraft"
                    SAFChildsInfo(39, 1) = "IDCREATEDDOC1"
                    SAFChildsInfo(39, 2) = False
                    ' The two GDDraft rows differ only in the column used, IDCREATEDDOC1 or
                    ' IDCREATEDDOC2.
                    SAFChildsInfo(40, 0) = "GDDraft"
                    SAFChildsInfo(40, 1) = "IDCREATEDDOC2"
                    SAFChildsInfo(40, 2) = False
                    SAFChildsInfo(41, 0) = "BPGLedgerRow"
                    SAFChildsInfo(41, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(41, 2) = False
                    ' Row 42 is the last index that the declared bound of 42 allows.
                    SAFChildsInfo(42, 0) = "VPIKMDInf"
                    SAFChildsInfo(42, 1) = "IDGDOCUMENT"
                    SAFChildsInfo(42, 2) = False
                    ' A new array is built on every read, so changing the returned table does not
                    ' affect later reads.
                    AttributesAccess = SAFChildsInfo
                Case ISAFObjectAttributeEnum.SAFObjectLastMessage
                    ' The last message comes from mErrorDescription on this object, not from
                    ' mData.
                    AttributesAccess = mErrorDescription
                Case ISAFObjectAttributeEnum.SAFClustered
                    AttributesAccess = False
                Case ISAFObjectAttributeEnum.SAFSortOrder
                    AttributesAccess = True
                Case ISAFObjectAttributeEnum.SAFPageSize
                    ' A fixed page size of 12, returned whatever value was written to this
                    ' attribute.
                    AttributesAccess = 12
                Case Else
                    ' Any other attribute index, SAFDynamicProperty included, is read from mData.
                    AttributesAccess = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Every value, object or not, ends up in mData.Attributes under the same index without
            ' any conversion.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    Private Property Tag As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(value As Object)
            ' Tag is kept by mData, not by this object.
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' The connection is stored first, and it is used just below to create mData.
            mSAFConnect = value
            ' mData is created only on the first assignment. A later connection replaces
            ' mSAFConnect, but the existing mData keeps the connection it was given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is set to this object, so mData refers back to the SDOrder that wraps it.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                'Inicializace rozhrani Fields
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(value As ISAFObject)
            ' Parent is kept only on this object and is not passed to mData, whose Parent stays
            ' this SDOrder.
            mParent = value
        End Set
    End Property

End Class

' A COM-visible shipment-row business object that implements ISAFObject by wrapping an inner
' ISAFObject taken from the connection, and forwards nearly every member to it. The first
' assignment of SAFConnect creates that inner object, makes this wrapper its parent and calls
' InitFields to build the field schema and base query. SAFConnect must therefore be set before any
' other member is used, because the others dereference mData. The wrapper answers a few attributes
' itself (index definitions, related-record insert, error info, size). It also captures validation
' error text and routes dotted field names to linked objects.
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' These attributes give the class no generated class interface and make ISAFObject its default, so
''' COM clients reach it only through ISAFObject members.
''' </summary>
<System.Runtime.InteropServices.ProgId("SPShipmentRow_NET.SPShipmentRow")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class SPShipmentRow
	Implements ISAFObject

	''' <summary>
	''' Connection assigned through SAFConnect; Execute and the SQLParams attribute use its Parent
	''' to create new parameter collections.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does all record work; it stays Nothing until SAFConnect is first assigned.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Only stored and returned by Parent; the inner object's Parent is this wrapper, not this
	''' value.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Set by IsValid when inner validation fails and returned through
	''' Attributes(ErrorDescription); a later successful validation does not clear it.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' No command is handled locally, so every name goes to mData.Execute. Because params is ByRef,
	''' a collection created here is handed back to the caller's variable.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

		If (params Is Nothing)
			params = mSAFConnect.Parent.newISAFParams
			' Example: Execute("X", Nothing, 42) creates a new collection with group "ID", item
			' "1" set to 42. With pID = 0 the collection stays empty, and when the caller passes
			' its own params, pID is ignored.
			If (pID <> 0) Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID 'Empty params
		End If

		' Only Case Else exists; a command handled by this type would go in a Case placed before
		' it.
		Select Case name

            Case Else
				Return mData.Execute(name, params)
        End Select

	End Function

	''' <summary>
	''' Clears the inner field list and rebuilds the whole schema, then sets the base query. It is
	''' called once, from the SAFConnect setter, after mData has its parent and connection. Each
	''' field is created with newField, configured, and appears in the schema only after flds.Add.
	''' </summary>
	Private Sub InitFields()
		Dim flds As ISAFFields
		Dim fld As ISAFField

		flds = mData.Fields
		flds.Clear()

		' Integer primary key, flagged as the ID field and reserved; the object links below match
		' on this column in their targets.
		fld = flds.newField()
        With fld
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.ID) = True
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .IndexType = IndexTypeEnum.Primary
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
        End With
        flds.Add(fld)

        ' Required character column limited to 10 characters.
        fld = flds.newField()
        With fld
            .Name = "TYPE"
            .FType = SAFDataType.SAFChar
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        ' Reserved integer with a linking index; SQLParams declares a matching named index for it.
        fld = flds.newField()
        With fld
            .Name = "SOURCEIDFIRST"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SORTNO"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        ' The quantity and amount columns from here on are Required, and SHIPPEDAMOUNT uses the
        ' currency type instead of double.
        fld = flds.newField()
        With fld
            .Name = "SHIPPEDQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SHIPPEDAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SHIPPEDALTQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "RESERVEQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "QUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "ALTQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.Required) = True
        End With
        flds.Add(fld)

        ' Hidden reserved key columns like this one hold the ID of a linked record; an object
        ' field further down names the column in LinkProperty.Value.
        fld = flds.newField()
        With fld
            .Name = "IDPDORDERROW"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDSDORDERROW"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDGRUNIT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDGRARTCOMPLETIONROW"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDSENDERSTORE"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDFIRST"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDSPSHIPMENT"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "IDDOC"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.Reserved) = True
            .Attributes(ISAFFieldAttributeEnum.Hidden) = True
            .IndexType = IndexTypeEnum.Linking
        End With
        flds.Add(fld)

        ' Read-only object link. LinkProperty pairs the target's ID with this row's IDPDORDERROW
        ' column, and LinkQuery selects the target by ID. For example, IDPDORDERROW = 17 relates
        ' this field to the PDORDERROW record whose ID is 17.
        fld = flds.newField()
        With fld
            .Name = "PDORDERROW"
            .FType = SAFDataType.SAFObject
            .LinkObject = "PDORDERROW"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPDORDERROW"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SDORDERROW"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SDORDERROW"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSDORDERROW"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "GRUNIT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRUNIT"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRUNIT"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "GRARTCOMPLETIONROW"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRARTCOMPLETIONROW"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTCOMPLETIONROW"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "DRSTORE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        flds.Add(fld)

        ' Same target type as DRSTORE but keyed by IDSENDERSTORE, so the two fields can refer to
        ' different store records.
        fld = flds.newField()
        With fld
            .Name = "SENDERSTORE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSENDERSTORE"
            End With
        End With
        flds.Add(fld)

        ' Link in the opposite direction: it selects SPSHIPMENTROW records whose IDFIRST equals
        ' this row's ID. It carries CascadeDelete and ForeignKey flags instead of ReadOnly, the
        ' only link in this list that does.
        fld = flds.newField()
        With fld
            .Name = "NEXT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SPSHIPMENTROW"
            .LinkAttributes = LinkAttributeEnum.CascadeDelete Or LinkAttributeEnum.ForeignKey
            .LinkQuery = "IDFIRST=<?>"
            With .LinkProperty
                .Name = "IDFIRST"
                .Value = "ID"
            End With
        End With
        flds.Add(fld)

        ' Counterpart of NEXT: it follows this row's IDFIRST back to the row whose ID it holds.
        fld = flds.newField()
        With fld
            .Name = "FIRST"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SPSHIPMENTROW"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDFIRST"
            End With
        End With
        flds.Add(fld)

        fld = flds.newField()
        With fld
            .Name = "SPSHIPMENT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SPSHIPMENT"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSPSHIPMENT"
            End With
        End With
        flds.Add(fld)

        ' Same target type as SPSHIPMENT but keyed by the separate IDDOC column.
        fld = flds.newField()
        With fld
            .Name = "DOC"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SPSHIPMENT"
            .LinkAttributes = LinkAttributeEnum.ReadOnly
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDOC"
            End With
        End With
        flds.Add(fld)

        ' The base query is set after the schema so it exists before Init; callers can replace it
        ' through the Query property.
        mData.Query = "SELECT * FROM SPSHIPMENTROW"

    End Sub

	''' <summary>
	''' Fixed type name reported for this object, independent of the inner object.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			Return "SPShipmentRow"
		End Get
	End Property

	''' <summary>
	''' Forwards to the inner object, so it needs SAFConnect to have been set first.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
      ISAFObject_AddNew = mData.AddNew()
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
      ISAFObject_Update = mData.Update()
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
	    ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
	    ISAFObject_Delete = mData.Delete
	End Function

	''' <summary>
	''' Offset and optional start position are passed through unchanged; the result is whatever the
	''' inner Move returns.
	''' </summary>
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
	    Return mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
	    Return mData.FirstRec()
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
	    Return mData.LastRec()
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
	    Return mData.PrevRec()
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
	    Return mData.NextRec()
	End Function

	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' The defaults (member query on, not deep, not local) apply when callers omit the arguments,
	''' and they are passed on as given.
	''' </summary>
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFrom) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	''' <summary>
	''' Replaces the inner field definitions, so the schema built by InitFields can be changed after
	''' initialization.
	''' </summary>
	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' Get forwards directly. Set picks one of three routes depending on the value's kind and
	''' whether the name contains a dot.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Reference values other than strings use the property setter, so object values take
			' this route even when the name contains a dot.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				mData.let_Attributes(ISAFObjectAttributeEnum.CascadeChanges, True)
				Dim propertyPos As Integer = InStr(1, pIndex, ".")
				Dim linkedObj As ISAFObject = mData.Field(Left(pIndex, propertyPos - 1))
				linkedObj.Field(Mid(pIndex, propertyPos + 1)) = Value
			Else
				' Strings and value types go through let_Field, the value-assignment form of the
				' inner Field property.
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property

	''' <summary>
	''' When inner validation fails, its error text is copied into mErrorDescription so
	''' Attributes(ErrorDescription) can return it. Once mData.IsValid is True, both remaining
	''' branches return True, so the result always equals the inner result.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim lValid As Boolean
			lValid = mData.IsValid
			If Not lValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription)
				ISAFObject_IsValid = False
			ElseIf mData.EOF Then
				ISAFObject_IsValid = True
			Else
				ISAFObject_IsValid = lValid
			End If
		End Get
    End Property


    ''' <summary>
    ''' Bookmark get and set go straight to the inner object, so bookmarks are only meaningful for
    ''' it.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Get answers several indices locally and forwards the rest. Set forwards every index, so
    ''' setting a locally answered index such as MaxSize or ErrorDescription does not change what
    ''' Get returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                    ' Builds a new collection on each call: a clustered index on IDSPShipment, the
                    ' primary key on ID, and one single-column index per linking column, each
                    ' named I_SPShipmentRow_<column> with the column under "Field_1". The eight
                    ' names match the fields given IndexTypeEnum.Linking in InitFields, so a new
                    ' linking field needs an entry here as well.
                    Case ISAFObjectAttributeEnum.SQLParams

                         Dim indexParams As SAFParamsTypeLib.ISAFParams
                         indexParams = mSAFConnect.Parent.newISAFParams
                         SAFServFunctions.ParamsValue(indexParams, "Clustered") = "IDSPShipment"
                         SAFServFunctions.ParamsValue(indexParams, "Primary") = "ID"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_SOURCEIDFIRST", "Field_1") = "SOURCEIDFIRST"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_SORTNO", "Field_1") = "SORTNO"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_IDPDORDERROW", "Field_1") = "IDPDORDERROW"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_IDSDORDERROW", "Field_1") = "IDSDORDERROW"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_IDGRARTCOMPLETIONROW", "Field_1") = "IDGRARTCOMPLETIONROW"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_IDFIRST", "Field_1") = "IDFIRST"
                         SAFServFunctions.ParamsValue(indexParams, "I_SPShipmentRow_IDDOC", "Field_1") = "IDDOC"

                         ISAFObject_Attributes = indexParams


                    ' Array with bounds (0, 2): one row of three items giving the type name, the
                    ' linking column IDFIRST and a False flag.
                    Case ISAFObjectAttributeEnum.InsertRelatedRecord
                         Dim linkedObjects(0, 2) As Object
                         linkedObjects(0, 0) = "SPShipmentRow"
                         linkedObjects(0, 1) = "IDFIRST"
                         linkedObjects(0, 2) = False
                         ISAFObject_Attributes = linkedObjects
                    Case ISAFObjectAttributeEnum.ErrorDescription
                         ISAFObject_Attributes = mErrorDescription
                    ' ErrorNumber and Access are answered with the Boolean False, not a number.
                    Case ISAFObjectAttributeEnum.ErrorNumber
                         ISAFObject_Attributes = False
                    Case ISAFObjectAttributeEnum.Access
                         ISAFObject_Attributes = False
                    ' Constant 125 returned for MaxSize, regardless of the inner object.
                    Case ISAFObjectAttributeEnum.MaxSize
                         ISAFObject_Attributes = 125
                    Case Else
                         ISAFObject_Attributes = mData.Attributes(index)
               End Select
          End Get
          Set(ByVal Value As Object)
               ' Mirrors the Field setter: object references use the property setter, and strings
               ' and value types use let_Attributes.
               If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                    mData.Attributes(index) = Value
               Else
                    mData.let_Attributes(index, Value)
               End If
          End Set
     End Property


    ''' <summary>
    ''' Tag is stored only on the inner object.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored connection; the setter builds the inner object the first time it runs.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            ' Only the first assignment creates and initializes mData. Later assignments replace
            ' mSAFConnect but leave the inner object with the connection it was given. Parent and
            ' SAFConnect are set on it before InitFields, which uses mData.Fields.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain stored reference; nothing here reads it or passes it on.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class

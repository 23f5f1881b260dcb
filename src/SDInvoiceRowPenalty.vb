' Exposes a COM-visible business object that implements the ISAFObject contract by forwarding
' almost every call to an inner object obtained from the connection. Setting SAFConnect is the
' required first step: on the first assignment it creates the inner object, makes this wrapper its
' parent and builds the field schema and base query through InitFields. Until then mData is
' Nothing, so any other member would fail. Only Execute, the setter of Field, IsValid and the
' getter of Attributes add their own logic. Everything else is a pass-through.
Option Compare Text

Imports System.Runtime.InteropServices
Imports SAFP = Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("SDInvoiceRowPenalty_NET.SDInvoiceRowPenalty")> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class SDInvoiceRowPenalty
  Implements SAFTypeLibNET.ISAFObject

  ''' <summary>
  ''' Connection set through the SAFConnect property. It supplies the inner object and the
  ''' parameter-set factory used by Execute and Attributes.
  ''' </summary>
  Private mSAFConnect As SAFTypeLibNET.ISAFConnect
  ''' <summary>
  ''' Inner object that holds the data and does the real work. It is created once, on the first
  ''' SAFConnect assignment, and is never replaced.
  ''' </summary>
  Private mData As SAFTypeLibNET.ISAFObject
  Private mParent As SAFTypeLibNET.ISAFObject
  ''' <summary>
  ''' Holds the last error text copied from the inner object when IsValid fails. The getter of
  ''' Attributes returns it for SAFErrDescr instead of asking the inner object.
  ''' </summary>
  Private mErrorDescription As String = ""

#Region "Metodi"

  ''' <summary>
  ''' Esegue un Metodo
  ''' </summary>
  ''' <param name="name">Nome del Metodo da eseguire</param>
  ''' <param name="params">Opzionale: Parametri del Metodo</param>
  ''' <param name="pID">Opzionale: ID del documento </param>
  ''' <returns>Dipende dal Metodo</returns>
  Private Function Execute(ByVal name As String, Optional ByRef params As SAFP.ISAFParams = Nothing, _
                   Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
    ' When the caller passes no parameter set, a new one is created from the connection. Because
    ' params is ByRef, a caller that passed a Nothing variable gets this new set back.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' A nonzero pID counts as True here, so pID = 0 adds no ID entry. Any other value is stored
      ' under the "ID" key.
      If pID Then ParamsValue(params, "ID", "1") = pID
    End If

    ' The document ID reaches the inner object only through params, because 0 is always passed as
    ' its pID.
    Execute = mData.Execute(name, params, 0)
  End Function
#End Region

  ''' <summary>
  ''' Defines the column schema on the inner object, then its base query. Called only from the
  ''' SAFConnect setter, after mData.SAFConnect has been assigned.
  ''' </summary>
  Private Sub InitFields()
    Dim fields As SAFTypeLibNET.ISAFFields = mData.Fields
    Dim field As SAFTypeLibNET.ISAFField

    ' Clearing first means a repeated call rebuilds the schema rather than appending duplicate
    ' fields.
    fields.Clear()
    '
    field = fields.newField
    ' ID is both the primary index and a clustered field, and is read-only. The Attributes getter
    ' reports the same ID as Clustered and Primary under SAFClusteredParams.
    With field
      .Name = "ID"
      .FType = SAFTypeLibNET.SAFDataType.SAFSingle
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFReadOnly) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFClustered) = True
      .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimary
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "SYS_FLAGS"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_I4
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFClustered) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "PENALTYPERCENT"
      .FType = SAFTypeLibNET.SAFDataType.SAFSingle
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "PAMOUNT"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "PAMOUNTBASE"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "PAMOUNTREF"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "INVPAMOUNT"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "INVPAMOUNTBASE"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "INVPAMOUNTREF"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "ENDPERIOD"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_STR
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "DUEAMOUNT"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "DUEAMOUNTBASE"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "DUEAMOUNTREF"
      .FType = SAFTypeLibNET.SAFDataType.SAFDataType_R8
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "DAYCOUNT"
      .FType = SAFTypeLibNET.SAFDataType.SAFLong
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "BEGINPERIOD"
      .FType = SAFTypeLibNET.SAFDataType.SAFDate
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "AMOUNT"
      .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "AMOUNTBASE"
      .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "AMOUNTREF"
      .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
    End With
    fields.Add(field)
    '
    field = fields.newField
    ' IDSDINVOICEROW and IDSOURCEDOC are the only non-empty fields, and both are placed on
    ' SAFSecondary1. They match the two index entries that Attributes returns.
    With field
      .Name = "IDSDINVOICEROW"
      .FType = SAFTypeLibNET.SAFDataType.SAFLong
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFNotEmpty) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
      .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFSecondary1
    End With
    fields.Add(field)
    '
    field = fields.newField
    With field
      .Name = "IDSOURCEDOC"
      .FType = SAFTypeLibNET.SAFDataType.SAFLong
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFNotEmpty) = True
      .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFProtected) = True
      .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFSecondary1
    End With
    fields.Add(field)
    '
    field = fields.newField
    ' This object-typed field links to an SDINVOICEROW object through LinkQuery "ID=<?>". The link
    ' property pairs that object's ID with this row's IDSDINVOICEROW value.
    With field
      .Name = "SDINVOICEROW"
      .FType = SAFTypeLibNET.SAFDataType.SAFObject
      .LinkObject = "SDINVOICEROW"
      .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLnkChild
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDSDINVOICEROW"
      End With
    End With
    fields.Add(field)
    '
    field = fields.newField
    ' Same link pattern, but to an SDINVOICE object, matching its IDREF against this row's
    ' IDSOURCEDOC.
    With field
      .Name = "SOURCEDOC"
      .FType = SAFTypeLibNET.SAFDataType.SAFObject
      .LinkObject = "SDINVOICE"
      .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLnkChild
      .LinkQuery = "IDREF=<?>"
      With .LinkProperty
        .Name = "IDREF"
        .Value = "IDSOURCEDOC"
      End With
    End With
    fields.Add(field)

    ' The base query is set only after every field exists, so it is in place before Init or
    ' Requery is called.
    mData.Query = "SELECT * FROM SDINVOICEROWPENALTY"

  End Sub

  ''' <summary>
  ''' The type name is a fixed string and does not depend on the inner object.
  ''' </summary>
  Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
    Get
      SAFType = "SDInvoiceRowPenalty"
    End Get
  End Property

  ''' <summary>
  ''' Init, the record-editing calls and the navigation calls from here on forward to the inner
  ''' object and return its result unchanged.
  ''' </summary>
  Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
    Init = mData.Init
  End Function

  Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
    AddNew = mData.AddNew
  End Function

  Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
    Update = mData.Update
  End Function

  Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
    CancelUpdate = mData.CancelUpdate()
  End Function

  Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
    Delete = mData.Delete
  End Function

  Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
    Move = mData.Move(off, start)
  End Function

  Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
    FirstRec = mData.FirstRec
  End Function

  Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
    LastRec = mData.LastRec
  End Function

  Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
    PrevRec = mData.PrevRec
  End Function

  Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
    NextRec = mData.NextRec
  End Function

  Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
    Get
      Count = mData.Count
    End Get
  End Property

  Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, _
                   Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
    Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFAll) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
    Find = mData.Find(vFind, direction)
  End Function

  Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
    ChangeStructure = mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
    Get
      LinkProperty = mData.LinkProperty
    End Get
  End Property

  Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
                   Optional ByVal fields As Object = Nothing, _
                   Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
    GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
    Get
      Fields = mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Get reads straight from the inner object. Set picks the assignment form by value kind and
  ''' supports one level of dotted child paths.
  ''' </summary>
  Private Property Field(ByVal pIndex As String) Implements SAFTypeLibNET.ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal value)
      ' Objects other than strings are assigned by reference. Strings and plain values take the
      ' value-assignment path below.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      Else
        ' A dot in the name means the field belongs to a linked child object, not to this one.
        If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
          ' The SAFCurrents attribute is switched on before the child field is read. The child
          ' then comes back through the inner object's Field getter.
          mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFCurrents) = True
          Dim vPoint As Integer
          Dim vChild As SAFTypeLibNET.ISAFObject
          ' The name is split at the first dot only. For "SOURCEDOC.X" the dot is at position 10,
          ' so Left gives "SOURCEDOC" and Mid gives "X". Any later dots are passed on to the child
          ' as they are.
          vPoint = InStr(1, pIndex, ".", CompareMethod.Binary)
          vChild = mData.Field(Left$(pIndex, vPoint - 1))
          vChild.Field(Mid(pIndex, vPoint + 1)) = value
        Else
          ' Plain values for fields of this object go through let_Field on the inner object.
          mData.let_Field(pIndex, value)
        End If
      End If
    End Set
  End Property

  Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
    Get
      Order = mData.Order
    End Get
    Set(ByVal value As String)
      mData.Order = value
    End Set
  End Property

  Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
    Get
      Filter = mData.Filter
    End Get
    Set(ByVal value As String)
      mData.Filter = value
    End Set
  End Property

  Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
    Get
      Query = mData.Query
    End Get
    Set(ByVal value As String)
      mData.Query = value
    End Set
  End Property

  Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
    Get
      BOF = mData.BOF
    End Get
  End Property

  Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
    Get
      EOF = mData.EOF
    End Get
  End Property

  ''' <summary>
  ''' A failed check copies the inner object's error text into mErrorDescription, so it can be read
  ''' later through Attributes(SAFErrDescr).
  ''' </summary>
  Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
    Get
      IsValid = mData.IsValid
      If Not IsValid Then
        mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrDescr))
        Return False
      End If
      ' At end of data the check reports success without asking again. Otherwise the inner
      ' object's IsValid is called a second time and that result is returned.
      If mData.EOF Then
        Return True
      End If
      IsValid = mData.IsValid
    End Get
  End Property

  Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Bookmark = mData.Bookmark
    End Get
    Set(ByVal value As Object)
      mData.Bookmark = value
    End Set
  End Property

  ''' <summary>
  ''' Four attributes are answered here and never reach the inner object. Every other index falls
  ''' through to mData.
  ''' </summary>
  Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
    Get
      Select Case index
        ' Builds a fresh parameter set on each call. It names ID as clustered and primary, and one
        ' index for each of IDSDINVOICEROW and IDSOURCEDOC, each with a single Field_1 entry.
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFClusteredParams
          Dim ret As SAFP.ISAFParams
          ret = mSAFConnect.Parent.newISAFParams
          ParamsValue(ret, "Clustered") = "ID"
          ParamsValue(ret, "Primary") = "ID"
          ParamsValue(ret, "I_SDInvoiceRowPenalty_IDSDINVOICEROW", "Field_1") = "IDSDINVOICEROW"
          ParamsValue(ret, "I_SDInvoiceRowPenalty_IDSOURCEDOC", "Field_1") = "IDSOURCEDOC"
          Return ret
        ' SAFErrDescr returns only the text saved by IsValid. Setting this attribute goes to the
        ' inner object and does not change what is returned here.
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrDescr
          Return mErrorDescription
        ' Both of these attributes are always reported as False, whatever the inner object holds.
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFComputeAmountsByHooks
          Return False
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFTraceability
          Return False
      End Select

      Attributes = mData.Attributes(index)
    End Get
    Set(ByVal value)
      ' Same object-versus-value split as the Field setter: objects other than strings by
      ' reference, anything else through let_Attributes.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
      End If
    End Set
  End Property

  Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
    Get
      Tag = mData.Tag
    End Get
    Set(ByVal value As Object)
      mData.Tag = value
    End Set
  End Property

  ''' <summary>
  ''' Only the first assignment creates and configures the inner object. Later assignments replace
  ''' mSAFConnect here but do not pass the new connection to mData.
  ''' </summary>
  Private Property SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
    Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
      mSAFConnect = value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        ' The inner object gets this wrapper as its parent and the connection before InitFields
        ' runs, so the field schema is built on a connected object.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
    Get
      Return mSAFConnect
    End Get
  End Property

  ''' <summary>
  ''' Stored only in this wrapper and not forwarded; the inner object's parent stays this wrapper.
  ''' </summary>
  Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal value As SAFTypeLibNET.ISAFObject)
      mParent = value
    End Set
  End Property

End Class

' Stand-in for the framework's type library (SAFTypeLibNET), which cannot be had. It declares the
' interfaces and enums as the business objects call them, and nothing more.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFTypeLibNET

    Public Interface ISAFObject
        ReadOnly Property SAFType As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(off As Integer, Optional start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count As Integer
        Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean
        Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty As ISAFProperty
        Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields As ISAFFields
        Default Property Field(pIndex As String) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        ReadOnly Property IsValid As Boolean
        Property Bookmark As Object
        Property Attributes(index As ISAFObjectAttributeEnum) As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
        Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        Function ExecuteSQL(sql As String, Optional mode As SQLExecuteEnum = 0) As Object
        Function GetUserOption(userID As Integer, section As String, name As String, Optional defaultValue As Object = Nothing, Optional refresh As Boolean = False) As Object
        Function GetOption(userID As Integer, section As String, name As String, Optional defaultValue As Object = Nothing, Optional refresh As Boolean = False) As Object
        Function GetAudit(userID As Integer, section As String, name As String, Optional defaultValue As Object = Nothing, Optional mask As Integer = 0) As Object
        Function WriteLog(action As LogActionEnum, objectName As String, objectID As Integer, text As String, Optional docNo As String = "", Optional docDate As Integer = 0) As Object
        Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing) As Object
        Property Attributes(index As ISAFConnectAttributeEnum) As Object
        Function GetISAFObjectImpl() As ISAFObject
    End Interface

    Public Interface ISAFServer
        Property Attributes(index As SAFServerAttributeEnum) As Object
        Function NewObject(name As String) As ISAFObject
        Function InitObject(name As String, Optional query As String = "", Optional filter As String = "", Optional order As String = "", Optional rsType As SAFRecordSetType = 0) As ISAFObject
        Function Translate(key As String, Optional fromLanguage As SAFLanguageEnum = 0, Optional toLanguage As SAFLanguageEnum = 0) As String
        Function newISAFParams() As ISAFParams
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(field As ISAFField)
        ReadOnly Property Count As Integer
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(index As ISAFFieldAttributeEnum) As Object
        Property IndexType As IndexTypeEnum
        Property LinkAttributes As LinkAttributeEnum
        Property LinkObject As String
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
        Property DefaultValue As Object
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFCallback
        Function MsgBox(id As Integer, text As String, Optional style As SAFMsgBoxStyle = 0, Optional title As String = "", Optional helpFile As String = "", Optional helpContext As Integer = 0) As SAFMsgBoxResult
        Function Notify(id As Integer, notification As enuSAFNotifies, text As String, value As Object) As Object
        Function InputBox(id As Integer, params As ISAFParams, Optional style As SAFMsgBoxStyle = 0, Optional title As String = "") As Boolean
    End Interface

    ''' <summary>Field types. The stand-in reads the kind from the range: 3 and 10-99 integer, 4, 5 and 100-199 real, 8 and 200-299 text, 300-399 date, 400-499 boolean, 500-599 link. 3, 4, 5 and 8 are the variant type codes of SAFDataType_I4, SAFSingle, SAFDataType_R8 and SAFDataType_STR.</summary>
    Public Enum SAFDataType
        SAFDataType_I4 = 3
        atInteger = 10
        atShort = 11
        [Integer] = 12
        SAFDataLong = 13
        SAFDataTypeInteger = 14
        SAFDataTypeLong = 15
        SAFDataType_UI1 = 16
        SAFDataType_UI2 = 17
        SafInteger = 18
        SAFLong = 19
        SAFLongType = 20
        SAFSmallType = 21
        SAFDataByte = 22
        saf_integer = 23
        saf_long = 24
        Number = 25
        SAFSingle = 4
        SAFDataType_R8 = 5
        atDouble = 100
        atFloat = 101
        atCurrency = 102
        Currency = 103
        Percent = 104
        Rate = 105
        SAFCurrency = 106
        SAFCurrencyType = 107
        SAFDataCurrency = 108
        SAFDataDecimal = 109
        SAFDataTypeCurrency = 110
        SAFDataTypeDecimal = 111
        SAFDataTypeDouble = 112
        SAFDataType_CY = 113
        SAFDouble = 114
        SAFFloatType = 115
        saf_double = 116
        SAFDataType_STR = 8
        atString = 200
        atText = 201
        atGuid = 202
        Memo = 203
        SAFChar = 204
        SAFDataMemo = 205
        SAFDataText = 206
        SAFDataTypeGUID = 207
        SAFDataTypeMemo = 208
        SAFDataTypeString = 209
        SAFDataType_STR_ALL = 210
        SafString = 211
        SAFStringType = 212
        SAFTextType = 213
        saftxt = 214
        safVarchar = 215
        TextClob = 216
        saf_string = 217
        SafVariant = 218
        SAFArray = 219
        saf_list = 220
        atDateTime = 300
        SAFDataDate = 301
        SAFDataTypeDate = 302
        SAFDate = 303
        SAFDateTime = 304
        SAFDateType = 305
        SafDBDate = 306
        saf_date = 307
        atBoolean = 400
        SafBit = 401
        SAFBoolean = 402
        SAFDataTypeBoolean = 403
        SAFDataType_BOOL = 404
        saflog = 405
        atObject = 500
        [Object] = 501
        SAFDataObject = 502
        SAFDataTypeLink = 503
        SAFDataType_OBJECT = 504
        SafLinkID = 505
        SAFLinkObject = 506
        SAFLinkType = 507
        SAFObject = 508
        saf_object = 509
    End Enum

    ''' <summary>Object attributes. Names the classes use for the same slot share a value: 1 the index definitions, 2 the error text, 3 record is new, 4 table name, 5 table query, 6 move to the previous row, 7 move to the next row. Every other name has its own value.</summary>
    Public Enum ISAFObjectAttributeEnum
        SAFChildInfos = 1
        ISAFObjectAttributeEnum_Access = 1
        SAFIndexes = 1
        ISAFObjectOrderInfo = 1
        SAFClusteredParams = 1
        ClusteredKeys = 1
        SAFObjectAttributeVIRTUALTABLEDEFINITION = 1
        saf_NaturalOrder = 1
        safObjLinkInfo = 1
        SAFClustered = 1
        SQLParams = 1
        SAFAttr_StructureXML = 1
        SAFObjectAttrErrorDescription = 2
        SAFObjectLastMessage = 2
        ISAFObjectAttributeEnum_Err_Description = 2
        SAFErrorDescription = 2
        ISAFObjectErrDescription = 2
        SAFErrDescr = 2
        ErrorDescription = 2
        SAFObjectAttributeLASTERROR = 2
        saf_ErrorString = 2
        safObjErrorDescription = 2
        SAFAttr_ErrorDescription = 2
        IsNew = 3
        SAFIsAdded = 3
        SAFObjectAttrModifyFlags = 3
        atObjectName = 4
        SAFTableName = 4
        TableName = 4
        atQueryString = 5
        SAFTableQuery = 5
        Query = 5
        ISAFObjectAttributeEnum_MoveFirst = 6
        ISAFObjectPrev = 6
        SAFObjectAttributeMOVEPREVROW = 6
        ISAFObjectAttributeEnum_MoveLast = 7
        ISAFObjectNext = 7
        SAFObjectAttributeMOVENEXTROW = 7
        Access = 10
        CascadeChanges = 11
        ErrorNumber = 12
        HelpContextID = 13
        InsertRelatedRecord = 14
        InUpdate = 15
        ISAFObjectAttributeEnum_Correct = 16
        ISAFObjectAttributeEnum_ImpliedUpdate = 17
        ISAFObjectAttributeEnum_LinkedObjects = 18
        ISAFObjectAttributeEnum_SAFDataType = 19
        ISAFObjectAttributeEnum_SupportMoveRow = 20
        ISAFObjectAttributeEnum_Update = 21
        ISAFObjectChildrenInfo = 22
        ISAFObjectIgnoreRequired = 23
        ISAFObjectSAFTypeCode = 24
        ISAFObjectStrict = 25
        ISAFObjectSupportBeforeAfterUpdate = 26
        ISAFObjectVisible = 27
        IsDirty = 28
        IsReadOnly = 29
        IsVirtual = 30
        MaxSize = 31
        ReferencingObjects = 32
        saf_AllowDelete = 33
        saf_AllowWrite = 34
        saf_BinarySort = 35
        saf_VersionNumber = 36
        SAFAttr_ExecuteMode = 37
        SAFAttr_IsChanged = 38
        SAFAttr_IsModified = 39
        SAFAttr_NamesPropertySequence = 40
        safAvailableAttributes = 41
        SAFChildsRelations = 42
        SAFComputeAmountsByHooks = 43
        SAFCurrents = 44
        SAFDependentTables = 45
        safIsAddchangeSource = 46
        safIsAddchangeTarget = 47
        SAFIsDocument = 48
        SAFIsEditable = 49
        SAFIsEditing = 50
        SAFIsModified = 51
        SAFIsReadOnly = 52
        safObjAddNewDisabled = 53
        SAFObjectAttributeCANRESTRUCTURE = 54
        SAFObjectAttributeCONTEXTID = 55
        SAFObjectAttributeDONTSYNCHRONIZE = 56
        SAFObjectAttributeHOLDCHANGES = 57
        SAFObjectAttributeINAUSESTEMPTABLE = 58
        SAFObjectAttributeLINKEDFILTER = 59
        SAFObjectAttrUpdateOK = 60
        SAFObjectClass = 61
        safObjLocked = 62
        safObjModule = 63
        safObjPath = 64
        SAFPageSize = 65
        safRelationMaps = 66
        SAFSortOrder = 67
        safTargetSelf = 68
        SAFTraceability = 69
    End Enum

    ''' <summary>Bit flags, so that the sums the classes pass stay apart.</summary>
    Public Enum SQLExecuteEnum
        SQLExecute = 1
        SQLExecuteDefault = 2
        sqlDefault = 4
        SQLCommitExecute = 8
        SQLDirect = 16
        SQLNoCursor = 32
        SQLNoMessages = 64
        SQLExecuteIgnoreErrors = 128
    End Enum

    ''' <summary>Bit flags, so that the sums the classes pass stay apart.</summary>
    Public Enum SAFMsgBoxStyle
        Exclamation = 1
        OkCancel = 2
        SAFExclamationMsgBox = 4
        SAFIconExclamation = 8
        SAFQuestionMsgBox = 16
        safYesNo = 32
        SAFYesNoMsgBox = 64
        SAF_MsgBox_Exclamation = 128
    End Enum

    ''' <summary>Field attributes.</summary>
    Public Enum ISAFFieldAttributeEnum
        atHasDefault = 1
        atIdentity = 2
        atKeyField = 3
        atNotNull = 4
        atNullable = 5
        atOwnProperty = 6
        atRequired = 7
        Consistency = 8
        DocumentKey = 9
        Hidden = 10
        ID = 11
        Index = 12
        ISAFFieldAttributeEnum_ForeignKey = 13
        ISAFFieldAttributeEnum_Hidden = 14
        ISAFFieldAttributeEnum_PrimaryKey = 15
        ISAFFieldAttributeEnum_Required = 16
        ISAFFieldAttributeEnum_Virtual = 17
        ISAFFieldCalculated = 18
        ISAFFieldPrimaryKey = 19
        ISAFFieldRefClustered = 20
        ISAFFieldRefDependent = 21
        ISAFFieldRequiredEntry = 22
        Key = 23
        NoCopy = 24
        NoEdit = 25
        NSearch = 26
        OneToOneKey = 27
        Required = 28
        Reserved = 29
        saf_binary = 30
        saf_DontReplicate = 31
        saf_Primary = 32
        saf_ReadOnly = 33
        saf_Writable = 34
        SAFClustered = 35
        SAFFieldAllowNull = 36
        SAFFieldAttributeINACUSTOMIZEDFIELD = 37
        SAFFieldAttributeINADESCRIPTIONFIELD = 38
        SAFFieldAttributeINAIDENTITYFIELD = 39
        SAFFieldAttributeINAKEYFIELD = 40
        SAFFieldAttributeINAMANDATORY = 41
        SAFFieldDynamicSize = 42
        SAFFieldForeignKey = 43
        SAFFieldInherited = 44
        SAFFieldIsFilterParam = 45
        SAFFieldMasterLink = 46
        SAFFieldNoModify = 47
        SAFFieldNotNull = 48
        SAFFieldNoTransmit = 49
        SAFFieldPrimaryKey = 50
        SAFFieldReadOnly = 51
        SAFFieldUnicode = 52
        safFldForeignKey = 53
        safFldNullable = 54
        safFldPreCalculated = 55
        safFldPrimaryKey = 56
        safFldSystem = 57
        safHidden = 58
        safInvisible = 59
        SAFNotEmpty = 60
        safNotNull = 61
        safNullable = 62
        SAFProtected = 63
        SAFReadOnly = 64
        Trim = 65
    End Enum

    ''' <summary>Index types of a field.</summary>
    Public Enum IndexTypeEnum
        BasicIndex = 1
        CustomIndex = 2
        itIndex = 3
        itPrimaryIndex = 4
        Linking = 5
        NotUniqueIndex = 6
        Primary = 7
        saf_clustered = 8
        saf_non_clustered = 9
        SAFIdxNonClustered = 10
        SAFIdxSistem = 11
        safIndex = 12
        SAFIndexed = 13
        SAFIndexNormal = 14
        SAFIndexPrimary = 15
        SAFIndexTypeEnum_Index = 16
        SAFIndexTypeEnum_Primary = 17
        safKey = 18
        safNonClusteredIndexType = 19
        SAFPrimary = 20
        safPrimaryIndexType = 21
        SAFSecondary1 = 22
        SAFUniqueIndex = 23
        UniqueIndex = 24
    End Enum

    ''' <summary>Link attributes of a link field.</summary>
    Public Enum LinkAttributeEnum
        CascadeDelete = 1
        ForeignKey = 2
        laCanAddChild = 3
        laDirect = 4
        LAMANYTOONE = 5
        LAMEMBERFUNCTION = 6
        laOriginal_SQL = 7
        laParent = 8
        laReverse = 9
        LinkAttributeEnum_LNK_ATTR_ALINK = 10
        LinkAttributeEnum_LNK_ATTR_COLLECTION = 11
        LinkAttributeEnum_LNK_ATTR_PARENT = 12
        LinkAttributeEnum_LNK_ATTR_READONLY = 13
        [ReadOnly] = 14
        saf_ReadMemberObject = 15
        safAttrNoInit = 16
        SAFLinkAttr_CustomQuery = 17
        SAFLinkCascadeDelete = 18
        SAFLinkCascadeUpdate = 19
        SAFLinkCascading = 20
        SAFLinkManyToOne = 21
        SAFLinkOneToMany = 22
        SAFLinkOneToOne = 23
        SAFLinkQueryOnLoadUpd = 24
        safListAscending = 25
        safListAssociated = 26
        safListDefault = 27
        safLnkAttrToOneEmbed = 28
        SAFLnkChild = 29
    End Enum

    ''' <summary>Languages passed to Translate.</summary>
    Public Enum SAFLanguageEnum
        Base = 1
        Current = 2
        Langs = 3
        Langu = 4
        LanguageSAF = 5
        LanguageUser = 6
        lngCompanyDefault = 7
        lngCurrentUser = 8
        SAF_Language_DES = 9
        SAF_Language_ENU = 10
        SAFEngLanguage = 11
        safLanguage = 12
        SAFLanguageDefault = 13
        SAFLanguageEnum_CurrentThreadLanguage = 14
        SAFLanguageEnum_Enu = 15
        SAFLanguageLocal = 16
        safLngNeutral = 17
        SAFLocalLanguage = 18
    End Enum

    ''' <summary>Record set types passed to InitObject.</summary>
    Public Enum SAFRecordSetType
        Dynaset = 1
        FastForwardOnly = 2
        Forward = 3
        saf_rs_Volatile = 4
        safDataSetSnapshot = 5
        safDynaset = 6
        SAFFixedParamsQuerryRS = 7
        safForwardOnlyReadOnly = 8
        SAFOpenForwardOnlyRS = 9
        SAFRecordSetTypeDisconnectedClientSide = 10
        SAFRecordSetTypeReadOnly = 11
        SAFStatic = 12
    End Enum

    ''' <summary>Notifications sent to the callback.</summary>
    Public Enum enuSAFNotifies
        SAFAddProgress = 1
        SAFEndProgress = 2
        SAFNProcessBeg = 3
        SAFNProcessChg = 4
        SAFNProcessEnd = 5
        SAFStartProgress = 6
    End Enum

    ''' <summary>Answers of the callback's MsgBox; the "No" names share one value.</summary>
    Public Enum SAFMsgBoxResult
        safNo = 1
        SAFNoMsgBoxResult = 1
        SAFYesMsgBoxResult = 2
    End Enum

    ''' <summary>Server attributes.</summary>
    Public Enum SAFServerAttributeEnum
        SAF_CustomizeMD_Mode = 1
        SAF_Debug_Mode = 2
        SAFServerAttrLicIsTalvazo = 3
        SAFServerAttrLicSDOK = 4
    End Enum

    ''' <summary>Connection attributes.</summary>
    Public Enum ISAFConnectAttributeEnum
        SAFConnectComm = 1
    End Enum

    ''' <summary>Log actions.</summary>
    Public Enum LogActionEnum
        LogDocCreateUpdate = 1
    End Enum

    ''' <summary>Dynamic property flag, set as an object attribute.</summary>
    Public Enum SAFDynamicPropertyEnum
        SAFDynamicProperty = 1000
    End Enum

    ''' <summary>Find directions. Every name is a default of Find's direction, which must equal the interface's default, 0.</summary>
    Public Enum SAFFindDirectionEnum
        SAFFindDirectionEnum_Next = 0
        SAFFindForward = 0
        SAFAll = 0
        FindForward = 0
        SAFFindDirectionAUTO = 0
        saf_NextRec = 0
        safFindFirst = 0
        safFindBestMatch = 0
        SAFFindFrom = 0
    End Enum
End Namespace


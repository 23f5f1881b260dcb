' Wraps an inner ISAFObject (mData) and exposes it to COM through the ISAFObject interface only,
' as ClassInterfaceType.None publishes no class interface of its own. Assigning SAFConnect must
' come first: on the first assignment it creates mData from the connection, points it back at this
' wrapper and builds its field list with InitFields, and until then every member that touches
' mData fails. Most members then forward straight to mData. The exceptions are Execute, which runs
' AfterUpdate and MakeReport here and passes other commands on; Update; the Field setter, which
' resolves dotted paths; IsValid; and some Attributes reads answered locally. Option Compare Text
' makes string comparisons here case-insensitive, including the command names matched in Execute.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("SPTurnover_NET.SPTurnover")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class SPTurnover
    Implements ISAFObject
    ''' <summary>
    ''' Connection held for the wrapper's life; it supplies the inner object, new parameter sets
    ''' and, through its Parent, the factory AfterUpdate uses.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that does the real work: record storage, navigation, querying and most
    ''' attributes. It is Nothing until SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent as reported through ISAFObject.Parent. It is separate from mData.Parent, which is
    ''' this wrapper itself.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text copied from mData when IsValid finds it invalid, and returned by
    ''' Attributes(SAFAttr_ErrorDescription). Starts empty and is only written on failure, so a
    ''' later successful check keeps the previous message.
    ''' </summary>
    Private mErrorDescription As String = ""

    Public Function MakeReport(ByRef Params As ISAFParams) As Object

    End Function

    ''' <summary>
    ''' Opens a second, static instance of this same SAF type, narrowed to one ID taken from
    ''' pParams. If FillCodes accepts that instance, its ID is written back into pParams as
    ''' "ReturnID" for the caller to read from the same params object.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object

        Dim obj As ISAFObject

        ' The query text is built by concatenation. An ID parameter of 42 gives "ID=42".
        ' ISAFObject_SAFType supplies "SPTurnover", so the lookup always targets this object type
        ' rather than a hard-coded name elsewhere.
        obj = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "ID=" & CStr(ParamsValue(pParams, "ID", "1")), "", SAFRecordSetType.SAFStatic)

        ' ReturnID is set only when FillCodes returns True; otherwise pParams is left without it.
        If SAFServFunctions.FillCodes(obj) Then
            ParamsValue(pParams, "ReturnID") = obj.Field("ID")
        End If

        ' Drops the temporary instance so it is not held past this call.
        obj = Nothing

    End Function

    ''' <summary>
    ''' Entry point for named commands from COM callers, since AfterUpdate and MakeReport are
    ''' reached this way under ClassInterfaceType.None. Because params is ByRef, a parameter set
    ''' created here replaces the caller's Nothing, so the caller can read outputs such as ReturnID
    ''' afterwards.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            ' A fresh parameter set is made only when none was passed; a supplied set is used as
            ' is, and pID is then ignored.
            params = mSAFConnect.Parent.newISAFParams
            ' Writes with the same key and third argument that AfterUpdate reads with.
            ' Execute("AfterUpdate", Nothing, 7) therefore yields the query "ID=7". With pID = 0
            ' no ID is stored at all.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If

        With Me
            ' Under Option Compare Text, "afterupdate" or "MAKEREPORT" also select these branches.
            Select Case name
                Case "AfterUpdate"
                    ISAFObject_Execute = .AfterUpdate(params)
                Case "MakeReport"
                    ISAFObject_Execute = .MakeReport(params)
                Case Else
                    ' Any other command goes to mData with pID 0, because an ID given here has
                    ' already been moved into params above.
                    ISAFObject_Execute = mData.Execute(name, params, 0)
            End Select
        End With
    End Function

    ''' <summary>
    ''' Rebuilds mData's field list from scratch and then sets its base query. It is called only
    ''' from the SAFConnect setter, right after mData is created and bound. Fields are added in the
    ''' order written, so inserting a field shifts the position of every later one.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first means a repeated call rebuilds the list instead of appending
            ' duplicate names.
            .Clear()
            Dim lField As ISAFField
            ' Create and add new elements   

            lField = .newField
            With lField

                ' ID is the primary key, is not editable and carries the system index type.
                ' Attributes(SAFAttr_StructureXML) also reports ID as clustered and primary, so
                ' renaming it means changing both places.
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoModify) = True
                .IndexType = IndexTypeEnum.SAFIdxSistem
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' SYS_FLAGS is a non-editable long integer and is not marked as a filter
                ' parameter.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoModify) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' From here most fields carry SAFFieldIsFilterParam. The AREGISTER1CODES to
                ' AREGISTER5CODES and BREGISTER1CODES to BREGISTER5CODES runs are array-valued
                ' code lists, one per register slot.
                .Name = "AREGISTER1CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AREGISTER2CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AREGISTER3CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AREGISTER4CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AREGISTER5CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ARTICLECODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BREGISTER1CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BREGISTER2CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BREGISTER3CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BREGISTER4CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BREGISTER5CODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "COMPANYCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' One of two boolean filter switches. The other is SHOWNULLFLOWS further down.
                .Name = "COUNTADVANCEINVOICES"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' DEALDATEBEGIN and DEALDATEEND form one date range; DOCBEGDATE and DOCENDDATE
                ' below form a second. Both ends of each are separate date-time fields.
                .Name = "DEALDATEBEGIN"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DEALDATEEND"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DEPARTMENTCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DOCBEGDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DOCENDDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Many dimensions come as a triple of filter fields: …CATIDS (array), …CTGR
                ' (variable-length text) and …IDS (array). Adding a dimension means adding all
                ' three names in that form.
                .Name = "DRSTORECATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DRSTORECTGR"
                .FType = SAFDataType.SAFVarChar
                ' Every …CTGR text field is declared with size 127 and SAFFieldDynamicSize;
                ' CurrencyMode below is fixed at 10 and lacks the dynamic flag.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DRSTOREIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "EMPLOYEECODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "EREMPLOYEECTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "EREMPLOYEEIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' GAREGISTER1 to GAREGISTER5 and GBREGISTER1 to GBREGISTER5 each get the
                ' CATIDS/CTGR/IDS triple, giving thirty fields across these two runs.
                .Name = "GAREGISTER1CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER1CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER1IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER2CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER2CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER2IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER3CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER3CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER3IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER4CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER4CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER4IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER5CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER5CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER5IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER1CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER1CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER1IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER2CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER2CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER2IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER3CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER3CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER3IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER4CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER4CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER4IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER5CATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER5CTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER5IDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' The GR… dimensions (article, company, department, project) repeat the same
                ' triple. GRTAXIDS below is the exception, an array on its own with no CATIDS or
                ' CTGR partner.
                .Name = "GRARTICLECATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRARTICLECTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRCOMPANYCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRCOMPANYCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRCOMPANYIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRDEPARTMENTCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRDEPARTMENTCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRPROJECTCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRPROJECTCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRPROJECTIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRTAXIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Partner, seller and worker combine the triple with a …CODES array, so each has
                ' four filter fields.
                .Name = "PARTNERCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "PARTNERCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "PARTNERCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "PARTNERIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "PROJECTCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SALESACCOUNTCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SALESACCOUNTCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SALESACCOUNTIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SELLERCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SELLERCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SELLERCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SELLERIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SHOWNULLFLOWS"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "STORECODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TAXCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' TOPRECORDS is the only integer filter parameter.
                .Name = "TOPRECORDS"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WORKERCATIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WORKERCODES"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WORKERCTGR"
                .FType = SAFDataType.SAFVarChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldDynamicSize) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WORKERIDS"
                .FType = SAFDataType.SAFArray
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' IDSAFUSER is marked no-modify and no-transmit and is not a filter parameter. It
                ' holds the key that the SAFUSER link field at the end of this list refers to by
                ' name.
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoModify) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoTransmit) = True

            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Same attributes as IDSAFUSER; it is the key field named by the GRARTICLECAT link
                ' below.
                .Name = "IDGRARTICLECAT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoModify) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoTransmit) = True

            End With
            .Add(lField)

            lField = .newField
            With lField
                ' IDSAFShortCut and IDSAFForms are hidden, non-editable integers that also get a
                ' non-clustered index type, unlike the other ID-holding fields.
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoModify) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoTransmit) = True
                .IndexType = IndexTypeEnum.SAFIdxNonClustered
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoModify) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNoTransmit) = True
                .IndexType = IndexTypeEnum.SAFIdxNonClustered
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' CurrencyMode is a short text filter parameter limited to 10 characters.
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFVarChar
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilterParam) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SAFUSER"
                ' A link-object field to SAFUSER using a custom query "ID=<?>". Its LinkProperty
                ' pairs the linked object's ID with this object's IDSAFUSER field, so renaming
                ' either field breaks the link.
                .FType = SAFDataType.SAFLinkObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttr_CustomQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRARTICLECAT"
                ' Built the same way as the SAFUSER link, but tied to GRARTICLECAT through
                ' IDGRARTICLECAT.
                .FType = SAFDataType.SAFLinkObject
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttr_CustomQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLECAT"
                End With
            End With
            .Add(lField)
        End With
        ' The base query is set only after the field list is complete. It selects every column of
        ' SPTURNOVER, so the table, not this list, decides which columns a query returns.
        mData.Query = "SELECT * FROM SPTURNOVER"

    End Sub
    ''' <summary>
    ''' The type name that AfterUpdate passes to InitObject, so it must match the name the
    ''' connection's factory resolves to this object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "SPTurnover"
        End Get
    End Property

    ''' <summary>
    ''' From here most members return exactly what mData returns. Only Update, the Field setter,
    ''' IsValid and the Attributes getter add behaviour of their own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs on mData before the write, so anything it changes in the current
        ' record is part of what Update saves.
        CheckIDFields(mData)
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' start is passed through untouched, including Nothing when the caller leaves it out.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)

    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Defaults pass straight through: rows = -1 and start, fields = Nothing, with bookmarks
    ''' included.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter takes pIndex as a plain field name; only the setter below understands dotted
    ''' paths.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Object values other than strings are assigned directly, even if pIndex has a dot.
            ' String is excluded because IsReference is True for strings too, and strings must
            ' reach the dotted-path branch.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the path. "SAFUSER.NAME" gives lPos = 8, so the field
                ' "SAFUSER" is taken from mData and its sub-field "NAME" is set. "A.B.C" would
                ' pass "B.C" unchanged to the field named "A".
                If InStr(1, pIndex, ".") > 0 Then
                    ' mData is switched to execute mode before the nested write, and nothing in
                    ' this setter switches it back.
                    mData.Attributes(ISAFObjectAttributeEnum.SAFAttr_ExecuteMode) = True
                    Dim lPos As Integer = InStr(1, pIndex, ".")
                    ' CType to ISAFObject throws InvalidCastException when the named field does
                    ' not hold such an object. If the field holds Nothing, the .Field call fails
                    ' with a null reference instead.
                    With CType(mData.Field(Left(pIndex, lPos - 1)), ISAFObject)
                        .Field(Mid(pIndex, lPos + 1)) = value
                    End With
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
    ''' Reading this property has a side effect: when mData reports invalid, its error description
    ''' is copied into mErrorDescription so that Attributes can return it later.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFAttr_ErrorDescription)
            Else
                If mData.EOF Then
                    ISAFObject_IsValid = True
                End If
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Several attributes are answered here instead of by mData, so changing how mData handles
    ''' those indexes has no effect through this wrapper.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFAttr_StructureXML
                    ' Each read builds a new parameter set naming ID as both clustered and primary
                    ' key, matching the ID field declared in InitFields.
                    Dim lParams As ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"
                    ISAFObject_Attributes = lParams
                Case ISAFObjectAttributeEnum.SAFAttr_ErrorDescription
                    ' Returns the text kept by IsValid, not mData's current error attribute, so it
                    ' stays empty until IsValid has seen a failure.
                    ISAFObject_Attributes = Me.mErrorDescription
                Case ISAFObjectAttributeEnum.SAFAttr_IsChanged
                    ' Both change flags always read False here, whatever edits mData holds.
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFAttr_IsModified
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFAttr_NamesPropertySequence
                    ' A fixed value returned without consulting mData.
                    ISAFObject_Attributes = 3118

                Case Else
                    ' All other attribute indexes, including SAFAttr_ExecuteMode set by the Field
                    ' setter, are read from mData.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(value As Object)
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on mData, so it lives with the inner object.
    ''' </summary>
    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The connection is replaced on every assignment, but mData is built only on the
            ' first. A later assignment leaves mData bound to the original connection and its
            ' fields are not rebuilt.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner object comes from the connection, so no other member works until
                ' SAFConnect has been set at least once.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are set on mData before InitFields, so the field list is
                ' built on an object that already points back to this wrapper and is bound to the
                ' connection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This stores the caller-assigned parent in mParent and returns it unchanged. AfterUpdate and
    ''' Execute use mSAFConnect.Parent instead, which is a different object path.
    ''' </summary>
    Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class

' Wraps a generic SAF data object in a COM-visible class registered as the SPOrder type, defining
' its field layout and adding a few custom behaviours on top. Setting SAFConnect must come first:
' it gets the inner object from the connection, points that object's Parent back at this wrapper,
' and builds its fields and base query through InitFields. Most ISAFObject members then forward
' straight to that inner object. Execute routes AfterUpdate and MakeReport to local methods and
' passes every other name through. The Field setter adds dotted-path assignment into linked
' objects, and IsValid and Attributes share mErrorDescription so a failed validation's message can
' be read back.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
''' <summary>
''' Exposed to COM under the ProgId SPOrder_NET.SPOrder. ClassInterfaceType.None means no class
''' interface is generated, so COM clients reach the object only through ISAFObject, which
''' ComDefaultInterface names as the default. Besides AfterUpdate and MakeReport, the members
''' callers reach are ISAFObject implementations.
''' </summary>
<System.Runtime.InteropServices.ProgId("SPOrder_NET.SPOrder")> <System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> <System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class SPOrder
    Implements ISAFObject

    ''' <summary>
    ''' Connection handed in through the SAFConnect setter. AfterUpdate, Execute and the LinkInfo
    ''' attribute use its Parent to build objects and parameter sets, so they fail with a null
    ''' reference until it is set.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object from mSAFConnect.GetISAFObjectImpl that holds the records and does the real
    ''' work. It is created once, on the first SAFConnect assignment, and is Nothing before that, so
    ''' any forwarding member called earlier throws.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Parent assigned by whoever owns this wrapper. It is kept only for the Parent property and
    ''' never given to mData, whose Parent is this wrapper itself.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Last validation message copied from mData when IsValid fails. The Attributes getter returns
    ''' it for safObjErrorDescription instead of asking mData; it starts as an empty string.
    ''' </summary>
    Private mErrorDescription As String = ""

    Public Function MakeReport(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object

    End Function

    ''' <summary>
    ''' Reloads the record as a fresh SPOrder object and, when FillCodes returns True, writes its ID
    ''' back into the ReturnID entry of pParams. The record is found by a filter built from the ID
    ''' entry, so an ID of 42 gives the filter ID=42. It is reached directly or through Execute with
    ''' the name AfterUpdate. The function has no Return, so its Object result is Nothing in every
    ''' case.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        Dim reportRecord As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        ' InitObject is called on the connection's Parent, not on mData, so the record is loaded
        ' separately from this wrapper's own cursor, filter and order.
        reportRecord = mSAFConnect.Parent.InitObject("SPOrder", , "ID=" & CStr(ParamsValue(pParams, "ID", "1")))
        ' ReturnID is written only when FillCodes returns True; otherwise pParams keeps whatever
        ' ReturnID entry it already had, if any.
        If FillCodes(reportRecord) Then
            ParamsValue(pParams, "ReturnID") = reportRecord.Field("ID")
        End If
        reportRecord = Nothing

    End Function

    ''' <summary>
    ''' Implements ISAFObject.Execute, so callers reach it by name through the interface even though
    ''' it is Private here. Because params is ByRef, a params object created below is also handed
    ''' back to the caller's variable.
    ''' </summary>
    Private Function ExecuteSAFObjectMethod(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        'create empty params or change the ID if necessary
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' An Integer used as a condition is True for any non-zero value. So pID = 42 stores ID
            ' 42, while the default 0 stores nothing and leaves the new params without an ID
            ' entry.
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes these Case matches case-insensitive, so afterupdate or
        ' AFTERUPDATE also reach the local handler.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
                'Add here runtime methods which will be passed to client with PackObject 
            Case "MakeReport"
                Return MakeReport(params)
            Case Else
                ' Every other name goes to the inner object's Execute with the same params, so its
                ' result and any failure come straight from mData.
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the record layout on mData from scratch and sets its base query. It is called from
    ''' the SAFConnect setter right after mData is created, because it reads mData.Fields. Each
    ''' field follows three steps: take a field from newField, set its name, type, size and
    ''' attributes in the With block, then Add it. ID, SYS_FLAGS and the three IDSAF integers carry
    ''' the system attribute. All other fields except the SAFUSER link are flagged
    ''' safFldPreCalculated.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As Mellaria.SAF.SAFTypeLibNET.ISAFFields
        Dim field As Mellaria.SAF.SAFTypeLibNET.ISAFField

        ' Initializes the fields for SAFObject in case we don't derive from an
        ' object defined in a SAFMMO.XML.
        fields = mData.Fields
        ' Clear runs first so the layout is exactly the list below, whatever fields the object
        ' from GetISAFObjectImpl came with.
        fields.Clear()
        ' The field variable is reassigned from newField before every block, so each With
        ' configures the field about to be added, not the one just added.
        field = fields.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.SafInteger
            ' ID is the only field marked as primary key and given the primary index. The LinkInfo
            ' attribute and the ID= filter in AfterUpdate both rely on this column.
            .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.safFldSystem) = True
            .IndexType = IndexTypeEnum.safPrimaryIndexType
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is a system long with no other attributes and, unlike ID, gets no index.
            .FType = SAFDataType.SafLong
            .Attributes(ISAFFieldAttributeEnum.safFldSystem) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            ' First of the precalculated fields. The IDS, CODES and CATIDS fields throughout are
            ' declared SafVariant rather than a fixed scalar type, while each matching CTGR field
            ' is a string.
            .Name = "WORKERIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "WORKERCTGR"
            .FType = SAFDataType.SafString
            ' The CTGR fields are the only ones marked nullable, and all of them use size 127;
            ' changing one group without the others breaks that uniformity.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "WORKERCODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "WORKERCATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "TOPRECORDS"
            ' TOPRECORDS is an integer and SHOWFINISHEDORDERS below is a bit; they are the only
            ' precalculated fields of those types.
            .FType = SAFDataType.SafInteger
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "STORECODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SHOWFINISHEDORDERS"
            .FType = SAFDataType.SafBit
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SELLERIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SELLERCTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SELLERCODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "SELLERCATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "PROJECTCODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "PARTNERIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "PARTNERCTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "PARTNERCODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "PARTNERCATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            ' The GR, GB and GA groups repeat the IDS, CTGR, CATIDS pattern. GBREGISTER and
            ' GAREGISTER run from 5 down to 1, and matching BREGISTER and AREGISTER CODES fields
            ' appear further down in the same descending order.
            .Name = "GRPROJECTIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRPROJECTCTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRPROJECTCATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRDEPARTMENTIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRDEPARTMENTCTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRDEPARTMENTCATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRCOMPANYIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRCOMPANYCTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRCOMPANYCATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRARTICLEIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRARTICLECTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GRARTICLECATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER5IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER5CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER5CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER4IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER4CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER4CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER3IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER3CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER3CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER2IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER2CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER2CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER1IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER1CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GBREGISTER1CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER5IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER5CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER5CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER4IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER4CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER4CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER3IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER3CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER3CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER2IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER2CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER2CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER1IDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER1CTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "GAREGISTER1CATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "EREMPLOYEEIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "EREMPLOYEECTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "EREMPLOYEECATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "EMPLOYEECODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DRSTOREIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DRSTORECTGR"
            .FType = SAFDataType.SafString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.safFldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DRSTORECATIDS"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DOCENDDATE"
            ' DOCENDDATE with DOCBEGDATE, and DELIVERYDATEEND with DELIVERYDATEBEGIN, are
            ' SafDBDate pairs, each added end before beginning; the Add order here is the order
            ' the fields have in mData.
            .FType = SAFDataType.SafDBDate
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DOCBEGDATE"
            .FType = SAFDataType.SafDBDate
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DEPARTMENTCODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DELIVERYDATEEND"
            .FType = SAFDataType.SafDBDate
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "DELIVERYDATEBEGIN"
            .FType = SAFDataType.SafDBDate
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "COMPANYCODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BREGISTER5CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BREGISTER4CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BREGISTER3CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BREGISTER2CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "BREGISTER1CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "ARTICLECODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AREGISTER5CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AREGISTER4CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AREGISTER3CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AREGISTER2CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "AREGISTER1CODES"
            .FType = SAFDataType.SafVariant
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SafInteger
            ' IDSAFUSER, IDSAFShortCut and IDSAFForms are system integer foreign keys; only the
            ' latter two get a non-clustered index.
            .Attributes(ISAFFieldAttributeEnum.safFldSystem) = True
            .Attributes(ISAFFieldAttributeEnum.safFldForeignKey) = True
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.SafInteger
            .Attributes(ISAFFieldAttributeEnum.safFldSystem) = True
            .Attributes(ISAFFieldAttributeEnum.safFldForeignKey) = True
            .IndexType = IndexTypeEnum.safNonClusteredIndexType
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "IDSAFForms"
            .FType = SAFDataType.SafInteger
            .Attributes(ISAFFieldAttributeEnum.safFldSystem) = True
            .Attributes(ISAFFieldAttributeEnum.safFldForeignKey) = True
            .IndexType = IndexTypeEnum.safNonClusteredIndexType
        End With
        fields.Add(field)
        field = fields.newField()
        With field
            .Name = "CurrencyMode"
            .FType = SAFDataType.SafString
            ' CurrencyMode is limited to 10 characters and, unlike the CTGR strings, is not marked
            ' nullable.
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.safFldPreCalculated) = True
        End With
        fields.Add(field)
        field = fields.newField()
        ' SAFUSER is a to-one embedded link to a SAFUSER object, not a plain value column. Its
        ' LinkProperty pairs the name ID with IDSAFUSER, the foreign key declared above, and
        ' LinkQuery is an ID= filter with a <?> placeholder. It is added last, after the column it
        ' refers to.
        With field
            .Name = "SAFUSER"
            .FType = SAFDataType.SafLinkID
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.safLnkAttrToOneEmbed
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(field)
        ' The base query is set last, once the layout is complete; the Query property can replace
        ' it later.
        mData.Query = "SELECT * FROM SPORDER"
    End Sub

    ''' <summary>
    ''' Same name that AfterUpdate passes to InitObject and that appears in the ProgId.
    ''' </summary>
    ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "SPOrder"
        End Get
    End Property

    ''' <summary>
    ''' This member and most that follow are pure pass-throughs to mData, returning its results and
    ''' errors unchanged. All of them need SAFConnect to have been set first, since mData is Nothing
    ''' until then.
    ''' </summary>
    Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    ''' <summary>
    ''' CheckIDFields is applied to the inner object before every save, so whatever it checks or
    ''' adjusts is in place before mData.Update writes the record. Update is the only record
    ''' operation here with an extra step of its own.
    ''' </summary>
    Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        CheckIDFields(mData)
        Return mData.Update()
    End Function

    Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' off and start are handed over unchanged. Because start defaults to Nothing here, leaving it
    ''' out still passes an explicit Nothing to mData.Move.
    ''' </summary>
    Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults memberQuery True, deep False and localQuery False belong to this wrapper. Since
    ''' all three are always passed explicitly, mData's own defaults never apply.
    ''' </summary>
    Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' Find defaults to safFindFirst and passes the search text and direction straight to mData.
    ''' </summary>
    Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.safFindFirst) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True. As with Requery, every argument is passed
    ''' explicitly, so these values, not mData's defaults, are what mData sees.
    ''' </summary>
    Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns mData.Fields, the collection InitFields populated.
    ''' </summary>
    ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            ' Reading does no path handling: a dotted name is passed to mData.Field unchanged,
            ' unlike in the setter below.
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are stored as they are. IsReference is True for strings
            ' too, so the extra test sends string values down the path-aware branch along with
            ' numbers, dates and other value types.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name is split at its first dot. For SAFUSER.NAME, i is 8, Left gives
                ' SAFUSER and Mid gives NAME, so the value is written to NAME on the object held
                ' in the SAFUSER field. A name like A.B.C becomes A and B.C, leaving the rest of
                ' the path to that object's own Field setter. Binary compare keeps the dot search
                ' independent of Option Compare Text.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The path flag is set on mData before the nested object is fetched and
                    ' written.
                    mData.Attributes(ISAFObjectAttributeEnum.safObjPath) = True
                    Dim i As Integer
                    Dim obj As ISAFObject
                    i = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' mData.Field returns Object. Assigning it to an ISAFObject variable requires
                    ' the value under that name to be an ISAFObject; otherwise the cast throws
                    ' before anything is written.
                    obj = mData.Field(Left(pIndex, i - 1))
                    obj.Field(Mid(pIndex, i + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query below are plain pass-throughs to mData; the Query setter replaces
    ''' the SELECT that InitFields set.
    ''' </summary>
    Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Validity comes from mData.IsValid. When that check fails, its error description is copied
    ''' into mErrorDescription so the Attributes getter can return it, and False is returned.
    ''' </summary>
    ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim res As Boolean
            res = mData.IsValid
            ' The inner check runs before the EOF test, so an invalid object reports False even
            ' when positioned at EOF.
            If Not res Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.safObjErrorDescription)
                Return False
            ElseIf mData.EOF Then
                'Do not consider invalid an object with EOF
                Return True
            Else
                ISAFObject_IsValid = res
            End If
        End Get
    End Property

    Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Answers five attributes itself and forwards the rest to mData. The setter forwards every
    ''' index, so writing one of those five attributes changes mData but does not change what this
    ''' getter returns for it.
    ''' </summary>
    Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' LinkInfo is rebuilt as a new params object on each read, naming ID as both the
            ' clustered and the primary key, in line with the primary index InitFields gives ID.
            ' It needs mSAFConnect to be set.
            If index = ISAFObjectAttributeEnum.safObjLinkInfo Then
                Dim linkInfo As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                linkInfo = mSAFConnect.Parent.newISAFParams()
                ParamsValue(linkInfo, "Clustered") = "ID"
                ParamsValue(linkInfo, "Primary") = "ID"
                ISAFObject_Attributes = linkInfo
            ElseIf index = ISAFObjectAttributeEnum.safObjErrorDescription Then
                ISAFObject_Attributes = mErrorDescription
            ElseIf index = ISAFObjectAttributeEnum.safObjAddNewDisabled Then
                ISAFObject_Attributes = False
            ElseIf index = ISAFObjectAttributeEnum.safObjLocked Then
                ISAFObject_Attributes = False
            ElseIf index = ISAFObjectAttributeEnum.safObjModule Then
                ISAFObject_Attributes = 3117
            Else
                ISAFObject_Attributes = mData.Attributes(index)
            End If
        End Get
        Set(ByVal Value As Object)
            ' Every value, object or not, is forwarded to mData.Attributes, including values for
            ' the attributes the getter answers locally.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag is kept on mData rather than in this class, so reading or writing it before
            ' SAFConnect is set throws.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    ' Init of the SAF object
    Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            ' This setter is the only place mData is created, so it must run before any forwarding
            ' member. The connection is replaced every time, but the inner object is built only
            ' while mData is Nothing. A later assignment therefore changes mSAFConnect for
            ' AfterUpdate, Execute and LinkInfo, while mData keeps the connection it was first
            ' given.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The steps after creation run in order: Parent points mData back at this wrapper,
                ' the connection is passed on, and only then does InitFields define the layout on
                ' the connected object.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ' Parent is only stored and returned here. It is not passed to mData and is unrelated
            ' to mSAFConnect.Parent, which the other members use to create objects and params.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property


End Class

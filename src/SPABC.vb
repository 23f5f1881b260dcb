' Defines a record type whose data and database access come from an inner generic object supplied
' by the connection, while this class declares the column layout and overrides a few answers. A
' host must assign SAFConnect first: that setter creates the inner object, makes this instance its
' parent, and builds the field list with its SELECT query. Nearly every ISAFObject member then
' forwards to the inner object. Execute routes two command names to local methods and sends every
' other name to the inner object. IsValid and Attributes share the stored error text.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' With ClassInterfaceType.None, COM clients get no class interface, so ISAFObject is the only
''' surface they see. The public AfterUpdate and MakeReport are therefore reached from COM only
''' through Execute by name.
''' </summary>
<ProgId("SPABC_NET.SPABC"), ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> _
    Public Class SPABC
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect property. AfterUpdate, Execute and
    ''' Attributes(saf_NaturalOrder) all call mSAFConnect.Parent, so they need this set first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records, fields and query. It is created once, on the
    ''' first SAFConnect assignment, and stays Nothing until then, so every delegating member needs
    ''' SAFConnect set beforehand.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. It is never passed to the inner object,
    ''' whose Parent is this instance instead.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Written only when IsValid finds the inner object invalid, and returned by
    ''' Attributes(saf_ErrorString). It starts empty and is not cleared by a later successful check.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Opens a second, volatile record set of the same type, filtered to one ID, and passes it to
    ''' SAFServFunctions.FillCodes. If that returns True, the record's ID is written back into the
    ''' caller's parameters as ReturnID. The return value is always Nothing, so callers learn the
    ''' outcome only from ReturnID.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object

        Dim reportRecord As ISAFObject

        ' The filter is built as text from the "ID" parameter, with "1" as ParamsValue's third
        ' argument, the same argument Execute uses when it stores pID. For example, ID 42 gives
        ' the filter "ID=42". The record set is built from the connection's parent, not from
        ' mData, so the current row and position of this instance are left alone.
        reportRecord = mSAFConnect.Parent.InitObject(Me.ISAFObject_SAFType, , "ID=" & SAFServFunctions.ParamsValue(pParams, "ID", "1"), , SAFRecordSetType.saf_rs_Volatile)
        If SAFServFunctions.FillCodes(reportRecord) Then
            ' Only a True result from FillCodes publishes ReturnID. On False the parameters are
            ' left without it.
            SAFServFunctions.ParamsValue(pParams, "ReturnID") = reportRecord("ID")
        End If

        ' Drops the reference to the temporary record set now that its ID has been copied out.
        reportRecord = Nothing

        Return Nothing

    End Function


    ''' <summary>
    ''' Dispatched from Execute under the name "MakeReport". It returns Nothing without reading
    ''' pParams, and Execute passes that value straight back to its caller.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams) As Object

        Return Nothing

    End Function

#Region " ISAFObject implementation "

    ''' <summary>
    ''' Command entry point. If the caller passes no parameter bag, one is created, and a nonzero
    ''' pID is stored in it as "ID". Because params is ByRef, the new bag reaches the caller's
    ''' variable. Example: Execute("AfterUpdate", , 42) creates a bag holding ID 42, and AfterUpdate
    ''' then filters on "ID=42". If the caller passes its own bag, pID is ignored entirely.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A zero pID means no ID is stored, so AfterUpdate falls back to whatever ParamsValue
            ' yields for a missing "ID" with "1" as its third argument.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this Select Case case-insensitive, so "afterupdate" and
        ' "AFTERUPDATE" also reach the local method.
        Select Case name
            Case "AfterUpdate"
                Return Me.AfterUpdate(params)
            Case "MakeReport"
                Return Me.MakeReport(params)
            Case Else
                ' Every unrecognised name goes to the inner object with the same bag, including
                ' any ID created above. That lets the generic implementation handle its own
                ' commands.
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's column list from scratch and sets its SELECT query. It is called
    ''' once, from the SAFConnect setter, after mData exists and has its connection. Each block
    ''' creates a field with newField, sets its name, type, attributes and optional size or index,
    ''' then adds it, and columns appear in the order they are added. Most filter groups follow a
    ''' triple: an IDS list, a read-only CTGR string of size 127, and a CATIDS list.
    ''' </summary>
    Private Sub InitFields()
        Dim mvarFields As ISAFFields
        Dim mvarField As ISAFField
        mvarFields = mData.Fields
        ' Clearing first means a second call would replace the columns rather than append
        ' duplicates.
        mvarFields.Clear()

        ' ID is the only primary column and the only clustered index. Attributes(saf_NaturalOrder)
        ' reports this same pair, and AfterUpdate filters on it.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "ID"
            .FType = saf_long
            .Attributes(saf_Primary) = True
            .Attributes(saf_Writable) = True
            .IndexType = saf_clustered
        End With
        mvarFields.Add(mvarField)
        ' SYS_FLAGS is a writable integer and, unlike most columns below, has no saf_binary
        ' attribute.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "SYS_FLAGS"
            .FType = saf_integer
            .Attributes(saf_Writable) = True
        End With
        mvarFields.Add(mvarField)
        ' First of the saf_list columns. Every list column here carries saf_binary and no size.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "WORKERIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' Pattern for each CTGR column: a string capped at 127 characters, marked both
        ' saf_ReadOnly and saf_binary. It sits between the IDS and CATIDS lists of the same group.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "WORKERCTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "WORKERCODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "WORKERCATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' TOPRECORDS is a saf_long with saf_binary, not a list, so it holds a single number.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "TOPRECORDS"
            .FType = saf_long
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "STORECODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "SELLERIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "SELLERCTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "SELLERCODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "SELLERCATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "PROJECTCODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "PARTNERIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "PARTNERCTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "PARTNERCODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "PARTNERCATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' Percentage columns such as IPERCENT, HPERCENT, GPERCENT and the later letter-prefixed
        ' ones are saf_double values with saf_binary.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "IPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "HPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRPROJECTIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRPROJECTCTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRPROJECTCATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRDEPARTMENTIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRDEPARTMENTCTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRDEPARTMENTCATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRCOMPANYIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRCOMPANYCTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRCOMPANYCATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRARTICLEIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRARTICLECTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GRARTICLECATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        ' The GBREGISTER triples are declared from 5 down to 1, and the GAREGISTER triples below
        ' use the same descending order.
        With mvarField
            .Name = "GBREGISTER5IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER5CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER5CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER4IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER4CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER4CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER3IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER3CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER3CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER2IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER2CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER2CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER1IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER1CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GBREGISTER1CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER5IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER5CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER5CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER4IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER4CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER4CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER3IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER3CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER3CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER2IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER2CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER2CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER1IDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER1CTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "GAREGISTER1CATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "FPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "EREMPLOYEEIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "EREMPLOYEECTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "EREMPLOYEECATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "EPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "EMPLOYEECODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DRSTOREIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DRSTORECTGR"
            .FType = saf_string
            .Size = 127
            .Attributes(saf_ReadOnly) = True
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DRSTORECATIDS"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' DOCENDDATE is added before DOCBEGDATE. Code that reads fields by position rather than by
        ' name must follow this order.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DOCENDDATE"
            .FType = saf_date
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DOCBEGDATE"
            .FType = saf_date
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "DEPARTMENTCODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "CPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "COMPANYCODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' The BREGISTER and AREGISTER CODES lists are declared from 5 down to 1, without the CTGR
        ' and CATIDS companions the G-prefixed groups have.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "BREGISTER5CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "BREGISTER4CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "BREGISTER3CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "BREGISTER2CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "BREGISTER1CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "BPERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "ARTICLECODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "AREGISTER5CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "AREGISTER4CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "AREGISTER3CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "AREGISTER2CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "AREGISTER1CODES"
            .FType = saf_list
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "APERCENT"
            .FType = saf_double
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' IDSAFUSER is writable and marked saf_DontReplicate. The SAFUSER object column below
        ' resolves its linked record through this value.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "IDSAFUSER"
            .FType = saf_long
            .Attributes(saf_Writable) = True
            .Attributes(saf_DontReplicate) = True
        End With
        mvarFields.Add(mvarField)
        ' IDSAFShortCut and IDSAFForms share IDSAFUSER's writable and DontReplicate attributes and
        ' add a non-clustered index each.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "IDSAFShortCut"
            .FType = saf_long
            .Attributes(saf_Writable) = True
            .Attributes(saf_DontReplicate) = True
            .IndexType = saf_non_clustered
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "IDSAFForms"
            .FType = saf_long
            .Attributes(saf_Writable) = True
            .Attributes(saf_DontReplicate) = True
            .IndexType = saf_non_clustered
        End With
        mvarFields.Add(mvarField)
        mvarField = mvarFields.newField()
        ' CurrencyMode is the only string with a size of 10 and has no read-only flag, unlike the
        ' CTGR strings.
        With mvarField
            .Name = "CurrencyMode"
            .FType = saf_string
            .Size = 10
            .Attributes(saf_binary) = True
        End With
        mvarFields.Add(mvarField)
        ' Object-valued column linking to the SAFUSER type with saf_ReadMemberObject. The link
        ' query "ID=<?>" and the link property named ID, whose value names IDSAFUSER, tie the
        ' embedded user object to this record's IDSAFUSER column. A dotted Field name such as
        ' "SAFUSER.ID" writes through this object.
        mvarField = mvarFields.newField()
        With mvarField
            .Name = "SAFUSER"
            .FType = saf_object
            .LinkObject = "SAFUSER"
            .LinkAttributes = saf_ReadMemberObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        mvarFields.Add(mvarField)
        ' The query reads every column of the SPABC table, the same name SAFType returns. The
        ' Query property can later replace it.
        mData.Query = "SELECT * FROM SPABC"
    End Sub

    ''' <summary>
    ''' Fixed type name. AfterUpdate passes it to InitObject to open another instance of the same
    ''' type.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "SPABC"
        End Get
    End Property

    ''' <summary>
    ''' Loads data by delegating to the inner object, which by now has the fields and query set up
    ''' in InitFields.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    ''' <summary>
    ''' Every save first runs SAFServFunctions.CheckIDFields on the inner object. Only then is the
    ''' inner Update called, and its result returned.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Record editing and navigation members from here down forward their arguments and results to
    ''' the inner object unchanged.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' The defaults (memberQuery True, deep False, localQuery False) apply only when a caller omits
    ''' them, and are then passed on as given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.saf_NextRec) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Replaces the inner object's structure with the caller's field set. This bypasses InitFields,
    ''' so the layout declared there no longer applies afterwards.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 is passed through as the default. How it is read is left to the inner
    ''' GetRows.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner object. Writes pick one of three routes depending on the
    ''' value's kind and the field name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings, such as an ISAFObject, are stored directly on
            ' the named field, even if the name contains a dot. Strings are excluded here, so a
            ' text value falls through to the name checks below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.Attributes(ISAFObjectAttributeEnum.saf_AllowWrite) = True
                Dim pos As Integer
                pos = InStr(1, pIndex, ".")
                ' The field named before the dot must hold an ISAFObject, such as the SAFUSER
                ' link. DirectCast throws InvalidCastException for any other value.
                With DirectCast(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                    .Field(Mid(pIndex, pos + 1)) = Value
                End With
            Else
                ' A plain name with a scalar value is written straight to the inner object.
                mData.Field(pIndex) = Value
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

    ''' <summary>
    ''' Replacing the query here overrides the SELECT set in InitFields. It takes effect whenever
    ''' the inner object next loads.
    ''' </summary>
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
    ''' Asks the inner object first. If it reports invalid, its saf_ErrorString is copied into
    ''' mErrorDescription, which Attributes(saf_ErrorString) later returns, and False is returned.
    ''' Both of the remaining paths return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim lValid As Boolean = mData.IsValid
            If Not lValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saf_ErrorString)
                Return False
            Else
                If mData.EOF Then Return True
                Return lValid
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Four attributes are answered here regardless of what the inner object holds, and every other
    ''' index is forwarded. Values written through the setter for those four indexes reach the inner
    ''' object but are not what this getter returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new parameter bag on each read, naming ID as both the clustered and the
                ' primary column, to match the ID field in InitFields. It needs mSAFConnect set.
                Case ISAFObjectAttributeEnum.saf_NaturalOrder
                    Dim p As ISAFParams
                    p = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(p, "Primary") = "ID"
                    ISAFObject_Attributes = p

                ' Returns this wrapper's stored text rather than the inner object's. It is empty
                ' until IsValid has failed at least once.
                Case ISAFObjectAttributeEnum.saf_ErrorString
                    ISAFObject_Attributes = mErrorDescription
                ' Deletion is always reported as not allowed, and sorting as not binary.
                Case ISAFObjectAttributeEnum.saf_AllowDelete
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saf_BinarySort
                    ISAFObject_Attributes = False
                ' Reports a fixed number rather than the inner object's value.
                Case ISAFObjectAttributeEnum.saf_VersionNumber
                    ISAFObject_Attributes = 3116
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Both branches write the value to the same inner attribute, so the value's kind does
            ' not change the result.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored connection. The setter always stores the new value, but builds
    ''' the inner object only on the first assignment.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            ' On that first assignment the steps must run in this order. The inner object is
            ' obtained from the connection, gets this instance as its Parent and the same
            ' connection, and only then are the fields built, since InitFields works on mData.
            ' Later assignments replace only mSAFConnect; the inner object keeps its first
            ' connection and its fields are not rebuilt.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the parent for callers only. It is not forwarded to the inner object, whose Parent
    ''' stays this instance.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class

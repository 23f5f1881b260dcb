' Wraps a generic SAF data object, held in mData and created from the connection, as the
' COM-visible "SDOrderRow" business object for order content rows. It defines the row's field
' schema and its links to other objects, and forwards almost every ISAFObject member to that inner
' object. The ISAFObject.SAFConnect setter has to run before anything else, because it creates
' mData, points its Parent back at this wrapper and calls InitFields, and every other member
' dereferences mData. On top of the forwarding it adds row rules: validation in IsValid, a default
' "SortNo, ID" order in Init, SortNo numbering in AddNew, two-decimal rounding of Amount in
' Update, and a MoveRow command reached from Execute and from the MoveFirst/MoveLast attributes.
' Option Compare Text makes string comparisons in this file case-insensitive, including the
' "MoveRow" command match.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' Line of contents of order.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("SDOrderRow_NET.SDOrderRow")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class SDOrderRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection given to the SAFConnect setter. Its Parent supplies Translate for the validation
    ''' messages and newISAFParams for Execute and Attributes. A later assignment replaces it here,
    ''' but mData keeps the connection it was first given.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real storage, navigation and persistence. It stays Nothing until
    ''' SAFConnect is first set, so any member used before that throws a NullReferenceException.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. It is separate from mData.Parent, which
    ''' always refers to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Only IsValid writes this, and only when a check fails. The Err_Description attribute reads
    ''' it back. A later successful validation does not clear it, so it keeps the text of the most
    ''' recent failure.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Empty hook that Delete calls before the inner row is deleted. Code added here runs while the
    ''' row is still current and not yet removed.
    ''' </summary>
    Private Sub OnDelete()

    End Sub

    ''' <summary>
    ''' Runs its checks in a fixed order, and the first failure stores a message and returns False.
    ''' A passing check can still change data: a blank ArticleType is filled in before True is
    ''' returned, so reading this property is not free of side effects.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get

            ' The inner object's own validation comes first. Its error text is copied into
            ' mErrorDescription so that the Err_Description attribute of this wrapper reports it.
            If mData.IsValid = False Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Err_Description)
                Return False
            End If

            ' At EOF there is no current row to inspect, so the field checks are skipped and the
            ' set counts as valid.
            If mData.EOF Then Return True

            With mData
                ' At least one of the three values must be non-zero. For example, Amount 0,
                ' Quantity 0 and AltQuantity 2.5 passes, while all three at 0 fails. VB's And does
                ' not short-circuit, so all three fields are converted with CDec even when the
                ' first one is already non-zero.
                If CDec(.Field("Amount")) = 0 And CDec(.Field("Quantity")) = 0 And _
                        CDec(.Field("AltQuantity")) = 0 Then
                    ' The message is looked up by key through the connection's Parent, which is
                    ' given the Enu and current-thread language values.
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_AOrQValueNeeded", SAFLanguageEnum.SAFLanguageEnum_Enu, SAFLanguageEnum.SAFLanguageEnum_CurrentThreadLanguage)
                    Return False
                End If

                ' A row must reference an article, and an IDGRArticle of 0 is rejected with its
                ' own translated message.
                If CInt(.Field("IDGRArticle")) = 0 Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_ArticleIDNeeded", SAFLanguageEnum.SAFLanguageEnum_Enu, SAFLanguageEnum.SAFLanguageEnum_CurrentThreadLanguage)
                    Return False
                End If

                ' In a VB string comparison a Nothing value equals "", so an unset ArticleType is
                ' filled as well. The value is read through the dotted path
                ' "GRArticle.ArticleType", which mData resolves through the GRARTICLE link defined
                ' in InitFields, and it is written straight to mData, bypassing this class's Field
                ' setter.
                If CStr(.Field("ArticleType")) = "" Then
                    .Field("ArticleType") = .Field("GRArticle.ArticleType")
                End If

                Return True
            End With
        End Get
    End Property

    ''' <summary>
    ''' The default order is set only when none is given, so an order the caller assigned before
    ''' Init is kept. The default sorts ascending by SortNo, and AddNew relies on that.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        If mData.Order = "" Then mData.Order = "SortNo, ID"
        ' The return value is the result of mData.Init. The results of the two moves that follow
        ' are ignored.
        ISAFObject_Init = mData.Init()
        ' Leaves the first row of the initialised set as the current row. The last row is visited
        ' on the way there.
        mData.LastRec()
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' Adds a row whose SortNo is one above the SortNo of the last row in the current order.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim newSortNo As Integer

        With mData
            ' Under the default "SortNo, ID" order the last row holds the largest SortNo. For
            ' example, rows with SortNo 1, 2 and 5 give the new row 6. If a caller changes Order,
            ' the last row may not hold the maximum.
            .LastRec()

            ' The number is read before AddNew because, once AddNew runs, the current row is the
            ' new one.
            newSortNo = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew()
            ' The number is assigned to the newly added row. The result of AddNew is returned
            ' whether or not this assignment takes effect.
            .Field("SortNo") = newSortNo
        End With
    End Function

    ''' <summary>
    ''' Amount is rounded to two decimals before saving, so 12.3456 is stored as 12.35. The write
    ''' goes straight to mData, bypassing this class's Field setter.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        mData.Field("Amount") = SAFServFunctions.Round(mData.Field("Amount"), 2)
        ISAFObject_Update = mData.Update()
    End Function

    ''' <summary>
    ''' Public, so it can be called outside the ISAFObject interface. With no As clause it returns
    ''' Object, namely whatever MoveRecord returns. The Attributes getter fills pParams with "OB"
    ''' (the inner object) and "Direction". Through Execute, pParams is whatever the caller passed
    ''' or the params Execute created.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams)
        MoveRow = SAFServFunctions.MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' params is ByRef, so when the caller passes Nothing the newly created params object is handed
    ''' back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If IsNothing(params) Then
            params = mSAFConnect.Parent.newISAFParams
            ' An Integer used as a condition is True when it is non-zero, so any non-zero pID,
            ' negative included, is stored as "ID". pID is ignored entirely when the caller
            ' supplies its own params.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If

        ' Option Compare Text makes this match case-insensitive, so "moverow" also reaches
        ' MoveRow.
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
        End Select

        ' Every other command name goes to the inner object together with the same params, which
        ' may be the ones created above.
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears mData's field collection and rebuilds the whole schema: plain columns, foreign-key
    ''' columns, object links, and then the query. The SAFConnect setter calls it only once, after
    ''' mData exists. VB identifiers are case-insensitive, so .name and .Name, and mField.FType
    ''' inside its own With block, refer to the same members.
    ''' </summary>
    Private Sub InitFields()
        Dim mFields As ISAFFields
        Dim mField As ISAFField

        With mData
            mFields = .Fields
            mFields.Clear()

            ' Each field follows the same pattern: newField, configure it inside With, then Add. A
            ' field configured but never passed to Add is not part of the schema.
            mField = mFields.newField
            With mField
                ' ID is the one primary-key column. The collection links further down (MOORDER,
                ' NEXT, SPSHIPMENTROW, DDSTOREDROW, MOFILLORDER) match other rows against its
                ' value.
                .Name = "ID"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_PrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexTypeEnum_Primary
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFDataType_UI2
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
            End With
            mFields.Add(mField)

            ' From here through ALTQUANTITY every plain data field carries the Virtual attribute.
            ' Of these, NAME, COUNTRY and ALTUNIT are also marked Required.
            mField = mFields.newField
            With mField
                .name = "UNITPRICE"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .name = "TAXAMOUNT"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .name = "TAXAMOUNTBASE"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .name = "TAXAMOUNTREF"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "STATAMOUNT"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .name = "SOURCEIDFIRST"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' AddNew increments this column and Init's default order sorts on it. Code
                ' elsewhere in the class addresses it as "SortNo".
                .Name = "SORTNO"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "SHIPPEDQUANTITY"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' Quantity is one of the three values IsValid requires at least one non-zero of,
                ' together with AMOUNT and ALTQUANTITY.
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "PRODUCTIONDATE"
                .FType = SAFDataType.SAFDataType_UI1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "PRICE"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "NETMASS"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "NAME"
                .FType = SAFDataType.SAFDataType_STR
                .Size = 127
                .attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Required) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GROSSAMOUNT"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GROSSAMOUNTBASE"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GROSSAMOUNTREF"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "EXPORTID"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "EXPLANATION"
                .FType = SAFDataType.SAFDataType_STR_ALL
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "DOCSTATE"
                .FType = SAFDataType.SAFDataType_STR
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "DISCOUNTPERCENT"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "DELIVERYDATE"
                .FType = SAFDataType.SAFDataType_UI1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "COUNTRY"
                mField.FType = SAFDataType.SAFDataType_STR
                .Size = 127
                .attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Required) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "COST"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "COMPLETIONTYPE"
                .FType = SAFDataType.SAFDataType_STR
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "CNQUANTITY"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "BOOKEDORDER"
                .FType = SAFDataType.SAFDataType_BOOL
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "BASEUNITPRICE"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "BASEQUANTITY"
                .FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' A one-character field that IsValid fills from the linked article when it is
                ' blank.
                .Name = "ARTICLETYPE"
                .FType = SAFDataType.SAFDataType_STR
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' Update rounds this value to two decimals before saving, and it is one of
                ' IsValid's three non-zero candidates.
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFDataType_R8
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "ALTUNIT"
                mField.FType = SAFDataType.SAFDataType_STR
                .Size = 127
                .attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Required) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' The third of IsValid's amount or quantity values.
                .Name = "ALTQUANTITY"
                mField.FType = SAFDataType.SAFDataType_CY
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Virtual) = True
            End With
            mFields.Add(mField)

            ' Linked Fields
            '==============
            mField = mFields.newField
            ' Foreign-key columns are hidden and flagged ForeignKey. The ones given IndexType
            ' Index here are exactly the ten listed as single-field indexes in the Access
            ' attribute: IDSDORDER, IDGRARTICLE, IDMRBOM, IDMRROUTE, IDGRCOMPANY, IDBRACCOUNT,
            ' IDGRPROJECT, IDGRDEPARTMENT, IDFIRST and IDSDSUPPLYROW.
            With mField
                .name = "IDSDORDER"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                ' IsValid rejects a row whose value here is 0.
                .name = "IDGRARTICLE"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDMRBOM"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDMRROUTE"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                ' This field gets no IndexType here, yet the Access attribute reports IDDoc as the
                ' clustered index.
                .name = "IDDOC"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGAREGISTER1"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGAREGISTER2"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGAREGISTER3"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGAREGISTER4"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGAREGISTER5"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRCOMPANY"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRARTICLECAT"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRPROJECT"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRDEPARTMENT"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDWORKER"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDSTATCURRENCY"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                ' IDDRSTORE is the second column of the composite index
                ' I_SDOrderRow_IDFirst_IDDRStore reported by the Access attribute, after IDFirst.
                .name = "IDDRSTORE"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRPRICELIST"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRCPRICELIST"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRBARCODE"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRUNIT"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)
            mField = mFields.newField
            With mField
                .name = "IDGRTAX"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' Holds the ID of another SDORDERROW row. The FIRST and NEXT links below and the
                ' SDOrderRow entry of LinkedObjects are built on it.
                .name = "IDFIRST"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .name = "IDSDSUPPLYROW"
                .FType = SAFDataType.SAFDataType_I4
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_Hidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeEnum_ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFIndexTypeEnum_Index
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' Object links: LinkObject names the type to load, and LinkQuery compares one of
                ' that type's fields with a value from this row, with LinkProperty pairing the
                ' two. Here the target's IDREF is paired with this row's IDSDORDER, so the link
                ' yields the SDORDER whose IDREF equals this row's IDSDORDER.
                .Name = "SDORDER"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "SDORDER"
                ' Two link flags are combined by adding them. Most single-object links in this
                ' method use the same READONLY plus ALINK pair.
                .LinkAttributes = (LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + _
                                        LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK)
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDORDER"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' IsValid's "GRArticle.ArticleType" read goes through this link, and so do dotted
                ' writes such as "GRARTICLE.NAME" in the Field setter.
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "MRBOM"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "MRBOM"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRBOM"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "MOORDER"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "MOORDER"
                ' The direction is reversed compared with the links above. The query matches the
                ' target's IDSDORDERROW with this row's ID, so many MOORDER records can belong to
                ' one row. Only the COLLECTION flag is set, without READONLY.
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_COLLECTION
                .LinkQuery = "IDSDORDERROW=<?>"
                With .LinkProperty
                    .Name = "IDSDORDERROW"
                    .Value = "ID"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "MRROUTE"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "MRROUTE"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRROUTE"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' DOC points at the same SDORDER type as the SDORDER link, with the same IDREF
                ' query, but takes its value from IDDOC instead of IDSDORDER.
                .Name = "DOC"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "SDORDER"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDDOC"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GAREGISTER1"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GAREGISTER3"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GAREGISTER4"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GAREGISTER5"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRARTICLECAT"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLECAT"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRPROJECT"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' The field name callers use ("WORKER") differs from the type it loads
                ' (EREMPLOYEE). Dotted access goes by the field name, as in "WORKER.X".
                .Name = "WORKER"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' Likewise, STATCURRENCY loads a GRCURRENCY object through IDSTATCURRENCY.
                .Name = "STATCURRENCY"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSTATCURRENCY"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRPRICELIST"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPRICELIST"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRCPRICELIST"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRCPRICELIST"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCPRICELIST"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRBARCODE"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRBARCODE"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRBARCODE"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "GRTAX"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' A self-link collection of the SDORDERROW rows whose IDFIRST equals this row's
                ' ID, flagged COLLECTION and PARENT.
                .Name = "NEXT"
                .FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "SDORDERROW"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_COLLECTION + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_PARENT
                .LinkQuery = "IDFIRST=<?>"
                .LinkProperty.Name = "IDFIRST"
                .LinkProperty.Value = "ID"
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                ' The reverse of NEXT: the single row whose ID equals this row's IDFIRST. For
                ' example, if row 7 has IDFIRST 3, then FIRST of row 7 is row 3, and NEXT of row 3
                ' includes row 7.
                .Name = "FIRST"
                mField.FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "SDORDERROW"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "SPSHIPMENTROW"
                .FType = SAFDataType.SAFDataType_OBJECT
                ' SPSHIPMENTROW, DDSTOREDROW and MOFILLORDER are collections keyed on the target's
                ' IDSDORDERROW, like MOORDER but with ALINK added. The same types also appear in
                ' the LinkedObjects attribute.
                .LinkObject = "SPSHIPMENTROW"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_COLLECTION + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "IDSDORDERROW=<?>"
                With .LinkProperty
                    .Name = "IDSDORDERROW"
                    .Value = "ID"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "SDSUPPLYROW"
                mField.FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "SDSUPPLYROW"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_READONLY + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSDSUPPLYROW"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "DDSTOREDROW"
                mField.FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_COLLECTION + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "IDSDORDERROW=<?>"
                With .LinkProperty
                    .Name = "IDSDORDERROW"
                    .Value = "ID"
                End With
            End With
            mFields.Add(mField)

            mField = mFields.newField
            With mField
                .Name = "MOFILLORDER"
                mField.FType = SAFDataType.SAFDataType_OBJECT
                .LinkObject = "MOFILLORDER"
                .LinkAttributes = LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_COLLECTION + LinkAttributeEnum.LinkAttributeEnum_LNK_ATTR_ALINK
                .LinkQuery = "IDSDORDERROW=<?>"
                With .LinkProperty
                    .Name = "IDSDORDERROW"
                    .Value = "ID"
                End With
            End With
            mFields.Add(mField)

            ' Define query
            '=============
            .Query = "SELECT * FROM SDORDERROW"
        End With
    End Sub

    ''' <summary>
    ''' A constant type name that does not depend on mData.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "SDOrderRow"
        End Get
    End Property

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' The OnDelete hook runs first, and the result is the inner object's Delete result.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' This and the navigation methods below only forward to mData. The row they make current is
    ''' the one IsValid, Update and the Field property then act on.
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
            ' Row count as reported by the inner object.
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three options are passed through unchanged, including their defaults.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionEnum_Next) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' Replaces the inner object's fields with newFields, so the schema built by InitFields can
        ' be changed after setup.
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' Defaults such as rows = -1 are forwarded as they stand; their meaning is up to the inner
        ' object.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns the same field collection that InitFields filled.
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter hands any name, dotted or not, to mData. The setter does its own routing: object
    ''' references first, then dotted names, then plain values.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object values go through a property assignment on mData, and everything else goes
            ' through let_Field. String is excluded explicitly because it is a reference type and
            ' would otherwise take the object branch. An object value with a dotted name also goes
            ' straight to mData without the dotted-path routing below.
            If IsReference(value) Then
                If Not TypeOf (value) Is String Then
                    mData.Field(pIndex) = value
                    Exit Property
                End If
            End If

            ' Only the first dot counts. For "GRARTICLE.GRUNIT.NAME" the linked GRARTICLE object
            ' receives "GRUNIT.NAME" and resolves the rest itself. The Binary comparison is given
            ' explicitly, though it makes no difference for a dot.
            If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' ImpliedUpdate is set on mData before the linked object is written, and it is not
                ' reset here.
                mData.let_Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_ImpliedUpdate, True)
                ' dotPos holds the position of the first dot. For "GRARTICLE.NAME" it is 10,
                ' so Left(pIndex, 9) gives "GRARTICLE" and Mid(pIndex, 11) gives "NAME".
                Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' CType raises an InvalidCastException if the named link field does not hold an
                ' ISAFObject, for instance when the part before the dot names a plain column.
                With CType(mData.Field(Left(pIndex, dotPos - 1)), ISAFObject)
                    .Field(Mid(pIndex, dotPos + 1)) = value
                End With
            Else
                ' Plain field names with non-object values, strings included, are written through
                ' let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ' This is the value Init checks. An order set before Init replaces the "SortNo, ID"
            ' default that AddNew's numbering relies on.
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
            ' Setting Query replaces the "SELECT * FROM SDORDERROW" assigned in InitFields.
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
            ' IsValid checks this to skip its field checks when there is no current row.
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ' Bookmarks come from mData and are passed back to it unchanged.
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property

    ''' <summary>
    ''' Several attributes are answered by this class and the rest go to mData. Reading MoveFirst or
    ''' MoveLast moves a row, so not every read is free of side effects.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Access

                    ' A new params object is built on every read, so changes a caller makes to it
                    ' are not kept.
                    Dim indexParams As ISAFParams = mSAFConnect.Parent.newISAFParams

                    ' "Clustered" and "Primary" take a single field name. Named indexes take
                    ' Field_1, Field_2 and so on in column order, as in the two-column IDFirst
                    ' plus IDDRStore index. The remaining single-field entries mirror the fields
                    ' given IndexType Index in InitFields.
                    SAFServFunctions.ParamsValue(indexParams, "Clustered") = "IDDoc"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDFirst_IDDRStore", "Field_1") = "IDFirst"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDFirst_IDDRStore", "Field_2") = "IDDRStore"
                    SAFServFunctions.ParamsValue(indexParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDSDORDER", "Field_1") = "IDSDORDER"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDMRBOM", "Field_1") = "IDMRBOM"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDMRROUTE", "Field_1") = "IDMRROUTE"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDFIRST", "Field_1") = "IDFIRST"
                    SAFServFunctions.ParamsValue(indexParams, "I_SDOrderRow_IDSDSUPPLYROW", "Field_1") = "IDSDSUPPLYROW"
                    Return indexParams

                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_LinkedObjects

                    ' The bounds 5 and 2 are inclusive, giving 6 rows and 3 columns of Object.
                    ' Each row holds a type name, the field in that type that refers back, and a
                    ' Boolean flag. MOOrder and MOFillOrder carry True, and the other four carry
                    ' False. MPReport has no matching link field in InitFields.
                    Dim linkedObjects(5, 2)
                    linkedObjects(0, 0) = "MOOrder" : linkedObjects(0, 1) = "IDSDORDERROW" : linkedObjects(0, 2) = True
                    linkedObjects(1, 0) = "MPReport" : linkedObjects(1, 1) = "IDSDORDERROW" : linkedObjects(1, 2) = False
                    linkedObjects(2, 0) = "SDOrderRow" : linkedObjects(2, 1) = "IDFIRST" : linkedObjects(2, 2) = False
                    linkedObjects(3, 0) = "SPShipmentRow" : linkedObjects(3, 1) = "IDSDORDERROW" : linkedObjects(3, 2) = False
                    linkedObjects(4, 0) = "DDStoreDRow" : linkedObjects(4, 1) = "IDSDORDERROW" : linkedObjects(4, 2) = False
                    linkedObjects(5, 0) = "MOFillOrder" : linkedObjects(5, 1) = "IDSDORDERROW" : linkedObjects(5, 2) = True

                    Return linkedObjects

                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Err_Description
                    ' The text of the most recent IsValid failure, or "" if none has occurred yet.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Correct
                    ' Fixed answers that ignore the inner object: Correct is always False, Update
                    ' always True, and SAFDataType always 14.
                    Return False

                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_Update
                    Return True

                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_SAFDataType
                    Return 14

                ' Reading either attribute performs a row move through MoveRow. The attribute
                ' value that was requested is passed on as the "Direction".
                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_MoveFirst, ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_MoveLast
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ' "OB" receives the inner object, not this wrapper.
                    SAFServFunctions.ParamsValue(params, "OB") = mData
                    SAFServFunctions.ParamsValue(params, "Direction") = index
                    Return MoveRow(params)

                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnum_SupportMoveRow
                    ' Always True, consistent with the MoveRow support in Execute and in the move
                    ' attributes above.
                    Return True

                Case Else
                    ' Every attribute not listed above, ImpliedUpdate included, is read from
                    ' mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' The same split as the Field setter: non-string object references are assigned as
            ' objects, and everything else goes through let_Attributes.
            If IsReference(value) Then
                If Not TypeOf (value) Is String Then
                    mData.Attributes(index) = value
                    Exit Property
                End If
            End If
            mData.let_Attributes(index, value)
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' The Tag is kept on mData, not in this class.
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
            mSAFConnect = value
            ' Only the first assignment creates mData. Later assignments just swap mSAFConnect,
            ' which Translate and newISAFParams use, while mData keeps the first connection.
            If IsNothing(mData) Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Making the inner object's Parent this wrapper gives it a reference back to the
                ' SDOrderRow object that owns it.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only after mData has its Parent and connection, and only on this
                ' first assignment, so the schema is built once.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' The value is only stored here and is not forwarded to mData.
            mParent = value
        End Set
    End Property

End Class

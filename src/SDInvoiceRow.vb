' Exposes the rows of the SDINVOICEROW table as a COM business object that wraps an inner
' ISAFObject (mData) and forwards nearly every ISAFObject member to it. Around that forwarding it
' adds its own rules: a field schema with plain columns and link fields, row validation, numbering
' of new rows by SortNo, rounding of Amount on save, named commands, and several attributes it
' answers itself. Setting SAFConnect must come first, because that setter creates mData and builds
' the schema, and every other member dereferences mData. Init then applies a default order, and
' AddNew relies on that order to find the highest sort number. IsValid writes the shared
' mErrorDescription field, which callers read back through Attributes(ISAFObjectErrDescription).
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM clients see ISAFObject as the default interface, because ClassInterfaceType.None stops .NET
''' from generating a class interface, and they create the object through the ProgId string.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ProgId("SDInvoiceRow_NET.SDInvoiceRow")>
Public Class SDInvoiceRow : Implements ISAFObject

    ''' <summary>
    ''' Connection passed in through the SAFConnect setter. It supplies the inner object, and its
    ''' Parent provides message translation and new parameter objects for Execute and Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner data object that does the real record work. It stays Nothing until SAFConnect is first
    ''' assigned, so calling any forwarding member before that raises a null reference.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Parent as set by the caller, returned unchanged. It is separate from mData.Parent, which the
    ''' SAFConnect setter points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message from the most recent failed IsValid call, returned by
    ''' Attributes(ISAFObjectErrDescription). A passing check does not reset it, so it keeps the
    ''' text of an earlier failure until the next failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in a fixed order: the inner object's own validity, then an end-of-data shortcut,
    ''' then quantity or amount, then article. The first failure stores its message and returns
    ''' False. A row that passes may also have its ArticleType filled in, so reading this property
    ''' can change data.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Copies the inner object's error text so that callers reading this object's
                ' ErrDescription attribute get the real cause.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectErrDescription) : Return False
            ElseIf mData.EOF Then
                ' At EOF there is no current row to inspect, so the row checks are skipped and the
                ' object counts as valid.
                Return True
            Else
                With mData
                    ' A row fails only when all three values are zero. With Amount 0, Quantity 0
                    ' and AltQuantity 2.5 it passes. Because And is not short-circuiting, all
                    ' three CDec conversions always run, and a value CDec cannot convert raises an
                    ' exception instead of returning False.
                    If CDec(.Field("Amount")) = 0 And CDec(.Field("Quantity")) = 0 And CDec(.Field("AltQuantity")) = 0 Then
                        ' The message is a translated key, converted from the SAF language to the
                        ' user's language through the connection's parent.
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_AOrQValueNeeded", SAFLanguageEnum.LanguageSAF, SAFLanguageEnum.LanguageUser)
                        Return False
                    End If

                    ' Reached only after the quantity check passes. A row with no values and no
                    ' article therefore reports only the quantity message, and zero here means no
                    ' article is linked.
                    If CInt(.Field("IDGRArticle")) = 0 Then
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_ArticleIDNeeded", SAFLanguageEnum.LanguageSAF, SAFLanguageEnum.LanguageUser)
                        Return False
                    End If

                    ' An empty ArticleType is copied from the linked article through a dotted path
                    ' whose prefix matches the GRARTICLE link field declared in InitFields. The
                    ' write goes to mData directly and does not pass through this class's Field
                    ' setter.
                    If CStr(.Field("ArticleType")) = "" Then .Field("ArticleType") = .Field("GRArticle.ArticleType")
                    Return True
                End With
            End If
        End Get
    End Property

    ''' <summary>
    ''' Initialises the inner object and leaves its cursor on the first record. The result reflects
    ''' only the inner Init, not the two moves that follow.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Orders rows by SortNo, with ID breaking ties, only when no order has been set yet.
        ' AddNew depends on this order so that the last record holds the highest sort number.
        ' Setting Order before Init replaces the default.
        If mData.Order = "" Then mData.Order = "SortNo, ID"
        Dim lRes As Boolean = mData.Init
        ' Moves to the last record and then to the first, leaving the cursor at the start. The
        ' Boolean results of both moves are discarded.
        Call mData.LastRec : Call mData.FirstRec
        ISAFObject_Init = lRes
    End Function

    ''' <summary>
    ''' Adds a row whose SortNo is one more than the SortNo of the current last record. The return
    ''' value is the inner AddNew result.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim lRes As Boolean
        Dim lSN As Integer
        With mData
            ' Under the default order from Init, the last record carries the largest SortNo. Under
            ' a caller-supplied order it may not.
            Call mData.LastRec()
            ' Read before AddNew, because after AddNew the current row is the new one. For
            ' example, a last row with SortNo 7 gives the new row SortNo 8.
            lSN = CInt(mData.Field("SortNo")) + 1
            lRes = mData.AddNew()
            ' Assigned even if the inner AddNew reported False.
            mData.Field("SortNo") = lSN
        End With
        ISAFObject_AddNew = lRes
    End Function

    ''' <summary>
    ''' Rounds Amount to two decimals before saving. For example, 10.1234 is stored as 10.12.
    ''' AmountBase, AmountRef and the other amount columns are passed through unrounded.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        mData.Field("Amount") = SAFServFunctions.Round(mData.Field("Amount"), 2)
        ISAFObject_Update = mData.Update
    End Function

    ''' <summary>
    ''' Public entry point that Execute reaches for the name "GetPriceBase", passing the parameters
    ''' it received or built.
    ''' </summary>
    Public Function GetPriceBase(ByRef Params As ISAFParams) As Object
    End Function

    ''' <summary>
    ''' Declared without a return type, so under Option Strict Off it returns Object. All the work
    ''' is done by SAFServFunctions.MoveRecord. Execute calls it with caller parameters, and the
    ''' Prev and Next attributes call it with "OB" and "Direction" entries.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
        MoveRow = SAFServFunctions.MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' Dispatches a named command. Names handled here go to this class's public methods, and every
    ''' other name is forwarded to mData with the same parameters.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' Params is ByRef, so a parameter object created here is also handed back to the caller's
        ' variable.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The ID goes under the path {"ID","1"} only when pID is non-zero. If the caller
            ' supplied params, pID is ignored entirely.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, {"ID", "1"}) = pID
        End If

        ' Option Compare Text makes this match case-insensitive, so "moverow" also selects
        ' MoveRow.
        Select Case name
            Case "GetPriceBase" : ISAFObject_Execute = Me.GetPriceBase(params)
            Case "MoveRow" : ISAFObject_Execute = Me.MoveRow(params)
            ' pID is forwarded as 0 because any ID the caller gave has already been written into
            ' params above.
            Case Else : ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds the schema of mData: plain columns first, then link fields to other objects, then
    ''' the base query. The SAFConnect setter calls it once, right after creating mData.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first means a repeated call replaces the field list instead of appending
            ' duplicates.
            .Clear()
            Dim lField As ISAFField

            ' Primary key, required, with a unique index. The VDVOUCHERROW, SDINVOICEROWPENALTY
            ' and NEXT links use its value as their query parameter.
            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(lField)

            ' Required small-integer column, with no Calculated flag.
            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFSmallType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
            End With
            .Add(lField)

            ' From here to ALTQUANTITY the value columns are flagged Calculated. The exception is
            ' SOURCEIDFIRST, which is required and not calculated.
            lField = .newField
            With lField
                .Name = "UNITPRICE"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            ' Tax, gross and plain amounts each come as a Float triplet of plain, BASE and REF
            ' columns. Prices, quantities, mass and discount use the Currency type.
            lField = .newField
            With lField
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Float column flagged Calculated, like the amount triplets, but with no BASE or
                ' REF partner.
                .Name = "STATAMOUNT"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Required and indexed. Its index appears as I_SDInvoiceRow_SOURCEIDFIRST in the
                ' order information returned by Attributes.
                .Name = "SOURCEIDFIRST"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' One of four 127-character strings marked both RefDependent and Calculated,
                ' alongside NAME, COUNTRY and ALTUNIT. It is the only one of them that is indexed.
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefDependent) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Sort position within the table. AddNew assigns it as last plus one, and Init's
                ' default order uses it first.
                .Name = "SORTNO"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Quantity, AltQuantity and Amount are the three values IsValid requires not to be
                ' all zero.
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "PRICE"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "NETMASS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' RefDependent and Calculated text of up to 127 characters, declared like
                ' SOURCEDOCNO but without an index.
                .Name = "NAME"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefDependent) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GROSSAMOUNT"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GROSSAMOUNTBASE"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GROSSAMOUNTREF"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "EXPLANATION"
                .FType = SAFDataType.SAFTextType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Calculated date column. DELIVERYDATE below is declared the same way.
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDateType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "DISCOUNTPERCENT"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "DELIVERYDATE"
                .FType = SAFDataType.SAFDateType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "COUNTRY"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefDependent) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Single-character Calculated code column, declared like ARTICLETYPE.
                .Name = "COMPLETIONTYPE"
                .FType = SAFDataType.SAFStringType
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Calculated Currency quantity separate from QUANTITY and BASEQUANTITY. IsValid
                ' does not check it.
                .Name = "CNQUANTITY"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "BASEUNITPRICE"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "BASEQUANTITY"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Single-character column. When it is empty, IsValid fills it from the linked
                ' article.
                .Name = "ARTICLETYPE"
                .FType = SAFDataType.SAFStringType
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Float column that Update rounds to two decimals and IsValid checks together with
                ' the quantities.
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFFloatType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' RefDependent text of up to 127 characters, declared beside ALTQUANTITY, the
                ' third value in IsValid's non-zero check.
                .Name = "ALTUNIT"
                .FType = SAFDataType.SAFStringType
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefDependent) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "ALTQUANTITY"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldCalculated) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Foreign keys start here. Each is a required Long flagged RefClustered and has a
                ' matching link field further down. Only some are indexed, and the indexed ones
                ' are those named in the order information.
                .Name = "IDSDINVOICE"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Not indexed here, but the order information names it as the clustered key. The
                ' DOC link resolves it against SDINVOICE.
                .Name = "IDDOC"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Five GA register keys, followed by five GB register keys. Each is resolved by
                ' the link field of the same name without the ID prefix.
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            ' From here to IDDRSTORE, every key column is required and flagged RefClustered; the
            ' indexed ones match entries in the order information.
            With lField
                .Name = "IDGRTAX"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRBARCODE"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRARTICLECAT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' IsValid rejects zero here. It is also the key the GRARTICLE link uses to supply
                ' ArticleType.
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDSTATCURRENCY"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Not indexed on its own, but paired with IDFirst in the composite index
                ' I_SDInvoiceRow_IDFirst_IDDRStore listed in the order information.
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRPRICELIST"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRCPRICELIST"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Indexed self-reference. The NEXT and FIRST links both use it, and the children
                ' information lists SDInvoiceRow under IDFIRST.
                .Name = "IDFIRST"
                .FType = SAFDataType.SAFLongType
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRequiredEntry) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldRefClustered) = True
                .IndexType = IndexTypeEnum.SAFIndexed
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Child link. The query placeholder is paired with this row's ID field, so the
                ' link covers voucher rows whose IDSDINVOICEROW equals this row's ID. It uses the
                ' query-on-load-and-update attribute, not cascading.
                .Name = "VDVOUCHERROW"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkQueryOnLoadUpd
                .LinkQuery = "IDSDINVOICEROW=<?>"
                With .LinkProperty
                    .Name = "IDSDINVOICEROW" : .Value = "ID"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Parent link resolved by IDREF from IDSDINVOICE. The DOC link below targets the
                ' same object type but takes its key from IDDOC.
                .Name = "SDINVOICE"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "SDINVOICE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF" : .Value = "IDSDINVOICE"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "DOC"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "SDINVOICE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF" : .Value = "IDDOC"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Each register link targets the object of the same name and matches its ID
                ' against the register key column with the same suffix. The GB registers follow
                ' the same pattern.
                .Name = "GAREGISTER1"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GAREGISTER3"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GAREGISTER4"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GAREGISTER5"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Child link shaped like VDVOUCHERROW and keyed on this row's ID. Its
                ' LinkAttributes combines SAFLinkQueryOnLoadUpd with an extra bit, so it behaves
                ' differently from that link.
                .Name = "SDINVOICEROWPENALTY"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "SDINVOICEROWPENALTY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkQueryOnLoadUpd Or 1
                .LinkQuery = "IDSDINVOICEROW=<?>"
                With .LinkProperty
                    .Name = "IDSDINVOICEROW" : .Value = "ID"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' From here to GRCPRICELIST each link is cascading and finds its target by ID from
                ' the matching key column. The link name differs from the target object type only
                ' for WORKER and STATCURRENCY.
                .Name = "GRTAX"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRTAX"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRUNIT"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRBARCODE"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRBARCODE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRBARCODE"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRARTICLECAT"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRARTICLECAT"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRARTICLE"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRPROJECT"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRPROJECT"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "WORKER"
                .FType = SAFDataType.SAFLinkType
                ' The field is named WORKER, but it links to EREMPLOYEE rows through the IDWORKER
                ' column.
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDWORKER"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "STATCURRENCY"
                .FType = SAFDataType.SAFLinkType
                ' The field is named STATCURRENCY, but it links to GRCURRENCY rows through the
                ' IDSTATCURRENCY column.
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDSTATCURRENCY"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDRSTORE"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRPRICELIST"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRPRICELIST"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "GRCPRICELIST"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "GRCPRICELIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCPRICELIST"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Self link forward: the rows of this same table whose IDFIRST equals this row's
                ' ID. Its attribute value also carries extra bits beyond SAFLinkQueryOnLoadUpd.
                .Name = "NEXT"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "SDINVOICEROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkQueryOnLoadUpd Or 3
                .LinkQuery = "IDFIRST=<?>"
                With .LinkProperty
                    .Name = "IDFIRST" : .Value = "ID"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Self link back: the single row whose ID equals this row's IDFIRST. Together with
                ' NEXT it ties rows into groups keyed on IDFIRST.
                .Name = "FIRST"
                .FType = SAFDataType.SAFLinkType
                .LinkObject = "SDINVOICEROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkCascading
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDFIRST"
                End With
            End With
            .Add(lField)

            ' Set after the fields so the schema exists before any query. The statement reads the
            ' whole table, and narrowing is left to Filter and Order.
            mData.Query = "SELECT * FROM SDINVOICEROW"

        End With
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name returned without consulting mData.
            ISAFObject_SAFType = "SDInvoiceRow"
        End Get
    End Property

    ''' <summary>
    ''' From here, navigation and editing members forward straight to mData. Their results and
    ''' cursor effects are exactly those of the inner object.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The offset and the optional start position go unchanged to mData; Nothing means no explicit
    ''' start was given.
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

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags go to mData unchanged. By default the member query runs and the deep and
    ''' local queries do not.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 and Nothing for start and fields are passed on as given, so mData decides
    ''' what those defaults mean.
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
    ''' Reads come straight from mData. Writes of value types and strings to a dotted name are
    ''' routed through the linked object named before the first dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is True for strings, so the String test is needed. Objects go straight
            ' to mData even under a dotted name.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' For example, "GRArticle.ArticleType" is split at the first dot only. The link
                ' field GRArticle is fetched and "ArticleType" is written on it. For "A.B.C", the
                ' text "B.C" is handed on to the object found under A.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Strict is switched on in mData before the nested write and stays on
                    ' afterwards, since nothing here resets it.
                    mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectStrict) = True
                    Dim lPos As Integer = InStr(1, pIndex, ".")
                    ' The prefix must name a field holding an ISAFObject. A plain column makes
                    ' CType throw, and a Nothing value makes the .Field call fail.
                    With CType(mData.Field(Left(pIndex, lPos - 1)), ISAFObject)
                        .Field(Mid(pIndex, lPos + 1)) = Value
                    End With
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Init reads this. Setting it before Init replaces the default SortNo, ID order.
    ''' </summary>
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
    ''' InitFields sets the base SELECT. Replacing it here changes what Requery and Init read.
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
    ''' The bookmark value is opaque here. It comes from mData and goes back to mData unchanged.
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
    ''' The getter answers a fixed set of indexes itself, and everything else, Case Else included,
    ''' falls through to mData. The setter always writes to mData, so setting an index answered
    ''' locally does not change what the getter returns; setting Visible to False still reads back
    ''' True.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.ISAFObjectOrderInfo
                    ' A new parameter set is built on every read. It names the clustered key, the
                    ' primary key and each index. The single-column index names match the indexed
                    ' fields in InitFields, and the IDFirst and IDDRStore pair forms the composite
                    ' index.
                    Dim lParams As ISAFParams : lParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(lParams, {"Clustered"}) = "IDDoc"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDFirst_IDDRStore", "Field_1"}) = "IDFirst"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDFirst_IDDRStore", "Field_2"}) = "IDDRStore"
                    SAFServFunctions.ParamsValue(lParams, {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_SOURCEIDFIRST", "Field_1"}) = "SOURCEIDFIRST"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_SOURCEDOCNO", "Field_1"}) = "SOURCEDOCNO"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDSDINVOICE", "Field_1"}) = "IDSDINVOICE"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDGRARTICLE", "Field_1"}) = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDGRDEPARTMENT", "Field_1"}) = "IDGRDEPARTMENT"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDGRPROJECT", "Field_1"}) = "IDGRPROJECT"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDBRACCOUNT", "Field_1"}) = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(lParams, {"I_SDInvoiceRow_IDFIRST", "Field_1"}) = "IDFIRST"
                    ISAFObject_Attributes = lParams
                    Exit Property
                Case ISAFObjectAttributeEnum.ISAFObjectChildrenInfo
                    ' An array with bounds 3 and 2 gives four rows of three columns: child type,
                    ' foreign key column, and a Boolean flag. Only the VDVoucherRow entry has the
                    ' flag set. GPCReportRow has no link field in InitFields.
                    Dim lChildren(3, 2)
                    lChildren(0, 0) = "VDVoucherRow" : lChildren(0, 1) = "IDSDINVOICEROW" : lChildren(0, 2) = True
                    lChildren(1, 0) = "SDInvoiceRowPenalty" : lChildren(1, 1) = "IDSDINVOICEROW" : lChildren(1, 2) = False
                    lChildren(2, 0) = "SDInvoiceRow" : lChildren(2, 1) = "IDFIRST" : lChildren(2, 2) = False
                    lChildren(3, 0) = "GPCReportRow" : lChildren(3, 1) = "IDSDINVOICEROW" : lChildren(3, 2) = False
                    ISAFObject_Attributes = lChildren
                    Exit Property
                ' Returns this wrapper's message from IsValid, not mData's own attribute. An inner
                ' failure reaches it only because IsValid copies the inner text.
                Case ISAFObjectAttributeEnum.ISAFObjectErrDescription : ISAFObject_Attributes = mErrorDescription : Exit Property
                ' Fixed False, so the Required flags set in InitFields are not waived through this
                ' attribute.
                Case ISAFObjectAttributeEnum.ISAFObjectIgnoreRequired : ISAFObject_Attributes = False : Exit Property
                Case ISAFObjectAttributeEnum.ISAFObjectVisible : ISAFObject_Attributes = True : Exit Property
                ' Fixed type code returned without consulting mData.
                Case ISAFObjectAttributeEnum.ISAFObjectSAFTypeCode : ISAFObject_Attributes = 57 : Exit Property

                ' Reading Prev or Next moves the record. The inner object goes under "OB" and the
                ' requested attribute index under "Direction", and MoveRecord's result becomes the
                ' attribute value.
                Case ISAFObjectAttributeEnum.ISAFObjectPrev, ISAFObjectAttributeEnum.ISAFObjectNext
                    Dim lParams As ISAFParams : lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, {"OB"}) = mData
                    SAFServFunctions.ParamsValue(lParams, {"Direction"}) = index
                    ISAFObject_Attributes = Me.MoveRow(lParams)
                    Exit Property

                ' Fixed True, answered here for every caller.
                Case ISAFObjectAttributeEnum.ISAFObjectSupportBeforeAfterUpdate : ISAFObject_Attributes = True : Exit Property

                Case Else
            End Select
            ' Every index not handled above, including Strict, which the Field setter turns on, is
            ' read from mData.
            ISAFObject_Attributes = mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on mData, not on this wrapper, so both report the same value.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData, points its Parent at this wrapper, gives it the
    ''' connection and then builds the schema. InitFields comes last because it needs mData. Later
    ''' assignments replace only mSAFConnect, and mData keeps the connection it received first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned as given, with no effect on mData, whose own Parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class

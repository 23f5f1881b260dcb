' Wraps a generic data object, obtained from the connection, as a supply-row record set and
' exposes it through the ISAFObject interface, and most members simply forward to that inner
' object. Setting SAFConnect is the required first step: it creates the inner object, makes this
' class its parent, and builds the field list and base query. Init must come after it, because
' Init reads and positions the inner object. On top of the forwarding, IsValid checks amounts and
' the article on the current row, AddNew numbers new rows by SortNo, and Execute and two move
' attributes route to a shared row-moving service. Attributes also answers several values itself,
' including the table's index layout, and validation error text is kept in one field and handed
' back through the LASTERROR attribute. Option Compare Text makes every string comparison here
' case-insensitive, including the Execute name switch and the empty-text checks.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients bind to the
''' ISAFObject members rather than to a generated class interface. From COM, the public MoveRow is
''' therefore reached through Execute or the move attributes.
''' </summary>
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), ProgId("SDSupplyRow_NET.SDSupplyRow"), _
 ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class SDSupplyRow
	Implements SAFTypeLibNET.ISAFObject
	'local variable to hold reference to SAFConnect object
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	'local variable to hold reference to Data object
	Private mData As SAFTypeLibNET.ISAFObject
	'local variable to hold reference to Parent object
	Private mParent As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Written by IsValid and returned by the LASTERROR attribute. A passing check does not clear
	''' it, so after a failed and then a successful validation the old message is still returned.
	''' </summary>
	Private mErrorDescription As String = ""
	
	' Do the actual init
	Private Function InitImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.Init

        ' A default order by SortNo then ID is supplied only when no order has been set, so an
        ' order assigned before Init is kept. AddNew's numbering depends on the SortNo order.
        If mData.Order = "" Then mData.Order = "SortNo, ID"
        InitImplementation = mData.Init
        ' Moving to the last row and back to the first runs even when Init returned False, so
        ' callers should test the return value rather than the cursor position.
        mData.LastRec()
        mData.FirstRec()
	End Function
	
	''' <summary>
	''' Checks the current row in three stages: the inner object's own validity, then an empty
	''' cursor, then this class's row rules. Each failure stores a message in mErrorDescription and
	''' returns False.
	''' </summary>
	Private ReadOnly Property IsValidImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            With mData
                IsValidImplementation = .IsValid()
                If Not IsValidImplementation Then
                    ' The inner object's error text is copied here so that LASTERROR read from
                    ' this class reports it.
                    mErrorDescription = .Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeLASTERROR)
                ' At EOF there is no current row to inspect, so an empty set or a cursor past the
                ' end counts as valid without the row rules.
                ElseIf .EOF Then
                    IsValidImplementation = True
                Else
                    With mData
                        ' At least one of the three values must be non-zero. For example, Amount
                        ' 0, Quantity 0 and AltQuantity 2.5 passes, while all three at 0 fails
                        ' with the Err_AOrQValueNeeded text. Because And does not short-circuit,
                        ' all three fields are read every time.
                        If .Field("Amount") = 0 And .Field("Quantity") = 0 And .Field("AltQuantity") = 0 Then
                            ' The message key is translated through the connection's parent, with
                            ' the current user's language and the company default language as the
                            ' two language arguments.
                            mErrorDescription = mSAFConnect.Parent.Translate("Err_AOrQValueNeeded", SAFTypeLibNET.SAFLanguageEnum.lngCurrentUser, SAFTypeLibNET.SAFLanguageEnum.lngCompanyDefault)
                            IsValidImplementation = False
                        ' Reached only when some value is non-zero. A row whose article id is 0
                        ' then fails with Err_ArticleIDNeeded.
                        ElseIf .Field("IDGRArticle") = 0 Then
                            mErrorDescription = mSAFConnect.Parent.Translate("Err_ArticleIDNeeded", SAFTypeLibNET.SAFLanguageEnum.lngCurrentUser, SAFTypeLibNET.SAFLanguageEnum.lngCompanyDefault)
                            IsValidImplementation = False
                        Else
                            ' A passing check also writes to the row: an empty ArticleType is
                            ' filled from the dotted name GRArticle.ArticleType read through
                            ' mData. Calling IsValid can therefore leave the current row changed.
                            If .Field("ArticleType") = "" Then .Field("ArticleType") = .Field("GRArticle.ArticleType")
                        End If
                    End With
                End If
            End With
        End Get
    End Property
	
	''' <summary>
	''' Numbers the new row one above the SortNo of the last row in the current order. SortNo
	''' therefore stays a running sequence while rows are ordered by SortNo, as Init's default is;
	''' for example, existing SortNo values 1, 2 and 7 give the new row 8.
	''' </summary>
	Private Function AddNewImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew

        Dim result As Boolean
        Dim newSortNo As Integer

        With mData
            ' This move must come before AddNew: afterwards the cursor stands on the new blank
            ' row, and the last existing row's SortNo could no longer be read.
            .LastRec()
            newSortNo = .Field("SortNo") + 1
            ' AddNew leaves the cursor on the new row, so the number computed beforehand is
            ' written into it, whatever AddNew returned.
            result = .AddNew
            .Field("SortNo") = newSortNo
        End With
        Return result
	End Function
	
    ''' <summary>
    ''' Hands the parameter set to the shared MoveRecord service and returns its result unchanged,
    ''' as an untyped Object since no return type is declared. Execute calls it with the caller's
    ''' parameters; the move attributes call it with OB set to mData and Direction set to the
    ''' requested attribute.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        MoveRow = SAF.ServFunctions.SAFServFunctions.MoveRecord(pParams)
    End Function

	''' <summary>
	''' Dispatches named commands: "MoveRow" goes to MoveRow, and every other name goes to the inner
	''' object's Execute with the same parameter set.
	''' </summary>
	Private Function ExecuteImplementation(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' When no parameters are passed, a fresh set is created. Because params is ByRef, a caller
        ' that passed a variable holding Nothing receives the new set back.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is used only here. It becomes the ID entry (path ID, 1) of the newly created
            ' set, and only when it is non-zero; a pID passed together with an existing parameter
            ' set is ignored.
            If pID <> 0 Then params.ParamsValue(New String() {"ID", "1"}) = pID
        End If

        ' Under Option Compare Text the match ignores case, so "moverow" also reaches MoveRow.
        Select Case name
            Case "MoveRow"
                ExecuteImplementation = MoveRow(params)
            Case Else
                ExecuteImplementation = mData.Execute(name, params)
        End Select
	End Function
	
	''' <summary>
	''' Builds the inner object's field definitions and then its base query. It runs from the
	''' SAFConnect setter, once, right after mData is created. Plain value fields come first, then
	''' ID columns marked key and mandatory, then object fields that resolve those IDs to linked
	''' records.
	''' </summary>
	Private Sub InitFields()
        Dim field As SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Clearing first makes the list consist of exactly the definitions added below.
            .Clear()
            ' Every field follows the same steps: take a blank definition from newField, set its
            ' name, type and attributes, then Add it to the collection.
            field = .newField
            With field
                ' ID is the identity and key column with a unique index. The table definition in
                ' Attributes names it as the primary key, and the Next object field supplies it as
                ' its query value.
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAIDENTITYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.UniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataByte
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "UnitPrice"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "TaxAmount"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "TaxAmountBase"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "TaxAmountRef"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "StatAmount"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' SourceIDFirst is a key column like IDFirst, but here it has no mandatory flag,
                ' no index and no object field of its own.
                .Name = "SourceIDFirst"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' SortNo gives rows their sequence: Init orders by it by default, and AddNew sets
                ' it to one above the last row.
                .Name = "SortNo"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "ShippedQuantity"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "ShippedAltQuantity"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' Quantity, together with Amount and AltQuantity further down, forms the group of
                ' three values of which IsValid requires at least one to be non-zero.
                .Name = "Quantity"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "Price"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "NetMass"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' Text fields here are sized 127, except CompletionType and ArticleType, which are
                ' sized 1.
                .Name = "Name"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINADESCRIPTIONFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GrossAmount"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GrossAmountBase"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GrossAmountRef"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "ExportID"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "Explanation"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataMemo
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DiscountPercent"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DeliveryDate"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "Country"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINADESCRIPTIONFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "Cost"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "CompletionType"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataText
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "CNQuantity"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "BaseUnitPrice"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "BaseQuantity"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' When ArticleType is empty, IsValid fills it from the linked article.
                .Name = "ArticleType"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataText
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "Amount"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AmountBase"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AmountRef"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataDecimal
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AltUnit"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINADESCRIPTIONFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "AltQuantity"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataCurrency
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINACUSTOMIZEDFIELD) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' IDSDSupply and the other ID fields marked NotUniqueIndex match the seven columns
                ' that the virtual table definition in Attributes lists as separate indexes.
                .Name = "IDSDSupply"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                ' IDDoc has no index type here, but the table definition in Attributes makes it
                ' the clustered key.
                .Name = "IDDoc"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGARegister1"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGARegister2"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGARegister3"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGARegister4"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGARegister5"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGBRegister1"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGBRegister2"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGBRegister3"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGBRegister4"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGBRegister5"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDWorker"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRCompany"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDStatCurrency"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRPriceList"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRCPriceList"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRTax"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRUnit"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRBarCode"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRArticleCat"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' IsValid fails a row whose IDGRArticle is 0, and the GRArticle object field below
                ' resolves this id.
                .Name = "IDGRArticle"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRProject"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRDepartment"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDBRAccount"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDDRStore"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
            End With
            .Add(field)

            field = .newField
            With field
                ' IDFirst holds the ID of another row of this same type. The First and Next object
                ' fields use it, and the second linked filter in Attributes names it.
                .Name = "IDFirst"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAKEYFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeINAMANDATORY) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.NotUniqueIndex
            End With
            .Add(field)

            ' Object fields name a linked object type and a query with a <?> placeholder. Their
            ' LinkProperty pairs the query's parameter name with the local column given in Value;
            ' here IDREF is paired with IDSDSupply.
            field = .newField
            With field
                .Name = "SDSupply"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "SDSUPPLY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDSDSupply"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' Doc links to the same SDSUPPLY type as SDSupply but is paired with IDDoc instead
                ' of IDSDSupply.
                .Name = "Doc"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "SDSUPPLY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDDoc"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' GARegister1 to GARegister5 and GBRegister1 to GBRegister5 share one pattern: the
                ' link type is the field name in capitals, the query is on ID, and the value comes
                ' from the matching ID column.
                .Name = "GARegister1"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGARegister1"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GARegister2"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGARegister2"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GARegister3"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGARegister3"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GARegister4"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGARegister4"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GARegister5"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGARegister5"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GBRegister1"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBRegister1"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GBRegister2"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBRegister2"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GBRegister3"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBRegister3"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GBRegister4"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBRegister4"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GBRegister5"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBRegister5"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' Worker pairs IDWorker with the EREMPLOYEE type, and StatCurrency below pairs
                ' IDStatCurrency with GRCURRENCY, so these field names differ from their link
                ' types.
                .Name = "Worker"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWorker"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRCompany"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCompany"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "StatCurrency"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDStatCurrency"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRPriceList"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPriceList"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRCPriceList"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRCPRICELIST"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCPriceList"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRTax"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRTAX"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTax"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRUnit"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRUNIT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUnit"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRBarCode"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRBARCODE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRBarCode"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRArticleCat"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRArticleCat"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' IsValid reads GRArticle.ArticleType by this field's name to fill an empty
                ' ArticleType.
                .Name = "GRArticle"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRArticle"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRProject"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRPROJECT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRProject"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRDepartment"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDepartment"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "BRAccount"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRAccount"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DRStore"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "DRSTORE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRStore"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' Next points the other way from First: its query is on IDFirst, with this row's
                ' own ID as the value, and the many-to-one flag is added to the member-function
                ' flag by summing the two enum values.
                .Name = "Next"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "SDSUPPLYROW"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION + SAFTypeLibNET.LinkAttributeEnum.LAMANYTOONE
                .LinkQuery = "IDFirst=<?>"
                With .LinkProperty
                    .Name = "IDFirst"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' First pairs this row's IDFirst with the ID of a row of the same type, the
                ' reverse of Next.
                .Name = "First"
                .FType = SAFTypeLibNET.SAFDataType.SAFDataObject
                .LinkObject = "SDSUPPLYROW"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LAMEMBERFUNCTION
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFirst"
                End With
            End With
            .Add(field)

            ' The base query is set last, after all fields are added. The Query property can
            ' replace it later.
            mData.Query = "SELECT * FROM SDSUPPLYROW"
        End With
	End Sub
	
	''' <summary>
	''' The type name reported for this object is the fixed text SDSupplyRow.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			SAFType = ("SDSupplyRow")
		End Get
	End Property
	
	''' <summary>
	''' Update forwards straight to mData; this method does not call IsValid itself.
	''' </summary>
	Private Function UpdateImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		UpdateImplementation = mData.Update
	End Function
	
	''' <summary>
	''' Cancel and Delete act on the inner object's current row, the same cursor that IsValid and
	''' AddNew use.
	''' </summary>
	Private Function CancelUpdateImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		CancelUpdateImplementation = mData.CancelUpdate
	End Function
	
	Private Function DeleteImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		DeleteImplementation = mData.Delete
	End Function
	
	''' <summary>
	''' The offset and the optional start bookmark are passed to mData unchanged.
	''' </summary>
	Private Function MoveImplementation(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		MoveImplementation = mData.Move(off, start)
	End Function
	
	''' <summary>
	''' The four navigation methods return the inner object's result unchanged. IsValid, AddNew and
	''' Init move the same cursor.
	''' </summary>
	Private Function FirstRecImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		FirstRecImplementation = mData.FirstRec
	End Function
	
	Private Function LastRecImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		LastRecImplementation = mData.LastRec
	End Function
	
	Private Function PrevRecImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		PrevRecImplementation = mData.PrevRec
	End Function
	
	Private Function NextRecImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		NextRecImplementation = mData.NextRec
	End Function
	
	Private ReadOnly Property CountImplementation() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			CountImplementation = mData.Count
		End Get
	End Property
	
	''' <summary>
	''' All three requery flags pass through with their defaults: member query on, deep and local
	''' off.
	''' </summary>
	Private Function RequeryImplementation(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		RequeryImplementation = mData.Requery (memberQuery, deep, localQuery)
	End Function
	
	''' <summary>
	''' Find uses the automatic direction unless the caller gives one.
	''' </summary>
	Private Function FindImplementation(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionAUTO) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		FindImplementation = mData.Find (vFind, direction)
	End Function
	
	''' <summary>
	''' Replaces the inner object's structure with the given fields. This class's CANRESTRUCTURE
	''' attribute answers True.
	''' </summary>
	Private Function ChangeStructureImplementation(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		ChangeStructureImplementation = mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property LinkPropertyImplementation() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			LinkPropertyImplementation = mData.LinkProperty
		End Get
	End Property
	
	''' <summary>
	''' A rows value of -1 is the default passed on when the caller gives no count.
	''' </summary>
	Private Function GetRowsImplementation(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		GetRowsImplementation = mData.GetRows ( rows, start, fields, includeBookmarks)
	End Function
	
	''' <summary>
	''' Returns the inner object's field collection, as built by InitFields.
	''' </summary>
	Private ReadOnly Property FieldsImplementation() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			FieldsImplementation = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Reads go straight to mData. Writes take one of three routes, depending on the kind of value
	''' and on whether the name contains a dot.
	''' </summary>
	Private Property FieldImplementation(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			FieldImplementation = mData.Field ( pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object references other than strings are passed straight to mData. The string test
			' is needed because IsReference is also True for strings, so text values go on to the
			' name checks below.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				' HOLDCHANGES is switched on for mData before the linked write and is not switched
				' off again here.
				mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeHOLDCHANGES) = True
				Dim point As Integer = InStr(1, pIndex, ".")
				' The part before the dot must name a field whose value can be used as an
				' ISAFObject, such as the GRArticle object field.
				Dim linkedObj As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, point - 1))
				linkedObj.Field(Mid(pIndex, point + 1)) = Value
			Else
				' Names without a dot, with numbers, text or other non-object values, go straight
				' to mData.
				mData.Field ( pIndex) = Value
			End If
		End Set
	End Property
	
	''' <summary>
	''' Init fills in SortNo, ID only when this is empty, so an order set beforehand is kept.
	''' </summary>
	Private Property OrderImplementation() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			OrderImplementation = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	''' <summary>
	''' The filter is held by mData; this class adds no filtering of its own.
	''' </summary>
	Private Property FilterImplementation() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			FilterImplementation = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	''' <summary>
	''' Starts as SELECT * FROM SDSUPPLYROW, set by InitFields; setting it replaces that text in
	''' mData.
	''' </summary>
	Private Property QueryImplementation() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			QueryImplementation = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property BOFImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			BOFImplementation = mData.BOF
		End Get
	End Property
	
	''' <summary>
	''' IsValid treats EOF as a state with no row to check, which passes validation.
	''' </summary>
	Private ReadOnly Property EOFImplementation() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			EOFImplementation = mData.EOF
		End Get
	End Property
	
	Private Property BookmarkImplementation() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			BookmarkImplementation = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	''' <summary>
	''' Answers some attributes itself and forwards the rest. The table definition and the linked
	''' filters are built anew on each read.
	''' </summary>
	Private Property AttributesImplementation(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Dim params As SAFParamsTypeLib.ISAFParams
			Dim pParams As SAFParamsTypeLib.ISAFParams
			
			Select Case index
                ' The table layout puts IDDoc as the clustered key and ID as the primary key, then
                ' seven named indexes, each with one column under Field_1.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeVIRTUALTABLEDEFINITION
                    params = mSAFConnect.Parent.newISAFParams()
                    params.ParamsValue(New String() {"Clustered"}) = "IDDoc"
                    params.ParamsValue(New String() {"Primary"}) = "ID"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDSDSUPPLY", "Field_1"}) = "IDSDSupply"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDGRCOMPANY", "Field_1"}) = "IDGRCompany"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDGRARTICLE", "Field_1"}) = "IDGRArticle"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDGRPROJECT", "Field_1"}) = "IDGRProject"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDGRDEPARTMENT", "Field_1"}) = "IDGRDepartment"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDBRACCOUNT", "Field_1"}) = "IDBRAccount"
                    params.ParamsValue(New String() {"I_SDSupplyRow_IDFIRST", "Field_1"}) = "IDFirst"
                    AttributesImplementation = params
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeLINKEDFILTER
                    ' A 2 by 3 array, with bounds 0 to 1 and 0 to 2. Each row holds an object type
                    ' name, a column name and a Boolean: SDOrderRow with IDSDSUPPLYROW and True,
                    ' then SDSupplyRow with IDFIRST and False.
                    Dim linkedFilters(1, 2) As Object
                    linkedFilters(0, 0) = "SDOrderRow"
                    linkedFilters(0, 1) = "IDSDSUPPLYROW"
                    linkedFilters(0, 2) = True
                    linkedFilters(1, 0) = "SDSupplyRow"
                    linkedFilters(1, 1) = "IDFIRST"
                    linkedFilters(1, 2) = False
                    AttributesImplementation = linkedFilters
                ' Returns this class's stored validation text, not the inner object's. IsValid
                ' copies the inner text in when the inner check fails.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeLASTERROR
                    AttributesImplementation = mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeINAUSESTEMPTABLE
                    AttributesImplementation = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDONTSYNCHRONIZE
                    AttributesImplementation = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeCONTEXTID
                    ' A fixed context number, returned as is.
                    AttributesImplementation = 3182
                ' Reading either move attribute performs a move. A new parameter set carries the
                ' inner object as OB and the requested attribute value as Direction, and the read
                ' returns MoveRow's result.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeMOVEPREVROW, _
                        SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeMOVENEXTROW
                    pParams = mSAFConnect.Parent.newISAFParams
                    pParams.ParamsValue(New String() {"OB"}) = mData
                    pParams.ParamsValue(New String() {"Direction"}) = index
                    AttributesImplementation = MoveRow(pParams)
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeCANRESTRUCTURE
                    AttributesImplementation = True
                Case Else
                    ' Any other attribute, including the HOLDCHANGES flag set by the Field setter,
                    ' comes from mData.
                    AttributesImplementation = mData.Attributes(index)
            End Select
			Exit Property
		End Get
		Set(ByVal Value As Object)
			' Every write goes to mData. Setting an attribute that the getter answers itself, such
			' as LASTERROR or CONTEXTID, therefore does not change what the getter returns.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.Attributes(index) = Value
			End If
		End Set
	End Property
	
	''' <summary>
	''' Tag is kept on the inner object, not in this class.
	''' </summary>
	Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' Assigning the connection is the setup step that all other members depend on.
	''' </summary>
	Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			'store local reference to coonect object
			mSAFConnect = Value
			
			'if data object has not already been created then create one
			'NOTE: In general the local variable will not have been created until now
			'but it may have been if needed during the property set call
			If mData Is Nothing Then
				' This block runs only while mData is Nothing. A later SAFConnect assignment
				' changes mSAFConnect only; mData keeps the connection and fields it received the
				' first time.
				mData = mSAFConnect.GetISAFObjectImpl()

				'point the Data SAFObjects parent to this class
				'thus any code run inside the Data object will see this class as its parent
				mData.Parent = Me

				'set SAF Objects connection for itslef
				mData.SAFConnect = mSAFConnect
				
				'inintiate the field structure
				InitFields()
			End If
		End Set
	End Property
	
	''' <summary>
	''' Holds whatever parent a caller assigns. It is separate from mData.Parent, which the
	''' SAFConnect setter points at this instance.
	''' </summary>
	Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
	End Property
	
End Class

Imports Mellaria
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Partial Public Class SDOrder :  Implements ISAFObject

    ''' <summary>
    ''' Builds the full field list of the sales order in a fixed sequence: plain columns, then key
    ''' columns that point at other records, then object fields that describe links. The list is
    ''' interleaved in places. Object fields name the scalar fields they use only as text in
    ''' LinkProperty.Value. A scalar field that is renamed or dropped must therefore be changed in
    ''' every link that names it.
    ''' </summary>
    Private Sub InitFields()
        ' A single variable carries every field through its setup. Each With block sets properties
        ' on whatever tmpField points at. So each block relies on the fresh object fetched from
        ' newField just before it, and on Add being called before the next fetch. Moving a
        ' newField call or an Add out of that rhythm would put one field's settings on another.
        Dim tmpField As ISAFField
        ' Every newField, Add and Clear call below acts on the mData.Fields collection. The object
        ' name and query text are set on mData only after the last field has been added, in the
        ' separate With block at the end of the method.
        With mData.Fields
            ' The collection is cleared first, so a second call rebuilds the list instead of
            ' holding every field name twice.
            .Clear()
            ' tmpField is reassigned from newField before every With block, so each block
            ' configures only the field that the following Add puts into the collection.
            tmpField = .newField
            With tmpField
                ' ID is key and identity. The primary index goes to IDREF, not to this field.
                .Name = "ID"
                ' ID is an atInteger, the same type as IDREF and as every key column whose name
                ' starts with ID. Its value is what the links that match target columns such as
                ' IDSOURCEDOC, IDGDOCUMENT or IDDOC pass as <?>.
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The field names from BOOKEDORDER to USEPACKAGE are in alphabetical order, and
                ' the run from APPROXDIFFERENCE to TOTALAMOUNTREF is sorted the same way.
                ' SYS_FLAGS and TS sit outside both orders. BOOKEDORDER is also the first of six
                ' atBoolean fields, with FACTORING, GROSS_NET, ISAPPROXIMATED, ISCERTIFIED and
                ' ISCHANGED, and none of the six sets a Size.
                .Name = "BOOKEDORDER"
                .FType = SAFDataType.atBoolean
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' COMPANYADDR opens the group of twelve 127-character text fields: COMPANYADDR,
                ' COMPANYNAME, CONTRACTNO, COUNTRY, DELIVERYLOCATION, E_MAIL, PARTNERADDR,
                ' PARTNERNAME, PRICELIST, SUBSCRIBERCPERSON, EXTERNALID and SOURCEDOCNO. Every
                ' field sized 127 sets atNullable, and no field of any other size does.
                .Name = "COMPANYADDR"
                .FType = SAFDataType.atString
                ' Size is set on every atString field and on no field of another type. At 127, a
                ' company address of 127 characters fits the declared width, and one of 128
                ' characters exceeds it.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' No LinkProperty.Value in this method names a text field, because every link is
                ' fed from ID, IDREF or an integer key column. COMPANYNAME and COMPANYADDR
                ' therefore play no part in reaching the GRCOMPANY records behind the OWNER,
                ' PARTNER and GRCOMPANY links.
                .Name = "COMPANYNAME"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' CONTRACTNO is free text and is declared apart from IDGDCONTRACT, the integer key
                ' that feeds the GDCONTRACT link. Changing one of the two declarations leaves the
                ' other and its link untouched.
                .Name = "CONTRACTNO"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Among the 127-character fields, only EXTERNALID and SOURCEDOCNO also carry
                ' atIdentity, and only SOURCEDOCNO is indexed. COUNTRY has exactly the settings of
                ' the other text fields in this first run.
                .Name = "COUNTRY"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DELIVERYDATE is one of seven atDateTime fields: DELIVERYDATE, EMAILEDTS,
                ' PRINTEDTS, DEALDATE, DOCDATE, PROMPTDATE and TS. Only DEALDATE and DOCDATE are
                ' indexed, only TS is flagged as a key field, and none of the seven sets Size.
                .Name = "DELIVERYDATE"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DELIVERYLOCATION is text only. The delivery links DRINTRTERMDELIVERY and
                ' GRTERMDELIVERY are fed from their own integer keys, IDDRINTRTERMDELIVERY and
                ' IDGRTERMDELIVERY, and do not read this column.
                .Name = "DELIVERYLOCATION"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Nothing in this method checks what E_MAIL contains. The declaration fixes only
                ' its type, its 127-character size and its flags. The underscore is part of the
                ' name, as it is in SYS_FLAGS and GROSS_NET, so the field has to be looked up with
                ' exactly this spelling.
                .Name = "E_MAIL"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' EMAILEDTS and PRINTEDTS are declared with identical settings: date-time and
                ' not-null, with no key flag, no identity flag and no index.
                .Name = "EMAILEDTS"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' FACTORING matches BOOKEDORDER in every setting. The later booleans, GROSS_NET,
                ' ISAPPROXIMATED, ISCERTIFIED and ISCHANGED, sit in the run that also carries
                ' atIdentity, which FACTORING and BOOKEDORDER do not.
                .Name = "FACTORING"
                .FType = SAFDataType.atBoolean
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "FILESOURCE"
                .FType = SAFDataType.atString
                ' FILESOURCE is the widest string field at 512. The other free-form strings stop
                ' at 127. DESCRIPTION and EXPLANATION use atText and set no Size.
                .Size = 512
                ' FILESOURCE is not-null but, unlike the 127-character text fields, sets no
                ' atNullable. The same holds for every other string field whose size is not 127.
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' With Size 1, a single character such as Y fits INREGIONFLOW, while a
                ' two-character value such as AB already exceeds the declared width.
                .Name = "INREGIONFLOW"
                .FType = SAFDataType.atString
                ' Size 1 limits INREGIONFLOW to a single character. USEPACKAGE, DEALSTATE and
                ' DOCSTATE are sized the same way.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PARTNERADDR and PARTNERNAME are text held on the order itself. The partner
                ' record is reached only through the integer IDPARTNER and the PARTNER link. The
                ' partner's bank account is reached through IDPARTNERBACC and PARTNERBACC.
                .Name = "PARTNERADDR"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "PARTNERNAME"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PRICECUT is typed atCurrency, as is PENALTYPERCENT further down, while every
                ' amount field is atFloat. Values moved between the two groups change type.
                .Name = "PRICECUT"
                ' atCurrency is used by PRICECUT and PENALTYPERCENT alone. Like every numeric type
                ' in this list, it is declared without a Size.
                .FType = SAFDataType.atCurrency
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PRICELIST is text and is separate from IDGRPRICELIST, the integer key that the
                ' GRPRICELIST link reads. Editing either declaration leaves the other unchanged.
                .Name = "PRICELIST"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "PRINTEDTS"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SUBSCRIBERCPERSON is text and is not tied to IDGRCOMPCONTPERSON. That key alone
                ' chooses the record the GRCOMPCONTPERSON link reads.
                .Name = "SUBSCRIBERCPERSON"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' USEPACKAGE shares the one-character size of INREGIONFLOW and, like it, lacks
                ' atIdentity. DEALSTATE and DOCSTATE, also sized 1, do carry atIdentity.
                .Name = "USEPACKAGE"
                .FType = SAFDataType.atString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SYS_FLAGS is a short. Unlike the plain fields around it, it is flagged as key
                ' and identity, not as not-null.
                .Name = "SYS_FLAGS"
                ' atShort appears only here. Every other whole-number field is atInteger, from ID
                ' and DOCNO to each ID-prefixed key.
                .FType = SAFDataType.atShort
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            ' The SYS_FLAGS block sits between USEPACKAGE and APPROXDIFFERENCE, outside the
            ' alphabetical order of the runs on either side. It marks the boundary between the two
            ' runs of plain fields.
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The approximation difference, tax amount and total amount each come as a set of
                ' three (plain, BASE, REF), all typed atFloat. A change of type or flags to one
                ' member of a set should be made to all three.
                .Name = "APPROXDIFFERENCE"
                ' Every field from APPROXDIFFERENCE through TS sets atIdentity. Of the fields
                ' before it, only ID and SYS_FLAGS do. A new plain field therefore gets a
                ' different set of flags depending on which run it is copied from.
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' APPROXDIFFERENCEBASE repeats the type and flags of APPROXDIFFERENCE exactly.
                ' Only the name changes, and the REF member below does the same.
                .Name = "APPROXDIFFERENCEBASE"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "APPROXDIFFERENCEREF"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "BOOKSTATE"
                .FType = SAFDataType.atString
                ' Size 2 on BOOKSTATE is wider than the size 1 of DEALSTATE, DOCSTATE,
                ' INREGIONFLOW and USEPACKAGE. A two-character code such as AB fits here but would
                ' exceed each of those four.
                .Size = 2
                ' BOOKSTATE is the only field here given an explicit DefaultValue, and the default
                ' "N" fits within its size of 2.
                .DefaultValue = "N"
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DEALDATE"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                ' The indexed columns are DEALDATE, DOCDATE, DOCGUID, DOCNAME, REFERENCENO,
                ' SOURCEDOCNO, IDSDSUPPLY, IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE. IDREF
                ' alone carries the primary index.
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DEALSTATE"
                .FType = SAFDataType.atString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DESCRIPTION and EXPLANATION are the only atText fields. Both carry not-null and
                ' identity, like the fields around them, and neither is indexed.
                .Name = "DESCRIPTION"
                .FType = SAFDataType.atText
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DOCDATE and DEALDATE are the two indexed date-time fields. Their settings are
                ' identical apart from the name.
                .Name = "DOCDATE"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DOCGUID is a GUID that is both a key field and indexed.
                .Name = "DOCGUID"
                ' atGuid appears only here. The key fields of this record use six different types:
                ' integer for ID and the ID-prefixed keys, short for SYS_FLAGS, GUID for DOCGUID,
                ' double for the REXCHANGERATE pair, date-time for TS, and string for REFTYPE.
                .FType = SAFDataType.atGuid
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DOCNAME"
                .FType = SAFDataType.atString
                ' DOCNAME and REFERENCENO are both limited to 20 characters and both indexed.
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DOCNO is an atInteger like ID but carries no key flag, only not-null and
                ' identity, and it has no index. In this part of the list, DOCNAME and REFERENCENO
                ' are the indexed document columns.
                .Name = "DOCNO"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DOCSTATE"
                .FType = SAFDataType.atString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' EXCHANGERATE and EXCHANGERATEREF are doubles, as are REXCHANGERATE and
                ' REXCHANGERATEREF below. The amount fields are atFloat.
                .Name = "EXCHANGERATE"
                ' atDouble is used only by the four exchange-rate fields: EXCHANGERATE,
                ' EXCHANGERATEREF, REXCHANGERATE and REXCHANGERATEREF.
                .FType = SAFDataType.atDouble
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "EXCHANGERATEREF"
                .FType = SAFDataType.atDouble
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "EXPLANATION"
                .FType = SAFDataType.atText
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "EXTERNALID"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GROSS_NET"
                .FType = SAFDataType.atBoolean
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' ISAPPROXIMATED is declared independently of the APPROXDIFFERENCE set, and this
                ' method derives neither from the other.
                .Name = "ISAPPROXIMATED"
                .FType = SAFDataType.atBoolean
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "ISCERTIFIED"
                ' ISCERTIFIED is the only field marked atHasDefault. This method assigns it no
                ' DefaultValue.
                .Attributes(ISAFFieldAttributeEnum.atHasDefault) = True
                .FType = SAFDataType.atBoolean
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "ISCHANGED"
                .FType = SAFDataType.atBoolean
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PENALTYPERCENT is the second atCurrency field. Unlike PRICECUT, it also carries
                ' atIdentity, since it lies in the later run where every field does.
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.atCurrency
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PROMPTDATE is a single date-time column. The GDPROMPTDATE link further down is
                ' not fed from it; that link reads GDPROMPTDATE rows matched on IDSDORDER against
                ' IDREF.
                .Name = "PROMPTDATE"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' REFERENCENO has the same settings as DOCNAME: 20 characters, not-null, identity
                ' and indexed. A 21-character value exceeds the declared width of either field.
                .Name = "REFERENCENO"
                .FType = SAFDataType.atString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The REXCHANGERATE pair is flagged key and identity, while the EXCHANGERATE pair
                ' is flagged not-null and identity.
                .Name = "REXCHANGERATE"
                .FType = SAFDataType.atDouble
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "REXCHANGERATEREF"
                .FType = SAFDataType.atDouble
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SOURCEDOCNO is text. The SOURCEDOCVDVROW, BDBOOKINGORDER and SOURCEDOCSAFBT
                ' links match their IDSOURCEDOC column against this record's ID and never read
                ' SOURCEDOCNO.
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.atString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.atNullable) = True
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' TAXAMOUNT begins the second three-member amount set, and TOTALAMOUNT begins the
                ' third. All nine members of the three sets share atFloat, not-null and identity,
                ' and none of them is indexed.
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "TOTALAMOUNT"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.atFloat
                .Attributes(ISAFFieldAttributeEnum.atNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' TS is a date-time flagged as key and identity, like SYS_FLAGS.
                .Name = "TS"
                .FType = SAFDataType.atDateTime
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The three IDDRINTR keys, like the IDGR keys through IDSDSUPPLY, are key and
                ' required but not identity. The keys from IDPARTNERBACC on are also identity.
                .Name = "IDDRINTRTRANSPORT"
                ' The key columns come in two blocks, each followed by a block of link fields. The
                ' first runs from IDDRINTRTRANSPORT to IDREF and is followed by the links from
                ' GDOCUMENT to SDSUPPLY. The second runs from IDPARTNERBACC to REFTYPE and is
                ' followed by the links from SOURCEDOCVDVROW to BRACCOUNT. With IDDRINTRTRANSPORT
                ' at 5, the DRINTRTRANSPORT link selects the DRINTRTRANSPORT record whose ID is 5.
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                ' atRequired is set only on key columns. Every key from IDDRINTRTRANSPORT through
                ' REFTYPE carries it. The other key fields, ID, SYS_FLAGS, DOCGUID, the
                ' REXCHANGERATE pair and TS, do not.
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDDRINTRTERMDELIVERY"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDDRINTRCUSTOMSPROC"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDGRCOMPCONTPERSON, IDGRPRICELIST, IDGRTERMPAYMENT and IDGRTERMDELIVERY feed the
                ' GRCOMPCONTPERSON, GRPRICELIST, GRTERMPAYMENT and GRTERMDELIVERY links in the
                ' first link block. Each link names its key only as a string, so renaming a key
                ' here has to be repeated in the matching LinkProperty.Value.
                .Name = "IDGRCOMPCONTPERSON"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRPRICELIST"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRTERMPAYMENT"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDGRTERMDELIVERY and IDDRINTRTERMDELIVERY are distinct keys, each feeding its
                ' own link, GRTERMDELIVERY and DRINTRTERMDELIVERY. Their names differ only in the
                ' prefix, so an edit meant for one is easily applied to the other.
                .Name = "IDGRTERMDELIVERY"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDSDSUPPLY is the only key of the first block with itIndex. IDREF, in the same
                ' block, has the primary index instead.
                .Name = "IDSDSUPPLY"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDREF"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                ' IDREF is the only field with the primary index type. It is the join column of
                ' the query string at the end of this method. It also feeds the GDOCUMENT link,
                ' every child link keyed by IDSDORDER, and DOCSDORDERROW.
                .IndexType = IndexTypeEnum.itPrimaryIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GDOCUMENT"
                .FType = SAFDataType.atObject
                ' GDOCUMENT is the only link field marked as an own property. It matches the
                ' target's ID against this record's IDREF, the same pairing as the join in the
                ' query string.
                .Attributes(ISAFFieldAttributeEnum.atOwnProperty) = True
                ' 4099 is used by GDOCUMENT alone. Every other link carries 4097, 8192, 8193, 8195
                ' or 16384, and this method assigns each value as a literal.
                .LinkAttributes = 4099
                ' In every link in this method, LinkProperty.Name is the column that appears
                ' before =<?> in LinkQuery, and LinkProperty.Value names a field of this record.
                ' Keep the two strings in step when editing a link.
                .LinkQuery = "ID=<?>"
                .LinkObject = "GDOCUMENT"
                With .LinkProperty
                    .Name = "ID"
                    ' With IDREF at 42, GDOCUMENT selects the GDOCUMENT record whose ID is 42.
                    ' That is the same row the join in the query string attaches to this order.
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The children keyed by IDSDORDER are MOORDER, MOOPERATION, SDORDERROW,
                ' GDPROMPTDATE, SDCONSIGNMD, SDINVOICE and SPSHIPMENT. All of them are matched
                ' against IDREF, not against ID.
                .Name = "MOORDER"
                .FType = SAFDataType.atObject
                ' MOORDER's LinkObject equals its field name, as in most links. In DOCSDORDERROW,
                ' SOURCEDOCVDVROW, PARTNERBACC, OWNERBACC, PREVDOCREL, NEXTDOCREL, JOURNALENTRY,
                ' OWNER, PARTNER, WORKER, BDBOOKINGORDER, TJOURNALENTRY, SOURCEDOCSAFBT,
                ' DOCDDSDROW, DOC1DRAFT and DOC2DRAFT the two differ. A search for every link to a
                ' target therefore has to check LinkObject, not field names.
                .LinkObject = "MOORDER"
                ' Every 16384 link is fed from an integer key column other than ID and IDREF.
                ' Every link with any other value is fed from ID or IDREF. MOORDER, with 8192,
                ' takes IDREF.
                .LinkAttributes = 8192
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    ' With IDREF at 42, MOORDER selects the MOORDER rows whose IDSDORDER is 42.
                    ' MOOPERATION, which follows with the same settings apart from its names,
                    ' selects MOOPERATION rows the same way.
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "MOOPERATION"
                .FType = SAFDataType.atObject
                .LinkObject = "MOOPERATION"
                .LinkAttributes = 8192
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SDORDERROW is linked twice: here through the row's IDSDORDER column, and again
                ' as DOCSDORDERROW through its IDDOC column. Both take IDREF, so the two field
                ' names must stay distinct even though the link object is the same.
                .Name = "SDORDERROW"
                .FType = SAFDataType.atObject
                .LinkObject = "SDORDERROW"
                ' 8195 appears on SDORDERROW and DDSTOREDROW only. Each of those two targets is
                ' linked a second time, under another name and with 8192: SDORDERROW as
                ' DOCSDORDERROW, and DDSTOREDROW as DOCDDSDROW.
                .LinkAttributes = 8195
                ' With IDREF holding 42, this link selects the SDORDERROW rows whose IDSDORDER is
                ' 42.
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Same link object as SDORDERROW above, matched on IDDOC instead of IDSDORDER and
                ' still fed from IDREF.
                .Name = "DOCSDORDERROW"
                .FType = SAFDataType.atObject
                .LinkObject = "SDORDERROW"
                .LinkAttributes = 8192
                ' Each query tests only its own column. An SDORDERROW row with IDDOC 42 and
                ' IDSDORDER 50 appears under DOCSDORDERROW of the order whose IDREF is 42. It
                ' appears under SDORDERROW of the order whose IDREF is 50.
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Every link in this method with the attribute value 16384 follows one pattern: a
                ' key column of this record, here IDDRINTRTRANSPORT, is matched against the
                ' target's ID.
                .Name = "DRINTRTRANSPORT"
                .FType = SAFDataType.atObject
                .LinkObject = "DRINTRTRANSPORT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRTRANSPORT"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DRINTRTERMDELIVERY"
                .FType = SAFDataType.atObject
                .LinkObject = "DRINTRTERMDELIVERY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRTERMDELIVERY"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DRINTRCUSTOMSPROC"
                .FType = SAFDataType.atObject
                .LinkObject = "DRINTRCUSTOMSPROC"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRINTRCUSTOMSPROC"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRCOMPCONTPERSON"
                .FType = SAFDataType.atObject
                .LinkObject = "GRCOMPCONTPERSON"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPCONTPERSON"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' GDPROMPTDATE is matched on IDSDORDER like the order children above, so it takes
                ' IDREF, not ID.
                .Name = "GDPROMPTDATE"
                .FType = SAFDataType.atObject
                .LinkObject = "GDPROMPTDATE"
                ' 8193 is shared by GDPROMPTDATE, GRCOMMENT, PREVDOCREL, NEXTDOCREL, GDTAX and
                ' TJOURNALENTRY. GDPROMPTDATE is the only one of them fed from IDREF; the others
                ' take ID.
                .LinkAttributes = 8193
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRPRICELIST"
                .FType = SAFDataType.atObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPRICELIST"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRTERMPAYMENT"
                .FType = SAFDataType.atObject
                .LinkObject = "GRTERMPAYMENT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMPAYMENT"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRTERMDELIVERY"
                .FType = SAFDataType.atObject
                .LinkObject = "GRTERMDELIVERY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMDELIVERY"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SDCONSIGNMD, SDINVOICE and SPSHIPMENT close the IDSDORDER children. All three
                ' use 8192 and the identical query IDSDORDER=<?>, so they differ only in field
                ' name and LinkObject.
                .Name = "SDCONSIGNMD"
                .FType = SAFDataType.atObject
                .LinkObject = "SDCONSIGNMD"
                .LinkAttributes = 8192
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "SDINVOICE"
                .FType = SAFDataType.atObject
                .LinkObject = "SDINVOICE"
                .LinkAttributes = 8192
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "SPSHIPMENT"
                .FType = SAFDataType.atObject
                .LinkObject = "SPSHIPMENT"
                .LinkAttributes = 8192
                .LinkQuery = "IDSDORDER=<?>"
                With .LinkProperty
                    .Name = "IDSDORDER"
                    .Value = "IDREF"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Unlike the other lookups, SDSUPPLY matches the target's IDREF column, not its
                ' ID, against this record's IDSDSUPPLY. IDSDSUPPLY is one of the indexed key
                ' columns above.
                .Name = "SDSUPPLY"
                .FType = SAFDataType.atObject
                .LinkObject = "SDSUPPLY"
                ' SDSUPPLY carries 16384 like the ID lookups, yet its query names IDREF. The
                ' attribute value alone does not show which target column is matched; LinkQuery
                ' and LinkProperty.Name do.
                .LinkAttributes = 16384
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    ' With IDSDSUPPLY at 9, SDSUPPLY selects the SDSUPPLY records whose IDREF is
                    ' 9, not the record whose ID is 9.
                    .Value = "IDSDSUPPLY"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDPARTNERBACC opens the second key block, which runs to REFTYPE. Each key in it
                ' carries atIdentity. Each key except REFTYPE feeds a link further down whose
                ' field name is the key name without the ID prefix.
                .Name = "IDPARTNERBACC"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDOWNERBACC"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' This is the first of ten numbered register keys, IDGAREGISTER1 to 5 and
                ' IDGBREGISTER1 to 5. Each is paired with the link field further down that has the
                ' same name without the ID prefix.
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' From IDDRSTORE to IDBRACCOUNT the keys appear in the same order as their links
                ' from DRSTORE to BRACCOUNT. Links fed from ID are placed between some of those
                ' links. Nothing in the code enforces the matching order.
                .Name = "IDDRSTORE"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDGRTAX feeds GRTAX, a lookup of one GRTAX record by ID. The GDTAX link is
                ' separate: it reads rows whose IDGDOCUMENT equals this record's ID and does not
                ' use IDGRTAX.
                .Name = "IDGRTAX"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' No setting in this method ties IDGRCURRENCY to EXCHANGERATE or to the
                ' REXCHANGERATE pair; each is declared on its own.
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDOWNER and IDOWNERBACC are separate keys. OWNER reads GRCOMPANY through
                ' IDOWNER, and OWNERBACC reads GRBANKACCOUNT through IDOWNERBACC.
                .Name = "IDOWNER"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Of the second key block, only IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE
                ' are indexed.
                .Name = "IDPARTNER"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDWORKER"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' IDSAFFILE feeds the SAFFILE link. The text field FILESOURCE takes no part in
                ' that lookup.
                .Name = "IDSAFFILE"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.atInteger
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .IndexType = IndexTypeEnum.itIndex
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' REFTYPE is the only key field stored as a string, limited to 30 characters. It
                ' is required and indexed.
                .Name = "REFTYPE"
                .FType = SAFDataType.atString
                ' Of the keys from IDPARTNERBACC on, REFTYPE alone feeds no link. With a size of
                ' 30, a 31-character value exceeds its declared width.
                .Size = 30
                .Attributes(ISAFFieldAttributeEnum.atKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.atRequired) = True
                .IndexType = IndexTypeEnum.itIndex
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' From here on, links to records tied to the document take this record's ID, not
                ' IDREF. This covers VDVOUCHERROW, GRCOMMENT, GDOCREL, GDTAX, BBOOKING,
                ' BDBOOKINGO, BTBOOKING, SAFBTRANSACTION, DDSTOREDROW, SAFNOTEROW and GDDRAFT.
                ' Swapping ID and IDREF in any of them changes which rows match.
                .Name = "SOURCEDOCVDVROW"
                .FType = SAFDataType.atObject
                ' Every object field from SOURCEDOCVDVROW to BRACCOUNT sets atIdentity, while none
                ' of the links from GDOCUMENT to SDSUPPLY does. The two link blocks differ in this
                ' flag just as the two key blocks do.
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = 8192
                ' With ID at 17, SOURCEDOCVDVROW selects the VDVOUCHERROW rows whose IDSOURCEDOC
                ' is 17. The value of IDREF plays no part.
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PARTNERBACC and OWNERBACC both target GRBANKACCOUNT, through IDPARTNERBACC and
                ' IDOWNERBACC.
                .Name = "PARTNERBACC"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNERBACC"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' With IDPARTNERBACC at 11 and IDOWNERBACC at 12, PARTNERBACC and OWNERBACC read
                ' GRBANKACCOUNT records 11 and 12. If both keys hold the same number, both links
                ' reach the same account, and nothing here prevents that.
                .Name = "OWNERBACC"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNERBACC"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' GRDOCSERIES and GRDOCTYPE read their targets through IDGRDOCSERIES and
                ' IDGRDOCTYPE. DOCNAME and DOCNO are declared separately and are not fed into
                ' either link.
                .Name = "GRDOCSERIES"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCSERIES"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCTYPE"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRCOMMENT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRCOMMENT"
                ' GRCOMMENT and GDTAX both match their IDGDOCUMENT column against ID.
                .LinkAttributes = 8193
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' PREVDOCREL and NEXTDOCREL both read GDOCREL and both take ID. They differ only
                ' in whether this document is matched as IDPREVDOC or as IDNEXTDOC.
                .Name = "PREVDOCREL"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = 8193
                ' A GDOCREL row with IDPREVDOC 17 and IDNEXTDOC 23 appears under PREVDOCREL of the
                ' document whose ID is 17. It appears under NEXTDOCREL of the document whose ID is
                ' 23.
                .LinkQuery = "IDPREVDOC=<?>"
                With .LinkProperty
                    .Name = "IDPREVDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "NEXTDOCREL"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = 8193
                .LinkQuery = "IDNEXTDOC=<?>"
                With .LinkProperty
                    .Name = "IDNEXTDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GDTAX"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GDTAX"
                .LinkAttributes = 8193
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' JOURNALENTRY reads BBOOKING, and TJOURNALENTRY further down reads BTBOOKING.
                ' Both match IDDOC against ID.
                .Name = "JOURNALENTRY"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "BBOOKING"
                ' 4097 is used by JOURNALENTRY alone. TJOURNALENTRY, with the same query
                ' IDDOC=<?>, uses 8193.
                .LinkAttributes = 4097
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' Each numbered register link uses the key column with the same letter and number,
                ' from GAREGISTER1 with IDGAREGISTER1 up to GBREGISTER5 with IDGBREGISTER5. Adding
                ' or removing a register means changing both the key field and its link.
                .Name = "GAREGISTER1"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    ' With IDGAREGISTER1 at 3, GAREGISTER1 selects the GAREGISTER1 record whose ID
                    ' is 3. Each of the other nine registers reads its own target object with its
                    ' own key, so no two of the ten register links share a target.
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER3"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER4"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GAREGISTER5"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER1"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DRSTORE follows the ten register links, just as IDDRSTORE follows IDGBREGISTER5
                ' among the keys.
                .Name = "DRSTORE"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "DRSTORE"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRPROJECT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRPROJECT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRTAX"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRTAX"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRCURRENCY"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "SAFUSER"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "SAFUSER"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' OWNER, PARTNER and GRCOMPANY all point at GRCOMPANY through three different key
                ' columns: IDOWNER, IDPARTNER and IDGRCOMPANY. Only the field name tells them
                ' apart.
                .Name = "OWNER"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    ' With IDOWNER at 5 and IDPARTNER at 8, OWNER and PARTNER read GRCOMPANY
                    ' records 5 and 8. The GRCOMPANY link reads whichever record IDGRCOMPANY
                    ' names.
                    .Value = "IDOWNER"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "PARTNER"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNER"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GRCOMPANY"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' WORKER and EREMPLOYEE both target EREMPLOYEE, through IDWORKER and IDEREMPLOYEE
                ' respectively.
                .Name = "WORKER"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' With IDWORKER and IDEREMPLOYEE both at 4, WORKER and EREMPLOYEE reach the same
                ' EREMPLOYEE record. Nothing in this method requires the two keys to differ.
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' The field name BDBOOKINGORDER differs from its link object BDBOOKINGO, so a
                ' rename has to search for both names.
                .Name = "BDBOOKINGORDER"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "BDBOOKINGO"
                .LinkAttributes = 8192
                ' BDBOOKINGORDER matches IDSOURCEDOC against ID, the same column and source as
                ' SOURCEDOCVDVROW and SOURCEDOCSAFBT. It also uses 8192, like both of them.
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "TJOURNALENTRY"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "BTBOOKING"
                .LinkAttributes = 8193
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SAFBTRANSACTION is linked twice. SOURCEDOCSAFBT matches its IDSOURCEDOC column,
                ' and the SAFBTRANSACTION field below matches its IDGDOCUMENT column. Both take
                ' ID.
                .Name = "SOURCEDOCSAFBT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = 8192
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' A SAFBTRANSACTION row with IDSOURCEDOC 17 and IDGDOCUMENT 30 appears under
                ' SOURCEDOCSAFBT of the document whose ID is 17. It appears under SAFBTRANSACTION
                ' of the document whose ID is 30.
                .Name = "SAFBTRANSACTION"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = 8192
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "GDCONTRACT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DDSTOREDROW is also linked twice: here through IDGDOCUMENT, and as DOCDDSDROW
                ' through IDDOC. Both are fed from ID.
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = 8195
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' A DDSTOREDROW row whose IDGDOCUMENT and IDDOC both hold 17 appears under both
                ' DDSTOREDROW and DOCDDSDROW of the document whose ID is 17.
                .Name = "DOCDDSDROW"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = 8192
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "SAFFILE"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "SAFFILE"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' SAFNOTEROW matches IDGDOCUMENT against ID. GRCOMMENT, GDTAX, SAFBTRANSACTION and
                ' DDSTOREDROW match the same column.
                .Name = "SAFNOTEROW"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "SAFNOTEROW"
                .LinkAttributes = 8192
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' DOC1DRAFT and DOC2DRAFT both read GDDRAFT and differ only in the matched column,
                ' IDCREATEDDOC1 or IDCREATEDDOC2.
                .Name = "DOC1DRAFT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = 8192
                ' A GDDRAFT row whose IDCREATEDDOC1 and IDCREATEDDOC2 both equal this record's ID
                ' is returned by both DOC1DRAFT and DOC2DRAFT.
                .LinkQuery = "IDCREATEDDOC1=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC1"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                .Name = "DOC2DRAFT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = 8192
                .LinkQuery = "IDCREATEDDOC2=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC2"
                    .Value = "ID"
                End With
            End With
            .Add(tmpField)
            tmpField = .newField
            With tmpField
                ' BRACCOUNT is the last field added. Object fields never set Size, only FType and
                ' link settings.
                .Name = "BRACCOUNT"
                .FType = SAFDataType.atObject
                .Attributes(ISAFFieldAttributeEnum.atIdentity) = True
                .LinkObject = "BRACCOUNT"
                ' BRACCOUNT matches the target's ID against IDBRACCOUNT, which is one of the
                ' indexed key columns.
                .LinkAttributes = 16384
                ' With IDBRACCOUNT at 6, BRACCOUNT selects the BRACCOUNT record whose ID is 6.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(tmpField)
        End With
        ' The object settings are assigned after the last field is added. They go in this separate
        ' block on mData itself, not on its Fields collection.
        With mData
            ' The object name must match the left table of the join in the query string on the
            ' next line. The two are separate literals, and nothing here keeps them in step.
            .Attributes(ISAFObjectAttributeEnum.atObjectName) = "L_SDORDER"
            ' The query string joins L_SDORDER to GDOCUMENT on L_SDORDER.IDREF = GDOCUMENT.ID, so
            ' the IDREF field declared above is the join column. Nothing builds this text from the
            ' field list, so a rename of IDREF or of either table has to be repeated here by hand.
            .Attributes(ISAFObjectAttributeEnum.atQueryString) = "SELECT * FROM L_SDORDER INNER JOIN GDOCUMENT ON L_SDORDER.IDREF = GDOCUMENT.ID"
            ' Query reads from SDORDER, while the object name and the query string use L_SDORDER.
            ' A rename of either name has to be applied to each of these three strings.
            .Query = "SELECT * FROM SDORDER"
        End With

    End Sub

End Class

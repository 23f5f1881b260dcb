Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SDSupply

#Region "IsAFObject Members"


    ''=========================================================================
    ''
    Private Sub InitFields()
        ' Builds the whole field and link layout once, from the SAFConnect setter. Existing fields
        ' are cleared first, so every field the class uses must be added here.
        Dim curField As ISAFField
        ' The field collection is fetched from mData once into this local, and every Clear and Add
        ' below goes through it. Each block after this follows the same three steps: curField is
        ' reassigned from Fields.newField, a With block sets its name, type, size and attributes,
        ' and Fields.Add places it in the collection. A block that leaves out the Add never
        ' becomes part of the layout, however fully its With block is written.
        Dim Fields As ISAFFields

        '   grab  fields
        Fields = mData.Fields
        'erase stuff
        Fields.Clear()
        ' Delete reads this ID to clear order links, and the links further down that name ID as
        ' their value join on it.
        curField = Fields.newField
        ' ID is an Integer with Key and NoCopy but no DocumentKey, Index attribute or IndexType.
        ' That combination sets it apart from both groups of key columns declared further down,
        ' and from IDREF in particular, which carries DocumentKey and CustomIndex. ID and IDREF
        ' are separate columns with separate values, and the links below choose one or the other
        ' as their join value.
        With curField
            .Name = "ID"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        ' Add comes only after the With block has closed, so every property is set before the
        ' field joins the collection. The same order of reassign, configure, then add holds for
        ' every block in this method, and a new field should follow it.
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' USEPACKAGE and INREGIONFLOW are one-character text fields, not logical fields like
            ' ISCHANGED, so they are read and written as text.
            .Name = "USEPACKAGE"
            .FType = SAFDataType.saftxt
            ' Size 1 allows a single character. USEPACKAGE, INREGIONFLOW, DOCSTATE and DEALSTATE
            ' are the four text fields of this width, and none of them carries Trim.
            .Size = 1
            ' From USEPACKAGE down to COMPANYADDR every field sets NSearch, and Trim on the
            ' 127-character texts is the only other attribute in that stretch. No field in the
            ' stretch is a key, carries an index or is NoCopy, which marks where the attribute
            ' pattern changes at SYS_FLAGS.
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Update writes a single space here for new records left empty, and this field also
            ' has Trim. Check both when changing either.
            .Name = "SUBSCRIBERCPERSON"
            .FType = SAFDataType.saftxt
            ' 127 is the width used for names, addresses, contacts and reference texts in this
            ' layout. Every text field declared here with Size 127 also sets Trim, so a new field
            ' of that width without Trim would break the pattern the others keep.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' PRINTEDTS and EMAILEDTS lack the NoCopy attribute that DOCDATE and the other
            ' document dates carry.
            .Name = "PRINTEDTS"
            ' SafDate is the type of every date and timestamp field in this layout, whether the
            ' name ends in TS, DATE or END. There is no separate time-only type anywhere in the
            ' field list.
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' The price list text is stored apart from IDGRPRICELIST and the GRPRICELIST link;
            ' nothing in this class keeps them in step.
            .Name = "PRICELIST"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "PRICECUT"
            ' PRICECUT and PENALTYPERCENT are the two Percent fields. PRICECUT sits in the first
            ' block and has no NoCopy, while PENALTYPERCENT further down carries NoCopy like the
            ' fields around it.
            .FType = SAFDataType.Percent
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Partner name and address are text on the document itself, apart from the PARTNER
            ' link. The same holds for COMPANYNAME and COMPANYADDR against GRCOMPANY.
            .Name = "PARTNERNAME"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "PARTNERADDR"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "INREGIONFLOW"
            .FType = SAFDataType.saftxt
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' At 512 characters this is the widest text field here, and unlike the other long text
            ' fields it has no Trim.
            .Name = "FILESOURCE"
            .FType = SAFDataType.saftxt
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "EMAILEDTS"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' The underscore is part of the field name, so anything that reads this field by name
            ' has to spell it E_MAIL exactly. It is an ordinary 127-character text with Trim and
            ' NSearch, and no link or key in this layout refers to it.
            .Name = "E_MAIL"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' DURATIONEND and DELIVERYDATE are SafDate fields with NSearch as their only
            ' attribute. Neither declares an IndexType or the Index attribute, unlike DOCDATE and
            ' DEALDATE further down.
            .Name = "DURATIONEND"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DELIVERYLOCATION"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DELIVERYDATE"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' COUNTRY is free text of up to 127 characters. No key field or link object in this
            ' layout names a country, so nothing declared here ties the value to a lookup record.
            .Name = "COUNTRY"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' CONTRACTNO is text held apart from the IDGDCONTRACT key and the GDCONTRACT link
            ' declared later. This method sets no relation between them, so a contract chosen
            ' through the link does not change this text, and the reverse holds too.
            .Name = "CONTRACTNO"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "COMPANYNAME"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "COMPANYADDR"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' SYS_FLAGS and TS carry Index and NoCopy without NSearch, like the key fields rather
            ' than the user data above.
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is the only field of type Number. Amounts use Currency, rates use Rate and
            ' keys use Integer, so a new numeric field should pick the type of the group it
            ' belongs to rather than copy this one.
            .FType = SAFDataType.Number
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' TS is a SafDate like the document dates, but it is indexed through the Index
            ' attribute and has no IndexType. DOCDATE and DEALDATE take the opposite route, with
            ' BasicIndex set through IndexType and no Index attribute.
            .Name = "TS"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Amounts come in three columns: plain, BASE and REF. TAXAMOUNT and APPROXDIFFERENCE
            ' follow the same pattern, so add or rename all three together.
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.Currency
            ' Every Currency field in this layout sets both NSearch and NoCopy, and nothing else.
            ' That covers all nine amount columns across the TOTALAMOUNT, TAXAMOUNT and
            ' APPROXDIFFERENCE triplets, so a new amount column should carry the same pair.
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' The three columns of a triplet share type and attributes, and only the suffix tells
            ' them apart. A misspelt suffix would therefore not differ from its neighbours in any
            ' other setting in this method.
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IsValid reads this field: any nonzero value requires IDGRTAX to be set.
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' SOURCEDOCNO is the only 127-character text field with an IndexType. It combines
            ' Trim, NSearch and NoCopy with BasicIndex, while EXTERNALID, the other wide field
            ' carrying NoCopy, has no index at all.
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            ' BasicIndex is set through IndexType, which is a separate property from the Index
            ' attribute. Some fields carry NSearch together with BasicIndex, as here and on
            ' DOCDATE, while others, such as DOCGUID and IDPARTNER, pair BasicIndex with the Index
            ' attribute.
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Exchange rates come in pairs with a REF column and no BASE column. The R pair is
            ' indexed, while EXCHANGERATE and EXCHANGERATEREF below are NSearch.
            .Name = "REXCHANGERATEREF"
            ' Rate is the type of all four exchange-rate fields, this pair and EXCHANGERATEREF and
            ' EXCHANGERATE further down. No Rate field has a BASE column, unlike the Currency
            ' triplets.
            .FType = SAFDataType.Rate
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.Rate
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' REFERENCENO and DOCNAME allow only 20 characters, against 127 for most text here.
            .Name = "REFERENCENO"
            .FType = SAFDataType.saftxt
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            ' REFERENCENO, DOCNAME, SOURCEDOCNO and REFTYPE are the four saftxt fields with
            ' BasicIndex, at widths of 20, 20, 127 and 30 characters. DOCGUID also has BasicIndex,
            ' but it is TextClob, not saftxt.
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' PROMPTDATE is a single date stored on this record. GDPROMPTDATE further down is a
            ' reverse link to GDPROMPTDATE rows joined by IDSDSUPPLY, and this method declares no
            ' relation between that link and this field.
            .Name = "PROMPTDATE"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.Percent
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' ISCHANGED, ISCERTIFIED, ISAPPROXIMATED and GROSS_NET are the four saflog fields.
            ' Each carries NSearch and NoCopy, and only ISCERTIFIED adds Consistency.
            .Name = "ISCHANGED"
            .FType = SAFDataType.saflog
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' OnDelete refuses deletion when this is set, Update copies it into WasCertified, and
            ' IsValid then rejects the save. It is the only field marked Consistency.
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum.Consistency) = True
            .FType = SAFDataType.saflog
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' ISAPPROXIMATED is a flag declared apart from the APPROXDIFFERENCE amount triplet
            ' further down. Nothing in this method links the flag to those amounts, so setting one
            ' does not set the other.
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.saflog
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Despite its two-part name, GROSS_NET is a single logical field holding one value,
            ' not a pair of amounts. It is declared exactly like the other saflog flags.
            .Name = "GROSS_NET"
            .FType = SAFDataType.saflog
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' EXTERNALID closes the first group of data fields. Like SOURCEDOCNO it combines Trim
            ' with NoCopy, but unlike SOURCEDOCNO it declares no index of any kind.
            .Name = "EXTERNALID"
            .FType = SAFDataType.saftxt
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Trim) = True
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)


        '''''Fields for sys description
        curField = Fields.newField
        With curField
            ' EXPLANATION and DESCRIPTION are Memo fields and have no size limit set here.
            .Name = "EXPLANATION"
            .FType = SAFDataType.Memo
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.Rate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.Rate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' DOCSTATE and DEALSTATE hold one character. BOOKSTATE below holds two.
            .Name = "DOCSTATE"
            .FType = SAFDataType.saftxt
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' DOCNO is an Integer, while DOCNAME just after it is 20-character text. They are
            ' separate columns, and this method does not derive either from the other or from
            ' IDGRDOCSERIES.
            .Name = "DOCNO"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DOCNAME"
            .FType = SAFDataType.saftxt
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Update fills this from Guid.NewGuid when empty, giving 36 characters: 32 hex digits
            ' and four hyphens. A value already set is kept.
            .Name = "DOCGUID"
            ' DOCGUID is the only TextClob field in the layout. It carries both the Index
            ' attribute and BasicIndex, a combination also used by IDPARTNER, IDGRCOMPANY and
            ' IDBRACCOUNT, and by no other field here.
            .FType = SAFDataType.TextClob
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' DOCDATE and DEALDATE are the two dates with BasicIndex. The remaining dates carry no
            ' index, apart from TS, which uses the Index attribute instead.
            .Name = "DOCDATE"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.Memo
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DEALSTATE"
            .FType = SAFDataType.saftxt
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DEALDATE"
            .FType = SAFDataType.SafDate
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "BOOKSTATE"
            .FType = SAFDataType.saftxt
            .Size = 2
            ' New rows start with "N" in this two-character field.
            .DefaultValue = "N"
            ' BOOKSTATE is the only field in the layout with a DefaultValue, so every other field
            ' starts a new row without one set here.
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.NSearch) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' From here to IDREF the keys carry Key and DocumentKey but neither Index nor NoCopy.
            ' Each is named as LinkProperty.Value of a direct link below, so a rename must change
            ' both.
            .Name = "IDDRINTRTRANSPORT"
            ' Each key in this group is an Integer. The direct links that read the first nine keys
            ' come after IDREF in the same order, IDDRINTRTRANSPORT first and IDGRCPRICELIST last,
            ' which makes it easy to match a key to its link when adding one.
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDDRINTRTERMDELIVERY"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDDRINTRCUSTOMSPROC"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDSRSTATUS"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IDGRPRICELIST and IDGRCPRICELIST differ by a single letter and feed two different
            ' links, GRPRICELIST and GRCPRICELIST. A slip between them in a LinkProperty.Value
            ' would point a link at the other key while leaving the rest of the layout unchanged.
            .Name = "IDGRPRICELIST"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRCPRICELIST"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IDREF joins to the general document. The table query matches L_SDSUPPLY.IDREF to
            ' GDOCUMENT.ID, ClusteredKeys names it, and several links below use it. It is the only
            ' CustomIndex field.
            .Name = "IDREF"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Key) = True 'Bugzilla 3524
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
            .IndexType = IndexTypeEnum.CustomIndex
        End With
        Fields.Add(curField)

        'Fields for LOB and 1:1 reverse and direct relations'
        curField = Fields.newField
        With curField
            ' This is the only link marked OneToOneKey. It pairs the general document's ID with
            ' this record's IDREF and is also a parent link.
            .Name = "GDOCUMENT"
            ' Every link field is declared with FType Object and no Size. What a link returns is
            ' set by LinkObject, LinkAttributes, LinkQuery and LinkProperty together, rather than
            ' by a column type.
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.OneToOneKey) = True

            ' GDOCUMENT combines laParent, laOriginal_SQL and laCanAddChild but sets neither
            ' laDirect nor laReverse, even though its query looks up one row by ID in the same way
            ' the direct links do.
            .LinkAttributes = LinkAttributeEnum.laParent Or LinkAttributeEnum.laOriginal_SQL Or LinkAttributeEnum.laCanAddChild
            .LinkQuery = "ID=<?>"

            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                .Name = "ID"
                ' The looked-up ID comes from IDREF here, not from ID. A supply with ID 57 and
                ' IDREF 1001 finds the GDOCUMENT row whose ID is 1001, the same row the inner join
                ' in the table query pairs it with.
                .Value = "IDREF"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Supply rows hang off IDREF by IDSDSUPPLY and can be added here. DOCSDSUPPLYROW
            ' reaches the same object through IDDOC without laCanAddChild. Both columns also
            ' appear under ReferencingObjects.
            .Name = "SDSUPPLYROW"
            .FType = SAFDataType.Object
            .LinkObject = "SDSUPPLYROW"
            ' laOriginal_SQL appears on three links in this layout: here, on GDOCUMENT and on
            ' DDSTOREDROW. In every link in this method the column in LinkQuery matches
            ' LinkProperty.Name, so edit the two together.
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laReverse Or LinkAttributeEnum.laOriginal_SQL
            .LinkQuery = "IDSDSUPPLY=<?>"
            With .LinkProperty
                .Name = "IDSDSUPPLY"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DOCSDSUPPLYROW"
            .FType = SAFDataType.Object
            .LinkObject = "SDSUPPLYROW"
            ' DOCSDSUPPLYROW sets laReverse alone. The flags are combined with Or elsewhere, and a
            ' single flag needs no combining.
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Orders point back by IDSDSUPPLY. Delete nulls that column in L_SDOrder, and
            ' ReferencingObjects lists the same pair, so keep all three in step.
            .Name = "SDORDER"
            .FType = SAFDataType.Object
            .LinkObject = "SDORDER"
            .LinkAttributes = LinkAttributeEnum.laReverse
            ' SDORDER joins on the same IDSDSUPPLY column name as SDSUPPLYROW and GDPROMPTDATE,
            ' but it sets only laReverse, without laCanAddChild.
            .LinkQuery = "IDSDSUPPLY=<?>"
            With .LinkProperty
                .Name = "IDSDSUPPLY"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Prompt dates join by IDSDSUPPLY against IDREF, like the supply rows, and can be
            ' added from the supply.
            .Name = "GDPROMPTDATE"
            .FType = SAFDataType.Object
            .LinkObject = "GDPROMPTDATE"
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laReverse
            ' GDPROMPTDATE has laCanAddChild and laReverse but, unlike SDSUPPLYROW, no
            ' laOriginal_SQL. Both join IDSDSUPPLY against IDREF.
            .LinkQuery = "IDSDSUPPLY=<?>"
            With .LinkProperty
                .Name = "IDSDSUPPLY"
                .Value = "IDREF"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            ' Direct links through GRCPRICELIST each look up one record whose ID matches the key
            ' field named in LinkProperty.Value.
            .Name = "DRINTRTRANSPORT"
            .FType = SAFDataType.Object
            .LinkObject = "DRINTRTRANSPORT"
            ' The nine direct links from DRINTRTRANSPORT to GRCPRICELIST set no field attributes.
            ' Every direct link declared after REFTYPE sets NoEdit, so a new link added here or
            ' there should follow the pattern of its own group.
            .LinkAttributes = LinkAttributeEnum.laDirect
            ' For a supply whose IDDRINTRTRANSPORT is 12, the <?> in this query takes 12, giving
            ' ID=12 against DRINTRTRANSPORT. Every direct link below repeats this substitution and
            ' differs only in the object and in the key field named as Value.
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTRANSPORT"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' DRINTRTERMDELIVERY and GRTERMDELIVERY are separate links to separate objects, each
            ' read through its own key. Setting IDDRINTRTERMDELIVERY has no effect on
            ' IDGRTERMDELIVERY, and the reverse is also true.
            .Name = "DRINTRTERMDELIVERY"
            .FType = SAFDataType.Object
            .LinkObject = "DRINTRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTERMDELIVERY"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DRINTRCUSTOMSPROC"
            .FType = SAFDataType.Object
            .LinkObject = "DRINTRCUSTOMSPROC"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRCUSTOMSPROC"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDataType.Object
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRTERMPAYMENT"
            .FType = SAFDataType.Object
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRTERMDELIVERY"
            .FType = SAFDataType.Object
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "SRSTATUS"
            .FType = SAFDataType.Object
            .LinkObject = "SRSTATUS"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSRSTATUS"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRPRICELIST"
            .FType = SAFDataType.Object
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELIST"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRCPRICELIST"
            .FType = SAFDataType.Object
            .LinkObject = "GRCPRICELIST"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCPRICELIST"
            End With
        End With
        Fields.Add(curField)
        'For 1:1 reverse and direct relations'
        curField = Fields.newField
        'Field for Instructions for payments'
        With curField
            ' Keys from here to IDBRACCOUNT carry Index, DocumentKey and NoCopy but not Key, and
            ' each has a direct link further down that names it.
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' The register keys come as IDGAREGISTER1 to 5 and IDGBREGISTER1 to 5, all with
            ' identical attributes, so only the digit and the letter A or B tell them apart. A
            ' further register would need both a key here and a matching link below.
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDDRSTORE"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IsValid requires this to be nonzero whenever TAXAMOUNT is nonzero.
            .Name = "IDGRTAX"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IDGRCURRENCY selects a GRCURRENCY record through the direct link of the same name.
            ' The amount and exchange-rate columns above are plain values, and nothing in this
            ' layout ties a rate to this key.
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDSAFUSER"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IDOWNER, IDPARTNER and IDGRCOMPANY are three keys into the same GRCOMPANY object.
            ' Only IDPARTNER and IDGRCOMPANY add BasicIndex, while IDOWNER relies on the Index
            ' attribute alone.
            .Name = "IDOWNER"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IsValid rejects a record whose IDPARTNER is 0, so every saved supply needs a
            ' partner.
            .Name = "IDPARTNER"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDWORKER"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' IDSAFFILE feeds the SAFFILE direct link. FILESOURCE above is a separate text field,
            ' and this method fills neither one from the other.
            .Name = "IDSAFFILE"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Index) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoCopy) = True
            .IndexType = IndexTypeEnum.BasicIndex
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' OnAddNew writes "SDSupply" here, 8 of the 30 characters allowed. The field is both a
            ' key and NoEdit.
            .Name = "REFTYPE"
            .FType = SAFDataType.saftxt
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.DocumentKey) = True 'Bugzilla 3524
            ' REFTYPE has Key and DocumentKey like the group from IDDRINTRTRANSPORT to IDREF, but
            ' it is text rather than Integer and is the only non-link field marked NoEdit.
            .IndexType = IndexTypeEnum.BasicIndex
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True
        End With
        Fields.Add(curField)
        'Fields for Many relations
        curField = Fields.newField
        With curField
            ' Links from here on join on this record's ID, not IDREF. Voucher rows find the supply
            ' through IDSOURCEDOC.
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)

        'Fields for direct 1:N relations'
        curField = Fields.newField
        With curField
            .Name = "PARTNERBACC"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            ' PARTNERBACC and OWNERBACC both open GRBANKACCOUNT and differ only in the key field
            ' they read.
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                ' A supply with IDPARTNERBACC 5 and IDOWNERBACC 9 gets GRBANKACCOUNT row 5 through
                ' PARTNERBACC and row 9 through OWNERBACC. Swapping the two Value strings would
                ' swap which account each link returns.
                .Value = "IDPARTNERBACC"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "OWNERBACC"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            ' Comments, document relations and taxes point back by IDGDOCUMENT or a relation
            ' column against ID, and can be added from here.
            .Name = "GRCOMMENT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRCOMMENT"
            ' GRCOMMENT, PREVDOCREL, NEXTDOCREL, GDTAX and GDPROMPTDATE all combine laCanAddChild
            ' with laReverse and set no other flag.
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laReverse
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                ' With ID 57 and IDREF 1001, this link finds comments whose IDGDOCUMENT is 57,
                ' while SDSUPPLYROW above matches rows whose IDSDSUPPLY is 1001. The two kinds of
                ' join reach the same rows only when ID and IDREF hold the same number.
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' PREVDOCREL and NEXTDOCREL open the same GDOCREL object, told apart only by which
            ' column holds this ID.
            .Name = "PREVDOCREL"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laReverse
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                ' PREVDOCREL finds GDOCREL rows in which this record is IDPREVDOC, and NEXTDOCREL
                ' finds those in which it is IDNEXTDOC. A row naming this ID in both columns would
                ' appear under both links.
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laReverse
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' GDTAX shares the IDGDOCUMENT join with GRCOMMENT and SAFNOTEROW, but it opens a
            ' different object. The IDGRTAX key and the GRTAX link further down are a separate
            ' direct lookup, not this reverse list.
            .Name = "GDTAX"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laReverse
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With

        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Besides GDOCUMENT, this is the only link marked laParent, and it has neither
            ' laReverse nor laDirect.
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            ' JOURNALENTRY opens BBOOKING, while TJOURNALENTRY below opens BTBOOKING. Both join
            ' IDDOC against ID, and in both cases the field name differs from the object name
            ' given in LinkObject.
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.laParent Or LinkAttributeEnum.laCanAddChild
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Five A and five B register links follow, each reading its own numbered key.
            .Name = "GAREGISTER1"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            ' Each register link opens an object named like the link itself, from GAREGISTER1
            ' through GBREGISTER5, rather than one shared register object read through different
            ' keys.
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GAREGISTER2"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GAREGISTER3"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GAREGISTER4"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GAREGISTER5"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GBREGISTER1"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GBREGISTER2"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GBREGISTER3"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GBREGISTER4"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GBREGISTER5"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            ' DRSTORE, GRDEPARTMENT and GRPROJECT are direct lookups with NoEdit, each fed by the
            ' key of the same name with an ID prefix.
            .Name = "DRSTORE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRPROJECT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRTAX"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRCURRENCY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "SAFUSER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' OWNER, PARTNER and GRCOMPANY all open GRCOMPANY, distinguished only by IDOWNER,
            ' IDPARTNER and IDGRCOMPANY.
            .Name = "OWNER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "PARTNER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                ' Because OWNER, PARTNER and GRCOMPANY share LinkObject, only the Value string
                ' separates them. Copying one of these blocks means changing both .Name and
                ' .Value, or two links end up reading the same key.
                .Value = "IDPARTNER"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.laDirect

            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' WORKER and EREMPLOYEE both open EREMPLOYEE, through IDWORKER and IDEREMPLOYEE
            ' respectively.
            .Name = "WORKER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        Fields.Add(curField)
        'Add mir fields'
        curField = Fields.newField
        With curField
            ' This pair also appears in ReferencingObjects as BDBookingO with IDSOURCEDOC.
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            ' The field is named BDBOOKINGORDER, but the object is BDBOOKINGO. LinkObject must
            ' hold the object's own name, not the field name.
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "BTBOOKING"
            ' The flags are listed as laReverse Or laCanAddChild, the other way round from most
            ' links here. Or combines the flags, so the order in which they are written has no
            ' effect.
            .LinkAttributes = LinkAttributeEnum.laReverse Or LinkAttributeEnum.laCanAddChild
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' SAFBTRANSACTION is reached twice, by IDSOURCEDOC here and by IDGDOCUMENT in the next
            ' field.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.laReverse
            ' A transaction row can name this supply in IDSOURCEDOC, in IDGDOCUMENT or in both,
            ' and so it appears under SOURCEDOCSAFBT, under SAFBTRANSACTION or under both.
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' GDCONTRACT is a direct link placed among the reverse ones. Like the other direct
            ' links it reads a key of its own, IDGDCONTRACT, and sets NoEdit.
            .Name = "GDCONTRACT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            ' Store rows come through IDGDOCUMENT with laCanAddChild, and again through IDDOC in
            ' DOCDDSDROW without it.
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "DDSTOREDROW"
            ' DDSTOREDROW is the only link after REFTYPE with laOriginal_SQL, and it combines that
            ' flag with laCanAddChild and laReverse in the same way SDSUPPLYROW does.
            .LinkAttributes = LinkAttributeEnum.laCanAddChild Or LinkAttributeEnum.laOriginal_SQL Or LinkAttributeEnum.laReverse
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' DOCDDSDROW mirrors DOCSDSUPPLYROW above: both use IDDOC with laReverse alone, but
            ' DOCSDSUPPLYROW joins against IDREF and this link joins against ID.
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            .Name = "SAFFILE"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        Fields.Add(curField)

        curField = Fields.newField
        With curField
            ' SAFNOTEROW uses the same IDGDOCUMENT join as GRCOMMENT, but it sets laReverse alone
            ' and is not marked laCanAddChild.
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' Drafts point here from either IDCREATEDDOC1 or IDCREATEDDOC2, so there is one link
            ' per column.
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.laReverse
            ' A draft that names this ID in both IDCREATEDDOC1 and IDCREATEDDOC2 appears under
            ' both DOC1DRAFT and DOC2DRAFT.
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.laReverse
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        Fields.Add(curField)
        curField = Fields.newField
        With curField
            ' BRACCOUNT, fed by IDBRACCOUNT, is the last field added. After it the method sets
            ' only the table name and the two queries.
            .Name = "BRACCOUNT"
            .FType = SAFDataType.Object
            .Attributes(ISAFFieldAttributeEnum.NoEdit) = True 'Bugzilla 3524
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.laDirect
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        Fields.Add(curField)

        'Query source and table name
        mData.Attributes(ISAFObjectAttributeEnum.TableName) = "L_SDSUPPLY"
        ' The inner join on IDREF drops any supply without a GDOCUMENT row, and SELECT * returns
        ' columns from both tables.
        mData.Attributes(ISAFObjectAttributeEnum.Query) = "SELECT * FROM L_SDSUPPLY INNER JOIN GDOCUMENT ON L_SDSUPPLY.IDREF = GDOCUMENT.ID"
        ' The working query reads SDSUPPLY, a different name from the L_SDSUPPLY table set above;
        ' both must match the database.
        mData.Query = "SELECT * FROM SDSUPPLY"
    End Sub

#End Region

End Class

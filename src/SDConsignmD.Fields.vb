Option Strict Off

Imports System
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFServFunctions

Partial Public Class SDConsignmD
    Implements ISAFObject



    '=== Initialize Object Fields
    Private Sub InitFields()
        ' Builds the full field list of the consignment document. Plain data columns come first,
        ' then integer key columns, then link fields, and last the history object and queries.
        ' Each block follows the same steps: take a field from newField, set name, type, size,
        ' attributes, index and link details, then Add it. Each link field is added after the
        ' integer field its Value names, and every Value is either such a field or ID.
        Dim field As ISAFField
        ' Every later Clear, newField and Add call goes through this one reference, read once from
        ' mData.Fields. The method never assigns anything back to mData.Fields.
        Dim fields As ISAFFields = mData.Fields

        ' Clear runs before any Add, so after this method the list holds exactly the fields added
        ' here, in this order. A repeated call rebuilds the list instead of adding a second copy
        ' of each field.
        fields.Clear()

        ' This With block spans every field definition, yet each call inside it still names fields
        ' in full. The inner With field blocks take over the leading dot, so a bare dot inside
        ' them always means the current field, never the list.
        With fields
            ' Each definition reuses the single variable field: newField hands out an object, the
            ' inner With configures it, and Add stores it before the next newField call replaces
            ' the reference. Leaving out one Add drops that field without any error, because the
            ' next block overwrites the variable.
            field = fields.newField()
            With field
                .Name = "ID"
                ' ID has the same sdtInteger type as the key fields further down. Those key fields
                ' hold other objects' ID values, which read-only links compare against those
                ' objects' ID columns.
                .FType = SAFDataType.sdtInteger
                ' ID is FixedNumbersSet and Mandatory, with no Deletable. SYS_FLAGS, DOCGUID,
                ' REXCHANGERATE, REXCHANGERATEREF and TS use the same combination. Every child
                ' link whose Value is "ID" passes this field as its key, so renaming it breaks all
                ' of those links at once.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' The fields from COMPANYADDR through USEPACKAGE carry no Mandatory attribute,
                ' while the data fields from APPROXDIFFERENCE on do. In this first group only the
                ' 127-character strings allow null. The dates, FACTORING, FILESOURCE, PRICECUT and
                ' the one-character strings do not.
                .Name = "COMPANYADDR"
                ' Size is set only on string fields. Date, boolean, float, currency, memo, GUID
                ' and link fields never get one.
                .FType = SAFDataType.sdtString
                .Size = 127
                ' No field outside the 127-character strings is marked AllowNull anywhere in this
                ' list, so dates, numbers, booleans, memos and the short strings never get that
                ' attribute.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                ' Deletable appears only on data columns. No integer key field, no link field and
                ' not REFTYPE carries it.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' COMPANYNAME and COMPANYADDR have the same type, size and attributes as
                ' PARTNERNAME and PARTNERADDR. A size change on one of these four leaves the
                ' others unchanged unless it is made there too.
                .Name = "COMPANYNAME"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "COUNTRY"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' DELIVERYDATE, EMAILEDTS and PRINTEDTS are dates with only Deletable set: no
                ' AllowNull, no Mandatory and no index.
                .Name = "DELIVERYDATE"
                .FType = SAFDataType.sdtDate
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DELIVERYLOCATION"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' The underscore is part of the field name, as it is in SYS_FLAGS and GROSS_NET.
                .Name = "E_MAIL"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "EMAILEDTS"
                .FType = SAFDataType.sdtDate
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' FACTORING is the only boolean without Mandatory. GROSS_NET, ISAPPROXIMATED,
                ' ISCERTIFIED and ISCHANGED all carry it.
                .Name = "FACTORING"
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "FILESOURCE"
                .FType = SAFDataType.sdtString
                ' FILESOURCE is the only string sized 512, and unlike the 127-character strings it
                ' is not marked AllowNull.
                .Size = 512
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "INREGIONFLOW"
                .FType = SAFDataType.sdtString
                ' INREGIONFLOW, TYPE, USEPACKAGE, DEALSTATE and DOCSTATE are all one-character
                ' strings, and BOOKSTATE allows two. Widening any of them changes the stored
                ' layout, not just validation.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "PARTNERADDR"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "PARTNERNAME"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' PRICECUT and PENALTYPERCENT are the only sdtFloat fields. The amount columns use
                ' sdtCurrency and the four exchange-rate columns use sdtDecFloat, so moving a
                ' field between these groups changes its numeric type, not just its place in the
                ' list.
                .Name = "PRICECUT"
                .FType = SAFDataType.sdtFloat
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' No link in this list reads PRICELIST. The GRPRICELIST link reads the integer key
                ' IDGRPRICELIST, so this text column and that key are set up independently here.
                .Name = "PRICELIST"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "PRINTEDTS"
                .FType = SAFDataType.sdtDate
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TYPE"
                .FType = SAFDataType.sdtString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "USEPACKAGE"
                .FType = SAFDataType.sdtString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtSmallInt
                ' SYS_FLAGS is the only small integer. It carries the same FixedNumbersSet and
                ' Mandatory pair as ID, without Deletable.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "APPROXDIFFERENCE"
                ' APPROXDIFFERENCE, TAXAMOUNT and TOTALAMOUNT each come as three currency columns
                ' with identical attributes: the plain name, the BASE name and the REF name.
                ' Adding or removing a column in one group without the matching ones leaves that
                ' group out of step with the others.
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' The BASE column repeats the type and attributes of APPROXDIFFERENCE. Nothing in
                ' this method derives one column of a group from another.
                .Name = "APPROXDIFFERENCEBASE"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "APPROXDIFFERENCEREF"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "BOOKSTATE"
                .FType = SAFDataType.sdtString
                .Size = 2
                ' BOOKSTATE is the only field given a DefaultValue. "N" is one character, within
                ' the size of 2, and the field is Mandatory.
                .DefaultValue = "N"
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DEALDATE"
                .FType = SAFDataType.sdtDate
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' DEALDATE and DOCDATE are the only date fields with an index. The other dates,
                ' including PROMPTDATE and TS, have none.
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DEALSTATE"
                .FType = SAFDataType.sdtString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DESCRIPTION"
                ' DESCRIPTION and EXPLANATION are the only sdtMemo fields and get no Size, unlike
                ' every string column. They are Mandatory and Deletable but carry no AllowNull.
                .FType = SAFDataType.sdtMemo
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DOCDATE"
                .FType = SAFDataType.sdtDate
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DOCGUID"
                ' sdtGuid is used only for this field.
                .FType = SAFDataType.sdtGuid
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' DOCGUID is a GUID that is indexed, FixedNumbersSet and Mandatory, and, like ID,
                ' not Deletable.
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DOCNAME"
                .FType = SAFDataType.sdtString
                ' DOCNAME and REFERENCENO are limited to 20 characters, where most strings here
                ' allow 127. Both carry an index, so a size change also touches that index.
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' DOCNO is an integer set up as a data column: Deletable and Mandatory, without
                ' FixedNumbersSet, IgnoreDefault or an index, and no link reads it. Lookups by
                ' DOCNO therefore have no index, while DOCNAME and REFERENCENO do.
                .Name = "DOCNO"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DOCSTATE"
                .FType = SAFDataType.sdtString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "EXCHANGERATE"
                ' EXCHANGERATE and EXCHANGERATEREF pair up the same way as the amount columns: a
                ' plain name and a REF name with the same type and attributes.
                .FType = SAFDataType.sdtDecFloat
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "EXCHANGERATEREF"
                .FType = SAFDataType.sdtDecFloat
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "EXPLANATION"
                .FType = SAFDataType.sdtMemo
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' EXTERNALID and SOURCEDOCNO are the only fields that carry AllowNull and
                ' Mandatory together. The earlier 127-character strings have AllowNull without
                ' Mandatory.
                .Name = "EXTERNALID"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GROSS_NET"
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "ISAPPROXIMATED"
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "ISCERTIFIED"
                ' ISCERTIFIED is the only field marked ReadOnly. Here the attribute is set before
                ' FType, while every other block sets the type first.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_ReadOnly) = True
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "ISCHANGED"
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.sdtFloat
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' PROMPTDATE is a plain date column of this record. The GDPROMPTDATE link further
                ' down is a separate field that reads rows of another object, and this method ties
                ' neither value to the other.
                .Name = "PROMPTDATE"
                .FType = SAFDataType.sdtDate
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "REFERENCENO"
                .FType = SAFDataType.sdtString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "REXCHANGERATE"
                .FType = SAFDataType.sdtDecFloat
                ' REXCHANGERATE and REXCHANGERATEREF are FixedNumbersSet and not Deletable.
                ' EXCHANGERATE and EXCHANGERATEREF are Deletable and not FixedNumbersSet. All four
                ' are sdtDecFloat and Mandatory.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "REXCHANGERATEREF"
                .FType = SAFDataType.sdtDecFloat
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' SOURCEDOCNO is text. The links SOURCEDOCVDVROW, BDBOOKINGORDER and
                ' SOURCEDOCSAFBT compare their IDSOURCEDOC columns with this record's ID, not with
                ' SOURCEDOCNO.
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_AllowNull) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' SOURCEDOCNO is the only 127-character string that is indexed.
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' The Mandatory data columns from APPROXDIFFERENCE to TOTALAMOUNTREF run in name
                ' order. That is why the TAX and TOTAL groups sit far from the APPROXDIFFERENCE
                ' group, so recognise a currency triple by its names, not by its position.
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TOTALAMOUNT"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.sdtCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Deletable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TS"
                .FType = SAFDataType.sdtDate
                ' TS is a date field marked FixedNumbersSet and Mandatory and, like ID, it is not
                ' Deletable.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            ' The keys from IDSDORDER to IDREF are read by the links GDOCUMENT through
            ' REALINCOMEACCOUNT that follow them. The later keys, from IDPARTNERBACC to
            ' IDBRACCOUNT, are read by the links from SOURCEDOCVDVROW on.
            field = fields.newField()
            With field
                .Name = "IDSDORDER"
                .FType = SAFDataType.sdtInteger
                ' Every integer key field from here on is FixedNumbersSet and IgnoreDefault and
                ' has no Deletable. The first twelve, IDSDORDER through IDREF, are not Mandatory,
                ' while those from IDPARTNERBACC onward are.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                ' Only some key fields are indexed: IDSDORDER, IDSDINVOICE, IDGRCOMPCONTPERSON,
                ' IDGRPRICELIST, IDDEBTACCOUNT, IDREALINCOMEACCOUNT, IDPARTNER, IDGRCOMPANY,
                ' IDBRACCOUNT and REFTYPE, plus IDREF as sdtFKIndex. Lookups through the other
                ' keys run without an index of their own.
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDSDINVOICE"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' The GRCOMPCONTPERSON link's query is ID=<?>, with this field's value standing
                ' for <?>. A value of 42 therefore selects the GRCOMPCONTPERSON record whose ID is
                ' 42.
                .Name = "IDGRCOMPCONTPERSON"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' Each key's name is its link's field name with ID in front. DEBTACCOUNT,
                ' REALINCOMEACCOUNT, PARTNERBACC, OWNERBACC, OWNER, PARTNER and WORKER keep that
                ' naming even though their LinkObject differs from the link name.
                .Name = "IDDRINTRCUSTOMSPROC"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDDRINTRTERMDELIVERY"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDDRINTRTRANSPORT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRTERMPAYMENT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' IDGRTERMDELIVERY and IDDRINTRTERMDELIVERY are separate keys that feed separate
                ' links, GRTERMDELIVERY and DRINTRTERMDELIVERY. Storing a value in the wrong one
                ' loads the record from the other object.
                .Name = "IDGRTERMDELIVERY"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRPRICELIST"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDDEBTACCOUNT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDREALINCOMEACCOUNT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDREF"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                ' IDREF is the only field indexed as sdtFKIndex. Three places use it as a key: the
                ' GDOCUMENT link, the GDPROMPTDATE child link and the join in the history
                ' properties query. A change to its name or type has to reach all three, or those
                ' lookups stop matching.
                .IndexType = IndexTypeEnum.sdtFKIndex
            End With : fields.Add(field)

            ' GDOCUMENT is the first link field, and it is added straight after IDREF, the key it
            ' reads.
            field = fields.newField()
            With field
                .Name = "GDOCUMENT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_PartOfLink) = True
                ' This link combines three flags with +. The result equals the Or of the same
                ' flags only while they share no bits.
                .LinkAttributes = LinkAttributeEnum.sdtFixedNumbersSet + LinkAttributeEnum.sdtLinkWithLogin + LinkAttributeEnum.sdtOnEntry
                ' GDOCUMENT is matched by its ID against this record's IDREF, not against this
                ' record's ID. This is the only field marked PartOfLink, and the only link
                ' carrying sdtLinkWithLogin.
                .LinkQuery = "ID=<?>"
                .LinkObject = "GDOCUMENT"
                With .LinkProperty
                    ' In every link field, LinkProperty.Name repeats the column on the left of
                    ' "=<?>" in LinkQuery, and Value names the field of this record that supplies
                    ' the key. Keep the query string and Name in step. A Value that does not match
                    ' a field name in this list exactly leaves the link with no key to read.
                    .Name = "ID" : .Value = "IDREF"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SDORDER"
                .FType = SAFDataType.sdtLink
                .LinkObject = "SDORDER"
                ' Read-only links go outward: they fetch one record of another object by its ID,
                ' taken from a local integer key such as IDSDORDER. The links marked
                ' sdtChildExists go the other way: they filter another object on a column that
                ' holds this document's ID, so one document can match many rows there.
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                ' SDORDER is searched on its IDREF column, not its ID, so IDSDORDER has to hold
                ' the order's IDREF value. For example, an order with IDREF 500 and ID 812 is
                ' found only when IDSDORDER is 500. Storing 812 finds nothing, or finds a
                ' different order whose IDREF happens to be 812.
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF" : .Value = "IDSDORDER"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SDINVOICE"
                .FType = SAFDataType.sdtLink
                .LinkObject = "SDINVOICE"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                ' SDINVOICE follows the same rule as SDORDER: its IDREF column is compared, so
                ' IDSDINVOICE must carry the invoice's IDREF, not its ID.
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF" : .Value = "IDSDINVOICE"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRCOMPCONTPERSON"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GRCOMPCONTPERSON"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                ' Unlike SDORDER and SDINVOICE, this link and every other read-only link in the
                ' list compares the target's ID column.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCOMPCONTPERSON"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DRINTRCUSTOMSPROC"
                .FType = SAFDataType.sdtLink
                .LinkObject = "DRINTRCUSTOMSPROC"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDRINTRCUSTOMSPROC"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DRINTRTERMDELIVERY"
                .FType = SAFDataType.sdtLink
                .LinkObject = "DRINTRTERMDELIVERY"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDRINTRTERMDELIVERY"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DRINTRTRANSPORT"
                .FType = SAFDataType.sdtLink
                .LinkObject = "DRINTRTRANSPORT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDRINTRTRANSPORT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRTERMPAYMENT"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GRTERMPAYMENT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRTERMPAYMENT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRTERMDELIVERY"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GRTERMDELIVERY"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRTERMDELIVERY"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GDPROMPTDATE"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GDPROMPTDATE"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists Or LinkAttributeEnum.sdtOnEntry
                ' GDPROMPTDATE rows are found through their IDSDCONSIGNMD column against this
                ' record's IDREF. Every other child link in this list passes ID instead. A prompt
                ' date row stored with the consignment's ID is not found while both values differ.
                ' Here the flags are joined with Or, and elsewhere with +. The two give the same
                ' value only while the combined flags share no bits.
                .LinkQuery = "IDSDCONSIGNMD=<?>"
                With .LinkProperty
                    ' Name and Value differ here. Name is the column in GDPROMPTDATE, and Value is
                    ' IDREF in this record. Swapping them would make the link look for a field
                    ' named IDSDCONSIGNMD in this record, and this list defines none.
                    .Name = "IDSDCONSIGNMD" : .Value = "IDREF"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRPRICELIST"
                .FType = SAFDataType.sdtLink
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRPRICELIST"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DEBTACCOUNT"
                .FType = SAFDataType.sdtLink
                ' DEBTACCOUNT and REALINCOMEACCOUNT both point at BRACCOUNT, and so does the
                ' BRACCOUNT link further down. Each has its own Name and its own key field,
                ' IDDEBTACCOUNT, IDREALINCOMEACCOUNT or IDBRACCOUNT. The LinkObject alone does not
                ' tell them apart.
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDEBTACCOUNT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "REALINCOMEACCOUNT"
                .FType = SAFDataType.sdtLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDREALINCOMEACCOUNT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' IDPARTNERBACC opens the Mandatory key block. Its link PARTNERBACC, like the
                ' links for the other keys of this block, is added after REFTYPE.
                .Name = "IDPARTNERBACC"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDOWNERBACC"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' IDGAREGISTER1 to IDGAREGISTER5 and IDGBREGISTER1 to IDGBREGISTER5 are identical
                ' apart from their names, and none of them is indexed. Only the letter and digit
                ' tie each key to its link.
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDDRSTORE"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRTAX"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDSAFUSER"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDOWNER"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDPARTNER"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDWORKER"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' IDSAFFILE is the key the SAFFILE link reads. FILESOURCE plays no part in that
                ' link.
                .Name = "IDSAFFILE"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' All three keys that lead to BRACCOUNT are indexed: IDDEBTACCOUNT,
                ' IDREALINCOMEACCOUNT and IDBRACCOUNT.
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .IndexType = IndexTypeEnum.sdtIndex
            End With : fields.Add(field)

            field = fields.newField()
            With field
                ' No link in this list reads REFTYPE. It holds text, yet it is set up among the
                ' key fields with their attributes.
                .Name = "REFTYPE"
                .FType = SAFDataType.sdtString
                .Size = 30
                ' REFTYPE is a 30-character string with the attributes of the integer key fields:
                ' FixedNumbersSet, IgnoreDefault and Mandatory, no Deletable, and an index.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_FixedNumbersSet) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_IgnoreDefault) = True
                .IndexType = IndexTypeEnum.sdtIndex
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
            End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SOURCEDOCVDVROW"
                .FType = SAFDataType.sdtLink
                ' From this link on, every link field is marked Mandatory. None of the links added
                ' before this point are.
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                ' SOURCEDOCVDVROW finds VDVOUCHERROW rows whose IDSOURCEDOC holds this document's
                ' ID. BDBOOKINGORDER and SOURCEDOCSAFBT filter on the same column name in their
                ' own objects.
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    ' Suppose this record has ID 77: the query becomes IDSOURCEDOC=77 and returns
                    ' every VDVOUCHERROW row holding 77 there. A row that stored this record's
                    ' IDREF instead would not match while ID and IDREF differ.
                    .Name = "IDSOURCEDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "PARTNERBACC"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' PARTNERBACC and OWNERBACC both point at GRBANKACCOUNT, one through IDPARTNERBACC
                ' and one through IDOWNERBACC. Swapping the Value strings would swap which bank
                ' account each name returns.
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDPARTNERBACC"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "OWNERBACC"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDOWNERBACC"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRDOCSERIES"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDOCSERIES"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDOCTYPE"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRCOMMENT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRCOMMENT"
                ' GRCOMMENT, GDTAX, DDSTOREDROW, SAFBTRANSACTION and SAFNOTEROW all filter on an
                ' IDGDOCUMENT column against this record's ID. GDOCUMENT itself is matched through
                ' IDREF instead.
                .LinkAttributes = LinkAttributeEnum.sdtChildExists + LinkAttributeEnum.sdtOnEntry
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    ' Value "ID" makes the filter use this record's own ID. For a record whose ID
                    ' is 77, the query becomes IDGDOCUMENT=77, and it can return any number of
                    ' GRCOMMENT rows.
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' PREVDOCREL and NEXTDOCREL read the same GDOCREL object from opposite sides. One
                ' returns the rows where this document is IDPREVDOC, the other the rows where it
                ' is IDNEXTDOC.
                .Name = "PREVDOCREL"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists + LinkAttributeEnum.sdtOnEntry
                .LinkQuery = "IDPREVDOC=<?>"
                With .LinkProperty
                    .Name = "IDPREVDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "NEXTDOCREL"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' PREVDOCREL and NEXTDOCREL both use sdtChildExists + sdtOnEntry. Apart from the
                ' field name and the filtered column, the two blocks are identical, so swapping
                ' the column strings swaps which direction each name returns.
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists + LinkAttributeEnum.sdtOnEntry
                .LinkQuery = "IDNEXTDOC=<?>"
                With .LinkProperty
                    .Name = "IDNEXTDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' GDTAX filters another object's rows by this record's ID, while GRTAX further
                ' down fetches one record through IDGRTAX. The two names differ by one letter but
                ' read in opposite directions.
                .Name = "GDTAX"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GDTAX"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists + LinkAttributeEnum.sdtOnEntry
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "JOURNALENTRY"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "BBOOKING"
                ' JOURNALENTRY is the only child-direction link built from sdtFixedNumbersSet +
                ' sdtOnEntry without sdtChildExists. TJOURNALENTRY uses the same IDDOC column
                ' against BTBOOKING, but with sdtChildExists + sdtOnEntry. Keep the two apart when
                ' copying flags between them.
                .LinkAttributes = LinkAttributeEnum.sdtFixedNumbersSet + LinkAttributeEnum.sdtOnEntry
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GAREGISTER1"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' GAREGISTER1 to GAREGISTER5 and GBREGISTER1 to GBREGISTER5 each read the key
                ' field with the same letter and number. When copying one of these blocks, change
                ' the field name, LinkObject and Value together.
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER1"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GAREGISTER2"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER2"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GAREGISTER3"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER3"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GAREGISTER4"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER4"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GAREGISTER5"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER5"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GBREGISTER1"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER1"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GBREGISTER2"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER2"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GBREGISTER3"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER3"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GBREGISTER4"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER4"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GBREGISTER5"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER5"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DRSTORE"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDRSTORE"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDEPARTMENT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRPROJECT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRPROJECT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRTAX"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRTAX"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' GRCURRENCY is fetched through IDGRCURRENCY. The exchange-rate columns and the
                ' BASE and REF amount columns above are plain columns, and this method links none
                ' of them to GRCURRENCY.
                .Name = "GRCURRENCY"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCURRENCY"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SAFUSER"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDSAFUSER"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "OWNER"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' OWNER, PARTNER and GRCOMPANY all resolve to GRCOMPANY, through IDOWNER,
                ' IDPARTNER and IDGRCOMPANY respectively. Of those three keys, only IDPARTNER and
                ' IDGRCOMPANY carry an index.
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDOWNER"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "PARTNER"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDPARTNER"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "GRCOMPANY"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCOMPANY"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "WORKER"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' WORKER and EREMPLOYEE both resolve to EREMPLOYEE, WORKER through IDWORKER and
                ' EREMPLOYEE through IDEREMPLOYEE. The link named WORKER does not point at an
                ' object of that name.
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDWORKER"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDEREMPLOYEE"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "BDBOOKINGORDER"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                ' The field is named BDBOOKINGORDER but links to the object BDBOOKINGO. Code that
                ' refers to it by field name must use BDBOOKINGORDER.
                .LinkObject = "BDBOOKINGO"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "TJOURNALENTRY"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "BTBOOKING"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists + LinkAttributeEnum.sdtOnEntry
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' SOURCEDOCSAFBT and SAFBTRANSACTION both read SAFBTRANSACTION rows, one filtering
                ' on IDSOURCEDOC and the other on IDGDOCUMENT. A transaction can match through
                ' either column.
                .Name = "SOURCEDOCSAFBT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SAFBTRANSACTION"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' GDCONTRACT is a read-only lookup through IDGDCONTRACT, and that key has no
                ' index.
                .Name = "GDCONTRACT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGDCONTRACT"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "DDSTOREDROW"
                ' This is the only link flagged sdtFKOnEntry. DOCDDSDROW reaches the same
                ' DDSTOREDROW object through the IDDOC column instead of IDGDOCUMENT, with
                ' sdtChildExists alone. The two links filter on different columns, so they can
                ' return different rows.
                .LinkAttributes = LinkAttributeEnum.sdtChildExists + LinkAttributeEnum.sdtFKOnEntry
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DOCDDSDROW"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SAFFILE"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDSAFFILE"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "SAFNOTEROW"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "SAFNOTEROW"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' DOC1DRAFT and DOC2DRAFT both read GDDRAFT, filtering on IDCREATEDDOC1 and
                ' IDCREATEDDOC2 respectively, each against this record's ID.
                .Name = "DOC1DRAFT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                .LinkQuery = "IDCREATEDDOC1=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC1" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                .Name = "DOC2DRAFT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.sdtChildExists
                ' Each draft link checks its own column. A GDDRAFT row with IDCREATEDDOC1 = 77 and
                ' IDCREATEDDOC2 = 90 appears under DOC1DRAFT of record 77 and under DOC2DRAFT of
                ' record 90, but under neither link of any other record.
                .LinkQuery = "IDCREATEDDOC2=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC2" : .Value = "ID"
                End With : End With : fields.Add(field)

            field = fields.newField()
            With field
                ' BRACCOUNT is the last field added. The history object, the properties query and
                ' the base query are set only after the whole list has been built.
                .Name = "BRACCOUNT"
                .FType = SAFDataType.sdtLink
                .Attributes(ISAFFieldAttributeEnum.ISAFField_AttributeEnum_Mandatory) = True
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.sdtReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDBRACCOUNT"
                End With : End With : fields.Add(field)

        End With

        '=== Initialize Object Attributes
        mData.Attributes(ISAFObjectAttributeEnum.ISAFObject_ObjectAttribute_HistoryObject) = "L_SDCONSIGNMD"
        ' The history rows are joined to GDOCUMENT through IDREF, the same key the GDOCUMENT link
        ' field reads. The join is INNER, so a history row whose IDREF has no matching GDOCUMENT
        ' row is left out of the result. SELECT * returns every column of both tables, so
        ' GDOCUMENT.ID comes back alongside the history table's own columns, and any name the two
        ' tables share appears twice. Read such columns by table, not by bare name. Renaming IDREF
        ' means changing this string, the GDOCUMENT link and the GDPROMPTDATE link together.
        mData.Attributes(ISAFObjectAttributeEnum.ISAFObject_ObjectAttribute_Properties) = "SELECT * FROM L_SDCONSIGNMD INNER JOIN GDOCUMENT ON L_SDCONSIGNMD.IDREF = GDOCUMENT.ID"
        ' The base query reads SDCONSIGNMD with no filter and no order. The history object and the
        ' properties query name L_SDCONSIGNMD instead, so a change of table name has to reach both
        ' sets of strings.
        mData.Query = "SELECT * FROM SDCONSIGNMD"
    End Sub

End Class

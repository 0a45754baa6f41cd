' Builds the whole field and link schema of PDReceiptD inside mData: InitFields empties
' mData.Fields, appends one definition per block, then sets the list view name, the view's join
' SQL and the base query. The blocks run in a fixed sequence: class data columns, saSysField data
' columns, integer keys flagged saCalculatedKey, adObject links built on those keys, then a second
' set of saSysField keys and links. Each link names a target with LinkObject, states the target's
' matching column in LinkQuery, and names one of this object's fields in LinkProperty.Value. That
' field is always added earlier in the method, so each link's source column already exists when
' the link is added. The only state written is mData; pFields and pField are locals.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Partial Public Class PDReceiptD
    Implements ISAFObject, ISAFCallback

    'initialize fields collection
    Private Sub InitFields()
        ' Holds the collection read from mData.Fields, so every newField and Add below goes
        ' through this one reference and the finished schema ends up in mData without being
        ' assigned back.
        Dim pFields As ISAFFields
        ' Reused by every block. Each block first assigns a fresh pFields.newField to it, fills
        ' that field inside a With, then passes it to Add. A new block that skipped the newField
        ' step would run its With against the field the previous block had already added.
        Dim pField As ISAFField

        ' Note:  DO NOT add fields to the object in InitFields. fields defined here are 
        ' automatically converted to physical table during installation. Changing or deleting 
        ' a field define here will alter the table and will cause data loss
        ' if you need to add any columns, please overload the InitData property


        pFields = mData.Fields
        ' Comes before the first Add, so the list afterwards holds the definitions supplied here
        ' in this order rather than adding them to definitions left by an earlier call.
        pFields.Clear()
        'define the fields  that will be saved in physical table
        ' if you define a field that was present in the old version of the class,
        ' but is missing in the new one, it will be deleted from the physical table together with all it's values
        'Field: ID Add:18.9.2002 12:37:43 PM Mod:18.9.2002 12:37:43 PM
        pField = pFields.newField
        ' ID heads the list. Every outgoing group link further down, from SOURCEDOCVDVROW to
        ' DOC2DRAFT, uses it as LinkProperty.Value, so renaming it would cut those links. Like
        ' every field here flagged saUpdateKey, it is not marked saEditable.
        With pField
            .Name = "ID" 'do not localize
            ' An integer key. The outgoing links that pair a target's IDSOURCEDOC, IDGDOCUMENT,
            ' IDDOC, IDPREVDOC, IDNEXTDOC or IDCREATEDDOC columns with this field expect that same
            ' integer type on their side.
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            ' Please DO NOT change to saDispOnly
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        ' Fields are added in the order defined, and each block finishes every property before its
        ' Add, so each field is complete at the moment it joins the collection.
        pFields.Add(pField)

        'Field: COMPANYADDR Add:8.5.2002 16:09:01 Mod:8.5.2002 16:09:01
        pField = pFields.newField
        ' The first of the class text columns. In this method saVisible together with saEditable
        ' appears only on text fields whose Size is 127: the company, country, delivery location,
        ' destination, partner and price list text, plus EXTERNALID and SOURCEDOCNO.
        With pField
            .Name = "COMPANYADDR" 'do not localize
            .FType = SAFDataType.adVarWChar
            ' Size limits the stored text. A 127-character company address fits, while a
            ' 128-character one is one past the declared width. Keep the width in step with
            ' whatever fills the field.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: COMPANYNAME Add:8.5.2002 16:08:32 Mod:8.5.2002 16:08:32
        pField = pFields.newField
        ' Same shape as COMPANYADDR: 127-character text that is both visible and editable, with no
        ' index and no saSysField.
        With pField
            .Name = "COMPANYNAME" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: COUNTRY Add:8.5.2002 16:07:42 Mod:8.5.2002 16:07:42
        pField = pFields.newField
        ' COUNTRY is plain visible, editable text. No key or link in this method refers to it.
        With pField
            .Name = "COUNTRY" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: DELIVERYDATE Add:18.9.2002 12:37:58 PM Mod:18.9.2002 12:37:58 PM
        pField = pFields.newField
        ' Date columns here never set Size. DELIVERYDATE is editable but, unlike the text fields
        ' around it, carries no saVisible.
        With pField
            .Name = "DELIVERYDATE" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: DELIVERYLOCATION Add:18.9.2002 12:37:59 PM Mod:18.9.2002 12:37:59 PM
        pField = pFields.newField
        With pField
            ' Text partner to DELIVERYDATE. Only the location carries saVisible, so the two fields
            ' differ in visibility even though both are editable.
            .Name = "DELIVERYLOCATION" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: DESTINATION Add:8.5.2002 10:22:47 Mod:8.5.2002 10:22:47
        pField = pFields.newField
        ' DESTINATION follows the standard 127-character visible and editable pattern and has no
        ' link or index.
        With pField
            .Name = "DESTINATION" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: EMAILEDTS Add:8.5.2002 16:06:16 Mod:8.5.2002 16:06:16
        pField = pFields.newField
        ' A date that is editable but not visible. PRINTEDTS further down has exactly the same
        ' type and attributes, so treat the two alike when changing either.
        With pField
            .Name = "EMAILEDTS" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: FILESOURCE Add:8.5.2002 16:05:38 Mod:8.5.2002 16:05:38
        pField = pFields.newField
        ' FILESOURCE is the widest text column in the method, at Size 512 against the 127 used by
        ' most text fields, and it carries no saVisible.
        With pField
            .Name = "FILESOURCE" 'do not localize
            .FType = SAFDataType.adVarWChar
            ' A value of up to 512 characters fits. A path or name longer than that exceeds the
            ' declared width.
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: INREGIONFLOW Add:2.11.2004 12:10:03 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        ' Size 1 holds a single character. DEALSTATE and DOCSTATE use the same width, while
        ' BOOKSTATE uses 2.
        With pField
            .Name = "INREGIONFLOW" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: KMDINF Add:2.11.2004 12:10:06 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        ' KMDINF is a Boolean, editable and not visible. It is one of the class-specific flags,
        ' with TAXREFUND the other.
        With pField
            .Name = "KMDINF" 'do not localize
            .FType = SAFDataType.adBoolean
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: PARTNERADDR Add:8.5.2002 16:03:36 Mod:8.5.2002 16:05:57
        pField = pFields.newField
        With pField
            ' The address half of the partner text pair. Both partner fields are 127-character
            ' visible and editable text, kept apart from the PARTNER link and IDPARTNER key
            ' defined later.
            .Name = "PARTNERADDR" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: PARTNERNAME Add:8.5.2002 16:03:13 Mod:8.5.2002 16:03:13
        pField = pFields.newField
        ' PARTNERNAME is stored as text alongside the IDPARTNER key. Nothing in this method
        ' derives one from the other.
        With pField
            .Name = "PARTNERNAME" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: PRICECUT Add:8.5.2002 16:05:05 Mod:8.5.2002 16:05:05
        pField = pFields.newField
        ' Held as adDouble, the same type as PENALTYPERCENT. The exchange rate fields instead use
        ' adSingle, so a value moved between these groups changes type.
        With pField
            .Name = "PRICECUT" 'do not localize
            .FType = SAFDataType.adDouble
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: PRICELIST Add:8.5.2002 16:10:29 Mod:8.5.2002 16:10:29
        pField = pFields.newField
        ' PRICELIST is an independent text column. Nothing in this method ties it to the
        ' IDGRPRICELIST key or the GRPRICELIST link.
        With pField
            .Name = "PRICELIST" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: PRINTEDTS Add:8.5.2002 16:06:25 Mod:8.5.2002 16:06:25
        pField = pFields.newField
        ' Same type and attributes as EMAILEDTS: an editable date with no saVisible and no index.
        With pField
            .Name = "PRINTEDTS" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: TAXREFUND Add:2.11.2004 12:10:11 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            ' TAXREFUND is the last data field without saSysField. Every data field added after
            ' it, up to TS, carries saSysField.
            .Name = "TAXREFUND" 'do not localize
            .FType = SAFDataType.adBoolean
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
        End With
        pFields.Add(pField)

        'Field: SYS_FLAGS Add:14.4.2006 11:56:54 Mod:14.4.2006 11:56:54
        pField = pFields.newField
        ' SYS_FLAGS opens the system data block. It is the only adULInteger field here and pairs
        ' saUpdateKey with saSysField, with no saEditable.
        With pField
            .Name = "SYS_FLAGS" 'do not localize
            .FType = SAFDataType.adULInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True

        End With
        pFields.Add(pField)
        'Field: APPROXDIFFERENCE Add:22.1.2007 15:23:14 Mod:22.1.2007 15:23:14
        pField = pFields.newField
        ' APPROXDIFFERENCE starts one of three adTotalXCurrency triplets that share a stem: a
        ' plain column plus BASE and REF variants. Keep the three alike when changing type or
        ' attributes.
        With pField
            .Name = "APPROXDIFFERENCE" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: APPROXDIFFERENCEBASE Add:1.3.2007 21:18:18 MSK Mod:1.3.2007 21:18:18 MSK
        pField = pFields.newField
        ' Same type and flags as APPROXDIFFERENCE. The BASE suffix is the only difference in its
        ' definition.
        With pField
            .Name = "APPROXDIFFERENCEBASE" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: APPROXDIFFERENCEREF Add:1.3.2007 21:18:21 MSK Mod:1.3.2007 21:18:21 MSK
        pField = pFields.newField
        ' Completes the APPROXDIFFERENCE triplet with identical type and attributes.
        With pField
            .Name = "APPROXDIFFERENCEREF" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: BOOKSTATE Add:8.5.2002 9:49:59 Mod:8.5.2002 9:50:32
        pField = pFields.newField
        ' BOOKSTATE is two characters wide, one more than DEALSTATE and DOCSTATE.
        With pField
            .Name = "BOOKSTATE" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 2
            ' The only DefaultValue set in this method. The one-character "N" fits within Size 2,
            ' and no other field receives a default here.
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: DEALDATE Add:8.5.2002 9:51:36 Mod:8.5.2002 9:53:23
        pField = pFields.newField
        ' DEALDATE and DOCDATE are the only date fields given a non-clustered index. PROMPTDATE,
        ' DELIVERYDATE and the timestamp dates have none.
        With pField
            .Name = "DEALDATE" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            ' Requests a non-clustered index on this column. The same setting appears on DOCDATE,
            ' DOCGUID, DOCNAME, REFERENCENO, SOURCEDOCNO and several key fields.
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)


        'Field: DEALSTATE Add:8.5.2002 9:51:29 Mod:8.5.2002 9:51:29
        pField = pFields.newField
        ' A single-character editable system field. It is one of the three Size 1 columns in this
        ' method.
        With pField
            .Name = "DEALSTATE" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: DESCRIPTION Add:2.11.2004 12:07:32 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        ' adLongVarWChar, like EXPLANATION. Neither long text field sets Size, which separates
        ' them from the bounded adVarWChar columns.
        With pField
            .Name = "DESCRIPTION" 'do not localize
            .FType = SAFDataType.adLongVarWChar
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: DOCDATE Add:8.5.2002 9:52:07 Mod:8.5.2002 9:53:04
        pField = pFields.newField
        ' DOCDATE is the second indexed date field and is otherwise shaped like DEALDATE.
        With pField
            .Name = "DOCDATE" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Field: DOCGUID Add:14.4.2006 11:57:19 Mod:14.4.2006 11:58:52
        pField = pFields.newField
        ' DOCGUID is the only adGUID field. It combines saUpdateKey with a non-clustered index
        ' and, like other update keys, is not editable.
        With pField
            .Name = "DOCGUID" 'do not localize
            .FType = SAFDataType.adGUID
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Field: DOCNAME Add:8.5.2002 9:51:57 Mod:8.5.2002 9:53:11
        pField = pFields.newField
        ' DOCNAME is limited to 20 characters, the same width as REFERENCENO, and both are
        ' indexed.
        With pField
            .Name = "DOCNAME" 'do not localize
            .FType = SAFDataType.adVarWChar
            ' A 20-character name fits. A 21-character one exceeds the declared width.
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Field: DOCNO Add:8.5.2002 9:52:44 Mod:8.5.2002 9:53:32
        pField = pFields.newField
        ' DOCNO is an editable integer in the system block. It has no index, unlike DOCNAME.
        With pField
            .Name = "DOCNO" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: DOCSTATE Add:8.5.2002 9:52:29 Mod:8.5.2002 9:52:29
        pField = pFields.newField
        ' DOCSTATE is a single-character editable system field with the same shape as DEALSTATE.
        With pField
            .Name = "DOCSTATE" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: EXCHANGERATE Add:8.5.2002 9:57:02 Mod:8.5.2002 9:57:02
        pField = pFields.newField
        ' EXCHANGERATE is an editable adSingle field. Its REXCHANGERATE counterparts share the
        ' type but are flagged saUpdateKey and not saEditable.
        With pField
            .Name = "EXCHANGERATE" 'do not localize
            ' adSingle is a narrower floating type than the adDouble used by PRICECUT and
            ' PENALTYPERCENT. Moving a rate to one of those fields changes its precision.
            .FType = SAFDataType.adSingle
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: EXCHANGERATEREF Add:8.5.2002 10:05:44 Mod:8.5.2002 10:05:44
        pField = pFields.newField
        ' The REF partner of EXCHANGERATE, with the same adSingle type and the same editable
        ' system flags.
        With pField
            .Name = "EXCHANGERATEREF" 'do not localize
            .FType = SAFDataType.adSingle
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: EXPLANATION Add:2.11.2004 12:07:40 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        ' Second long text field. It has the same type and attributes as DESCRIPTION.
        With pField
            .Name = "EXPLANATION" 'do not localize
            .FType = SAFDataType.adLongVarWChar
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: EXTERNALID Add:8.5.2002 16:10:05 Mod:8.5.2002 16:10:05
        pField = pFields.newField
        ' EXTERNALID is one of only two saSysField data fields that also carry saVisible, the
        ' other being SOURCEDOCNO. Both are 127 characters wide.
        With pField
            .Name = "EXTERNALID" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: GROSS_NET Add:8.5.2002 9:57:11 Mod:8.5.2002 9:57:11
        pField = pFields.newField
        ' GROSS_NET is an editable Boolean in the system block. ISAPPROXIMATED and ISCHANGED share
        ' its exact definition.
        With pField
            .Name = "GROSS_NET" 'do not localize
            .FType = SAFDataType.adBoolean
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: ISAPPROXIMATED Add:8.5.2002 9:57:19 Mod:8.5.2002 9:57:19
        pField = pFields.newField
        ' ISAPPROXIMATED uses the same Boolean system shape as GROSS_NET.
        With pField
            .Name = "ISAPPROXIMATED" 'do not localize
            .FType = SAFDataType.adBoolean
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: ISCERTIFIED Add:26.8.2002 14:43:37 Mod:26.8.2002 14:46:26
        pField = pFields.newField
        ' ISCERTIFIED is the only field in this method with saDispOnly. It also carries saEditable
        ' and saSysField, all set on the same pField within one With.
        With pField
            .Name = "ISCERTIFIED" 'do not localize
            ' Set before FType in this block, unlike every other block, where attributes follow
            ' FType. All these assignments act on the same field object.
            .Attributes(ISAFFieldAttributeEnum.saDispOnly) = True
            .FType = SAFDataType.adBoolean
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: ISCHANGED Add:8.5.2002 9:57:28 Mod:8.5.2002 9:57:28
        pField = pFields.newField
        ' ISCHANGED repeats the GROSS_NET Boolean definition.
        With pField
            .Name = "ISCHANGED" 'do not localize
            .FType = SAFDataType.adBoolean
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: PENALTYPERCENT Add:8.5.2002 16:04:32 Mod:8.5.2002 16:04:32
        pField = pFields.newField
        ' PENALTYPERCENT is an adDouble system field that, unlike PRICECUT, carries saSysField.
        With pField
            .Name = "PENALTYPERCENT" 'do not localize
            .FType = SAFDataType.adDouble
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: PROMPTDATE Add:8.5.2002 9:57:37 Mod:8.5.2002 9:57:37
        pField = pFields.newField
        ' PROMPTDATE is an editable system date with no index.
        With pField
            .Name = "PROMPTDATE" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: REFERENCENO Add:8.5.2002 9:58:54 Mod:8.5.2002 9:58:54
        pField = pFields.newField
        ' REFERENCENO shares DOCNAME's 20-character width and non-clustered index.
        With pField
            .Name = "REFERENCENO" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Field: REXCHANGERATE Add:8.5.2002 9:58:12 Mod:8.5.2002 9:58:12
        pField = pFields.newField
        ' REXCHANGERATE is adSingle like EXCHANGERATE but is flagged saUpdateKey instead of
        ' saEditable.
        With pField
            .Name = "REXCHANGERATE" 'do not localize
            .FType = SAFDataType.adSingle
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: REXCHANGERATEREF Add:8.5.2002 10:06:19 Mod:8.5.2002 10:06:19
        pField = pFields.newField
        ' Mirrors REXCHANGERATE for the REF variant. It is an update key and not editable.
        With pField
            .Name = "REXCHANGERATEREF" 'do not localize
            .FType = SAFDataType.adSingle
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: SOURCEDOCNO Add:8.5.2002 10:01:08 Mod:8.5.2002 10:01:08
        pField = pFields.newField
        ' SOURCEDOCNO is 127-character text that is visible, editable, system-flagged and indexed.
        ' No other data field combines all four.
        With pField
            .Name = "SOURCEDOCNO" 'do not localize
            .FType = SAFDataType.adVarWChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saVisible) = True
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Field: TAXAMOUNT Add:8.5.2002 9:56:33 Mod:8.5.2002 9:56:33
        pField = pFields.newField
        ' TAXAMOUNT starts the second adTotalXCurrency triplet, followed by BASE and REF variants
        ' with identical flags.
        With pField
            .Name = "TAXAMOUNT" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: TAXAMOUNTBASE Add:8.5.2002 9:56:42 Mod:8.5.2002 9:56:43
        pField = pFields.newField
        ' TAXAMOUNTBASE matches TAXAMOUNT except for its name.
        With pField
            .Name = "TAXAMOUNTBASE" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: TAXAMOUNTREF Add:8.5.2002 9:56:53 Mod:8.5.2002 9:56:53
        pField = pFields.newField
        ' TAXAMOUNTREF completes the tax triplet with the same type and flags.
        With pField
            .Name = "TAXAMOUNTREF" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: TOTALAMOUNT Add:8.5.2002 9:57:46 Mod:8.5.2002 9:57:46
        pField = pFields.newField
        ' TOTALAMOUNT starts the third triplet, again with BASE and REF variants of the same type
        ' and flags.
        With pField
            .Name = "TOTALAMOUNT" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: TOTALAMOUNTBASE Add:8.5.2002 9:57:55 Mod:8.5.2002 9:57:55
        pField = pFields.newField
        ' TOTALAMOUNTBASE matches TOTALAMOUNT except for its name.
        With pField
            .Name = "TOTALAMOUNTBASE" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: TOTALAMOUNTREF Add:8.5.2002 9:58:06 Mod:8.5.2002 9:58:06
        pField = pFields.newField
        ' TOTALAMOUNTREF completes the total triplet.
        With pField
            .Name = "TOTALAMOUNTREF" 'do not localize
            .FType = SAFDataType.adTotalXCurrency
            .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: TS Add:8.5.2002 9:49:38 Mod:8.5.2002 9:50:42
        pField = pFields.newField
        ' TS is the last system data field. It is a date flagged saUpdateKey, and like every
        ' update key here it is not saEditable.
        With pField
            .Name = "TS" 'do not localize
            .FType = SAFDataType.adDate
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRTERMPAYMENT Add:3.5.2002 16:42:10 Mod:3.5.2002 16:43:56
        pField = pFields.newField
        ' Starts the integer keys flagged saCalculatedKey and saUpdateKey. This first set has no
        ' saSysField. Each key is later named as LinkProperty.Value by the link that shares its
        ' stem, so IDGRTERMPAYMENT feeds the GRTERMPAYMENT link.
        With pField
            .Name = "IDGRTERMPAYMENT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRTERMDELIVERY Add:8.5.2002 16:20:57 Mod:8.5.2002 16:21:44
        pField = pFields.newField
        ' Feeds the GRTERMDELIVERY link. Renaming it means changing that link's LinkProperty.Value
        ' to match.
        With pField
            .Name = "IDGRTERMDELIVERY" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRCOMPCONTPERSON Add:12.6.2007 16:51:26 Mod:12.6.2007 16:51:26
        pField = pFields.newField
        ' Feeds the GRCOMPCONTPERSON link and is otherwise identical to the other integer
        ' calculated keys.
        With pField
            .Name = "IDGRCOMPCONTPERSON" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDDRINTRCUSTOMSPROC Add:8.5.2002 16:11:07 Mod:8.5.2002 16:11:26
        pField = pFields.newField
        ' Feeds the DRINTRCUSTOMSPROC link.
        With pField
            .Name = "IDDRINTRCUSTOMSPROC" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDDRINTRTERMDELIVERY Add:8.5.2002 16:07:18 Mod:8.5.2002 16:07:18
        pField = pFields.newField
        ' Feeds the DRINTRTERMDELIVERY link.
        With pField
            .Name = "IDDRINTRTERMDELIVERY" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDDRINTRTRANSPORT Add:9.11.2005 10:10:48 Mod:9.11.2005 10:10:48
        pField = pFields.newField
        ' Feeds the DRINTRTRANSPORT link.
        With pField
            .Name = "IDDRINTRTRANSPORT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRPRICELIST Add:27.10.2006 21:38:10 Mod:27.10.2006 21:38:10
        pField = pFields.newField
        ' Feeds the GRPRICELIST link. It is separate from the PRICELIST text column.
        With pField
            .Name = "IDGRPRICELIST" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDPURCHASEACCOUNT Add:8.5.2002 16:10:44 Mod:8.5.2002 16:11:02
        pField = pFields.newField
        ' Feeds the PURCHASEACCOUNT link, whose LinkObject is BRACCOUNT. It is indexed, unlike the
        ' term, transport and price list keys before it.
        With pField
            .Name = "IDPURCHASEACCOUNT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Calculated field: IDPDINVOICE Add:11.6.2002 11:39:13 Mod:11.6.2002 11:39:25
        pField = pFields.newField
        ' Feeds the PDINVOICE link, which matches this value against the target's IDREF column
        ' rather than its ID.
        With pField
            .Name = "IDPDINVOICE" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Calculated field: IDPDORDER Add:11.6.2002 11:39:13 Mod:11.6.2002 11:39:25
        pField = pFields.newField
        ' Feeds the PDORDER link, which also matches on the target's IDREF.
        With pField
            .Name = "IDPDORDER" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Calculated field: IDREF Add:31.5.2002 15:14:51 Mod:31.5.2002 15:16:29
        pField = pFields.newField
        ' IDREF is read by three places: the one-to-one GDOCUMENT link, the GDPROMPTDATE group
        ' link, and the join in the view SQL at the end of the method.
        With pField
            .Name = "IDREF" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            ' The only unique index in this method. A second row carrying an IDREF already used,
            ' for example 7, would break uniqueness, which fits the saOneToOne flag on the
            ' GDOCUMENT link built on this field.
            .IndexType = IndexTypeEnum.saUniqueIndexType
        End With
        pFields.Add(pField)

        'Link object: GDOCUMENT Add:8.5.2002 16:19:03 Mod:8.5.2002 16:19:25
        pField = pFields.newField
        ' GDOCUMENT is the first link. It is one of only two links flagged plain saOutgoing rather
        ' than saOutgoingGroup, JOURNALENTRY being the other.
        With pField
            .Name = "GDOCUMENT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saLinkField) = True
            ' Flags are combined with Or. saOneToOne appears only here, and saAllowSimpleCopy
            ' appears only here and on DDSTOREDROW.
            .LinkAttributes = LinkAttributeEnum.saOutgoing Or LinkAttributeEnum.saAllowSimpleCopy Or LinkAttributeEnum.saOneToOne
            ' The left side of LinkQuery names the target's column and must agree with
            ' LinkProperty.Name below. Here both are ID, paired with this object's IDREF, so an
            ' IDREF of 7 describes the GDOCUMENT record whose ID is 7.
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            ' The inner With works on pField.LinkProperty. Name holds the target's column from the
            ' LinkQuery, and Value holds the field of this object that supplies the match.
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        pFields.Add(pField)

        'Link object: GDPROMPTDATE Add:8.5.2002 16:19:03 Mod:8.5.2002 16:19:25
        pField = pFields.newField
        ' The group counterpart of GDOCUMENT. Its targets carry IDPDRECEIPTD, matched against this
        ' object's IDREF rather than ID, which makes it the only group link that uses IDREF.
        With pField
            .Name = "GDPROMPTDATE" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "GDPROMPTDATE"
            ' saOutgoingGroup combined with saHasVirtualChild. GRCOMMENT, PREVDOCREL, NEXTDOCREL,
            ' GDTAX and TJOURNALENTRY use the same pair, and DDSTOREDROW adds saAllowSimpleCopy to
            ' it.
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup Or LinkAttributeEnum.saHasVirtualChild
            .LinkQuery = "IDPDRECEIPTD=<?>"
            With .LinkProperty
                .Name = "IDPDRECEIPTD"
                .Value = "IDREF"
            End With
        End With
        pFields.Add(pField)


        'Link object: GRTERMPAYMENT Add:3.5.2002 16:53:10 Mod:3.5.2002 16:53:10
        pField = pFields.newField
        ' The first incoming link. This object stores the key IDGRTERMPAYMENT, and the target is
        ' found by its ID, so an IDGRTERMPAYMENT of 12 points at the GRTERMPAYMENT record with ID
        ' 12.
        With pField
            .Name = "GRTERMPAYMENT" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "GRTERMPAYMENT"
            ' Incoming links here set no other LinkAttributes flag. Every saIncoming link in the
            ' method uses it on its own.
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With
        pFields.Add(pField)


        'Link object: GRTERMDELIVERY Add:8.5.2002 16:27:52 Mod:8.5.2002 16:27:52
        pField = pFields.newField
        ' Same incoming pattern, resolved through IDGRTERMDELIVERY.
        With pField
            .Name = "GRTERMDELIVERY" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With

        ' The blank line before this Add does not change the sequence. The link joins the list
        ' right after GRTERMPAYMENT.
        pFields.Add(pField)

        'Link object: GRCOMPCONTPERSON Add:12.6.2007 17:01:01 Mod:12.6.2007 17:01:24
        pField = pFields.newField
        ' Resolved through IDGRCOMPCONTPERSON against the target's ID.
        With pField
            .Name = "GRCOMPCONTPERSON" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With
        pFields.Add(pField)

        'Link object: DRINTRCUSTOMSPROC Add:8.5.2002 16:24:43 Mod:8.5.2002 16:24:43
        pField = pFields.newField
        ' Resolved through IDDRINTRCUSTOMSPROC.
        With pField
            .Name = "DRINTRCUSTOMSPROC" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "DRINTRCUSTOMSPROC"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRCUSTOMSPROC"
            End With
        End With
        pFields.Add(pField)

        'Link object: DRINTRTERMDELIVERY Add:8.5.2002 16:25:22 Mod:8.5.2002 16:25:22
        pField = pFields.newField
        ' Resolved through IDDRINTRTERMDELIVERY. Its name differs from GRTERMDELIVERY only by
        ' prefix, and the two use different keys and targets.
        With pField
            .Name = "DRINTRTERMDELIVERY" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "DRINTRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTERMDELIVERY"
            End With
        End With
        pFields.Add(pField)

        'Link object: DRINTRTRANSPORT Add:9.11.2005 10:11:18 Mod:9.11.2005 10:11:18
        pField = pFields.newField
        ' Resolved through IDDRINTRTRANSPORT.
        With pField
            .Name = "DRINTRTRANSPORT" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "DRINTRTRANSPORT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTRANSPORT"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRPRICELIST Add:27.10.2006 21:38:49 Mod:27.10.2006 21:38:49
        pField = pFields.newField
        ' Resolved through IDGRPRICELIST, so changing that key changes which GRPRICELIST record
        ' this link reaches.
        With pField
            .Name = "GRPRICELIST" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELIST"
            End With
        End With
        pFields.Add(pField)

        'Link object: PURCHASEACCOUNT Add:8.5.2002 16:30:35 Mod:8.5.2002 16:30:35
        pField = pFields.newField
        ' The field name PURCHASEACCOUNT differs from its LinkObject BRACCOUNT. The later
        ' BRACCOUNT link reaches the same object type through IDBRACCOUNT, so the two links are
        ' told apart only by field name and key.
        With pField
            .Name = "PURCHASEACCOUNT" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saIncoming '= 16384
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPURCHASEACCOUNT"
            End With
        End With
        pFields.Add(pField)

        'Link object: PDINVOICE Add:11.6.2002 11:36:35 Mod:11.6.2002 11:36:35
        pField = pFields.newField
        ' PDINVOICE is matched on the target's IDREF, not ID. An IDPDINVOICE of 30 describes the
        ' PDINVOICE record whose IDREF is 30.
        With pField
            .Name = "PDINVOICE" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "PDINVOICE"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            ' LinkQuery and LinkProperty.Name must both say IDREF. Changing only one would leave
            ' the query column and the matched property out of step.
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDPDINVOICE"
            End With
        End With
        pFields.Add(pField)

        'Link object: PDORDER Add:11.6.2002 11:37:31 Mod:11.6.2002 11:37:31
        pField = pFields.newField
        ' Same IDREF-based pattern as PDINVOICE, resolved through IDPDORDER.
        With pField
            .Name = "PDORDER" 'do not localize
            .FType = SAFDataType.adObject
            .LinkObject = "PDORDER"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDPDORDER"
            End With
        End With
        ' The last link without saSysField. The keys and links added after this point all carry
        ' saSysField.
        pFields.Add(pField)

        'Field: IDPARTNERBACC Add:13.4.2006 13:23:08 Mod:13.4.2006 13:23:08
        pField = pFields.newField
        ' Starts the system calculated keys. They use the same integer, saUpdateKey and
        ' saCalculatedKey shape as the first set, plus saSysField. IDPARTNERBACC feeds the
        ' PARTNERBACC link.
        With pField
            .Name = "IDPARTNERBACC" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Field: IDOWNERBACC Add:13.4.2006 13:26:24 Mod:13.4.2006 13:26:24
        pField = pFields.newField
        ' Feeds OWNERBACC. Together with IDPARTNERBACC, it lets two links reach the same
        ' GRBANKACCOUNT object type through different keys.
        With pField
            .Name = "IDOWNERBACC" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRDOCSERIES Add:8.5.2002 16:11:49 Mod:8.5.2002 16:12:11
        pField = pFields.newField
        ' Feeds the GRDOCSERIES link.
        With pField
            .Name = "IDGRDOCSERIES" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRDOCTYPE Add:8.5.2002 16:12:27 Mod:8.5.2002 16:12:53
        pField = pFields.newField
        ' Feeds the GRDOCTYPE link.
        With pField
            .Name = "IDGRDOCTYPE" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)
        'Calculated field: IDGAREGISTER1 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        ' IDGAREGISTER1 to IDGAREGISTER5 and IDGBREGISTER1 to IDGBREGISTER5 are ten parallel keys.
        ' Each feeds the link with the same stem and number, so IDGAREGISTER3 feeds GAREGISTER3.
        With pField
            .Name = "IDGAREGISTER1" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGAREGISTER2 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGAREGISTER2" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGAREGISTER3 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGAREGISTER3" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGAREGISTER4 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGAREGISTER4" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGAREGISTER5 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGAREGISTER5" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGBREGISTER1 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        ' Starts the B register keys, which mirror the A register set one for one.
        With pField
            .Name = "IDGBREGISTER1" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGBREGISTER2 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGBREGISTER2" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGBREGISTER3 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGBREGISTER3" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGBREGISTER4 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGBREGISTER4" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGBREGISTER5 Add:2.11.2004 12:19:26 Mod:2.11.2004 13:26:35
        pField = pFields.newField
        With pField
            .Name = "IDGBREGISTER5" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDDRSTORE Add:8.5.2002 12:58:06 Mod:8.5.2002 12:58:55
        pField = pFields.newField
        ' Feeds the DRSTORE link.
        With pField
            .Name = "IDDRSTORE" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRDEPARTMENT Add:8.5.2002 12:58:10 Mod:8.5.2002 12:58:55
        pField = pFields.newField
        ' Feeds the GRDEPARTMENT link.
        With pField
            .Name = "IDGRDEPARTMENT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRPROJECT Add:8.5.2002 12:58:15 Mod:8.5.2002 12:58:55
        pField = pFields.newField
        ' Feeds the GRPROJECT link.
        With pField
            .Name = "IDGRPROJECT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRTAX Add:8.5.2002 15:33:41 Mod:8.5.2002 15:33:41
        pField = pFields.newField
        ' Feeds the GRTAX link. It is separate from the GDTAX group link, which is keyed on this
        ' object's ID.
        With pField
            .Name = "IDGRTAX" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGRCURRENCY Add:8.5.2002 15:32:58 Mod:8.5.2002 15:32:58
        pField = pFields.newField
        ' Feeds the GRCURRENCY link.
        With pField
            .Name = "IDGRCURRENCY" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDSAFUSER Add:27.5.2002 16:50:48 Mod:27.5.2002 16:55:25
        pField = pFields.newField
        ' Feeds the SAFUSER link.
        With pField
            .Name = "IDSAFUSER" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDOWNER Add:13.5.2002 17:54:14 Mod:13.5.2002 17:57:05
        pField = pFields.newField
        ' IDOWNER, IDPARTNER and IDGRCOMPANY feed three separate links to the same GRCOMPANY
        ' object type. Only IDPARTNER and IDGRCOMPANY are indexed.
        With pField
            .Name = "IDOWNER" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDPARTNER Add:13.5.2002 17:54:17 Mod:13.5.2002 17:57:05
        pField = pFields.newField
        ' Feeds the PARTNER link and carries a non-clustered index.
        With pField
            .Name = "IDPARTNER" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Calculated field: IDGRCOMPANY Add:13.5.2002 17:55:01 Mod:13.5.2002 17:57:05
        pField = pFields.newField
        ' Feeds the GRCOMPANY link and is indexed like IDPARTNER.
        With pField
            .Name = "IDGRCOMPANY" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Calculated field: IDWORKER Add:20.6.2002 10:11:21 Mod:20.6.2002 10:11:28
        pField = pFields.newField
        ' IDWORKER and IDEREMPLOYEE both lead to EREMPLOYEE, through the WORKER and EREMPLOYEE
        ' links respectively.
        With pField
            .Name = "IDWORKER" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDEREMPLOYEE Add:20.6.2002 10:11:21 Mod:20.6.2002 10:11:39
        pField = pFields.newField
        ' Feeds the EREMPLOYEE link.
        With pField
            .Name = "IDEREMPLOYEE" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDGDCONTRACT Add:5.3.2007 12:37:21 Mod:5.3.2007 12:37:21
        pField = pFields.newField
        ' Feeds the GDCONTRACT link.
        With pField
            .Name = "IDGDCONTRACT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDSAFFILE Add:2.9.2008 16:50:29 Mod:2.9.2008 16:50:39
        pField = pFields.newField
        ' Feeds the SAFFILE link.
        With pField
            .Name = "IDSAFFILE" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Calculated field: IDBRACCOUNT Add:8.5.2002 12:58:19 Mod:8.5.2002 12:58:55
        pField = pFields.newField
        ' Feeds the BRACCOUNT link at the end of the method. It is indexed like IDPURCHASEACCOUNT,
        ' which reaches the same object type.
        With pField
            .Name = "IDBRACCOUNT" 'do not localize
            .FType = SAFDataType.adInteger
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
        End With
        pFields.Add(pField)

        'Calculated field: REFTYPE Add:24.5.2002 16:17:59 Mod:24.5.2002 16:18:10
        pField = pFields.newField
        ' REFTYPE is the only calculated key stored as text rather than as an integer, and no link
        ' in this method names it as LinkProperty.Value.
        With pField
            .Name = "REFTYPE" 'do not localize
            .FType = SAFDataType.adVarWChar
            ' Up to 30 characters. A 31-character value exceeds the declared width.
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.saUpdateKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculatedKey) = True
            .IndexType = IndexTypeEnum.saNonClusteredIndexType
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
        End With
        pFields.Add(pField)

        'Link object: SOURCEDOCVDVROW Add:11.6.2002 12:17:12 Mod:12.6.2002 14:36:55
        pField = pFields.newField
        ' Starts the system links. VDVOUCHERROW records carrying IDSOURCEDOC equal to this ID form
        ' the group. BDBOOKINGORDER and SOURCEDOCSAFBT use the same IDSOURCEDOC pattern toward
        ' other objects.
        With pField
            .Name = "SOURCEDOCVDVROW" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "VDVOUCHERROW"
            ' Plain saOutgoingGroup with no extra flag. BDBOOKINGORDER, SOURCEDOCSAFBT,
            ' SAFBTRANSACTION, DOCDDSDROW, SAFNOTEROW and the draft links use it the same way.
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: PARTNERBACC Add:13.4.2006 13:20:43 Mod:13.4.2006 13:20:43
        pField = pFields.newField
        ' PARTNERBACC and OWNERBACC both target GRBANKACCOUNT. Only their field names and keys
        ' tell them apart.
        With pField
            .Name = "PARTNERBACC" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        pFields.Add(pField)

        'Link object: OWNERBACC Add:13.4.2006 13:23:43 Mod:13.4.2006 13:23:43
        pField = pFields.newField
        ' Resolved through IDOWNERBACC.
        With pField
            .Name = "OWNERBACC" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRDOCSERIES Add:8.5.2002 16:17:03 Mod:8.5.2002 16:17:16
        pField = pFields.newField
        ' Resolved through IDGRDOCSERIES.
        With pField
            .Name = "GRDOCSERIES" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRDOCTYPE Add:8.5.2002 16:18:33 Mod:8.5.2002 16:18:45
        pField = pFields.newField
        ' Resolved through IDGRDOCTYPE.
        With pField
            .Name = "GRDOCTYPE" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRCOMMENT Add:13.6.2007 15:57:59 Mod:13.6.2007 15:58:34
        pField = pFields.newField
        ' GRCOMMENT records with IDGDOCUMENT equal to this ID. GDTAX, SAFBTRANSACTION, DDSTOREDROW
        ' and SAFNOTEROW are keyed on the same column name in their targets.
        With pField
            .Name = "GRCOMMENT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup Or LinkAttributeEnum.saHasVirtualChild
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: PREVDOCREL Add:8.5.2002 16:47:35 Mod:8.5.2002 16:47:45
        pField = pFields.newField
        ' PREVDOCREL and NEXTDOCREL both target GDOCREL. They differ only in the target column,
        ' IDPREVDOC versus IDNEXTDOC, matched against this ID.
        With pField
            .Name = "PREVDOCREL" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup Or LinkAttributeEnum.saHasVirtualChild
            ' A document with ID 15 collects the GDOCREL rows whose IDPREVDOC is 15. NEXTDOCREL
            ' does the same with IDNEXTDOC.
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: NEXTDOCREL Add:8.5.2002 16:48:33 Mod:8.5.2002 16:48:33
        pField = pFields.newField
        ' The mirror of PREVDOCREL, using IDNEXTDOC.
        With pField
            .Name = "NEXTDOCREL" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup Or LinkAttributeEnum.saHasVirtualChild
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: GDTAX Add:13.6.2007 15:59:03 Mod:13.6.2007 15:59:19
        pField = pFields.newField
        ' GDTAX groups by IDGDOCUMENT. It is separate from the GRTAX incoming link, which goes
        ' through IDGRTAX.
        With pField
            .Name = "GDTAX" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup Or LinkAttributeEnum.saHasVirtualChild
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: JOURNALENTRY Add:9.5.2002 16:35:57 Mod:9.5.2002 15:27:36
        pField = pFields.newField
        ' The second plain saOutgoing link. Its target is BBOOKING matched on IDDOC, while
        ' TJOURNALENTRY uses a group link to BTBOOKING on the same IDDOC column name.
        With pField
            .Name = "JOURNALENTRY" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "BBOOKING"
            ' The only link carrying saDelNone. Removing it from this Or would change this link's
            ' flag set to match no other link in the method.
            .LinkAttributes = LinkAttributeEnum.saOutgoing Or LinkAttributeEnum.saHasVirtualChild Or LinkAttributeEnum.saDelNone
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)


        'Link object: GAREGISTER1 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' The A register links follow the same incoming pattern, each resolved through the key
        ' with its own number. Keep name, LinkObject and key numbers aligned.
        With pField
            .Name = "GAREGISTER1" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        pFields.Add(pField)

        'Link object: GAREGISTER2 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGAREGISTER2.
        With pField
            .Name = "GAREGISTER2" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        pFields.Add(pField)

        'Link object: GAREGISTER3 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGAREGISTER3.
        With pField
            .Name = "GAREGISTER3" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        pFields.Add(pField)

        'Link object: GAREGISTER4 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGAREGISTER4.
        With pField
            .Name = "GAREGISTER4" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        pFields.Add(pField)

        'Link object: GAREGISTER5 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGAREGISTER5, the last of the A set.
        With pField
            .Name = "GAREGISTER5" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        pFields.Add(pField)

        'Link object: GBREGISTER1 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' The B register links repeat the A pattern with the GB prefix.
        With pField
            .Name = "GBREGISTER1" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        pFields.Add(pField)

        'Link object: GBREGISTER2 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGBREGISTER2.
        With pField
            .Name = "GBREGISTER2" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        pFields.Add(pField)

        'Link object: GBREGISTER3 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGBREGISTER3.
        With pField
            .Name = "GBREGISTER3" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        pFields.Add(pField)

        'Link object: GBREGISTER4 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGBREGISTER4.
        With pField
            .Name = "GBREGISTER4" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        pFields.Add(pField)

        'Link object: GBREGISTER5 Add:2.11.2004 12:19:56 Mod:2.11.2004 13:26:36
        pField = pFields.newField
        ' Resolved through IDGBREGISTER5, the last register link.
        With pField
            .Name = "GBREGISTER5" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        pFields.Add(pField)

        'Link object: DRSTORE Add:8.5.2002 16:19:31 Mod:8.5.2002 16:19:43
        pField = pFields.newField
        ' Resolved through IDDRSTORE.
        With pField
            .Name = "DRSTORE" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRDEPARTMENT Add:8.5.2002 16:21:16 Mod:8.5.2002 16:21:44
        pField = pFields.newField
        ' Resolved through IDGRDEPARTMENT.
        With pField
            .Name = "GRDEPARTMENT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRPROJECT Add:8.5.2002 16:26:00 Mod:8.5.2002 16:26:13
        pField = pFields.newField
        ' Resolved through IDGRPROJECT.
        With pField
            .Name = "GRPROJECT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRTAX Add:8.5.2002 16:31:22 Mod:8.5.2002 16:31:58
        pField = pFields.newField
        ' Resolved through IDGRTAX.
        With pField
            .Name = "GRTAX" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRCURRENCY Add:8.5.2002 16:17:31 Mod:8.5.2002 16:17:31
        pField = pFields.newField
        ' Resolved through IDGRCURRENCY.
        With pField
            .Name = "GRCURRENCY" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        pFields.Add(pField)

        'Link object: SAFUSER Add:27.5.2002 16:53:01 Mod:1.8.2002 13:21:04
        pField = pFields.newField
        ' Resolved through IDSAFUSER.
        With pField
            .Name = "SAFUSER" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        pFields.Add(pField)

        'Link object: OWNER Add:13.5.2002 17:56:35 Mod:13.5.2002 17:57:30
        pField = pFields.newField
        ' OWNER targets GRCOMPANY through IDOWNER. PARTNER and GRCOMPANY follow with the same
        ' target and different keys.
        With pField
            .Name = "OWNER" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        pFields.Add(pField)

        'Link object: PARTNER Add:13.5.2002 17:57:05 Mod:13.5.2002 17:57:30
        pField = pFields.newField
        ' Resolved through IDPARTNER, against the same object type as OWNER.
        With pField
            .Name = "PARTNER" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        pFields.Add(pField)

        'Link object: GRCOMPANY Add:13.5.2002 17:58:19 Mod:13.5.2002 17:58:30
        pField = pFields.newField
        ' Here the field name equals its LinkObject, but the link is still told apart from OWNER
        ' and PARTNER only by its IDGRCOMPANY key.
        With pField
            .Name = "GRCOMPANY" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        pFields.Add(pField)

        'Link object: WORKER Add:20.6.2002 12:36:28 Mod:20.6.2002 12:36:28
        pField = pFields.newField
        ' WORKER targets EREMPLOYEE through IDWORKER. The next link reaches the same type through
        ' IDEREMPLOYEE.
        With pField
            .Name = "WORKER" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        pFields.Add(pField)

        'Link object: EREMPLOYEE Add:20.6.2002 12:35:55 Mod:20.6.2002 12:35:55
        pField = pFields.newField
        ' Resolved through IDEREMPLOYEE.
        With pField
            .Name = "EREMPLOYEE" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        pFields.Add(pField)

        'Link object: BDBOOKINGORDER Add:15.5.2002 14:15:22 Mod:15.5.2002 14:27:59
        pField = pFields.newField
        ' The LinkObject value BDBOOKINGO is shorter than the field name. The target is the object
        ' named BDBOOKINGO, grouped on IDSOURCEDOC.
        With pField
            .Name = "BDBOOKINGORDER" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: TJOURNALENTRY Add:9.5.2002 16:36:04 Mod:9.5.2002 16:36:23
        pField = pFields.newField
        ' A group link to BTBOOKING on IDDOC, unlike JOURNALENTRY's plain outgoing link to
        ' BBOOKING.
        With pField
            .Name = "TJOURNALENTRY" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup Or LinkAttributeEnum.saHasVirtualChild
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: SOURCEDOCSAFBT Add:14.5.2002 16:05:26 Mod:15.5.2002 16:44:45
        pField = pFields.newField
        ' SOURCEDOCSAFBT and SAFBTRANSACTION both target SAFBTRANSACTION. The first matches
        ' IDSOURCEDOC and the second IDGDOCUMENT, both against this ID.
        With pField
            .Name = "SOURCEDOCSAFBT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: SAFBTRANSACTION Add:8.5.2002 16:32:04 Mod:9.5.2002 16:37:34
        pField = pFields.newField
        ' Resolved through the target's IDGDOCUMENT.
        With pField
            .Name = "SAFBTRANSACTION" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: GDCONTRACT Add:5.3.2007 12:37:50 Mod:5.3.2007 12:37:50
        pField = pFields.newField
        ' Resolved through IDGDCONTRACT.
        With pField
            .Name = "GDCONTRACT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        pFields.Add(pField)

        'link object: DDSTOREDROW Add:29.12.2005 15:02:48 Mod:29.12.2005 15:02:48
        pField = pFields.newField
        ' Groups DDSTOREDROW records by IDGDOCUMENT. DOCDDSDROW below targets the same object on
        ' IDDOC instead.
        With pField
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "DDSTOREDROW"
            ' These flags are joined with + rather than Or. The two give the same value only while
            ' the flags share no bits, so each flag must appear only once in this sum.
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup + LinkAttributeEnum.saHasVirtualChild + LinkAttributeEnum.saAllowSimpleCopy
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)


        'Link object: DDSTOREDROW Add:2.12.2006 11:45:43 Mod:2.12.2006 11:45:43
        pField = pFields.newField
        ' The field name is DOCDDSDROW. It reaches DDSTOREDROW records whose IDDOC equals this ID,
        ' alongside the IDGDOCUMENT-based DDSTOREDROW link.
        With pField
            .Name = "DOCDDSDROW" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)

        'Link object: SAFFILE Add:2.9.2008 16:49:13 Mod:2.9.2008 16:49:23
        pField = pFields.newField
        ' Resolved through IDSAFFILE.
        With pField
            .Name = "SAFFILE" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        pFields.Add(pField)

        'Link object: NOTEROW Add:18.8.2006 15:04:18 Mod:2.9.2008 16:08:42
        pField = pFields.newField
        ' The field name SAFNOTEROW equals its LinkObject, grouped on IDGDOCUMENT.
        With pField
            .Name = "SAFNOTEROW" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)


        'Link object: DOCDRAFT Add:29.5.2008 12:09:29 Mod:29.5.2008 12:09:29
        pField = pFields.newField
        ' DOC1DRAFT and DOC2DRAFT both target GDDRAFT, matching IDCREATEDDOC1 and IDCREATEDDOC2
        ' respectively against this ID.
        With pField
            .Name = "DOC1DRAFT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)


        'Link object: DOCDRAFT Add:29.5.2008 12:09:29 Mod:29.5.2008 12:09:29
        pField = pFields.newField
        ' The second draft link, using IDCREATEDDOC2.
        With pField
            .Name = "DOC2DRAFT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.saOutgoingGroup
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        pFields.Add(pField)


        'Link object: BRACCOUNT Add:8.5.2002 16:32:44 Mod:8.5.2002 16:32:44
        pField = pFields.newField
        ' The last link. It reaches BRACCOUNT through IDBRACCOUNT, the same object type that
        ' PURCHASEACCOUNT reaches through IDPURCHASEACCOUNT.
        With pField
            .Name = "BRACCOUNT" 'do not localize
            .FType = SAFDataType.adObject
            .Attributes(ISAFFieldAttributeEnum.saSysField) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saIncoming
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        ' After this Add the field list is complete. Only object attributes on mData follow: the
        ' view name, the view's join SQL, and a Query reading the PDRECEIPTD table directly
        ' without the join.
        pFields.Add(pField)

        'Set object attributes
        mData.Attributes(ISAFObjectAttributeEnum.saObjectViewName) = "L_PDRECEIPTD" 'do not localize
        ' An INNER JOIN keeps only rows whose IDREF finds a GDOCUMENT.ID, so a receipt row with an
        ' IDREF of 7 and no GDOCUMENT row 7 is left out of the view. SELECT * returns the columns
        ' of both tables.
        mData.Attributes(ISAFObjectAttributeEnum.saObjectViewSelect) = "SELECT * FROM L_PDRECEIPTD INNER JOIN GDOCUMENT ON L_PDRECEIPTD.IDREF = GDOCUMENT.ID" 'do not localize 

        'Query text includes fields from all the groups
        Me.mData.Query = "SELECT * FROM PDRECEIPTD" 'do not localize
    End Sub


End Class

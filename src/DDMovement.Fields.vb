' Builds the field layout of DDMovement: InitFields empties the object's field collection and
' refills it in one pass, first with scalar fields (ids, currency amounts, rates, dates, strings,
' flags), then with object-typed link fields. Each link names a target object, a link query and a
' LinkProperty that pairs a field on the target with a field on this object. Every local field a
' link reads is declared above that link in the same pass, for example _GDOCUMENT reads _IDREF.
' The method ends by setting the object's custom module, an SQL query that joins L_DDMOVEMENT to
' GDOCUMENT on IDREF, and the Query string. Option Compare Text makes string comparisons in this
' file case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFServFunctions
Imports System.Reflection.MethodBase

Partial Public Class DDMovement
    Implements ISAFObject

#Region "Init"

    ''' <summary>
    ''' Defines the whole field set of mData in one pass. Each block follows the same three steps:
    ''' get a new field from newField, set its name, type, size and attributes inside a With block,
    ''' then Add it. The order of the Add calls is the order in which the definitions enter the
    ''' collection. Object-attribute settings come last, after every field is in place.
    ''' </summary>
    Private Sub InitFields()
        Dim _field As ISAFField
        ' _flds is a local alias for mData.Fields, so every Add below writes straight into the
        ' object's own collection.
        Dim _flds As ISAFFields = mData.Fields
        ' Clearing first means that a second call to InitFields rebuilds the list instead of
        ' appending a second copy of every field under the same names.
        _flds.Clear()

        ' The single _field variable is reused for every definition; each newField call replaces
        ' its reference, so no block can touch the field built by the block before it once that
        ' field is added. SAF_ID comes first and is the local side of every child-collection link
        ' further down.
        _field = _flds.newField()
        With _field
            .Name = SAF_ID
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _USEPACKAGE, _FILESOURCE and _DESCRIPTION2 are the only scalar fields in this method
        ' declared without SAFIsAggregateKey; every scalar field declared after them carries that
        ' attribute.
        _field = _flds.newField()
        With _field
            .Name = _USEPACKAGE
            .FType = SAFDataType.SAFString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _FILESOURCE is the widest sized string here at 512; the other sized strings range from 1
        ' to 127.
        _field = _flds.newField()
        With _field
            .Name = _FILESOURCE
            .FType = SAFDataType.SAFString
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' Along with _SOURCEDOCNO and _EXTERNALID, this is one of the three 127-character strings
        ' that also carry SAFTransparent.
        _field = _flds.newField()
        With _field
            .Name = _DESCRIPTION2
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFTransparent) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)
        _field = _flds.newField()

        ' _SYS_FLAGS is declared with the same Int32 type and the same AutoInc and aggregate-key
        ' attributes as SAF_ID, but with no index.
        With _field
            .Name = _SYS_FLAGS
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)
        _field = _flds.newField()

        ' _TS is a DateTime field flagged AutoInc, the only date field here with that attribute;
        ' the other date fields are NotNull instead.
        With _field
            .Name = _TS
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)
        _field = _flds.newField()

        ' _TOTALAMOUNT, _TOTALAMOUNTBASE and _TOTALAMOUNTREF are declared identically as NotNull
        ' currency fields, so a change to one of them usually belongs in all three.
        With _field
            .Name = _TOTALAMOUNT
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _TOTALAMOUNTBASE
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _TOTALAMOUNTREF
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' The tax amounts follow the same plain, BASE, REF triple as the totals above and the
        ' approximation differences further down, each a NotNull SAFCurrency aggregate key.
        _field = _flds.newField()
        With _field
            .Name = _TAXAMOUNT
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _TAXAMOUNTBASE
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _TAXAMOUNTREF
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)


        ' _SOURCEDOCNO is the only field that is transparent, NotNull, an aggregate key and
        ' indexed together; searches by this number can use the SAFIndex it declares.
        _field = _flds.newField()
        With _field
            .Name = _SOURCEDOCNO
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFTransparent) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        ' _REXCHANGERATEREF and _REXCHANGERATE are stored as SAFDouble, not SAFCurrency, like the
        ' other two exchange-rate fields further down.
        _field = _flds.newField()
        With _field
            .Name = _REXCHANGERATEREF
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _REXCHANGERATE
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _REFERENCENO is limited to 20 characters, the same size as _DOCNAME, and is indexed with
        ' SAFIndex.
        _field = _flds.newField()
        With _field
            .Name = _REFERENCENO
            .FType = SAFDataType.SAFString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        ' _PROMPTDATE is a NotNull date with no index, unlike _DOCDATE and _DEALDATE, which carry
        ' SAFIndex.
        _field = _flds.newField()
        With _field
            .Name = _PROMPTDATE
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' SAFPercent is used only here; every other numeric value in this method is declared as
        ' Int32, Double or Currency.
        _field = _flds.newField()
        With _field
            .Name = _PENALTYPERCENT
            .FType = SAFDataType.SAFPercent
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _ISCHANGED, _ISCERTIFIED, _ISAPPROXIMATED and GROSS_NET are all NotNull booleans and
        ' aggregate keys.
        _field = _flds.newField()
        With _field
            .Name = _ISCHANGED
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _ISCERTIFIED
            ' SAFIsCached is set before FType in this block; since every setting in the With block
            ' applies to the same field object before Add, the order inside the block does not
            ' change the result. Only _ISCERTIFIED and _REFTYPE carry SAFIsCached.
            .Attributes(ISAFFieldAttributeEnum.SAFIsCached) = True
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _ISAPPROXIMATED
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)


        _field = _flds.newField()
        With _field
            ' This field name is a string literal rather than a named constant, so renaming the
            ' constants used elsewhere will not reach it; any code that looks it up must use the
            ' same text, and under Option Compare Text only the letters must match, not their
            ' case.
            .Name = "GROSS_NET"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _EXTERNALID has the same 127-character transparent string layout as _DESCRIPTION2, but
        ' it adds SAFIsAggregateKey.
        _field = _flds.newField()
        With _field
            .Name = _EXTERNALID
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFTransparent) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' SAFText fields such as _EXPLANATION and _DESCRIPTION set no Size, unlike every SAFString
        ' field, which sets one.
        _field = _flds.newField()
        With _field
            .Name = _EXPLANATION
            .FType = SAFDataType.SAFText
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _EXCHANGERATEREF and _EXCHANGERATE mirror the _REXCHANGERATEREF and _REXCHANGERATE pair
        ' above: both are NotNull SAFDouble aggregate keys.
        _field = _flds.newField()
        With _field
            .Name = _EXCHANGERATEREF
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _EXCHANGERATE
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _DOCSTATE and _DEALSTATE are one-character NotNull strings, which is enough for a
        ' single-letter code but nothing longer.
        _field = _flds.newField()
        With _field
            .Name = _DOCSTATE
            .FType = SAFDataType.SAFString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _DOCNO is a plain NotNull Int32 without AutoInc or an index, so its value has to be
        ' supplied when a record is written.
        _field = _flds.newField()
        With _field
            .Name = _DOCNO
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _DOCNAME is indexed and capped at 20 characters.
        _field = _flds.newField()
        With _field
            .Name = _DOCNAME
            .FType = SAFDataType.SAFString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        ' _DOCGUID is the only SAFGUID field, flagged AutoInc and indexed, and it has no NotNull
        ' attribute.
        _field = _flds.newField()
        With _field
            .Name = _DOCGUID
            .FType = SAFDataType.SAFGUID
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        ' _DOCDATE and _DEALDATE are the two indexed date fields.
        _field = _flds.newField()
        With _field
            .Name = _DOCDATE
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _DESCRIPTION
            .FType = SAFDataType.SAFText
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _DEALSTATE
            .FType = SAFDataType.SAFString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _DEALDATE
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        ' _BOOKSTATE is the only field here with a DefaultValue. Its size of 2 is one wider than
        ' _DOCSTATE and _DEALSTATE.
        _field = _flds.newField()
        With _field
            .Name = _BOOKSTATE
            .FType = SAFDataType.SAFString
            .Size = 2
            ' The one-character default "N" fits within the declared size of 2.
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' The third currency triple, again with identical NotNull and aggregate-key attributes on
        ' the plain, BASE and REF fields.
        _field = _flds.newField()
        With _field
            .Name = _APPROXDIFFERENCE
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _APPROXDIFFERENCEBASE
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _APPROXDIFFERENCEREF
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _IDPDORDER, _IDSENDERSTORE and _IDREF are the only id fields flagged both AutoInc and
        ' SAFIsSystem. Unlike the id fields declared after them, none of the three is NotNull.
        _field = _flds.newField()
        With _field
            ' _IDPDORDER is the local value that the _PDORDER link below pairs with the target's
            ' _IDREF field.
            .Name = _IDPDORDER
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _IDSENDERSTORE is read by the _SENDERSTORE link below, which uses the same target
            ' object as _DRSTORE but is keyed by a different local field.
            .Name = _IDSENDERSTORE
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
        End With
        _flds.Add(_field)

        ' _IDREF is the local side of the one-to-one _GDOCUMENT link, and it matches the
        ' L_DDMOVEMENT.IDREF column in the SQL join set at the end of the method.
        _field = _flds.newField()
        With _field
            .Name = _IDREF
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            ' SAFIndex2 is used only on _IDREF; every other indexed field uses SAFIndex.
            .IndexType = IndexTypeEnum.SAFIndex2

        End With
        _flds.Add(_field)

        ' _GDOCUMENT is the only field flagged SAFIsAggregate rather than SAFIsAggregateKey or
        ' SAFIsSHD, and it is the one link declared oneToOne.
        _field = _flds.newField()
        With _field
            .Name = _GDOCUMENT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregate) = True
            ' Three link attributes are combined by addition here. SAFGenerateIndex appears only
            ' on this link and on _JOURNALENTRY.
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.oneToOne + LinkAttributeEnum.SAFGenerateIndex
            .LinkQuery = SAFCommon.IDStr
            .LinkObject = SAFObjGDOCUMENT
            ' The target's SAF_ID is paired with this object's _IDREF. For example, a movement
            ' whose _IDREF is 7 pairs with the GDOCUMENT whose SAF_ID is 7, the same rows the ON
            ' clause L_DDMOVEMENT.IDREF = GDOCUMENT.ID joins.
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDREF
            End With
        End With
        _flds.Add(_field)

        ' The _PDORDER link has neither SAFIsSHD nor SAFIsAggregate; it carries only the Aggregate
        ' link attribute.
        _field = _flds.newField()
        With _field
            .Name = _PDORDER
            .FType = SAFDataType.Obj
            .LinkObject = SAFObjPDORDER
            .LinkAttributes = LinkAttributeEnum.Aggregate
            ' Unlike the SAFCommon.IDStr queries, this query names the target's _IDREF field.
            ' LinkProperty then pairs that field with the local _IDPDORDER, not with SAF_ID.
            .LinkQuery = _IDREF & "=<?>"
            With .LinkProperty
                .Name = _IDREF
                .Value = _IDPDORDER
            End With
        End With
        _flds.Add(_field)

        ' _SENDERSTORE, like _PDORDER, has no field attributes, only the Aggregate link attribute.
        ' It reads _IDSENDERSTORE, while _DRSTORE further down reads _IDDRSTORE for the same
        ' target object.
        _field = _flds.newField()
        With _field
            .Name = _SENDERSTORE
            .FType = SAFDataType.Obj
            .LinkObject = SAFObjDRSTORE
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDSENDERSTORE
            End With
        End With
        _flds.Add(_field)
        
        ' From here through _IDBRACCOUNT, each id field is declared as a NotNull SAFIsSystem Int32
        ' aggregate key, with no AutoInc. Each one is the local value read by a matching link
        ' field further down.
        _field = _flds.newField()
        With _field
            ' _IDPARTNERBACC and _IDOWNERBACC feed two links to the same bank-account object, so
            ' these two fields are what tell the two accounts apart.
            .Name = _IDPARTNERBACC
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDOWNERBACC
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGRDOCSERIES
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGRDOCTYPE
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' The five _IDGAREGISTER fields are declared identically; each one feeds the _GAREGISTER
        ' link with the same number.
        _field = _flds.newField()
        With _field
            .Name = _IDGAREGISTER1
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGAREGISTER2
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGAREGISTER3
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGAREGISTER4
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGAREGISTER5
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' The five _IDGBREGISTER fields repeat the GA pattern, one per _GBREGISTER link.
        _field = _flds.newField()
        With _field
            .Name = _IDGBREGISTER1
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGBREGISTER2
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGBREGISTER3
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGBREGISTER4
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGBREGISTER5
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _IDDRSTORE feeds the _DRSTORE link.
        _field = _flds.newField()
        With _field
            .Name = _IDDRSTORE
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _IDGRDEPARTMENT, _IDGRPROJECT, _IDGRTAX and _IDGRCURRENCY each feed a link of the same
        ' name further down.
        _field = _flds.newField()
        With _field
            .Name = _IDGRDEPARTMENT
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGRPROJECT
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGRTAX
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGRCURRENCY
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        ' _IDSAFUSER feeds the _SAFUSER link.
        _field = _flds.newField()
        With _field
            .Name = _IDSAFUSER
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _IDOWNER, _IDPARTNER and _IDGRCOMPANY all feed links to SAFObjGRCOMPANY; of the
            ' three, only _IDPARTNER and _IDGRCOMPANY are indexed.
            .Name = _IDOWNER
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDPARTNER
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDGRCOMPANY
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _IDWORKER and _IDEREMPLOYEE both feed links to SAFObjEREMPLOYEE.
            .Name = _IDWORKER
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _IDEREMPLOYEE
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _IDGDCONTRACT feeds the _GDCONTRACT link.
            .Name = _IDGDCONTRACT
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)


        _field = _flds.newField()
        With _field
            ' _IDSAFFILE feeds the _SAFFILE link.
            .Name = _IDSAFFILE
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _IDBRACCOUNT is the last id field and one of the indexed ones; it feeds the final
            ' link, _BRACCOUNT.
            .Name = _IDBRACCOUNT
            .FType = SAFDataType.SAFInt32
            .Attributes(ISAFFieldAttributeEnum.SAFIsSystem) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.SAFIndex
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _REFTYPE is a 30-character indexed string and, with _ISCERTIFIED, one of the only
            ' two fields marked SAFIsCached.
            .Name = _REFTYPE
            .FType = SAFDataType.SAFString
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFIsAggregateKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            .IndexType = IndexTypeEnum.SAFIndex
            .Attributes(ISAFFieldAttributeEnum.SAFIsCached) = True
        End With
        _flds.Add(_field)

        ' Object links start here, and every link from here to the end carries SAFIsSHD. In the
        ' links that pair the target's key with SAF_ID, the target's field appears in LinkQuery
        ' and in LinkProperty.Name, while LinkProperty.Value names the local field that supplies
        ' the match.
        _field = _flds.newField()
        With _field
            .Name = _SOURCEDOCVDVROW
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjVDVOUCHERROW
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            ' This link query is a literal string, while the matching LinkProperty.Name uses the
            ' constant _IDSOURCEDOC. _BDBOOKINGORDER and _SOURCEDOCSAFBT build the same kind of
            ' query from the constant, so changing that constant changes their queries but not
            ' this one.
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = _IDSOURCEDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        ' _PARTNERBACC and _OWNERBACC share one target object and differ only in the local id
        ' field they read.
        _field = _flds.newField()
        With _field
            .Name = _PARTNERBACC
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRBANKACCOUNT
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDPARTNERBACC
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _OWNERBACC
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRBANKACCOUNT
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDOWNERBACC
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' Like GROSS_NET, this link name is a string literal rather than a constant, while the
            ' local field it reads, _IDGRDOCSERIES, is a constant.
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRDOCSERIES
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRDOCSERIES
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _GRDOCTYPE follows the standard Aggregate lookup pattern: the target's SAF_ID is
            ' paired with a local id field, here _IDGRDOCTYPE.
            .Name = _GRDOCTYPE
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRDOCTYPE
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRDOCTYPE
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _GRCOMMENT is keyed by the target's _IDGDOCUMENT and paired with this object's
            ' SAF_ID, so it gathers rows that point back at this record. It uses noCascadeDelete
            ' and ManyToOne.
            .Name = _GRCOMMENT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjGRCOMMENT
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.ManyToOne
            .LinkQuery = _IDGDOCUMENT & "=<?>"
            With .LinkProperty
                .Name = _IDGDOCUMENT
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _PREVDOCREL and _NEXTDOCREL both target SAFObjGDOCREL. One matches _IDPREVDOC and
            ' the other _IDNEXTDOC against this record's SAF_ID, so a record can show up on either
            ' side of those rows.
            .Name = _PREVDOCREL
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGDOCREL
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.ManyToOne
            .LinkQuery = _IDPREVDOC & "=<?>"
            With .LinkProperty
                .Name = _IDPREVDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _NEXTDOCREL
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGDOCREL
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.ManyToOne
            .LinkQuery = _IDNEXTDOC & "=<?>"
            With .LinkProperty
                .Name = _IDNEXTDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' For example, a movement with SAF_ID 42 pairs with tax rows whose _IDGDOCUMENT is 42,
            ' through the same noCascadeDelete and ManyToOne pattern as _GRCOMMENT.
            .Name = _GDTAX
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjGDTAX
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.ManyToOne
            .LinkQuery = _IDGDOCUMENT & "=<?>"
            With .LinkProperty
                .Name = _IDGDOCUMENT
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _JOURNALENTRY is one of the links carrying cascadeDelete, combined here with
            ' SAFGenerateIndex; it is keyed by _IDDOC on the target.
            .Name = _JOURNALENTRY
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjBBOOKING
            .LinkAttributes = LinkAttributeEnum.cascadeDelete + LinkAttributeEnum.SAFGenerateIndex
            .LinkQuery = _IDDOC & "=<?>"
            With .LinkProperty
                .Name = _IDDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _GAREGISTER1 to _GAREGISTER5 each link to a different target object but are
            ' otherwise identical Aggregate lookups on their matching _IDGAREGISTER field.
            .Name = _GAREGISTER1
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGAREGISTER1
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGAREGISTER1
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GAREGISTER2
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGAREGISTER2
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGAREGISTER2
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GAREGISTER3
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGAREGISTER3
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGAREGISTER3
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GAREGISTER4
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGAREGISTER4
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGAREGISTER4
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GAREGISTER5
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGAREGISTER5
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGAREGISTER5
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _GBREGISTER1 to _GBREGISTER5 repeat the GA pattern with their own targets and their
            ' own _IDGBREGISTER fields.
            .Name = _GBREGISTER1
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGBREGISTER1
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGBREGISTER1
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GBREGISTER2
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGBREGISTER2
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGBREGISTER2
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GBREGISTER3
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGBREGISTER3
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGBREGISTER3
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GBREGISTER4
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGBREGISTER4
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGBREGISTER4
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GBREGISTER5
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGBREGISTER5
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGBREGISTER5
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _DRSTORE targets the same object as _SENDERSTORE but reads _IDDRSTORE and is marked
            ' SAFIsSHD, which _SENDERSTORE is not.
            .Name = _DRSTORE
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjDRSTORE
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDDRSTORE
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _GRDEPARTMENT, _GRPROJECT, _GRTAX and _GRCURRENCY are plain Aggregate lookups, each
            ' pairing the target's SAF_ID with its own local id field.
            .Name = _GRDEPARTMENT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRDEPARTMENT
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRDEPARTMENT
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GRPROJECT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRPROJECT
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRPROJECT
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GRTAX
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRTAX
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRTAX
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GRCURRENCY
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRCURRENCY
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRCURRENCY
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _SAFUSER is an Aggregate lookup on _IDSAFUSER.
            .Name = _SAFUSER
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjSAFUSER
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDSAFUSER
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _OWNER, _PARTNER and _GRCOMPANY all link to SAFObjGRCOMPANY, so the three local id
            ' fields are what select three possibly different records of that object.
            .Name = _OWNER
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRCOMPANY
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDOWNER
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _PARTNER
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRCOMPANY
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDPARTNER
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _GRCOMPANY
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGRCOMPANY
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGRCOMPANY
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _WORKER and _EREMPLOYEE both link to SAFObjEREMPLOYEE, through _IDWORKER and
            ' _IDEREMPLOYEE respectively.
            .Name = _WORKER
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjEREMPLOYEE
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDWORKER
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _EREMPLOYEE
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjEREMPLOYEE
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDEREMPLOYEE
            End With
        End With
        _flds.Add(_field)
        _field = _flds.newField()

        With _field
            ' _BDBOOKINGORDER gathers target rows whose _IDSOURCEDOC equals this record's SAF_ID,
            ' flagged only SAFBigCSV.
            .Name = _BDBOOKINGORDER
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjBDBOOKINGORDER
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDSOURCEDOC & "=<?>"
            With .LinkProperty
                .Name = _IDSOURCEDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _TJOURNALENTRY is keyed by _IDDOC like _JOURNALENTRY, but it uses noCascadeDelete
            ' and ManyToOne instead of cascadeDelete.
            .Name = _TJOURNALENTRY
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjBTBOOKING
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.ManyToOne

            .LinkQuery = _IDDOC & "=<?>"
            With .LinkProperty
                .Name = _IDDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _SOURCEDOCSAFBT and _SAFBTRANSACTION both target SAFObjSAFBTRANSACTION. The first
            ' matches the target's _IDSOURCEDOC and the second its _IDGDOCUMENT against this
            ' SAF_ID.
            .Name = _SOURCEDOCSAFBT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjSAFBTRANSACTION
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDSOURCEDOC & "=<?>"
            With .LinkProperty
                .Name = _IDSOURCEDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _SAFBTRANSACTION
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjSAFBTRANSACTION
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDGDOCUMENT & "=<?>"
            With .LinkProperty
                .Name = _IDGDOCUMENT
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _GDCONTRACT is an Aggregate lookup on _IDGDCONTRACT.
            .Name = _GDCONTRACT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGDCONTRACT
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDGDCONTRACT
            End With
        End With
        _flds.Add(_field)


        _field = _flds.newField()
        With _field
            ' _DDSTOREDROW and _DOCDDSDROW both target SafObjDDSTOREDROW. This one matches the
            ' target's _IDGDOCUMENT and sums three link attributes.
            .Name = _DDSTOREDROW
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjDDSTOREDROW
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.SAFBigCSV + LinkAttributeEnum.cascadeDelete
            .LinkQuery = _IDGDOCUMENT & "=<?>"
            With .LinkProperty
                .Name = _IDGDOCUMENT
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' This second link to the same rows is keyed by _IDDOC instead of _IDGDOCUMENT, and
            ' its link attributes leave out cascadeDelete.
            .Name = _DOCDDSDROW
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjDDSTOREDROW
            .LinkAttributes = LinkAttributeEnum.noCascadeDelete + LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDDOC & "=<?>"
            With .LinkProperty
                .Name = _IDDOC
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _SAFFILE is an Aggregate lookup on _IDSAFFILE.
            .Name = _SAFFILE
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjSAFFILE
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDSAFFILE
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _SAFNOTEROW gathers note rows whose _IDGDOCUMENT equals this SAF_ID, flagged only
            ' SAFBigCSV.
            .Name = _SAFNOTEROW
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjSAFNOTEROW
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDGDOCUMENT & "=<?>"
            With .LinkProperty
                .Name = _IDGDOCUMENT
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _DOC1DRAFT and _DOC2DRAFT both target SAFObjGDDRAFT. They differ only in matching
            ' the target's _IDCREATEDDOC1 or _IDCREATEDDOC2 against this SAF_ID.
            .Name = _DOC1DRAFT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGDDRAFT
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDCREATEDDOC1 & "=<?>"
            With .LinkProperty
                .Name = _IDCREATEDDOC1
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            .Name = _DOC2DRAFT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SAFObjGDDRAFT
            .LinkAttributes = LinkAttributeEnum.SAFBigCSV
            .LinkQuery = _IDCREATEDDOC2 & "=<?>"
            With .LinkProperty
                .Name = _IDCREATEDDOC2
                .Value = SAF_ID
            End With
        End With
        _flds.Add(_field)

        _field = _flds.newField()
        With _field
            ' _BRACCOUNT closes the list as an Aggregate lookup on _IDBRACCOUNT.
            .Name = _BRACCOUNT
            .FType = SAFDataType.Obj
            .Attributes(ISAFFieldAttributeEnum.SAFIsSHD) = True
            .LinkObject = SafObjBRACCOUNT
            .LinkAttributes = LinkAttributeEnum.Aggregate
            .LinkQuery = SAFCommon.IDStr
            With .LinkProperty
                .Name = SAF_ID
                .Value = _IDBRACCOUNT
            End With
        End With
        _flds.Add(_field)

        ' Object-level attributes are set only after every field is added, so the collection is
        ' complete by the time they are assigned.
        mData.Attributes(ISAFObjectAttributeEnum.SAFCustomModule) = SAFModuleL_DDMOVEMENT
        ' This SQL joins each L_DDMOVEMENT row to its GDOCUMENT row through IDREF, the same
        ' pairing the one-to-one _GDOCUMENT link makes between _IDREF and SAF_ID.
        mData.Attributes(ISAFObjectAttributeEnum.SAFSQLQuery) = "SELECT * FROM L_DDMOVEMENT INNER JOIN GDOCUMENT ON L_DDMOVEMENT.IDREF = GDOCUMENT.ID"
        ' Query is set to a different statement from the SAFSQLQuery attribute above; changing one
        ' of them does not change the other.
        mData.Query = "SELECT * FROM DDMOVEMENT"

    End Sub

#End Region

End Class

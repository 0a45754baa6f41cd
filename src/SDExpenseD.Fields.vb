Imports Mellaria.SAF.SAFTypeLibNET
Imports SAFParamsTypeLib
Imports Mellaria.SAF.SAFServFunctions

Partial Public Class SDExpenseD
    Implements ISAFObject

#Region "Field definitions detail process"
    ''' <summary>
    ''' Builds the complete field list of the object in mData.Fields. Scalar and key fields come
    ''' first, then frame fields that reach other objects. Each frame's LinkProperty.Value has
    ''' to name a field defined in this list, such as ID, IDREF or one of the ID-prefixed keys.
    ''' </summary>
    Private Sub InitFields()
        ' f is typed as the ISAFField interface, and every block below sets it only through that
        ' interface's members. Data fields use Name, FType, Size, Attributes, IndexType and
        ' DefaultValue. Frame fields add LinkAttributes, LinkQuery, LinkObject and LinkProperty.
        Dim f As ISAFField
        ' fs is read from mData.Fields once. Clear, each newField and each Add then go through
        ' this one reference rather than reading mData.Fields again.
        Dim fs As ISAFFields
        ' The list is built in runs. First come ID, the descriptive fields USEPACKAGE to
        ' COMPANYADDR, then SYS_FLAGS and TS. Next the System data fields run from TOTALAMOUNT to
        ' APPROXDIFFERENCEREF, then the keys IDSDORDER to IDREF with their frames, then the System
        ' keys IDPARTNERBACC to REFTYPE followed by their frames. Every frame is added after the
        ' field its LinkProperty.Value names.
        fs = mData.Fields
        ' The collection is emptied first, so running InitFields again rebuilds the list
        ' instead of appending a second copy of every field.
        fs.Clear()
        ' The variable f is reused for every field. Each block has to begin with
        ' fs.newField(), or its settings would land on the field object already added by the
        ' previous block.
        f = fs.newField()
        With f
            ' ID is the value every downward frame passes as its key, through
            ' LinkProperty.Value "ID". It carries no NotNULL attribute here.
            .Name = "ID"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            ' The IsData and System pair set on ID appears again on SYS_FLAGS and TS. These three
            ' are the only System fields before TOTALAMOUNT, and none of them is NotNULL.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        ' Add is what places the configured field in the collection. A block that sets everything
        ' but leaves out its Add would leave the field unlisted, and the next newField call would
        ' replace f.
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "USEPACKAGE"
            .FType = SAFDataType.Text
            .Size = 1
            ' No field in this list sets both NotNULL and IsData. Data fields are declared either
            ' NotNULL or IsData, with Nullable added on the key fields and on REFTYPE.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' USEPACKAGE, TYPE, INREGIONFLOW, DOCSTATE and DEALSTATE each hold one character.
            ' BOOKSTATE is the only state code sized at two.
            .Name = "TYPE"
            .FType = SAFDataType.Text
            ' A size of 1 and NotNULL are all this method enforces on TYPE. Nothing here limits
            ' which characters may appear, only the length and that a value is present.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' PRINTEDTS, EMAILEDTS and DELIVERYDATE are NotNULL timestamps, so a document that
            ' was never printed, e-mailed or delivered still needs a value in them. No default
            ' is set here.
            .Name = "PRINTEDTS"
            ' TimeStamp is used for PRINTEDTS, EMAILEDTS, DELIVERYDATE, TS, PROMPTDATE, DOCDATE
            ' and DEALDATE. Of these, only DOCDATE and DEALDATE get an index.
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "PRICELIST"
            ' USEPACKAGE starts a run, up to COMPANYADDR, in which every field is NotNULL and none
            ' has IsData, System or an index.
            .FType = SAFDataType.Text
            .Size = 127
            ' Tracking is set on exactly the text fields of size 127, from PRICELIST down to
            ' EXTERNALID, and on no field of any other type or size.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' PRICECUT uses Curr, as PENALTYPERCENT does, while the totals use Money and the
            ' exchange rates use Float.
            .Name = "PRICECUT"
            ' Curr is used only on PRICECUT and PENALTYPERCENT. PRICECUT sits in the non-System
            ' run while PENALTYPERCENT is System, so the two share a type but not their
            ' attributes.
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "PARTNERNAME"
            .FType = SAFDataType.Text
            ' PARTNERNAME and PARTNERADDR are plain 127-character text. IDPARTNER further down is
            ' a separate Int key read by the PARTNER frame, and nothing in this method links these
            ' text fields to that key.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "PARTNERADDR"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "INREGIONFLOW"
            .FType = SAFDataType.Text
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "FILESOURCE"
            ' FILESOURCE is not tracked, unlike the 127-character text fields around it, and no
            ' frame reads it. The SAFFILE frame further down is keyed by IDSAFFILE instead.
            .FType = SAFDataType.Text
            ' At 512, FILESOURCE is the widest bounded text field. Most text fields here are
            ' 127.
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "EMAILEDTS"
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Frames refer to fields by name through LinkProperty.Value strings. Names such as
            ' E_MAIL, GROSS_NET and SYS_FLAGS therefore have to be written with their underscores
            ' exactly as given here wherever they are named.
            .Name = "E_MAIL"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DELIVERYLOCATION"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DELIVERYDATE"
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "COUNTRY"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "COMPANYNAME"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "COMPANYADDR"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
        End With
        ' COMPANYADDR closes the non-System descriptive run. The next field, SYS_FLAGS, returns to
        ' the IsData and System pattern that ID uses.
        fs.Add(f)
        f = fs.newField()
        With f
            ' Typed SAFDataType.Bool, while ISCHANGED and the other flags below use
            ' SAFDataType.Boolean.
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Bool
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "TS"
            ' TS has the same attributes as ID and SYS_FLAGS. It is the only TimeStamp field here
            ' without NotNULL. PRINTEDTS, EMAILEDTS, DELIVERYDATE, PROMPTDATE, DOCDATE and
            ' DEALDATE all carry it.
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The amounts come in triples: a plain amount, a BASE amount and a REF amount.
            ' TOTALAMOUNT, TAXAMOUNT and APPROXDIFFERENCE each follow this pattern, all Money,
            ' NotNULL and System.
            .Name = "TOTALAMOUNT"
            ' Money appears only on the three amount triples, nine fields in all, and none of them
            ' gets a DefaultValue.
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            ' From TOTALAMOUNT to APPROXDIFFERENCEREF every field carries System, whatever its
            ' type.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The members of a triple differ only in their name suffix. Nothing here computes the
            ' BASE or REF amount from the plain one, so their values are set elsewhere.
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The REF suffix also appears on EXCHANGERATEREF and REXCHANGERATEREF, but this method
            ' declares no relation between those rates and the REF amounts.
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' TAXAMOUNT is a stored amount. The GRTAX frame and the GDTAX frame further down read
            ' other objects and do not feed this field here.
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' SOURCEDOCNO is tracked, NotNULL and indexed. It is the only tracked field that
            ' also carries the System attribute together with an index.
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            ' SOURCEDOCNO is text and is not used as a frame key. The SOURCEDOCVDVROW,
            ' BDBOOKINGORDER and SOURCEDOCSAFBT frames match their IDSOURCEDOC column against this
            ' object's ID, not against this field.
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' REXCHANGERATEREF and REXCHANGERATE are IsData without NotNULL. EXCHANGERATEREF
            ' and EXCHANGERATE further down are NotNULL.
            .Name = "REXCHANGERATEREF"
            ' Float is used only on the four exchange-rate fields: REXCHANGERATEREF,
            ' REXCHANGERATE, EXCHANGERATEREF and EXCHANGERATE.
            .FType = SAFDataType.Float
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.Float
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' REFERENCENO and DOCNAME share the 20-character limit, and both are indexed.
            .Name = "REFERENCENO"
            .FType = SAFDataType.Text
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' PROMPTDATE is a single stored date. It is separate from the GDPROMPTDATE frame,
            ' which returns rows of another object matched against IDREF.
            .Name = "PROMPTDATE"
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Typed Curr like PRICECUT, not Float like the exchange rates.
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.Curr
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "ISCHANGED"
            ' ISCHANGED, ISCERTIFIED, ISAPPROXIMATED and GROSS_NET are the four Boolean fields.
            ' Each is NotNULL and System with no default, so a value has to be supplied for each
            ' one.
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "ISCERTIFIED"
            ' ISCERTIFIED is the only field in this list marked immutable.
            .Attributes(ISAFFieldAttributeEnum.SAFFieldImmutable) = True
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' ISAPPROXIMATED and the APPROXDIFFERENCE triple further down are declared
            ' independently. This method does not tie the flag to those amounts.
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GROSS_NET"
            .FType = SAFDataType.Boolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' EXTERNALID is the last tracked field. Unlike SOURCEDOCNO, it is given no IndexType
            ' here.
            .Name = "EXTERNALID"
            .FType = SAFDataType.Text
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldTracking) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "EXPLANATION"
            ' EXPLANATION and DESCRIPTION are Text_Unlimited, so no Size is set for them.
            .FType = SAFDataType.Text_Unlimited
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Unlike the R-prefixed rates above, this pair is NotNULL, so every record needs a
            ' rate value here.
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.Float
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The exchange rates are stored values. The IDGRCURRENCY key further down feeds only
            ' the GRCURRENCY frame, and nothing here connects it to these rates.
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.Float
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        ' One character, the same size as DEALSTATE. BOOKSTATE further down allows two.
        With f
            .Name = "DOCSTATE"
            .FType = SAFDataType.Text
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' DOCNO is not indexed, while DOCNAME, DOCDATE and DOCGUID are.
            .Name = "DOCNO"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' DOCNAME is 20 characters and indexed. If it is the DocName column the base select
            ' filters on, the literal 'SDExpenseD' is ten characters and fits within that size.
            .Name = "DOCNAME"
            .FType = SAFDataType.Text
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' DOCGUID is IsData and indexed but carries no NotNULL attribute.
            .Name = "DOCGUID"
            .FType = SAFDataType.GUID
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DOCDATE"
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DESCRIPTION"
            .FType = SAFDataType.Text_Unlimited
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DEALSTATE"
            .FType = SAFDataType.Text
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DEALDATE"
            .FType = SAFDataType.TimeStamp
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "BOOKSTATE"
            .FType = SAFDataType.Text
            ' With Size 2, BOOKSTATE holds codes of up to two characters. The one-character
            ' default "N" leaves one position unused.
            .Size = 2
            ' BOOKSTATE is the only field given a DefaultValue. The other NotNULL fields get
            ' no default from this method.
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.Money
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNotNULL) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        ' APPROXDIFFERENCEREF is the last System data field. The keys that follow, up to IDREF,
        ' drop System and use IsData with Nullable instead.
        fs.Add(f)
        f = fs.newField()
        With f
            ' The order, invoice, contact, price list and account keys are nullable and
            ' indexed. The DRINTR, term and later keys are nullable without an index.
            .Name = "IDSDORDER"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDSDINVOICE"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' GRCOMPCONTPERSON reads this key against ID. Of the keys in this run, only IDSDORDER
            ' and IDSDINVOICE are matched against a target's IDREF column.
            .Name = "IDGRCOMPCONTPERSON"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The DRINTR keys carry neither an index nor the System attribute, unlike the key
            ' fields from IDPARTNERBACC on.
            .Name = "IDDRINTRCUSTOMSPROC"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDDRINTRTERMDELIVERY"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDDRINTRTRANSPORT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Like IDGRTERMDELIVERY, this key is IsData and Nullable with no index. The frame
            ' named after it without the ID prefix reads it.
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDGRPRICELIST is the Int key read by the GRPRICELIST frame. The PRICELIST text field
            ' near the top is a separate tracked value, and this method keeps no link between the
            ' two.
            .Name = "IDGRPRICELIST"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDDEBTACCOUNT, IDREALINCOMEACCOUNT and IDBRACCOUNT all feed frames onto BRACCOUNT.
            ' The first two belong to this non-System run and IDBRACCOUNT to the System run
            ' further down.
            .Name = "IDDEBTACCOUNT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDREALINCOMEACCOUNT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDREF is nullable even though it is the unique key that the GDOCUMENT and
            ' GDPROMPTDATE frames read.
            .Name = "IDREF"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            ' IDREF is the only field in this list with a unique index. The GDOCUMENT and
            ' GDPROMPTDATE frames both take their key from it.
            .IndexType = IndexTypeEnum.SAFIdxUnique
        End With
        ' IDREF is the last key of the first run. Frames follow from here until IDPARTNERBACC
        ' starts the second run of keys.
        fs.Add(f)
        f = fs.newField()
        ' GDOCUMENT is the only frame marked as frame data, and it is built from three added
        ' link flags.
        With f
            ' GDOCUMENT carries SAFFieldFrameData and no System attribute. Every frame from
            ' GDOCUMENT to REALINCOMEACCOUNT lacks System, while every frame from SOURCEDOCVDVROW
            ' on has it.
            .Name = "GDOCUMENT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldFrameData) = True
            ' LinkAttributes flags are combined with +, which equals Or only while each member
            ' is a distinct bit and appears once. For flags 1 and 4 the sum 5 matches 1 Or 4,
            ' but adding 4 twice gives 9 where Or still gives 5.
            .LinkAttributes = LinkAttributeEnum.SAFLinkFrameForRelationDown + LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelation
            ' In every frame the column in LinkQuery is the same as LinkProperty.Name, and
            ' Value names a field of this object. Changing one side without the other breaks
            ' the pairing. Here the key comes from IDREF, not ID.
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
                ' Tracing the pairing: if IDREF holds 1500, the <?> in "ID=<?>" stands for 1500,
                ' so the frame selects GDOCUMENT rows whose ID is 1500.
                .Name = "ID"
                .Value = "IDREF"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "SDORDER"
            .FType = SAFDataType.Frame
            .LinkObject = "SDORDER"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            ' SDORDER is matched on its IDREF column rather than ID, so IDSDORDER has to hold
            ' a value of that kind. SDINVOICE below follows the same pattern, while every
            ' other alias frame matches on ID.
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                ' If IDSDORDER holds 77, the frame reads SDORDER rows whose IDREF is 77. An
                ' SDORDER row with ID 77 plays no part in this match.
                .Value = "IDSDORDER"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "SDINVOICE"
            .FType = SAFDataType.Frame
            .LinkObject = "SDINVOICE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDSDINVOICE"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDataType.Frame
            ' From here to REALINCOMEACCOUNT, apart from GDPROMPTDATE, the frames are plain
            ' aliases. Each has the single flag SAFLinkForObjectAlias, the query "ID=<?>" and the
            ' Name "ID", and they differ only in target object and key field.
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPCONTPERSON"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DRINTRCUSTOMSPROC"
            .FType = SAFDataType.Frame
            ' IDDRINTRCUSTOMSPROC is Nullable. When it is empty the frame has no key value to put
            ' in place of <?>, and what is returned then is decided by the library, not by this
            ' method.
            .LinkObject = "DRINTRCUSTOMSPROC"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRCUSTOMSPROC"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DRINTRTERMDELIVERY"
            .FType = SAFDataType.Frame
            .LinkObject = "DRINTRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTERMDELIVERY"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DRINTRTRANSPORT"
            .FType = SAFDataType.Frame
            .LinkObject = "DRINTRTRANSPORT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTRANSPORT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRTERMPAYMENT"
            .FType = SAFDataType.Frame
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRTERMDELIVERY"
            .FType = SAFDataType.Frame
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GDPROMPTDATE"
            .FType = SAFDataType.Frame
            .LinkObject = "GDPROMPTDATE"
            ' GDPROMPTDATE uses the OneToMany plus ForRelationDown pair, as GRCOMMENT, PREVDOCREL,
            ' NEXTDOCREL, GDTAX and TJOURNALENTRY also do. The alias frames around it use a single
            ' flag.
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            ' GDPROMPTDATE rows are found where IDSDCONSIGNMD equals this object's IDREF, the
            ' same key the GDOCUMENT frame uses. The column name ties back to the SDConsignmD
            ' table named in the base select at the end.
            .LinkQuery = "IDSDCONSIGNMD=<?>"
            With .LinkProperty
                .Name = "IDSDCONSIGNMD"
                .Value = "IDREF"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRPRICELIST"
            .FType = SAFDataType.Frame
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELIST"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' DEBTACCOUNT, REALINCOMEACCOUNT and BRACCOUNT all point at BRACCOUNT. They differ
            ' only in the key field that supplies the ID.
            .Name = "DEBTACCOUNT"
            .FType = SAFDataType.Frame
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDEBTACCOUNT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "REALINCOMEACCOUNT"
            .FType = SAFDataType.Frame
            ' If IDDEBTACCOUNT and IDREALINCOMEACCOUNT both hold 12, DEBTACCOUNT and
            ' REALINCOMEACCOUNT read the same BRACCOUNT row. Nothing here requires the two keys to
            ' differ.
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREALINCOMEACCOUNT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' From here, every ID-prefixed key is IsData, Nullable and System. Each one has a
            ' matching alias frame below that reads it through LinkProperty.Value.
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDGAREGISTER1 to 5 and IDGBREGISTER1 to 5 each feed the frame of the same number
            ' further down. The numbers have to stay paired.
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The GB keys repeat the GA block field for field, and only the letter after G
            ' differs. A register added to one family needs its own key block and its own frame
            ' block in that family.
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDDRSTORE"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDGRTAX is the single key read by the GRTAX frame. It has nothing to do with the
            ' GDTAX frame, which finds GDTAX rows by this document's ID.
            .Name = "IDGRTAX"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDSAFUSER"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDOWNER"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDPARTNER, IDGRCOMPANY and IDBRACCOUNT are the only keys in this block given an
            ' index.
            .Name = "IDPARTNER"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDWORKER"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' IDSAFFILE is read by the SAFFILE frame. FILESOURCE near the top is a text field that
            ' no frame uses.
            .Name = "IDSAFFILE"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.Int
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' REFTYPE is a nullable, indexed 30-character text field defined among the keys.
            ' No frame below reads it.
            .Name = "REFTYPE"
            .FType = SAFDataType.Text
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            .IndexType = IndexTypeEnum.SAFIdxObjKey
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
        End With
        ' REFTYPE ends the second key run. Every field added after it is a frame.
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "VDVOUCHERROW"
            ' A reverse link: VDVOUCHERROW rows whose IDSOURCEDOC equals this document's ID.
            ' It is not marked one-to-many.
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            ' IDSOURCEDOC is matched by three frames, SOURCEDOCVDVROW, BDBOOKINGORDER and
            ' SOURCEDOCSAFBT, each on a different object and each against this document's ID.
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                ' For a document whose ID is 310, this frame reads VDVOUCHERROW rows with
                ' IDSOURCEDOC equal to 310.
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' PARTNERBACC and OWNERBACC both read GRBANKACCOUNT, through IDPARTNERBACC and
            ' IDOWNERBACC.
            .Name = "PARTNERBACC"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "OWNERBACC"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            ' GRDOCSERIES and GRDOCTYPE are single-flag alias lookups keyed by IDGRDOCSERIES and
            ' IDGRDOCTYPE. Both keys are Nullable, so either frame can be left without a key
            ' value.
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRCOMMENT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            ' GRCOMMENT and GDTAX rows point back to this document through IDGDOCUMENT,
            ' one-to-many.
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                ' With an ID of 310, GRCOMMENT returns every GRCOMMENT row whose IDGDOCUMENT is
                ' 310. As the OneToMany flag allows, that can be several rows.
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' PREVDOCREL finds GDOCREL rows where this document is IDPREVDOC, and NEXTDOCREL
            ' finds those where it is IDNEXTDOC. Swapping the two columns would reverse which
            ' direction of the chain each frame returns.
            .Name = "PREVDOCREL"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The counterpart of PREVDOCREL on the same GDOCREL object, keyed by IDNEXTDOC.
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
                .Name = "IDNEXTDOC"
                ' A GDOCREL row with IDPREVDOC 310 and IDNEXTDOC 311 appears in PREVDOCREL of
                ' document 310 and in NEXTDOCREL of document 311.
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GDTAX"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            ' GRCOMMENT, GDTAX, SAFNOTEROW, SAFBTRANSACTION and DDSTOREDROW all match their
            ' IDGDOCUMENT column against this document's ID. A change to how ID is filled reaches
            ' every one of them.
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' JOURNALENTRY uses SAFLinkFrameForRelationDown, as the GDOCUMENT frame does.
            ' TJOURNALENTRY further down uses SAFLinkForRelationDown instead, though both look
            ' up by IDDOC.
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkFrameForRelationDown
            ' IDDOC is the column used by JOURNALENTRY, TJOURNALENTRY and DOCDDSDROW, each on a
            ' different object.
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Each register frame reads the object with its own name, keyed by the numbered ID
            ' field above. GAREGISTER1 to 5 and GBREGISTER1 to 5 repeat the same pattern.
            .Name = "GAREGISTER1"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                ' If IDGAREGISTER1 holds 8, GAREGISTER1 reads its target's row with ID 8.
                ' IDGBREGISTER1 holding 8 as well points into GBREGISTER1, a different object, so
                ' equal numbers do not mean the same row.
                .Value = "IDGAREGISTER1"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GAREGISTER2"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GAREGISTER3"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GAREGISTER4"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GAREGISTER5"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GBREGISTER1"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GBREGISTER2"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GBREGISTER3"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GBREGISTER4"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GBREGISTER5"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' From DRSTORE to SAFUSER, each frame reads the object with its own name through
            ' the ID-prefixed key of that name.
            .Name = "DRSTORE"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRPROJECT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRTAX"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GRCURRENCY"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "SAFUSER"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' OWNER, PARTNER and GRCOMPANY all reach GRCOMPANY, through IDOWNER, IDPARTNER and
            ' IDGRCOMPANY. Only the frame name and the key field keep the three apart.
            .Name = "OWNER"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The second of three frames onto GRCOMPANY, keyed by IDPARTNER.
            .Name = "PARTNER"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The third frame onto GRCOMPANY, keyed by IDGRCOMPANY.
            .Name = "GRCOMPANY"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            ' This frame shares its name with its LinkObject, while OWNER and PARTNER do not. The
            ' field named GRCOMPANY is therefore the one keyed by IDGRCOMPANY, not by IDOWNER or
            ' IDPARTNER.
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' WORKER and EREMPLOYEE both reach EREMPLOYEE, through IDWORKER and IDEREMPLOYEE.
            ' The frame name, not the link object, separates them.
            .Name = "WORKER"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The frame name and the LinkObject string differ here: BDBOOKINGORDER reads
            ' BDBOOKINGO, and the LinkObject string is what picks the target.
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "BDBOOKINGO"
            ' Like SOURCEDOCVDVROW, this frame uses ForRelationDown alone and is not marked
            ' one-to-many.
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Reads BTBOOKING rather than the BBOOKING object used by JOURNALENTRY, with the
            ' same IDDOC key.
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' SOURCEDOCSAFBT and SAFBTRANSACTION both read SAFBTRANSACTION. The first matches
            ' on IDSOURCEDOC and the second on IDGDOCUMENT.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The second link to SAFBTRANSACTION, keyed by IDGDOCUMENT rather than
            ' IDSOURCEDOC.
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "GDCONTRACT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' Rows are found by IDGDOCUMENT and marked one-to-many and for relation.
            ' DOCDDSDROW below reads the same object through IDDOC without those flags.
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelation + LinkAttributeEnum.SAFLinkOneToMany + LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' The same DDSTOREDROW object as the frame above, found through a different
            ' column, IDDOC.
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "SAFFILE"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "SAFNOTEROW"
            ' SAFNOTEROW matches on IDGDOCUMENT as GRCOMMENT and GDTAX do. It uses ForRelationDown
            ' alone, with no OneToMany flag.
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            ' DOC1DRAFT and DOC2DRAFT both read GDDRAFT. They match this document's ID against
            ' IDCREATEDDOC1 and IDCREATEDDOC2 respectively.
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForRelationDown
            ' A GDDRAFT row with IDCREATEDDOC1 equal to 310 and IDCREATEDDOC2 equal to 420 shows
            ' up in DOC1DRAFT of document 310 and in DOC2DRAFT of document 420.
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With
        End With
        fs.Add(f)
        f = fs.newField()
        With f
            .Name = "BRACCOUNT"
            .FType = SAFDataType.Frame
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            ' Of the three frames onto BRACCOUNT, this is the only one with System, since
            ' DEBTACCOUNT and REALINCOMEACCOUNT sit in the earlier frame run. It is also the last
            ' field added.
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkForObjectAlias
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        ' After this final Add the field list is complete, and the object-level base select and
        ' query are set only after that.
        fs.Add(f)
        ' The base select takes only SDConsignmD rows whose DocName is 'SDExpenseD'. This
        ' object shares that table with other document kinds and is told apart by the DocName
        ' literal alone, so the literal has to match the stored DocName values exactly.
        mData.Attributes(ISAFObjectAttributeEnum.SAFObjIsBased) = "SELECT * FROM SDConsignmD WHERE DocName='SDExpenseD'"
        ' Reading uses SDEXPENSED, a different source from the SDConsignmD base above. SELECT
        ' * means no column list here has to be kept in step when a field is added or removed
        ' above.
        mData.Query = "SELECT * FROM SDEXPENSED"
    End Sub
#End Region
End Class

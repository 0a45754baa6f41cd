Option Compare Text


Imports Mellaria.SAF.SAFTypeLibNET
Imports SAFParamsTypeLib

Partial Public Class DDCostInvD
    Implements ISAFObject
    ''' <summary>
    ''' Builds the whole definition of this object inside mData in three stages. First come the
    ''' stored columns from ID through REFTYPE, then the mobj fields that read other objects, and
    ''' last the main table, join and list query set on mData itself. Every link names its key
    ''' column only as a string, and every such column, including ID, is added earlier in the list
    ''' than the link that reads it. The method returns nothing; its result is the state it leaves
    ''' in mData.Fields and in mData's attributes.
    ''' </summary>
    Private Sub InitFields()
        ' The collection is cleared before any field is added, so calling this method again
        ' rebuilds the list rather than appending a second copy of each name. Fields are added in
        ' the order written. Links refer to other fields only by quoted name, so renaming a field
        ' means finding every quoted copy of that name in this method.
        With mData.Fields
            .Clear()
            ' mField is reassigned from .newField before each field. Each field is added only
            ' after its With block has set its name, type, size, flags and link.
            Dim mField As ISAFField
            ' Specify the fields for this object
            mField = .newField
            ' Inside each With mField block the leading-dot names bind to the new field. The
            ' .newField and .Add written outside it bind to mData.Fields from the enclosing With,
            ' so a .Add moved inside a field block would no longer refer to the collection.
            With mField
                ' ID is the only field typed SAFDataType.Number. Every other ID column, and DOCNO,
                ' uses mlng.
                .Name = "ID"
                ' ID is the value that every reverse link below supplies to its query.
                ' SOURCEDOCVDVROW, GRCOMMENT, PREVDOCREL, NEXTDOCREL, GDTAX, JOURNALENTRY,
                ' BDBOOKINGORDER, TJOURNALENTRY, SOURCEDOCSAFBT, SAFBTRANSACTION, DDSTOREDROW,
                ' DOCDDSDROW, SAFNOTEROW, DOC1DRAFT and DOC2DRAFT all set LinkProperty.Value to
                ' "ID". Renaming this field without editing those fifteen strings would leave each
                ' of those links naming a field that no longer exists.
                .FType = SAFDataType.Number
                ' Each flag is switched on through the Attributes indexer with True, and nothing
                ' in this method ever sets one back to False. ID takes no Required flag, and
                ' SYS_FLAGS, TS, REXCHANGERATEREF, REXCHANGERATE and DOCGUID are the only other
                ' stored fields left without it. Every remaining stored field, from
                ' SHOWNULLQUANTITIES to REFTYPE, is Required.
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            ' SHOWNULLQUANTITIES through COSTINVNO are Required but carry no Statistic flag. Most
            ' fields after them carry both.
            mField = .newField
            With mField
                ' SHOWNULLQUANTITIES is the only bBool field without the Statistic flag. The other
                ' four flag fields, ISCHANGED, ISCERTIFIED, ISAPPROXIMATED and GROSS_NET, are
                ' added as one run much further down, and each of them carries both Required and
                ' Statistic.
                .Name = "SHOWNULLQUANTITIES"
                ' bBOOL here and bBool elsewhere name the same enum member, since Visual Basic
                ' identifiers are not case-sensitive.
                .FType = SAFDataType.bBOOL
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLEIDS"
                ' GRARTICLEIDS and GRARTICLECATIDS hold comma-separated ID lists, so they are text
                ' like GRARTICLECTGR between them.
                .FType = SAFDataType.msStr
                ' Neither GRARTICLEIDS nor GRARTICLECATIDS sets a Size, so they are the two msStr
                ' fields in this list with no declared length. GRARTICLECTGR between them declares
                ' one, and so does every other msStr field from FILESOURCE to REFTYPE.
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLECTGR"
                .FType = SAFDataType.msStr
                ' SOURCEDOCNO and EXTERNALID use the same length of 127, so the three Searchable
                ' fields of that size accept text of the same maximum length. GRARTICLECTGR
                ' differs from those two in carrying no Statistic flag.
                .Size = 127
                ' The Searchable fields are GRARTICLECTGR, SOURCEDOCNO, EXTERNALID and REFTYPE,
                ' all msStr. Searches on any other text column get no Searchable flag from this
                ' definition.
                .Attributes(ISAFFieldAttributeEnum.Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLECATIDS"
                .FType = SAFDataType.msStr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "FILESOURCE"
                .FType = SAFDataType.msStr
                ' FILESOURCE, at 512, is the longest declared msStr field.
                .Size = 512
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "ENDDATE"
                ' ENDDATE is the only msDate field without Statistic. PROMPTDATE, DOCDATE and
                ' DEALDATE are Required and Statistic, and TS is Unique and Statistic but not
                ' Required. None of the other four date fields has the same flags as ENDDATE.
                .FType = SAFDataType.msDate
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DOCTYPE"
                .FType = SAFDataType.msStr
                .Size = 2
                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "COSTINVNO"
                .FType = SAFDataType.msStr
                ' COSTINVNO is declared 10 characters long. REFERENCENO and DOCNAME are 20, and
                ' SOURCEDOCNO and EXTERNALID are 127.
                .Size = 10

                .Attributes(ISAFFieldAttributeEnum.Required) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                ' SYS_FLAGS is the only mlng field that is not Required. DOCNO, IDREF and every ID
                ' column from IDPARTNERBACC to IDBRACCOUNT are mlng as well, and all of them carry
                ' the Required flag.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                ' TS is the only msDate field flagged Unique. Together with SYS_FLAGS just above,
                ' it repeats the exact pair of flags ID uses, Unique and Statistic with nothing
                ' else. The two sit between the Required-only group and the first currency amount.
                .Name = "TS"
                .FType = SAFDataType.msDate
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TOTALAMOUNT"
                ' TOTALAMOUNT, TAXAMOUNT and APPROXDIFFERENCE each come as three currency fields:
                ' no suffix, BASE and REF. All nine are Required and Statistic. Keep each set of
                ' three alike when adding or changing one.
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            ' The TAXAMOUNT set follows the TOTALAMOUNT set directly, but the third set,
            ' APPROXDIFFERENCE, is only added much later, after BOOKSTATE. The nine currency
            ' fields are therefore not one contiguous run in the list, and a change meant for all
            ' of them has to be made in both places.
            mField = .newField
            With mField
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.msStr
                ' SOURCEDOCNO and REFTYPE are the only fields that are both Searchable and
                ' indexed. EXTERNALID has the same 127 length and the Searchable flag but no
                ' IndexType.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                ' keyNormal indexes are set on SOURCEDOCNO, REFERENCENO, DOCNAME, DOCGUID,
                ' DOCDATE, DEALDATE, IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE. Lookups on
                ' other columns get no index from this definition.
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)

            mField = .newField
            With mField
                ' REXCHANGERATEREF and REXCHANGERATE are flagged Unique and Statistic without
                ' Required, like ID, SYS_FLAGS, TS and DOCGUID. EXCHANGERATEREF and EXCHANGERATE
                ' further down are Required.
                .Name = "REXCHANGERATEREF"
                ' REXCHANGERATEREF, REXCHANGERATE, EXCHANGERATEREF and EXCHANGERATE are the only
                ' mDbl fields. The amounts all use mCurr and PENALTYPERCENT uses mPercent, so
                ' rates, amounts and the percentage each keep a separate type in this definition.
                .FType = SAFDataType.mDbl
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REXCHANGERATE"
                .FType = SAFDataType.mDbl
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REFERENCENO"
                .FType = SAFDataType.msStr
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)

            mField = .newField
            With mField
                ' PROMPTDATE is the only msDate field that is Required and Statistic yet has no
                ' IndexType. DOCDATE and DEALDATE carry the same two flags and add a keyNormal
                ' index.
                .Name = "PROMPTDATE"
                .FType = SAFDataType.msDate
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "PENALTYPERCENT"
                ' PENALTYPERCENT is the only field typed mPercent. It sits between the date
                ' PROMPTDATE and the run of bBool flag fields.
                .FType = SAFDataType.mPercent
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "ISCHANGED"
                .FType = SAFDataType.bBool
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "ISCERTIFIED"
                ' ISCERTIFIED is the only non-object field marked VDCalculated. It is still
                ' flagged Required and Statistic like the other flag fields.
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True
                .FType = SAFDataType.bBool
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "ISAPPROXIMATED"
                .FType = SAFDataType.bBool
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "GROSS_NET"
                .FType = SAFDataType.bBool
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "EXTERNALID"
                .FType = SAFDataType.msStr
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "EXPLANATION"
                ' EXPLANATION and DESCRIPTION use mStr and set no Size, unlike the msStr fields,
                ' which all declare one.
                .FType = SAFDataType.mStr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "EXCHANGERATEREF"
                ' EXCHANGERATEREF and EXCHANGERATE share the mDbl type of REXCHANGERATEREF and
                ' REXCHANGERATE, but their flags differ in part. These two are Required and not
                ' Unique, the R pair is Unique and not Required, and all four are Statistic.
                .FType = SAFDataType.mDbl
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "EXCHANGERATE"
                .FType = SAFDataType.mDbl
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "DOCSTATE"
                .FType = SAFDataType.msStr
                ' DOCSTATE and DEALSTATE are declared one character long. DOCTYPE and BOOKSTATE
                ' are declared two, so any state code must fit those lengths.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "DOCNO"
                ' DOCNO is Required and Statistic but neither Unique nor indexed. DOCNAME and
                ' DOCGUID a few fields below are both indexed.
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DOCNAME"
                .FType = SAFDataType.msStr
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DOCGUID"
                ' DOCGUID is the only field typed mGUID. It is also the only indexed field in this
                ' list that is not Required.
                .FType = SAFDataType.mGUID
                ' DOCGUID is a mGUID flagged Unique and indexed, but not Required.
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DOCDATE"
                .FType = SAFDataType.msDate
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                ' DOCDATE and DEALDATE are the two indexed msDate fields. ENDDATE, PROMPTDATE and
                ' TS carry no IndexType.
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.mStr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DEALSTATE"
                .FType = SAFDataType.msStr
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DEALDATE"
                .FType = SAFDataType.msDate
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "BOOKSTATE"
                .FType = SAFDataType.msStr
                .Size = 2
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                ' BOOKSTATE is the only field given a DefaultValue. "N" fits within its Size of 2.
                .DefaultValue = "N"
            End With
            .Add(mField)

            mField = .newField
            With mField
                ' The APPROXDIFFERENCE set is the last group of plain values before IDREF and the
                ' ID columns. Its three fields keep the order that TOTALAMOUNT and TAXAMOUNT use:
                ' no suffix, then BASE, then REF.
                .Name = "APPROXDIFFERENCE"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "APPROXDIFFERENCEBASE"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "APPROXDIFFERENCEREF"
                .FType = SAFDataType.mCurr
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "IDREF"
                ' IDREF is Unique and Required but has no Statistic flag and no IndexType. Every
                ' ID column after it, from IDPARTNERBACC to IDBRACCOUNT, is Unique, Required and
                ' Statistic, so IDREF is the one mlng key column without Statistic.
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                'Link field
                .LinkAttributes = 0
                ' IDREF is the only link here with LinkAttributes set to 0. It carries none of the
                ' OneToOne, OneToMany, Dependant, AutoLink or NoCascade flags the other links use.
                ' It is also the column the SQLJoin at the end of this method uses to reach
                ' GDOCUMENT.
                .LinkObject = "GDOCUMENT"
                ' With IDREF holding 15, this link looks for the GDOCUMENT row whose ID is 15. The
                ' SQLJoin string at the end of this method states the same pairing in SQL. IDREF
                ' in LinkProperty.Value is the field of this object that supplies the 15, and ID
                ' is the column it is matched against.
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDREF"
            End With
            .Add(mField)

            ' From IDPARTNERBACC to IDBRACCOUNT, each ID column holds a key read by an object
            ' field further down. That object field has the same name without the ID prefix, such
            ' as IDWORKER and WORKER.
            mField = .newField
            With mField
                .Name = "IDPARTNERBACC"
                .FType = SAFDataType.mlng
                ' Each ID column from here to IDBRACCOUNT is typed mlng and carries the same three
                ' flags: Unique, Required and Statistic. Only IDPARTNER, IDGRCOMPANY and
                ' IDBRACCOUNT among them add a keyNormal index.
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDOWNERBACC"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' The five IDGAREGISTER columns are added in numeric order, then the five
                ' IDGBREGISTER columns. The GAREGISTER and GBREGISTER link fields further down
                ' follow the same order, so the column and the link for a given number sit at the
                ' same position within each run.
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRTAX"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' IDOWNER, IDPARTNER and IDGRCOMPANY all hold keys into GRCOMPANY, through the
                ' OWNER, PARTNER and GRCOMPANY link fields. Only IDPARTNER and IDGRCOMPANY are
                ' indexed; IDOWNER has no IndexType although it feeds the same kind of one-to-one
                ' lookup.
                .Name = "IDOWNER"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDPARTNER"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDWORKER"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDSAFFILE"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' IDBRACCOUNT is the last ID column. REFTYPE comes after it, and from
                ' SOURCEDOCVDVROW onward every field is an mobj link.
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.mlng
                .Attributes(ISAFFieldAttributeEnum.Unique) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
                .IndexType = IndexTypeEnum.keyNormal
            End With
            .Add(mField)

            'VD
            mField = .newField
            With mField
                .Name = "REFTYPE"
                .FType = SAFDataType.msStr
                .Size = 30
                .Attributes(ISAFFieldAttributeEnum.Searchable) = True
                .Attributes(ISAFFieldAttributeEnum.Required) = True
                ' REFTYPE sits under the VD heading but is not marked VDCalculated. It is a
                ' stored, Searchable, indexed 30-character string.
                .IndexType = IndexTypeEnum.keyNormal
                .Attributes(ISAFFieldAttributeEnum.Statistic) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SOURCEDOCVDVROW"
                ' SOURCEDOCVDVROW is the first mobj field and the only one placed above the LINK
                ' FIELDS heading. It is set up the same way as the fields after that heading:
                ' typed mobj, flagged VDCalculated, and given a LinkObject, LinkAttributes and a
                ' LinkQuery.
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                .LinkObject = "VDVOUCHERROW"
                ' This one-to-many link has AutoLink but no Dependant flag. That sets it apart
                ' from GRCOMMENT, PREVDOCREL, NEXTDOCREL, GDTAX and DDSTOREDROW, the one-to-many
                ' links that do carry Dependant.
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.AutoLink
                ' SOURCEDOCVDVROW runs the other way from the ID links. It reads VDVOUCHERROW rows
                ' whose IDSOURCEDOC equals this document's ID. In every link in this method, the
                ' column named in LinkQuery matches LinkProperty.Name, and LinkProperty.Value
                ' names a field of this object. Keep all three in step when editing any one of
                ' them.
                .LinkQuery = "IDSOURCEDOC=<?>"
                ' For a document whose ID is 7, this link gathers the VDVOUCHERROW rows whose
                ' IDSOURCEDOC is 7. BDBOOKINGORDER and SOURCEDOCSAFBT match the same column name
                ' on BDBOOKINGO and SAFBTRANSACTION.
                .LinkProperty.Name = "IDSOURCEDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            '//////////////LINK FIELDS///////////////////////////////
            mField = .newField

            ' Every field from here to the end is mobj and VDCalculated. Each reaches its object
            ' through the ID column named in LinkProperty.Value, or through this document's ID for
            ' the links keyed on ID.
            With mField
                .Name = "PARTNERBACC"
                ' Every link field from here on is typed mobj and flagged VDCalculated. None of
                ' them sets a Size, an IndexType, a DefaultValue or a Required, Unique or
                ' Statistic flag, so one link differs from another only in its Name and its Link
                ' settings.
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True


                'Link field
                .LinkObject = "GRBANKACCOUNT"
                ' PARTNERBACC and OWNERBACC both read GRBANKACCOUNT. PARTNERBACC goes through
                ' IDPARTNERBACC and OWNERBACC through IDOWNERBACC.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                ' With IDPARTNERBACC holding 42, this link looks for the GRBANKACCOUNT row whose
                ' ID is 42. The ID in the query text and in LinkProperty.Name is the column on
                ' GRBANKACCOUNT, not this document's own ID.
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDPARTNERBACC"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "OWNERBACC"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' If this Value read IDPARTNERBACC instead, OWNERBACC and PARTNERBACC would both
                ' look up the partner's bank account row. The two fields stay distinct only
                ' through this one string.
                .LinkProperty.Value = "IDOWNERBACC"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRDOCSERIES"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' If IDGRDOCSERIES holds 3, GRDOCSERIES loads the GRDOCSERIES row with ID 3, and
                ' GRDOCTYPE below does the same through IDGRDOCTYPE. In both, the field name
                ' equals the LinkObject string, but the two are set separately and the link
                ' follows LinkObject.
                .LinkProperty.Value = "IDGRDOCSERIES"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRDOCTYPE"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "GRCOMMENT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRCOMMENT"
                ' GRCOMMENT, PREVDOCREL, NEXTDOCREL, GDTAX and DDSTOREDROW form one group. Each
                ' combines OneToMany, Dependant and AutoLink and matches on this document's ID.
                ' The read-only links (BDBOOKINGORDER, SAFNOTEROW, SOURCEDOCSAFBT,
                ' SAFBTRANSACTION, DOC1DRAFT, DOC2DRAFT) never carry Dependant.
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.Dependant Or LinkAttributeEnum.AutoLink
                ' For a document whose ID is 7, GRCOMMENT takes every GRCOMMENT row whose
                ' IDGDOCUMENT is 7, so it can match many rows or none. GDTAX, DDSTOREDROW,
                ' SAFNOTEROW and SAFBTRANSACTION match the same IDGDOCUMENT column on their own
                ' objects.
                .LinkQuery = "IDGDOCUMENT=<?>"
                .LinkProperty.Name = "IDGDOCUMENT"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            mField = .newField

            With mField
                .Name = "PREVDOCREL"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GDOCREL"
                ' PREVDOCREL and NEXTDOCREL read the same GDOCREL object. PREVDOCREL matches on
                ' IDPREVDOC and NEXTDOCREL on IDNEXTDOC. Swapping the query columns swaps which
                ' side of the relation each field returns.
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.Dependant Or LinkAttributeEnum.AutoLink
                ' For document 7, PREVDOCREL picks GDOCREL rows with IDPREVDOC 7, and NEXTDOCREL
                ' picks those with IDNEXTDOC 7. A relation row with IDPREVDOC 7 and IDNEXTDOC 9
                ' therefore appears under PREVDOCREL of document 7 and under NEXTDOCREL of
                ' document 9.
                .LinkQuery = "IDPREVDOC=<?>"
                .LinkProperty.Name = "IDPREVDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "NEXTDOCREL"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.Dependant Or LinkAttributeEnum.AutoLink
                .LinkQuery = "IDNEXTDOC=<?>"
                .LinkProperty.Name = "IDNEXTDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GDTAX"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GDTAX"
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.Dependant Or LinkAttributeEnum.AutoLink
                .LinkQuery = "IDGDOCUMENT=<?>"
                .LinkProperty.Name = "IDGDOCUMENT"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "JOURNALENTRY"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "BBOOKING"
                ' JOURNALENTRY and TJOURNALENTRY both match on IDDOC. They are the only links with
                ' NoCascade, and neither has AutoLink. JOURNALENTRY reads BBOOKING as one-to-one.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.NoCascade
                .LinkQuery = "IDDOC=<?>"
                .LinkProperty.Name = "IDDOC"
                ' For document 7 this reads the BBOOKING row whose IDDOC is 7. TJOURNALENTRY
                ' matches the same IDDOC column on BTBOOKING, and DOCDDSDROW matches it on
                ' DDSTOREDROW, so these three links share one key name on three objects.
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GAREGISTER1"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GAREGISTER1"
                ' Each of the five GAREGISTER and five GBREGISTER links reads the object of the
                ' same name through the ID column with the same number. If the number in a field
                ' name and the number in its LinkProperty.Value drift apart, that register field
                ' points at another register's ID.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGAREGISTER1"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GAREGISTER2"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' GAREGISTER2 to GAREGISTER5 repeat GAREGISTER1 with only the digit changed. That
                ' digit appears three times in each block: in Name, in LinkObject and in
                ' LinkProperty.Value. With IDGAREGISTER2 holding 12, this field loads the
                ' GAREGISTER2 row whose ID is 12.
                .LinkProperty.Value = "IDGAREGISTER2"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GAREGISTER3"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGAREGISTER3"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GAREGISTER4"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGAREGISTER4"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GAREGISTER5"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGAREGISTER5"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GBREGISTER1"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' The five GBREGISTER links repeat the GAREGISTER block with GB in place of GA in
                ' all three strings. With IDGBREGISTER1 holding 4, GBREGISTER1 loads the
                ' GBREGISTER1 row whose ID is 4.
                .LinkProperty.Value = "IDGBREGISTER1"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGBREGISTER2"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGBREGISTER3"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGBREGISTER4"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGBREGISTER5"
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' From DRSTORE to EREMPLOYEE, the link fields follow the order of IDDRSTORE to
                ' IDEREMPLOYEE above. GDCONTRACT, SAFFILE and BRACCOUNT, whose keys close the ID
                ' block, come later, mixed in among links keyed on this document's ID. DRSTORE
                ' reads one row through IDDRSTORE and is a separate link from DDSTOREDROW and
                ' DOCDDSDROW.
                .Name = "DRSTORE"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDDRSTORE"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRDEPARTMENT"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRPROJECT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRPROJECT"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRTAX"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRTAX"
                ' GRTAX is a single object chosen by IDGRTAX, while GDTAX above is a Dependant
                ' one-to-many set keyed on this document's ID. The names differ by one letter, but
                ' the two fields use different keys, different objects and different flags.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRTAX"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRCURRENCY"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' With IDGRCURRENCY holding 2, this field loads the GRCURRENCY row whose ID is 2,
                ' following the same one-to-one ID pattern as the other lookups in this run.
                .LinkProperty.Value = "IDGRCURRENCY"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SAFUSER"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDSAFUSER"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "OWNER"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRCOMPANY"
                ' OWNER, PARTNER and GRCOMPANY all read GRCOMPANY. Only the ID column differs:
                ' IDOWNER, IDPARTNER and IDGRCOMPANY. Each field must keep its own column in
                ' LinkProperty.Value, or two of them would return the same company.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDOWNER"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "PARTNER"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' A document with IDPARTNER 31 and IDOWNER 5 gets the GRCOMPANY row with ID 31
                ' here and the row with ID 5 in OWNER. If both IDs hold 31, both fields load the
                ' same company.
                .LinkProperty.Value = "IDPARTNER"
            End With
            .Add(mField)

            mField = .newField
            With mField
                ' This field shares the name GRCOMPANY with its LinkObject and is fed by
                ' IDGRCOMPANY. It stays a separate field from OWNER and PARTNER even when all
                ' three ID columns hold the same value.
                .Name = "GRCOMPANY"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRCOMPANY"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "WORKER"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "EREMPLOYEE"
                ' WORKER and EREMPLOYEE both read EREMPLOYEE. WORKER goes through IDWORKER and
                ' EREMPLOYEE through IDEREMPLOYEE.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDWORKER"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "EREMPLOYEE"
                ' When IDWORKER and IDEREMPLOYEE hold the same key, WORKER and EREMPLOYEE load the
                ' same EREMPLOYEE row. When the keys differ, the two fields return two different
                ' rows of that object.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDEREMPLOYEE"
            End With
            .Add(mField)


            mField = .newField
            With mField
                .Name = "BDBOOKINGORDER"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "BDBOOKINGO"
                ' The field is named BDBOOKINGORDER, but LinkObject names BDBOOKINGO. The
                ' LinkObject string selects the object. The link is one-to-many and read-only,
                ' matched on IDSOURCEDOC.
                .LinkAttributes = LinkAttributeEnum.OneToManyReadOnly Or LinkAttributeEnum.AutoLink
                ' For document 7, this lists the BDBOOKINGO rows whose IDSOURCEDOC is 7.
                .LinkQuery = "IDSOURCEDOC=<?>"
                .LinkProperty.Name = "IDSOURCEDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "TJOURNALENTRY"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "BTBOOKING"
                ' TJOURNALENTRY reads BTBOOKING as one-to-many, on the same IDDOC column
                ' JOURNALENTRY uses against BBOOKING.
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.NoCascade
                .LinkQuery = "IDDOC=<?>"
                .LinkProperty.Name = "IDDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SOURCEDOCSAFBT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.OneToOneReadOnly Or LinkAttributeEnum.AutoLink
                ' SOURCEDOCSAFBT and SAFBTRANSACTION both read SAFBTRANSACTION as one-to-one and
                ' read-only. SOURCEDOCSAFBT matches on IDSOURCEDOC and SAFBTRANSACTION on
                ' IDGDOCUMENT, so the two fields can return different rows.
                .LinkQuery = "IDSOURCEDOC=<?>"
                .LinkProperty.Name = "IDSOURCEDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "SAFBTRANSACTION"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.OneToOneReadOnly Or LinkAttributeEnum.AutoLink
                ' For document 7, this reads the SAFBTRANSACTION row whose IDGDOCUMENT is 7, while
                ' SOURCEDOCSAFBT reads the one whose IDSOURCEDOC is 7. IDGDOCUMENT is the column
                ' GRCOMMENT, GDTAX, DDSTOREDROW and SAFNOTEROW also use, but here it serves a
                ' one-to-one read-only link.
                .LinkQuery = "IDGDOCUMENT=<?>"
                .LinkProperty.Name = "IDGDOCUMENT"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "GDCONTRACT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGDCONTRACT"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.OneToMany Or LinkAttributeEnum.Dependant Or LinkAttributeEnum.AutoLink
                ' For document 7, this gathers the DDSTOREDROW rows whose IDGDOCUMENT is 7, while
                ' DOCDDSDROW just below gathers rows of the same object whose IDDOC is 7. A single
                ' row can appear in either field, in both or in neither, depending on those two
                ' columns.
                .LinkQuery = "IDGDOCUMENT=<?>"
                .LinkProperty.Name = "IDGDOCUMENT"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DOCDDSDROW"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "DDSTOREDROW"
                ' DOCDDSDROW reads the same DDSTOREDROW object as the DDSTOREDROW field, but
                ' matches on IDDOC instead of IDGDOCUMENT. It carries only AutoLink, with no
                ' OneToOne, OneToMany or Dependant flag.
                .LinkAttributes = LinkAttributeEnum.AutoLink
                .LinkQuery = "IDDOC=<?>"
                .LinkProperty.Name = "IDDOC"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SAFFILE"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                ' With IDSAFFILE holding 8, SAFFILE loads the SAFFILE row whose ID is 8. IDSAFFILE
                ' is one of the ID columns with no IndexType.
                .LinkProperty.Value = "IDSAFFILE"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SAFNOTEROW"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "SAFNOTEROW"
                ' SAFNOTEROW and BDBOOKINGORDER are the only OneToManyReadOnly links. SAFNOTEROW
                ' matches on IDGDOCUMENT, and BDBOOKINGORDER on IDSOURCEDOC.
                .LinkAttributes = LinkAttributeEnum.OneToManyReadOnly Or LinkAttributeEnum.AutoLink
                .LinkQuery = "IDGDOCUMENT=<?>"
                .LinkProperty.Name = "IDGDOCUMENT"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DOC1DRAFT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.OneToOneReadOnly Or LinkAttributeEnum.AutoLink
                ' DOC1DRAFT and DOC2DRAFT both read GDDRAFT and differ only in the column matched:
                ' IDCREATEDDOC1 here, IDCREATEDDOC2 in DOC2DRAFT.
                .LinkQuery = "IDCREATEDDOC1=<?>"
                .LinkProperty.Name = "IDCREATEDDOC1"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)

            mField = .newField
            With mField
                .Name = "DOC2DRAFT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.OneToOneReadOnly Or LinkAttributeEnum.AutoLink
                ' A GDDRAFT row whose IDCREATEDDOC1 is 7 and IDCREATEDDOC2 is 9 appears as
                ' DOC1DRAFT of document 7 and as DOC2DRAFT of document 9. It does not appear under
                ' the other field of either document.
                .LinkQuery = "IDCREATEDDOC2=<?>"
                .LinkProperty.Name = "IDCREATEDDOC2"
                .LinkProperty.Value = "ID"
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "BRACCOUNT"
                .FType = SAFDataType.mobj
                .Attributes(ISAFFieldAttributeEnum.VDCalculated) = True

                'Link field
                .LinkObject = "BRACCOUNT"
                ' BRACCOUNT is the last field added to the list. Its key IDBRACCOUNT is one of the
                ' three indexed ID columns, along with IDPARTNER and IDGRCOMPANY.
                .LinkAttributes = LinkAttributeEnum.OneToOne Or LinkAttributeEnum.AutoLink
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDBRACCOUNT"
            End With
            .Add(mField)


        End With
        ' The With on mData.Fields has closed, so the dotted names here set attributes of the
        ' object itself rather than of the field collection or of any field.
        With mData
            ' MainTable is set to L_DDCOSTINVD, and the same name appears twice more in the
            ' SQLJoin string below, once after FROM and once in the ON clause. Renaming the table
            ' therefore means changing all three places.
            .Attributes(ISAFObjectAttributeEnum.MainTable) = "L_DDCOSTINVD"
            ' The join is an INNER JOIN on L_DDCOSTINVD.IDREF = GDOCUMENT.ID. A L_DDCOSTINVD row
            ' whose IDREF matches no GDOCUMENT.ID is left out of every result built on this join.
            ' The column names here are plain text, so renaming IDREF or ID in the field list does
            ' not change them; this string must be edited as well.
            .Attributes(ISAFObjectAttributeEnum.SQLJoin) = "SELECT * FROM L_DDCOSTINVD INNER JOIN GDOCUMENT ON L_DDCOSTINVD.IDREF = GDOCUMENT.ID"
            ' Query reads from DDCOSTINVD, while MainTable names L_DDCOSTINVD. These are separate
            ' strings, and changing one leaves the other as it is.
            .Query = "SELECT * FROM DDCOSTINVD"
        End With
    End Sub

End Class

' Builds the field schema for the DPAMovement data object, declaring every column it carries and
' its links to related objects. InitFields empties mData.Fields, then repeats one pattern for each
' entry: get a field from newField, set its name, type, size, default, attributes and index type,
' then Add it. Most entries are typed columns; the last three are sadtParameter links to
' DPAMOVEMENTROW, SAFUSER and DPAMOVEMENTAMOUNT, and they refer to the ID and IDSAFUSER columns by
' name. The table query is set only after the field list is complete. Option Compare Text makes
' any string comparison written in this file case-insensitive.
Option Compare Text

Partial Public Class DPAMovement
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Rebuilds mData.Fields in a fixed order: ID and SYS_FLAGS first, then the filter columns in
    ''' alphabetical order from AREGISTER1CODES to WORKERIDS, then the IDSAF* keys, CurrencyMode and
    ''' the three link fields. Keep that layout when adding a field so the list stays easy to scan
    ''' against the table. Field names are plain string literals. Renaming ID or IDSAFUSER also
    ''' means editing the LinkProperty values further down that name them.
    ''' </summary>
    Private Sub InitFields()
        Dim F As SAFTypeLibNET.ISAFField
        With mData.Fields
            ' Clearing first makes the method idempotent. A second call rebuilds the same list
            ' instead of appending a second copy of every field, which would clash with the
            ' NoDupes and unique-index settings on ID.
            .Clear()


            ' F is reassigned from newField before every With block. Without that, the block would
            ' change the field object that was just added instead of a new one. Each entry must
            ' end with .Add(F), or its settings are built and then dropped.
            F = .newField
            With F
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.sadtInteger
                ' ID is the only field flagged safFAPrimaryKey. The DPAMOVEMENTROW and
                ' DPAMOVEMENTAMOUNT links at the end pass this column's value to their linked
                ' objects.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAPrimaryKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoDupes) = True
                ' The key is indexed as safITUnique. IDSAFShortCut and IDSAFForms below use
                ' safITPrimary instead, so the two index kinds are not interchangeable in this
                ' list.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.safITUnique
            End With
            .Add(F)
            F = .newField
            With F
                ' SYS_FLAGS is a sadtWord with safFANoDupes. Like ID and unlike the filter columns
                ' that follow, it does not get the safFAIsNull attribute.
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.sadtWord
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoDupes) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' AREGISTER1CODES through AREGISTER5CODES are five identical sadtVariant fields
                ' with safFAIsNull, differing only in the digit. Variant type lets each hold
                ' whatever value shape the caller stores, as no size is set.
                .Name = "AREGISTER1CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "AREGISTER2CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "AREGISTER3CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "AREGISTER4CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "AREGISTER5CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' ARTCOMPANY starts a group repeated for many entities: a CATIDS variant, a CODES
                ' variant (present only for some entities), a CTGR text field and an IDS variant.
                ' All four carry safFAIsNull.
                .Name = "ARTCOMPANYCATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "ARTCOMPANYCODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "ARTCOMPANYCTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                ' CTGR text columns are sized to 127 characters and flagged safFANoCase. Every
                ' *CTGR field in this list uses the same 127 size, so changing one alone would
                ' break that match.
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "ARTCOMPANYIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' ARTICLECODES is a standalone variant code list, with no matching CATIDS or CTGR
                ' field for articles. Those use the GRARTICLE prefix further down.
                .Name = "ARTICLECODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "ARTICLETYPE"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 1
                ' The default "G" is one character, which fits the Size of 1 set just above. A
                ' longer default would exceed the column width. The field still carries
                ' safFAIsNull alongside the default.
                .DefaultValue = "G"
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' BREGISTER1CODES through BREGISTER5CODES mirror the AREGISTER block: five
                ' nullable variant fields that differ only by number.
                .Name = "BREGISTER1CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "BREGISTER2CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "BREGISTER3CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "BREGISTER4CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "BREGISTER5CODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' COMPANYCODES is a lone code list. The company category fields come later, under
                ' the GRCOMPANY prefix.
                .Name = "COMPANYCODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' DELIVERYDATEBEGIN and DELIVERYDATEEND are two separate nullable sadtDate fields.
                ' Nothing in these definitions links the two or orders one before the other.
                .Name = "DELIVERYDATEBEGIN"
                .FType = SAFTypeLibNET.SAFDataType.sadtDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DELIVERYDATEEND"
                .FType = SAFTypeLibNET.SAFDataType.sadtDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DEPARTMENTCODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' DOCBEGDATE and DOCENDDATE form a second begin/end date pair, defined the same
                ' way as the delivery dates.
                .Name = "DOCBEGDATE"
                .FType = SAFTypeLibNET.SAFDataType.sadtDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DOCENDDATE"
                .FType = SAFTypeLibNET.SAFDataType.sadtDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' DOCIDS is a nullable variant. Unlike most *IDS fields here, it has no CATIDS or
                ' CTGR companion.
                .Name = "DOCIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DOCUMENTS"
                ' DOCUMENTS is a nullable sadtBoolean. Like the other boolean fields in this list,
                ' it sets no default.
                .FType = SAFTypeLibNET.SAFDataType.sadtBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' DRSTORE follows the CATIDS / CTGR / IDS triple without a CODES member.
                ' STORECODES further down is a separate field, not part of this group.
                .Name = "DRSTORECATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DRSTORECTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "DRSTOREIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' EMPLOYEECODES stands alone. The employee category triple uses the EREMPLOYEE
                ' prefix instead.
                .Name = "EMPLOYEECODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' EREMPLOYEE repeats the same triple: variant CATIDS, CTGR text of 127 with
                ' safFANoCase, and variant IDS.
                .Name = "EREMPLOYEECATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "EREMPLOYEECTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "EREMPLOYEEIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GAREGISTER1 to GAREGISTER5 each get a full CATIDS / CTGR / IDS triple, so this
                ' block adds fifteen fields. Adding a sixth register means adding three entries,
                ' not one.
                .Name = "GAREGISTER1CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER1CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER1IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER2CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER2CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER2IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER3CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER3CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER3IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER4CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER4CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER4IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER5CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER5CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GAREGISTER5IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GBREGISTER1 to GBREGISTER5 repeat the GAREGISTER layout exactly: fifteen fields,
                ' three per register number.
                .Name = "GBREGISTER1CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER1CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER1IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER2CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER2CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER2IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER3CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER3CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER3IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER4CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER4CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER4IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER5CATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER5CTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GBREGISTER5IDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GRARTICLE triple, defined the same way as the register triples above.
                .Name = "GRARTICLECATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRARTICLECTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRARTICLEIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GRCOMPANY triple, with the same types, size and attributes as the other category
                ' groups.
                .Name = "GRCOMPANYCATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRCOMPANYCTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRCOMPANYIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GRDEPARTMENT triple. The DEPARTMENTCODES variant defined earlier sits apart from
                ' it in the alphabetical order.
                .Name = "GRDEPARTMENTCATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRDEPARTMENTCTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GRDOCTYPEIDS is a single variant field. The GR prefix here does not come with
                ' CATIDS or CTGR siblings.
                .Name = "GRDOCTYPEIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' GRPROJECT triple. The PROJECTCODES variant appears later in alphabetical order.
                .Name = "GRPROJECTCATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRPROJECTCTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "GRPROJECTIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' ISSERIESREQUIRED is a nullable sadtBoolean with no default value.
                .Name = "ISSERIESREQUIRED"
                .FType = SAFTypeLibNET.SAFDataType.sadtBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' MOVEMENTTYPE is a one-character text field like ARTICLETYPE, but it sets no
                ' DefaultValue.
                .Name = "MOVEMENTTYPE"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 1
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' PARTNER is the first group here with all four members: CATIDS, CODES, CTGR (127,
                ' safFANoCase) and IDS.
                .Name = "PARTNERCATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "PARTNERCODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "PARTNERCTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "PARTNERIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "PRERESERVEDD"
                ' PRERESERVEDD and RESERVEDD, defined a few entries apart, are both nullable
                ' sadtBoolean fields. Their names are kept exactly as written, double D included.
                .FType = SAFTypeLibNET.SAFDataType.sadtBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "PROJECTCODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "RESERVEDD"
                .FType = SAFTypeLibNET.SAFDataType.sadtBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' SENDERSTORE uses the full four-member group, with the same types and sizes as
                ' PARTNER.
                .Name = "SENDERSTORECATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "SENDERSTORECODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "SENDERSTORECTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "SENDERSTOREIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' SERIESIDS is a lone nullable variant. ISSERIESREQUIRED above is the only other
                ' series-named field.
                .Name = "SERIESIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "SHOWNULLFLOWS"
                ' SHOWNULLFLOWS is a nullable sadtBoolean with no default.
                .FType = SAFTypeLibNET.SAFDataType.sadtBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' STORECODES and WITHOUTSTORE are a variant and a boolean, both nullable. They are
                ' separate from the DRSTORE and SENDERSTORE groups.
                .Name = "STORECODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "WITHOUTSTORE"
                .FType = SAFTypeLibNET.SAFDataType.sadtBoolean
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' WORKER is the last four-member group, with the same layout as PARTNER and
                ' SENDERSTORE. It ends the alphabetical run of filter columns.
                .Name = "WORKERCATIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "WORKERCODES"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "WORKERCTGR"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoCase) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "WORKERIDS"
                .FType = SAFTypeLibNET.SAFDataType.sadtVariant
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' IDSAFUSER uses safFANullable rather than the safFAIsNull flag on the filter
                ' fields, together with safFANoDupes. The SAFUSER link below reads its value.
                .Name = "IDSAFUSER"
                .FType = SAFTypeLibNET.SAFDataType.sadtInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoDupes) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANullable) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' IDSAFShortCut has the same attributes as IDSAFUSER and also sets the
                ' safITPrimary index type.
                .Name = "IDSAFShortCut"
                .FType = SAFTypeLibNET.SAFDataType.sadtInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoDupes) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANullable) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.safITPrimary
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "IDSAFForms"
                ' IDSAFForms is defined exactly like IDSAFShortCut: an integer with safFANoDupes,
                ' safFANullable and the safITPrimary index.
                .FType = SAFTypeLibNET.SAFDataType.sadtInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANoDupes) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFANullable) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.safITPrimary
            End With
            .Add(F)
            F = .newField
            With F
                ' CurrencyMode is a text field of 10 characters. Unlike the CTGR fields it has no
                ' safFANoCase flag.
                .Name = "CurrencyMode"
                .FType = SAFTypeLibNET.SAFDataType.sadtText
                .Size = 10
                ' Writing F.Attributes inside the With F block targets the same object as
                ' .Attributes would, so the result matches the other entries.
                F.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safFAIsNull) = True
            End With
            .Add(F)
            F = .newField
            With F
                ' The remaining three fields are sadtParameter links rather than stored columns.
                ' Each names a LinkObject, link attributes, a query with a <?> slot and a
                ' LinkProperty pair.
                .Name = "DPAMOVEMENTROW"
                .FType = SAFTypeLibNET.SAFDataType.sadtParameter
                .LinkObject = "DPAMOVEMENTROW"
                ' The link flags are combined with a bitwise Or, so this link is both
                ' safLATOneToMany and safLATCreateMode. DPAMOVEMENTAMOUNT below uses
                ' safLATOneToMany alone.
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLATOneToMany Or SAFTypeLibNET.LinkAttributeEnum.safLATCreateMode
                ' The query text names IDDPAMOVEMENT as the column on the linked object, with <?>
                ' in the value position.
                .LinkQuery = "IDDPAMOVEMENT=<?>"
                ' LinkProperty pairs the linked column name IDDPAMOVEMENT with "ID", the name of
                ' this object's key field. With ID = 7, the pairing reads as IDDPAMOVEMENT=7.
                With .LinkProperty
                    .Name = "IDDPAMOVEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(F)
            F = .newField
            With F
                .Name = "SAFUSER"
                ' SAFUSER is a safLATOneToOne link. Its query and LinkProperty point the other way
                ' from the row and amount links: the linked object's ID matches a column of this
                ' object.
                .FType = SAFTypeLibNET.SAFDataType.sadtParameter
                .LinkObject = "SAFUSER"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLATOneToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    ' The value comes from the IDSAFUSER field defined above. With IDSAFUSER = 42,
                    ' the pairing reads as ID=42. Renaming either name breaks the link.
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(F)
            F = .newField
            With F
                ' DPAMOVEMENTAMOUNT uses the same query and LinkProperty pairing as
                ' DPAMOVEMENTROW, keyed on this object's ID through IDDPAMOVEMENT.
                .Name = "DPAMOVEMENTAMOUNT"
                .FType = SAFTypeLibNET.SAFDataType.sadtParameter
                .LinkObject = "DPAMOVEMENTAMOUNT"
                ' This link uses only safLATOneToMany, leaving out the safLATCreateMode flag that
                ' DPAMOVEMENTROW carries.
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.safLATOneToMany
                .LinkQuery = "IDDPAMOVEMENT=<?>"
                With .LinkProperty
                    .Name = "IDDPAMOVEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(F)
        End With
        ' The table query is assigned only after the field list is rebuilt. SELECT * returns every
        ' column of the DPAMOVEMENT table, whatever fields are declared above.
        mData.Query = "SELECT * FROM DPAMOVEMENT"
    End Sub
End Class

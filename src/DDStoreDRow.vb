Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM-visible data object for DDSTOREDROW rows. It wraps an inner ISAFObject in mData and forwards
''' most members to it. On top of that it adds validation, sort numbering, copying of the document
''' ID and date, article cost flags and reservation clean-up. Option Compare Text makes every string
''' comparison in this file case-insensitive.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
	System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
	System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), _
	System.Runtime.InteropServices.ProgId("DDStoreDRow_NET.DDStoreDRow")> _
Public Class DDStoreDRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection to the host. It supplies translations through Parent.Translate, per-user options,
    ''' direct SQL execution, new parameter sets and the factory for the inner object. It is set
    ''' only through the SAFConnect property, which also builds mData on the first assignment, so
    ''' SAFConnect has to be assigned before any other member of this class is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the rows, the field layout and the cursor. Almost every member here
    ''' forwards to it. It stays Nothing until SAFConnect is first assigned; after that the same
    ''' instance is kept for the life of this wrapper.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Owner of this row set, assigned through the Parent property. IsValid reads its SAFType to
    ''' pick the store rules, and Update copies its document ID and DocDate. It is never passed to
    ''' mData, whose own parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last message from IsValid, returned through oaErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' ID of the last deleted row. It stays nonzero until IsValid consumes it.
    ''' </summary>
    Private mDeletedID As Integer

    ''' <summary>
    ''' Defines every column and link of DDSTOREDROW on the inner object. The index flags set here
    ''' must match the list returned for oaClusteredIndexes.
    ''' </summary>
    Private Sub InitFields()
        ' One variable is reused for every column. Each newField result is configured and then
        ' handed to Add before the variable is pointed at the next new field, so the fields go in
        ' exactly in the order written below.
        Dim LField As ISAFField
        With mData.Fields
            ' Cleared first so that a repeated call rebuilds the list instead of appending to it.
            .Clear()

            ' Auto-increment primary key. Every link that uses "ID" as its LinkProperty.Value
            ' reads this column, and so do the reservation check and the SQL clean-up in Delete.
            LField = .newField 
                LField.Name = "ID"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaAutoIncrement) = True
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.IndexType = IndexTypeEnum.sitPrimary
            .Add(LField)
            
            ' Byte-sized key column with no index type. It is defined only for the data layer;
            ' nothing else in this class reads it.
            LField = .newField 
                LField.Name = "SYS_FLAGS"
                LField.FType = SAFDataType.sdtByte
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
            .Add(LField)
            
            ' Prices and quantities use sdtCurrency while the amount columns use sdtDouble. Only
            ' AMOUNT gets extra treatment here: Update rounds it to two decimals before saving.
            LField = .newField 
                LField.Name = "UNITPRICE"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "TAXAMOUNT"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "TAXAMOUNTBASE"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "TAXAMOUNTREF"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "STATAMOUNT"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Indexed key column. It matches the single-column index
                ' I_DDStoreDRow_SOURCEIDFIRST in oaClusteredIndexes, and a change to either place
                ' has to be made in the other as well.
                LField.Name = "SOURCEIDFIRST"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                ' Required text column of up to 127 characters that is also indexed. The
                ' I_DDStoreDRow_SOURCEDOCNO entry in oaClusteredIndexes covers it.
                LField.Name = "SOURCEDOCNO"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 127
                LField.Attributes(ISAFFieldAttributeEnum.sfaRequired) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                ' Order number inside a document. AddNew gives a new row the last row's value plus
                ' one, and Init sorts by it by default, so the two together keep the numbering
                ' increasing.
                LField.Name = "SORTNO"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "SHIPPEDQUANTITY"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Currency quantity. IsValid does not test it in the amount-or-quantity check;
                ' only Amount, BaseQuantity, Cost, OrderedQuantity and AltQuantity count there.
                LField.Name = "QUANTITY"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "PRICE"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "ORDERROWID"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                ' One of the five values IsValid looks at. A row passes the amount check as soon
                ' as this or any of the other four is nonzero.
                LField.Name = "ORDEREDQUANTITY"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "NETMASS"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Required text of up to 127 characters. The required flag is enforced by the
                ' inner object's own validation, which IsValid runs before any rule of this class.
                LField.Name = "NAME"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 127
                LField.Attributes(ISAFFieldAttributeEnum.sfaRequired) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "KMDDATE"
                LField.FType = SAFDataType.sdtDate
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GROSSAMOUNT"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GROSSAMOUNTBASE"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GROSSAMOUNTREF"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "EXPLANATION"
                LField.FType = SAFDataType.sdtBlob
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Single-character state code. Like DEALSTATE and COMPLETIONTYPE it is stored as a
                ' one-character varchar.
                LField.Name = "DOCSTATE"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 1
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Overwritten by Update from the parent's DocDate whenever a parent is set. It is
                ' indexed alone and is also the first column of the composite index
                ' I_DDStoreDRow_DocDate_IDSenderStore.
                LField.Name = "DOCDATE"
                LField.FType = SAFDataType.sdtDate
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            ' Currency percentage. No logic in this class reads or derives it.
            LField = .newField 
                LField.Name = "DISCOUNTPERCENT"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "DELIVERYDATE"
                LField.FType = SAFDataType.sdtDate
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "DEALSTATE"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 1
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "COUNTRY"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 127
                LField.Attributes(ISAFFieldAttributeEnum.sfaRequired) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' COSTREF and COST are Double columns. IsValid reads COST as one of its five
                ' amount-or-quantity values.
                LField.Name = "COSTREF"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "COST"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' IsValid treats an empty string as no completion type. For production parents the
                ' value "R" lets a row go without a receiver store when a sender store is set, and
                ' any nonempty value lifts the at-least-one-store rule.
                LField.Name = "COMPLETIONTYPE"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 1
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "CNQUANTITY"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "BASEUNITPRICE"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Currency quantity that IsValid counts in the amount-or-quantity check together
                ' with Amount, Cost, OrderedQuantity and AltQuantity.
                LField.Name = "BASEQUANTITY"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "ARTICLETYPE"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 1
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Rounded to two decimals by Update and tested by IsValid. Example: 0.004 is
                ' stored as 0, while 0.006 is stored as 0.01.
                LField.Name = "AMOUNT"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "AMOUNTBASE"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "AMOUNTREF"
                LField.FType = SAFDataType.sdtDouble
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Required alternative unit text of up to 127 characters. ALTBARCODE below has the
                ' same shape.
                LField.Name = "ALTUNIT"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 127
                LField.Attributes(ISAFFieldAttributeEnum.sfaRequired) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' Alternative-unit quantity. It is the last of the five values in IsValid's
                ' amount-or-quantity check.
                LField.Name = "ALTQUANTITY"
                LField.FType = SAFDataType.sdtCurrency
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                LField.Name = "ALTBARCODE"
                LField.FType = SAFDataType.sdtVarChar
                LField.Size = 127
                LField.Attributes(ISAFFieldAttributeEnum.sfaRequired) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaUpdatable) = True
            .Add(LField)
            
            LField = .newField 
                ' The five IDGAREGISTER and five IDGBREGISTER columns are nullable keys with no
                ' index. Each feeds the matching GAREGISTER or GBREGISTER link field defined
                ' further down.
                LField.Name = "IDGAREGISTER1"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGAREGISTER2"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGAREGISTER3"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGAREGISTER4"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGAREGISTER5"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGBREGISTER1"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGBREGISTER2"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGBREGISTER3"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGBREGISTER4"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGBREGISTER5"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                ' Indexed document reference with its own single-column index. It is separate from
                ' IDDOC, which is not flagged as indexed here but is named as the clustered key in
                ' oaClusteredIndexes.
                LField.Name = "IDGDOCUMENT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                ' Set by Update, either from the parent document's ID or from the parent row's
                ' IDDoc. The DOC link and the clustered key both use this column.
                LField.Name = "IDDOC"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRTAX"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRUNIT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRBARCODE"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRARTICLECAT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                ' IsValid requires a nonzero value. On receipt rows, Item and Delete use the
                ' current value to flag that article for cost recalculation before it is replaced
                ' or removed.
                LField.Name = "IDGRARTICLE"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRDEPARTMENT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRPROJECT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDREALINCOMEACCOUNT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRCOMPANY"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDWORKER"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                ' Sender store. A row with a receiver store and no sender store counts as a
                ' receipt row in Item and Delete. The value also appears in two composite indexes.
                LField.Name = "IDSENDERSTORE"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                ' Receiver store. For production parents it may be 0 only when the completion type
                ' is "R" and a sender store is set.
                LField.Name = "IDRECEIVERSTORE"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDREALEXPENSEACCOUNT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDEXPENSEACCOUNT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDBRACCOUNT"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDPDORDERROW"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDSDORDERROW"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                ' Nonzero on follow-up rows and pointing at the first row of the chain. IsValid
                ' skips the parent-specific store rules for such rows, and cascade entry 4 deletes
                ' follow-ups through this column.
                LField.Name = "IDFIRST"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
                LField.IndexType = IndexTypeEnum.sitIndexed
            .Add(LField)
            
            LField = .newField 
                ' Price list references. GRPRICELIST and GRCPRICELIST below load them; no rule in
                ' this class reads these IDs.
                LField.Name = "IDGRPRICELIST"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDGRCPRICELIST"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            LField = .newField 
                LField.Name = "IDSTATCURRENCY"
                LField.FType = SAFDataType.sdtLong
                LField.Attributes(ISAFFieldAttributeEnum.sfaKey) = True 
                LField.Attributes(ISAFFieldAttributeEnum.sfaNullable) = True 
            .Add(LField)
            
            ' Object fields load linked records. LinkProperty.Name is the field in the target, and
            ' LinkProperty.Value is the field of this row that supplies the value for <?>.
            ' Example: GRARTICLE loads GRARTICLE where ID equals this row's IDGRARTICLE.
            LField = .newField 
                ' Child collection of completion rows keyed by IDDDSTOREDROW. laUpdate is added to
                ' the default link behaviour, and cascade entry 0 marks the same table with the
                ' update flag True.
                LField.Name = "MOCOMPLETION"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "MOCOMPLETION"
                LField.LinkAttributes = LinkAttributeEnum.laDefault + LinkAttributeEnum.laUpdate
                LField.LinkQuery = "IDDDSTOREDROW=<?>"
                With LField.LinkProperty
                    .Name = "IDDDSTOREDROW"
                    .Value = "ID"
                End With
            .Add(LField)
            
            LField = .newField 
                ' Child collection of material rows, linked the same way as MOCOMPLETION and
                ' matching cascade entry 1.
                LField.Name = "MOMATERIAL"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "MOMATERIAL"
                LField.LinkAttributes = LinkAttributeEnum.laDefault + LinkAttributeEnum.laUpdate
                LField.LinkQuery = "IDDDSTOREDROW=<?>"
                With LField.LinkProperty
                    .Name = "IDDDSTOREDROW"
                    .Value = "ID"
                End With
            .Add(LField)
            
            LField = .newField 
                ' Single-record lookups use laOneCollection with "ID=<?>", filled from the row's
                ' own key column. Example: IDGAREGISTER1 = 14 loads the GAREGISTER1 record whose
                ' ID is 14.
                LField.Name = "GAREGISTER1"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GAREGISTER1"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GAREGISTER2"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GAREGISTER2"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GAREGISTER3"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GAREGISTER3"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GAREGISTER4"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GAREGISTER4"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GAREGISTER5"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GAREGISTER5"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GBREGISTER1"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GBREGISTER1"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GBREGISTER2"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GBREGISTER2"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GBREGISTER3"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GBREGISTER3"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GBREGISTER4"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GBREGISTER4"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GBREGISTER5"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GBREGISTER5"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            .Add(LField)
            
            LField = .newField 
                ' Document record through IDGDOCUMENT. DOC below reaches the same object type
                ' through IDDOC instead.
                LField.Name = "GDOCUMENT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GDOCUMENT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGDOCUMENT"
                End With
            .Add(LField)
            
            ' DOC and GDOCUMENT both point at GDOCUMENT, through IDDOC and IDGDOCUMENT
            ' respectively. IDDOC is filled from the parent by Update.
            LField = .newField 
                LField.Name = "DOC"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GDOCUMENT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDDOC"
                End With
            .Add(LField)
            
            ' Reservation relations are linked with laDelete and reservations with laUpdate.
            ' Delete also removes reservations by SQL.
            LField = .newField 
                ' Relation rows keyed by this row's ID. Delete queries the same table to find
                ' reservations that are still referenced by other rows and refuses the delete if
                ' any exist.
                LField.Name = "DRSTOCKRESERVEREL"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "DRSTOCKRESERVEREL"
                LField.LinkAttributes = LinkAttributeEnum.laDefault + LinkAttributeEnum.laDelete
                LField.LinkQuery = "IDDDSTOREDROW=<?>"
                With LField.LinkProperty
                    .Name = "IDDDSTOREDROW"
                    .Value = "ID"
                End With
            .Add(LField)
            
            LField = .newField 
                ' Reservations owned by this row. Besides this link, Delete removes them by SQL
                ' after the row itself is deleted.
                LField.Name = "DRSTOCKRESERVE"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "DRSTOCKRESERVE"
                LField.LinkAttributes = LinkAttributeEnum.laDefault + LinkAttributeEnum.laUpdate 
                LField.LinkQuery = "IDDDSTOREDROW=<?>"
                With LField.LinkProperty
                    .Name = "IDDDSTOREDROW"
                    .Value = "ID"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRTAX"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRTAX"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRUNIT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRUNIT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRBARCODE"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRBARCODE"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRBARCODE"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRARTICLECAT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRARTICLECAT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLECAT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRARTICLE"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRARTICLE"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRDEPARTMENT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRDEPARTMENT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRPROJECT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRPROJECT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            .Add(LField)
            
            ' REALINCOMEACCOUNT, REALEXPENSEACCOUNT, EXPENSEACCOUNT and BRACCOUNT all link to
            ' BRACCOUNT, each through its own ID field.
            LField = .newField 
                LField.Name = "REALINCOMEACCOUNT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "BRACCOUNT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDREALINCOMEACCOUNT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRCOMPANY"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRCOMPANY"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "WORKER"
                LField.FType = SAFDataType.sdtObject
                ' The field name differs from the object it loads: WORKER resolves IDWORKER
                ' against EREMPLOYEE.
                LField.LinkObject = "EREMPLOYEE"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            .Add(LField)
            
            ' SENDERSTORE and RECEIVERSTORE both link to DRSTORE. Which of the two is set decides
            ' the receipt handling in Item and Delete.
            LField = .newField 
                LField.Name = "SENDERSTORE"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "DRSTORE"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDSENDERSTORE"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "RECEIVERSTORE"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "DRSTORE"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDRECEIVERSTORE"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "REALEXPENSEACCOUNT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "BRACCOUNT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDREALEXPENSEACCOUNT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "EXPENSEACCOUNT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "BRACCOUNT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDEXPENSEACCOUNT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "BRACCOUNT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "BRACCOUNT"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "PDORDERROW"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "PDORDERROW"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDPDORDERROW"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "SDORDERROW"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "SDORDERROW"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDSDORDERROW"
                End With
            .Add(LField)
            
            ' NEXT holds follow-up rows that point back to this row through IDFIRST, and FIRST
            ' below is the reverse link. Rows with a nonzero IDFirst skip the parent-specific
            ' store checks in IsValid.
            LField = .newField 
                ' Follow-up rows of the same type. laAddNew is added to the default behaviour and
                ' to laDelete, and the link fills each follow-up's IDFIRST from this row's ID.
                LField.Name = "NEXT"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "DDSTOREDROW"
                LField.LinkAttributes = LinkAttributeEnum.laDefault + LinkAttributeEnum.laDelete  + LinkAttributeEnum.laAddNew 
                LField.LinkQuery = "IDFIRST=<?>"
                With LField.LinkProperty
                    .Name = "IDFIRST"
                    .Value = "ID"
                End With
            .Add(LField)
            
            LField = .newField 
                ' Reverse of NEXT. It loads the single row whose ID equals this row's IDFIRST,
                ' which is nothing useful when IDFIRST is empty.
                LField.Name = "FIRST"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "DDSTOREDROW"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDFIRST"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRPRICELIST"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRPRICELIST"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPRICELIST"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "GRCPRICELIST"
                LField.FType = SAFDataType.sdtObject
                LField.LinkObject = "GRCPRICELIST"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCPRICELIST"
                End With
            .Add(LField)
            
            LField = .newField 
                LField.Name = "STATCURRENCY"
                LField.FType = SAFDataType.sdtObject
                ' Field name and target differ: STATCURRENCY loads GRCURRENCY through
                ' IDSTATCURRENCY.
                LField.LinkObject = "GRCURRENCY"
                LField.LinkAttributes = LinkAttributeEnum.laOneCollection 
                LField.LinkQuery = "ID=<?>"
                With LField.LinkProperty
                    .Name = "ID"
                    .Value = "IDSTATCURRENCY"
                End With
            .Add(LField)
            
        End With

        ' Base query for the whole table. Init adds the default order, and callers may set Filter
        ' or replace Query through the forwarding properties below.
        mData.Query = "SELECT * FROM DDSTOREDROW"

    End Sub

    ''' <summary>
    ''' Called by Delete before the reservation check, so it runs even when the delete is refused.
    ''' </summary>
    Private Sub OnDelete()

    End Sub


    ''' <summary>
    ''' Stops at the first failed rule and returns False with mErrorDescription set. The rules run
    ''' in this order: inner validation, parent-type store rules, general store rule, article,
    ''' amounts.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' Read once through the Parent property, which returns mParent. A Nothing parent skips
            ' only the parent-specific rules; the general rules below still run.
            Dim Parent As ISAFObject = Me.Parent

            ' Inner validation, including the sfaRequired columns, runs first. When it fails, none
            ' of this class's rules are evaluated.
            If Not mData.IsValid Then
                ' Inner errors are copied so that oaErrorDescription reports them too.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.oaErrorDescription)
                Return False
            ElseIf mDeletedID <> 0 And mData("ID") <> mDeletedID Then
                mDeletedID = 0
                Return True

            Else
                ' Under Option Compare Text the SAFType comparisons below ignore case. Parents of
                ' any other type get no parent-specific check.
                If Not Parent Is Nothing Then
                    ' The parent-specific store rules apply only to top-level rows. They are
                    ' skipped when the parent is another DDStoreDRow or when the row has a nonzero
                    ' IDFirst, meaning it hangs under another row.
                    If Not (Parent.SAFType = "DDStoreDRow" Or mData("IDFirst") <> 0) Then
                        ' Example for a movement: CompletionType "", sender 3, receiver 0 fails
                        ' here. CompletionType "X" with both stores 0 passes here and also skips
                        ' the general store rule, then goes on to the article check.
                        If Parent.SAFType = "DDMovement" Then
                            ' For a movement with no completion type, both the sender and the
                            ' receiver store are required. When any completion type is set,
                            ' neither store is checked here.
                            If mData("CompletionType") = "" And _
                                    (mData("IDSenderStore") = 0 Or mData("IDReceiverStore") = 0) Then
                                ' The message joins two translated texts with no separator. The
                                ' same text is used by all three store failures, so a caller
                                ' cannot tell which store rule failed.
                                mErrorDescription = mSAFConnect.Parent.Translate("DRStore") & _
                                            mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                                Return False
                            End If

                        ElseIf Parent.SAFType = "DDProduction" Then
                            ' For production, a missing receiver store is accepted only when
                            ' CompletionType is "R" and a sender store is set. Example: type "R",
                            ' sender 5, receiver 0 passes; type "", sender 5, receiver 0 fails.
                            ' Under Option Compare Text, "r" also counts as "R".
                            If mData("IDReceiverStore") = 0 And ((mData("CompletionType") <> "R") Or _
                                            (mData("IDSenderStore") = 0)) Then
                                mErrorDescription = mSAFConnect.Parent.Translate("DRStore") & _
                                            mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                                Return False
                            End If
                        End If
                    End If
                End If

                ' Applies to every row, including sub-rows: with no completion type, at least one
                ' store must be set. This runs before the article and amount checks, so a row
                ' missing several values reports the store error first.
                If mData("CompletionType") = "" And mData("IDSenderStore") = 0 And _
                                        mData("IDReceiverStore") = 0 Then
                    ' Example: CompletionType "", sender 0, receiver 4 passes and moves on to the
                    ' article check; CompletionType "", sender 0, receiver 0 fails here with the
                    ' store message.
                    mErrorDescription = mSAFConnect.Parent.Translate("DRStore") & _
                                            mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                    Return False

                ElseIf mData("IDGRArticle") = 0 Then
                    ' Reached only after all store rules pass, so a row missing both store and
                    ' article reports only the store error.
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_ArticleIDNeeded")
                    Return False

                ElseIf mData("Amount") = 0 And mData("BaseQuantity") = 0 And mData("Cost") = 0 And _
                        mData("OrderedQuantity") = 0 And mData("AltQuantity") = 0 Then
                    ' Fails only when all five values are zero. Example: Cost 3.5 with the other
                    ' four at zero passes, while a row with only PRICE or QUANTITY filled still
                    ' fails.
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_AOrQValueNeeded")
                    Return False
                Else
                    Return True
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get passes the name straight to the inner object. The dotted-path and receipt-article
    ''' handling below exists only in Set.
    ''' </summary>
    Private Property Item(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned through the Field property.
            ' Strings and value types fall through to the branches below, which use let_Field.
            If IsReference(Value) And Not TypeOf Value Is String Then
                If IsReference(Value) Then
                    mData.Field(pIndex) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' This row set is marked updatable before the write, so the change on the linked
                ' object goes through this object's update.
                mData.let_Attributes(ISAFObjectAttributeEnum.oaUpdatable, True)
                Dim i As Integer
                Dim LData As ISAFObject
                i = InStr(pIndex, ".")
                ' Reads the object field named before the dot. The name must name a link field
                ' defined in InitFields for the assignment on the next line to have an object to
                ' write to.
                LData = mData.Field(Left(pIndex, i - 1))
                LData.Field(Mid(pIndex, i + 1)) = Value
                LData = Nothing
            Else
                ' Changing the article on a receipt row (receiver store set, no sender store)
                ' marks the old article for cost recalculation. This must run before the new value
                ' is written below, because the flags go to the article ID the row still holds.
                If pIndex = "IDGRArticle" And mData("IDSenderStore") = 0 And _
                mData("IDReceiverStore") <> 0 Then
                    ' Skipped when no article was set yet or when the value does not change. The
                    ' comparison is on the string forms, so 12 and "12" count as equal.
                    If CDec(mData(pIndex)) <> 0 And CStr(mData(pIndex)) <> CStr(Value) Then
                        ' Each PDReceiptD user option is read separately, so either flag, both or
                        ' neither may be set.
                        If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "CountCost")) <> 0 Then _
                        mSAFConnect.ExecuteSQL("UPDATE GRArticle SET CountCost=1 WHERE ID=" & CInt(mData(pIndex)))
                        ' Read with the current user's ID, so different users can get different
                        ' recalculation behaviour for the same change. Any nonzero option value
                        ' turns the flag on.
                        If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "FindLastCost")) <> 0 Then _
                        mSAFConnect.ExecuteSQL("UPDATE GRArticle SET FindLastCost=1 WHERE ID=" & CInt(mData(pIndex)))
                    End If
                End If
                ' Plain write for names without a dot. It runs after the receipt check above,
                ' which must still read the old article ID.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the default order, runs the inner Init and positions the cursor.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' The default order, SortNo with ID as tie-breaker, applies only when the caller set no
        ' order. AddNew depends on it to find the highest SortNo.
        If mData.Order = "" Then mData.Order = "SortNo, ID"

        ' The inner Init runs after the order is set, so the rows come back in SortNo order on the
        ' first load.
        Init = mData.Init()
        ' Init's result is returned unchanged, and the cursor is left on the first row.
        mData.LastRec()
        ' The results of LastRec and FirstRec are not checked; only the inner Init's result
        ' decides the return value.
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' A new row gets the last row's SortNo plus one, e.g. last row 7 gives new row 8. This is the
    ''' highest SortNo only while the set is ordered by SortNo, as Init does by default.
    ''' </summary>
    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ' Numbering depends on the current order. If a caller sets Order to something other than
        ' SortNo before Init, the last row may not hold the highest SortNo and numbers can repeat.
        With mData
            Dim i As Integer
            ' Moves to the last row of the current set, so the SortNo read next belongs to that
            ' row.
            .LastRec()
            ' Read before AddNew; the value is written to the new row afterwards.
            i = CInt(.Field("SortNo")) + 1

            ' SortNo is written into the row the inner AddNew has just created, not into the row
            ' read above.
            AddNew = .AddNew
            .Field("SortNo") = i
        End With
    End Function

    ''' <summary>
    ''' Before saving, the row takes its document ID and date from the parent. With no parent, both
    ''' keep their current values.
    ''' </summary>
    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ' The parent is taken through the property, so a row set without a parent saves with
        ' whatever IDDoc and DocDate it already holds.
        Dim LParent As ISAFObject = Parent
        If Not LParent Is Nothing Then
            With LParent
                ' A sub-row's parent is another row, so the document ID is that row's IDDoc.
                ' Otherwise the parent is the document itself and its ID is used.
                If .SAFType = "DDStoreDRow" Then
                    ' Example: a follow-up row under a row with IDDoc 900 gets IDDoc 900. A row
                    ' directly under document 900 also gets 900, from the document's ID, so both
                    ' paths give the same document.
                    mData.Field("IDDoc") = .Field("IDDoc")
                Else
                    mData.Field("IDDoc") = .Field("ID")
                End If
                ' DocDate is copied for both parent types, and it overwrites any date set on the
                ' row itself.
                mData.Field("DocDate") = .Field("DocDate")
            End With
        End If

        ' Amount is stored rounded to two decimals, e.g. 10.1234 becomes 10.12.
        mData.Field("Amount") = Round(mData.Field("Amount"), 2)

        ' The copied values and the rounded Amount are all in place before the inner Update runs.
        Update = mData.Update
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ' The ID is read before deleting so it can still be used after mData.Delete.
        Dim DelID As Integer = mData("ID")
        ' Holds the reservation query result. An empty result lets the delete go ahead.
        Dim Obj As ISAFObject
        ' Stays 0 unless the row is a receipt row. The If further down treats 0 as no article to
        ' flag.
        Dim DelIDGRArticle As Integer

        ' Runs before the reservation check, so it also runs when the delete is refused.
        OnDelete()
        ' Looks for reservations owned by this row that other rows still reference through
        ' DRStockReserveRel. Any hit refuses the delete, because the reservation is shared with
        ' another row.
        Obj = mSAFConnect.Parent.InitObject( _
                "SELECT SR.ID" & vbCrLf & _
                "FROM DRStockReserve SR, DRStockReserveRel REL" & vbCrLf & _
                "WHERE REL.IDDRStockReserve = SR.ID AND " & _
                "SR.IDDDStoreDRow = " & CInt(mData.Field("ID")) & " AND " & _
                "REL.IDDDStoreDRow <> " & CInt(mData.Field("ID")),,,, SAFRecordSetType.sdtDynamicReadOnly)

        ' On refusal, the error and the non-deleteable flag go on the inner object, and the error
        ' into mErrorDescription, which oaErrorDescription returns; nothing is removed. OnDelete
        ' has already run by this point.
        If Not Obj.EOF Then
            ' The message is stored on the inner object as well as in mErrorDescription, so it is
            ' reported whichever of the two a caller reads. The object is also marked as not
            ' deletable.
            mData.let_Attributes(ISAFObjectAttributeEnum.oaErrorDescription, mSAFConnect.Parent.Translate("Err_DeleteSeries"))
            mErrorDescription = mSAFConnect.Parent.Translate("Err_DeleteSeries")
            mData.let_Attributes(ISAFObjectAttributeEnum.oaDeleteable, False)
            Return False
        Else
            ' The article is taken before the delete, while the row's fields can still be read,
            ' and only for receipt rows. It stays 0 for every other row, which skips the cost
            ' flags below.
            If mData("IDSenderStore") = 0 And mData("IDReceiverStore") <> 0 Then _
                                            DelIDGRArticle = CInt(mData.Field("IDGRArticle"))

            ' If the inner delete fails, the reservation clean-up and the cost flags below are
            ' skipped and mDeletedID is left unchanged.
            Delete = mData.Delete
            If Not Delete Then Return False
            ' Recorded only after a successful delete. IsValid uses it to let the next differing
            ' row pass once.
            mDeletedID = DelID
            ' Reservations owned by this row are removed by direct SQL after the row delete, using
            ' the ID saved beforehand.
            mSAFConnect.ExecuteSQL("DELETE FROM DRStockReserve WHERE DRStockReserve.IDDDStoreDRow = " & _
                                    DelID)

            ' A nonzero article ID means the deleted row was a receipt row. The same user options
            ' as in Item decide which recalculation flags are set.
            If DelIDGRArticle Then
                ' Same per-user options as in Item. Either, both or neither flag is set on the
                ' deleted row's article.
                If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "CountCost")) <> 0 Then mSAFConnect.ExecuteSQL("UPDATE GRArticle SET CountCost=1 WHERE ID=" & DelIDGRArticle)
                If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "FindLastCost")) <> 0 Then mSAFConnect.ExecuteSQL("UPDATE GRArticle SET FindLastCost=1 WHERE ID=" & DelIDGRArticle)
            End If
        End If

        Obj = Nothing
	End Function

	''' <summary>
	''' Public so COM callers can use it directly; Execute and the move attributes route here as
	''' well.
	''' </summary>
	Public Function MoveRow(ByRef pParams As ISAFParams)
		' Returns whatever MoveRecord returns for the given parameters, with no checks added here.
		MoveRow = MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' Runs a one-time data correction during structure updates, then always passes the call on to
    ''' the inner object. The function itself returns Nothing.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        ' Cut-off date read from the DateFixed option. It is used only to limit which documents
        ' the correction below updates.
        Dim DateFixed As DateTime
        Dim lateststrucchange As Integer

        UpdateTableStruc = Nothing

        ' Read with 0 as the first argument, unlike the per-user options elsewhere in this class,
        ' which pass the current user's ID.
        lateststrucchange = mSAFConnect.GetOption(0, "Database", "LastStrucChange")
        ' Only for databases whose last recorded structure change is nonzero and below 41514. A
        ' stored 0 skips the correction.
        If lateststrucchange <> 0 And lateststrucchange < 41514 Then
            ' The action name is compared without regard to case because of Option Compare Text.
            ' Other actions skip the correction but still reach the inner Execute at the end.
            If ParamsValue(pParams, "Action") = "Update_View" Then
                ' The DateFixed option holds an OLE Automation date number and is converted back
                ' to a date here.
                DateFixed = DateTime.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Store"))
                ' For SDConsignmD documents dated on or after DateFixed, with a document account
                ' set and no certified booking, this copies the document's IDBRAccount into
                ' IDRealExpenseAccount of each of its rows.
                mSAFConnect.ExecuteSQL("update R" & vbCrLf & _
                        "set IDRealExpenseAccount=D.IDBRAccount" & vbCrLf & _
                        "from GDocument D inner join DDStoreDRow R on D.ID=R.IDDoc" & vbCrLf & _
                        "where D.RefType=N'SDConsignmD'" & vbCrLf & _
                        "   and D.DocDate>=" & SQLDate(DateFixed) & vbCrLf & _
                        "   and not exists(select * from BBooking X where D.ID=X.IDDoc and X.IsCertified<>0)" & vbCrLf & _
                        "   and D.IDBRAccount is not null", SQLExecuteEnum.sqlRefreshViewColumns)
            End If
        End If
        ' Runs on every call, whether or not the correction above ran.
        mData.Execute("UpdateTableStruc", pParams)
    End Function

    ''' <summary>
    ''' pID is used only when no parameter set is passed; it becomes the "ID" value of a new set.
    ''' Names other than MoveRow and UpdateTableStruc go to the inner object.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As [Object] Implements ISAFObject.Execute
        ' A fresh parameter set is created only when the caller passes none. An explicit set is
        ' used as given, and pID is then ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is stored under group "ID", key "1". Example: pID 77 gives ID/1 = 77, and a pID
            ' of 0 leaves the new set empty.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If

        ' Select Case follows Option Compare Text, so "moverow" and "MOVEROW" also reach MoveRow.
        Select Case name
            Case "MoveRow"
                Return Me.MoveRow(params)

            Case "UpdateTableStruc"
                Return Me.UpdateTableStruc(params)

            Case Else
                ' Every other command is passed to the inner object with the same parameter set,
                ' including one created above.
                Return mData.Execute(name, params)
        End Select
    End Function

    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Fixed type name. IsValid and Update compare a parent's SAFType against it to
            ' recognise follow-up rows whose parent is another row of this class.
            Return "DDStoreDRow"
        End Get
    End Property

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ' Forwarded unchanged. Values set by Item, AddNew or Update before the cancel are left to
        ' the inner object to discard.
        CancelUpdate = mData.CancelUpdate
    End Function
	
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		' Offset and start position go unchanged to the inner cursor; no wrapper logic runs on
		' moves.
		Move = mData.Move(off, start)
	End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ' FirstRec, LastRec, PrevRec and NextRec move the inner cursor only. Init and AddNew call
        ' the inner versions directly rather than these.
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ' Row count of the inner set as currently loaded.
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ' All three options pass through unchanged. A requery keeps the order set by Init or by
        ' the caller.
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.sfdNext) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
         ' The search text and direction are interpreted by the inner object.
         Find = mData.Find(vFind, direction)
	End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ' Replaces the inner structure. The field list built by InitFields is not rebuilt
        ' afterwards.
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ' Defaults: rows -1, no start, no field list, bookmarks included. They pass straight
        ' through to the inner object.
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ' Returns the inner field collection itself, so changes made through it alter the
            ' layout InitFields built.
            Fields = mData.Fields
        End Get
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ' Init sets "SortNo, ID" only when this is empty, so an order set here before Init
            ' replaces the default and affects AddNew's numbering.
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            ' Filter goes straight to the inner object; AddNew then reads the last row of whatever
            ' set the filter leaves.
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            ' Setting Query replaces the SELECT that InitFields stored.
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            ' Bookmarks belong to the inner cursor, so a bookmark saved here can be used with the
            ' inner object and the other way round.
            mData.Bookmark = Value
        End Set
    End Property

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get

            Select Case index

                ' IDDoc is the clustered key, so one document's rows are stored together, while ID
                ' stays the primary key. The single-column entries mirror the fields flagged
                ' sitIndexed in InitFields and must be kept in step with them.
                Case ISAFObjectAttributeEnum.oaClusteredIndexes
                    ' A new parameter set is built on every read, so callers get a separate copy
                    ' each time.
                    Dim LParams As ISAFParams
                    LParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(LParams, "Clustered") = "IDDoc"
                    ' The two composite indexes have no counterpart among the field flags in
                    ' InitFields; they exist only in this list.
                    ParamsValue(LParams, "I_DDStoreDRow_DocDate_IDSenderStore", "Field_1") = "DocDate"
                    ParamsValue(LParams, "I_DDStoreDRow_DocDate_IDSenderStore", "Field_2") = "IDSenderStore"
                    ParamsValue(LParams, "I_DDStoreDRow_IDFirst_IDSenderStore_I", "Field_1") = "IDFirst"
                    ParamsValue(LParams, "I_DDStoreDRow_IDFirst_IDSenderStore_I", "Field_2") = "IDSenderStore"
                    ParamsValue(LParams, "I_DDStoreDRow_IDFirst_IDSenderStore_I", "Field_3") = "IDReceiverStore"

                    ' Matches the sitPrimary flag on ID in InitFields.
                    ParamsValue(LParams, "Primary") = "ID"
                    ParamsValue(LParams, "I_DDStoreDRow_SOURCEIDFIRST", "Field_1") = "SOURCEIDFIRST"
                    ParamsValue(LParams, "I_DDStoreDRow_SOURCEDOCNO", "Field_1") = "SOURCEDOCNO"
                    ParamsValue(LParams, "I_DDStoreDRow_ORDERROWID", "Field_1") = "ORDERROWID"
                    ParamsValue(LParams, "I_DDStoreDRow_DOCDATE", "Field_1") = "DOCDATE"
                    ParamsValue(LParams, "I_DDStoreDRow_IDGDOCUMENT", "Field_1") = "IDGDOCUMENT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(LParams, "I_DDStoreDRow_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDREALINCOMEACCOUNT", "Field_1") = "IDREALINCOMEACCOUNT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(LParams, "I_DDStoreDRow_IDREALEXPENSEACCOUNT", "Field_1") = "IDREALEXPENSEACCOUNT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(LParams, "I_DDStoreDRow_IDPDORDERROW", "Field_1") = "IDPDORDERROW"
                    ParamsValue(LParams, "I_DDStoreDRow_IDSDORDERROW", "Field_1") = "IDSDORDERROW"
                    ParamsValue(LParams, "I_DDStoreDRow_IDFIRST", "Field_1") = "IDFIRST"

                    Return LParams

                Case ISAFObjectAttributeEnum.oaCascadeDelete
                    ' Bounds 5 and 2 give six tables by three columns: table, key field and the
                    ' update flag. Entry 4 cascades to follow-up rows through IDFIRST.
                    ' DPAMovementAmount appears only here, not among the linked fields.
                    Dim lCascade(5, 2)
                    ' Each row holds a table name, the column that points back to this table and
                    ' the update flag. The two children with True are the ones also linked with
                    ' laUpdate in InitFields.
                    lCascade(0, 0) = "MOCompletion"
                    lCascade(0, 1) = "IDDDSTOREDROW"
                    lCascade(0, 2) = True ' with update
                    lCascade(1, 0) = "MOMaterial"
                    lCascade(1, 1) = "IDDDSTOREDROW"
                    lCascade(1, 2) = True ' with update
                    lCascade(2, 0) = "DRStockReserveRel"
                    lCascade(2, 1) = "IDDDSTOREDROW"
                    lCascade(2, 2) = False
                    lCascade(3, 0) = "DRStockReserve"
                    lCascade(3, 1) = "IDDDSTOREDROW"
                    lCascade(3, 2) = False
                    lCascade(4, 0) = "DDStoreDRow"
                    lCascade(4, 1) = "IDFIRST"
                    lCascade(4, 2) = False
                    lCascade(5, 0) = "DPAMovementAmount"
                    lCascade(5, 1) = "IDDDSTOREDROW"
                    lCascade(5, 2) = False

                    ' Returned as the two-dimensional array itself.
                    Return lCascade

                Case ISAFObjectAttributeEnum.oaErrorDescription
                    ' Returns the last message set by IsValid or Delete. A later successful check
                    ' does not clear it.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.oaPrintable
                    ' Fixed answers that ignore the inner object's settings.
                    Return False

                Case ISAFObjectAttributeEnum.oaSecurityUpdatable
                    Return False

                Case ISAFObjectAttributeEnum.oaMaxResultSetLimit
                    ' Fixed limit returned as-is instead of the inner object's value.
                    Return 111

                ' Moving up or down is handed to MoveRow, with the inner object as "OB" and the
                ' requested attribute itself as "Direction".
                Case ISAFObjectAttributeEnum.oaMoveNext, ISAFObjectAttributeEnum.oaMovePrevious
                    Dim LParams As ISAFParams
                    LParams = mSAFConnect.Parent.newISAFParams
                    ' The inner object is passed, not this wrapper, so MoveRecord works on the raw
                    ' rows without this class's Item logic.
                    ParamsValue(LParams, "OB") = mData
                    ' The attribute value itself, oaMoveNext or oaMovePrevious, serves as the
                    ' direction.
                    ParamsValue(LParams, "Direction") = index
                    ' Reading this attribute performs the move, so each read has a side effect on
                    ' the data.
                    Return MoveRow(LParams)

                Case ISAFObjectAttributeEnum.oaMoveable
                    ' Always reported as movable, which matches the move handling above.
                    Return True

                Case Else
                    ' Every attribute not handled above, such as oaDeleteable and oaUpdatable, is
                    ' answered by the inner object.
                    Return mData.Attributes(index)
            End Select
        End Get

        Set(ByVal Value As Object)
            ' Same split as in Item: non-string references are assigned by reference, everything
            ' else through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                ' Object values go by reference; strings and values go through let_Attributes.
                ' There is no local handling, so setting oaErrorDescription here does not change
                ' mErrorDescription.
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ' Tag is kept on the inner object; this wrapper holds no copy.
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ' Returns the stored connection, which may be a later one than the connection mData
            ' was built with.
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Stored before the check below, because the inner object is created from this
            ' connection.
            mSAFConnect = Value

            ' The inner object and its field layout are built on the first assignment only. Later
            ' assignments replace mSAFConnect but keep the inner object as built.
            If mData Is Nothing Then
                ' The connection creates the inner object. Its parent and connection are set
                ' before InitFields, so the field definitions are built on a fully attached
                ' object.
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's parent is this wrapper, while this wrapper's own parent is
                ' kept separately in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs once per wrapper, because later assignments find mData already set.
                Call InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ' Returns the stored owner, or Nothing until one is assigned.
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            ' Only stored locally. IsValid and Update read it at the moment they run, so it must
            ' be set before a row is validated or saved.
            mParent = Value
        End Set
    End Property
End Class

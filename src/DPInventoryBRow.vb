' Exposes DPINVENTORYBROW rows to COM clients as an ISAFObject by forwarding almost every member
' to an inner ISAFObject (mData) supplied by the connection. Assigning SAFConnect is the required
' first call: the first assignment creates mData, makes this wrapper its Parent and builds the
' field schema and base query in InitFields. Any other member used before that dereferences a
' Nothing mData. The wrapper answers some Attributes itself: index layout, extra members, fixed
' status flags, and the last validation error. That error text is captured by IsValid into
' mErrorDescription and read back through Attributes(INVALIDDETAIL).
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports SAF = Mellaria.SAF
Imports SAFTypeLib = Mellaria.SAF.SAFTypeLibNET
Imports SAFParamsTypeLib = Mellaria.SAF.SAFParamsTypeLib
Imports SAFConsts = Mellaria.SAF.SAFConstsNS
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only the
''' ISAFObject members, created through the ProgId string given here. The members below are Private,
''' so they can be reached only through that interface.
''' </summary>
<
ComVisible(True),
ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(SAF.SAFTypeLibNET.ISAFObject)),
ProgId("DPInventoryBRow_NET.DPInventoryBRow")>
Public Class DPInventoryBRow
       Implements SAFTypeLib.ISAFObject
	''' <summary>
	''' Connection assigned through SAFConnect. It is used to create parameter objects for Execute
	''' and Attributes(INDEXES), and to obtain mData.
	''' </summary>
	Private mSAFConnect As SAFTypeLib.ISAFConnect
	''' <summary>
	''' Inner object that stores the data and does the work. It stays Nothing until SAFConnect is
	''' first assigned, and every forwarding member depends on it.
	''' </summary>
	Private mData As SAFTypeLib.ISAFObject
	''' <summary>
	''' Parent reported to callers. It is only stored and returned; mData's own Parent is always
	''' this wrapper.
	''' </summary>
	Private mParent As SAFTypeLib.ISAFObject
	''' <summary>
	''' Set only when IsValid finds mData invalid, and returned by Attributes(INVALIDDETAIL).
	''' Nothing resets it after a later successful check, so it keeps the last failure text; it
	''' starts as an empty string.
	''' </summary>
	Private mErrorDescription As String = ""

       ''' <summary>
       ''' Builds a parameter object when the caller passes none and stores pID under the "ID" key
       ''' (with the extra "1" argument) only when pID is nonzero. Because params is ByRef, the
       ''' caller receives the created object. mData is always called with 0 as its third argument,
       ''' so the ID reaches it only inside params. If the caller supplies params, pID is ignored.
       ''' </summary>
       Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Int32 = 0) As Object Implements SAFTypeLib.ISAFObject.Execute
           If params Is Nothing Then
               params = mSAFConnect.Parent.newISAFParams()
               If pID <> 0 Then
                   SAFServFunctions.ParamsValue(params, "ID", "1") = pID
               End If
           End If
           Dim _Name As String = name
           Return mData.Execute(name, params, 0)
       End Function

       ''' <summary>
       ''' Rebuilds the schema of mData from scratch. It is called once, from the first SAFConnect
       ''' assignment. Clear removes any fields mData already had, so only the fields added below
       ''' exist afterwards.
       ''' </summary>
       Private Sub InitFields()
           Dim oField As SAFTypeLib.ISAFField
           With mData.Fields
               .Clear()

               ' Row key: a hidden, non-updatable LONG with a clustered index. Attributes(INDEXES)
               ' reports the same column as both Clustered and Primary.
               oField = .newField()
               With oField
                   .Name = "ID"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_UPDATABLE) = True
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_HIDDEN) = True
                   .IndexType = SAFConsts.IndexTypeEnumConsts.IndexType_CLUSTERED
               End With
               .Add(oField)

               ' Hidden SHORT flag column. Unlike ID, it is not marked non-updatable.
               oField = .newField()
               With oField
                   .Name = "SYS_FLAGS"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_SHORT
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_HIDDEN) = True
               End With
               .Add(oField)

               ' Every field from here through ALTQUANTITY is marked STOREONLY. Quantities use
               ' DOUBLE, money values (PRICE, AMOUNT, AMOUNTBASE, AMOUNTREF) use CURRENCY, and
               ' DAYSFROMMOVEMENT is the one LONG.
               oField = .newField()
               With oField
                   .Name = "TOTALQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "TOTALALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "RESERVEDQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "RALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "QUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "PRICE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_CURRENCY
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "PRERESERVEDQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "POUTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "POUTALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "PINQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "PINALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "PALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "OOUTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "OOUTALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "OINQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "OINALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "MNQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   ' Whole-number LONG, unlike the DOUBLE quantity fields around it.
                   .Name = "DAYSFROMMOVEMENT"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "BQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "AMOUNT"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_CURRENCY
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "AMOUNTBASE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_CURRENCY
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "AMOUNTREF"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_CURRENCY
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)

               oField = .newField()
               With oField
                   .Name = "ALTQUANTITY"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_DOUBLE
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_STOREONLY) = True
               End With
               .Add(oField)


               ' Key of the parent DPINVENTORYB record. It is required and not searchable, and its
               ' UNIQUE index is also listed as I_DPInventoryBRow_IDDPINVENTORYB in
               ' Attributes(INDEXES). The DPINVENTORYB object field below resolves it.
               oField = .newField()
               With oField
                   .Name = "IDDPINVENTORYB"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_SEARCHABLE) = True
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_NULLABLE) = True
                   .IndexType = SAFConsts.IndexTypeEnumConsts.IndexType_UNIQUE
               End With
               .Add(oField)


               ' Article key, set up the same way as IDDPINVENTORYB, with its index also listed in
               ' Attributes(INDEXES). The GRARTICLE object field resolves it.
               oField = .newField()
               With oField
                   .Name = "IDGRARTICLE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_SEARCHABLE) = True
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_NULLABLE) = True
                   .IndexType = SAFConsts.IndexTypeEnumConsts.IndexType_UNIQUE
               End With
               .Add(oField)


               ' This key and the two store keys below are required and not searchable but get no
               ' index. They back the SAFUSER, DRSTORE and RECEIVERSTORE object fields.
               oField = .newField()
               With oField
                   .Name = "IDSAFUSER"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_SEARCHABLE) = True
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_NULLABLE) = True
               End With
               .Add(oField)


               oField = .newField()
               With oField
                   .Name = "IDDRSTORE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_SEARCHABLE) = True
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_NULLABLE) = True
               End With
               .Add(oField)


               oField = .newField()
               With oField
                   .Name = "IDRECEIVERSTORE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_LONG
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_SEARCHABLE) = True
                   .Attributes(SAFConsts.SAFFieldAttributeEnumConsts.SAFFieldAttribute_NOT_NULLABLE) = True
               End With
               .Add(oField)

               ' Object field that loads the parent DPINVENTORYB record. LinkProperty pairs the
               ' linked object's ID with this row's IDDPINVENTORYB column, the same pair the
               ' "ID=<?>" query names, with UPDATECASCADE as the link attribute.
               oField = .newField()
               With oField
                   .Name = "DPINVENTORYB"
                   .FType = SafConsts.SAFDataTypeConsts.SAFDataType_OBJECT
                   .LinkObject = "DPINVENTORYB"
                   .LinkAttributes = SafConsts.LinkAttributeEnumConsts.LinkAttribute_UPDATECASCADE
                   .LinkQuery = "ID=<?>"
                   With .LinkProperty
                       .Name = "ID"
                       .Value = "IDDPINVENTORYB"
                   End With
               End With
               .Add(oField)

               ' Child link in the opposite direction: series records whose IDDPINVENTORYBROW
               ' equals this row's ID. ONETOMANY marks it as a collection. Its two flags are
               ' combined by addition, which gives the intended value only while they are distinct
               ' bits.
               oField = .newField()
               With oField
                   .Name = "DPINVENTORYBSERIES"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_OBJECT
                   .LinkObject = "DPINVENTORYBSERIES"
                   .LinkAttributes = SafConsts.LinkAttributeEnumConsts.LinkAttribute_UPDATECASCADEONDELETE + SafConsts.LinkAttributeEnumConsts.LinkAttribute_ONETOMANY
                   .LinkQuery = "IDDPINVENTORYBROW=<?>"
                   With .LinkProperty
                       .Name = "IDDPINVENTORYBROW"
                       .Value = "ID"
                   End With
               End With
               .Add(oField)

               ' Article object resolved from IDGRARTICLE.
               oField = .newField()
               With oField
                   .Name = "GRARTICLE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_OBJECT
                   .LinkObject = "GRARTICLE"
                   .LinkAttributes = SafConsts.LinkAttributeEnumConsts.LinkAttribute_UPDATECASCADE
                   .LinkQuery = "ID=<?>"
                   With .LinkProperty
                       .Name = "ID"
                       .Value = "IDGRARTICLE"
                   End With
               End With
               .Add(oField)

               ' User object resolved from IDSAFUSER.
               oField = .newField()
               With oField
                   .Name = "SAFUSER"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_OBJECT
                   .LinkObject = "SAFUSER"
                   .LinkAttributes = SafConsts.LinkAttributeEnumConsts.LinkAttribute_UPDATECASCADE
                   .LinkQuery = "ID=<?>"
                   With .LinkProperty
                       .Name = "ID"
                       .Value = "IDSAFUSER"
                   End With
               End With
               .Add(oField)

               ' Store object resolved from IDDRSTORE.
               oField = .newField()
               With oField
                   .Name = "DRSTORE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_OBJECT
                   .LinkObject = "DRSTORE"
                   .LinkAttributes = SafConsts.LinkAttributeEnumConsts.LinkAttribute_UPDATECASCADE
                   .LinkQuery = "ID=<?>"
                   With .LinkProperty
                       .Name = "ID"
                       .Value = "IDDRSTORE"
                   End With
               End With
               .Add(oField)

               ' Second link to the same DRSTORE object type, told apart from DRSTORE by its field
               ' name and by reading its key from IDRECEIVERSTORE instead of IDDRSTORE.
               oField = .newField()
               With oField
                   .Name = "RECEIVERSTORE"
                   .FType = SAFConsts.SAFDataTypeConsts.SAFDataType_OBJECT
                   .LinkObject = "DRSTORE"
                   .LinkAttributes = SafConsts.LinkAttributeEnumConsts.LinkAttribute_UPDATECASCADE
                   .LinkQuery = "ID=<?>"
                   With .LinkProperty
                       .Name = "ID"
                       .Value = "IDRECEIVERSTORE"
                   End With
               End With
               .Add(oField)

           End With

           ' Base query, set after the fields exist. A caller can replace it through the Query
           ' property; ordering and filtering are applied separately through Order and Filter.
           mData.Query = "SELECT * FROM DPINVENTORYBROW"
       End Sub
       ''' <summary>
       ''' Type name reported to the framework for this object.
       ''' </summary>
       Private ReadOnly Property SAFType() As String Implements SAFTypeLib.ISAFObject.SAFType
           Get
               SAFType = "DPInventoryBRow"
           End Get
       End Property
       ''' <summary>
       ''' The lifecycle and navigation members below return mData's result unchanged, so their
       ''' success or failure is decided entirely by mData.
       ''' </summary>
       Private Function Init() As Boolean Implements SAFTypeLib.ISAFObject.Init
           Init = mData.Init()
       End Function

       Private Function AddNew() As Boolean Implements SAFTypeLib.ISAFObject.AddNew
           Dim ret As Boolean
           ret = mData.AddNew()
           AddNew = ret
       End Function

       Private Function Update() As Boolean Implements SAFTypeLib.ISAFObject.Update
           Dim ret As Boolean
           ret = mData.Update
           Update = ret
       End Function

       Private Function CancelUpdate() As Boolean Implements SAFTypeLib.ISAFObject.CancelUpdate
           CancelUpdate = mData.CancelUpdate
       End Function

       Private Function Delete() As Boolean Implements SAFTypeLib.ISAFObject.Delete
           Delete = mData.Delete()
       End Function

       ''' <summary>
       ''' The offset and the optional start value are passed straight through, including a Nothing
       ''' start.
       ''' </summary>
       Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLib.ISAFObject.Move
           Move = mData.Move(off, start)
       End Function

       ''' <summary>
       ''' FirstRec, LastRec, PrevRec and NextRec move the shared cursor in mData, so they change
       ''' what Field, BOF, EOF and Bookmark return.
       ''' </summary>
       Private Function FirstRec() As Boolean Implements SAFTypeLib.ISAFObject.FirstRec
           FirstRec = mData.FirstRec
       End Function

       Private Function LastRec() As Boolean Implements SAFTypeLib.ISAFObject.LastRec
           LastRec = mData.LastRec
       End Function

       Private Function PrevRec() As Boolean Implements SAFTypeLib.ISAFObject.PrevRec
           PrevRec = mData.PrevRec
       End Function

       Private Function NextRec() As Boolean Implements SAFTypeLib.ISAFObject.NextRec
           NextRec = mData.NextRec
       End Function

       ''' <summary>
       ''' Row count comes from mData, so it follows mData's current query and filter.
       ''' </summary>
       Private ReadOnly Property Count() As Integer Implements SAFTypeLib.ISAFObject.Count
           Get
               Count = mData.Count
           End Get
       End Property

       ''' <summary>
       ''' The defaults match the interface declaration, so a caller that omits arguments gets a
       ''' member-level, non-deep, non-local requery.
       ''' </summary>
       Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLib.ISAFObject.Requery
           Requery = mData.Requery(memberQuery, deep, localQuery)
       End Function

       ''' <summary>
       ''' The search text and direction go to mData unchanged; direction 0 is the default.
       ''' </summary>
       Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLib.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLib.ISAFObject.Find
           Find = mData.Find(vFind, direction)
       End Function

       ''' <summary>
       ''' The new field collection goes straight to mData and can replace the schema InitFields
       ''' built.
       ''' </summary>
       Private Function ChangeStructure(ByVal newFields As SAFTypeLib.ISAFFields) As Boolean Implements SAFTypeLib.ISAFObject.ChangeStructure
           ChangeStructure = mData.ChangeStructure(newFields)
       End Function

       Private ReadOnly Property LinkProperty() As SAFTypeLib.ISAFProperty Implements SAFTypeLib.ISAFObject.LinkProperty
           Get
               LinkProperty = mData.LinkProperty
           End Get
       End Property

       ''' <summary>
       ''' rows = -1 and the other defaults are passed unchanged, so mData decides how many rows and
       ''' which fields come back.
       ''' </summary>
       Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLib.ISAFObject.GetRows
           GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
       End Function

       Private ReadOnly Property Fields() As SAFTypeLib.ISAFFields Implements SAFTypeLib.ISAFObject.Fields
           Get
               Fields = mData.Fields
           End Get
       End Property

       ''' <summary>
       ''' Reads go straight to mData. Writes pick between a reference assignment and a let-style
       ''' assignment, and also handle dotted paths into linked objects.
       ''' </summary>
       Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLib.ISAFObject.Field
           Get
               Field = mData.Field(pIndex)
           End Get
           Set(ByVal Value As Object)
               ' Objects other than strings are assigned by reference; strings and value types
               ' take the let path below. Object values are never split on dots.
               If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                   mData.Field(pIndex) = Value
               Else
                   ' A dot marks a path into a linked object field. For "GRARTICLE.CODE", InStr
                   ' returns 10, Left$ gives "GRARTICLE" and Mid$ gives "CODE". Only the first dot
                   ' splits here, so "A.B.C" sends "B.C" on to the linked object.
                   If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                       ' Turns on the combined FDPARSING, FDNONULL and FDCREATEOBJECT flag value
                       ' on mData before the linked object is fetched. The flags are not switched
                       ' off afterwards.
                       mData.let_Attributes(SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_FDPARSING + SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_FDNONULL + SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_FDCREATEOBJECT, True)
                       Dim index As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                       Dim obj As SAFTypeLib.ISAFObject
                       ' The cast fails at run time if the prefix names a field that does not hold
                       ' an ISAFObject.
                       obj = CType(mData.Field(Left$(pIndex, index - 1)), SAFTypeLib.ISAFObject)
                       obj.Field(Mid$(pIndex, index + 1)) = Value
                   Else
                       ' Plain field names without a dot are written directly with let semantics.
                       mData.let_Field(pIndex, Value)
                   End If
               End If
           End Set
       End Property

       ''' <summary>
       ''' Sort order is stored on mData and applies to its later queries.
       ''' </summary>
       Private Property Order() As String Implements SAFTypeLib.ISAFObject.Order
           Get
               Order = mData.Order
           End Get
           Set(ByVal Value As String)
               mData.Order = Value
           End Set
       End Property

       ''' <summary>
       ''' Filter text is stored on mData unchanged.
       ''' </summary>
       Private Property Filter() As String Implements SAFTypeLib.ISAFObject.Filter
           Get
               Filter = mData.Filter
           End Get
           Set(ByVal Value As String)
               mData.Filter = Value
           End Set
       End Property

       ''' <summary>
       ''' Reading returns mData's current query, which is the SELECT from InitFields until a caller
       ''' replaces it.
       ''' </summary>
       Private Property Query() As String Implements SAFTypeLib.ISAFObject.Query
           Get
               Query = mData.Query
           End Get
           Set(ByVal Value As String)
               mData.Query = Value
           End Set
       End Property

       ''' <summary>
       ''' BOF and EOF reflect mData's cursor.
       ''' </summary>
       Private ReadOnly Property BOF() As Boolean Implements SAFTypeLib.ISAFObject.BOF
           Get
               BOF = mData.BOF
           End Get
       End Property

       Private ReadOnly Property EOF() As Boolean Implements SAFTypeLib.ISAFObject.EOF
           Get
               EOF = mData.EOF
           End Get
       End Property

       ''' <summary>
       ''' Asks mData for validity. On failure it copies mData's INVALIDDETAIL text into
       ''' mErrorDescription, so Attributes(INVALIDDETAIL) on this wrapper returns it. Past the
       ''' first check ret is True, so both remaining exits return True; the EOF branch only returns
       ''' early.
       ''' </summary>
       Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLib.ISAFObject.IsValid
           Get
               Dim ret As Boolean
               ret = mData.IsValid
               If Not ret Then
                   mErrorDescription = mData.Attributes(SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_INVALIDDETAIL)
                   IsValid = False
                   Exit Property
               End If
               If mData.EOF Then
                   IsValid = True
                   Exit Property
               End If
               IsValid = ret
           End Get
       End Property

       ''' <summary>
       ''' Bookmarks are mData's values and are passed both ways unchanged.
       ''' </summary>
       Private Property Bookmark() As Object Implements SAFTypeLib.ISAFObject.Bookmark
           Get
               Bookmark = mData.Bookmark
           End Get
           Set(ByVal Value As Object)
               mData.Bookmark = Value
           End Set
       End Property

       ''' <summary>
       ''' Some attributes are answered here instead of by mData; all other indexes fall through to
       ''' mData.
       ''' </summary>
       Private Property Attributes(ByVal index As SAFTypeLib.ISAFObjectAttributeEnum) As Object Implements SAFTypeLib.ISAFObject.Attributes
           Get
               Dim params As SAFParamsTypeLib.ISAFParams
               Dim values(,) As Object

               Select Case index
                   ' A new parameter object is built on each read. It names ID as the clustered
                   ' and primary key, plus one named single-column index each for IDDPINVENTORYB
                   ' and IDGRARTICLE, matching the UNIQUE fields in InitFields.
                   Case SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_INDEXES
                       params = mSAFConnect.Parent.newISAFParams
                       SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                       SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                       SAFServFunctions.ParamsValue(params, "I_DPInventoryBRow_IDDPINVENTORYB", "Field_1") = "IDDPINVENTORYB"
                       SAFServFunctions.ParamsValue(params, "I_DPInventoryBRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                       Attributes = params
                   Case SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_EXTRAMEMBERS
                       ' ReDim values(0, 2) gives one row with three columns: the member type, its
                       ' link column back to this row, and False. This is the same child
                       ' relationship as the DPINVENTORYBSERIES field.
                       ReDim values(0, 2)
                       values(0, 0) = "DPInventoryBSeries"
                       values(0, 1) = "IDDPINVENTORYBROW"
                       values(0, 2) = False
                       Attributes = values
                   Case SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_INVALIDDETAIL
                       ' Returns the text cached by IsValid, not mData's own attribute. It is an
                       ' empty string until a validation fails.
                       Attributes = mErrorDescription
                   ' RUNNING and WORKING always read False here, whatever state mData is in.
                   Case SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_RUNNING
                       Attributes = False
                   Case SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_WORKING
                       Attributes = False
                   Case SafConsts.SAFObjectAttributeEnumConsts.SAFObjectAttribute_CURRENTQUERYLEVEL
                       ' A fixed value, 107, returned without consulting mData.
                       Attributes = 107
                   Case Else
                       Attributes = mData.Attributes(index)
               End Select
           End Get
           Set(ByVal Value As Object)
               If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                   mData.Attributes(index) = Value
               Else
                   mData.let_Attributes(index, Value)
               End If
           End Set
       End Property

       ''' <summary>
       ''' Caller data kept on mData without interpretation.
       ''' </summary>
       Private Property Tag() As Object Implements SAFTypeLib.ISAFObject.Tag
           Get
               Tag = mData.Tag
           End Get
           Set(ByVal Value As Object)
               mData.Tag = Value
           End Set
       End Property

       ''' <summary>
       ''' The first assignment must pass a non-Nothing connection, because it creates mData from
       ''' it, sets mData's Parent to this wrapper and its SAFConnect to the same connection, and
       ''' then builds the schema. Later assignments replace mSAFConnect only; mData keeps the
       ''' connection it was first given and InitFields does not run again.
       ''' </summary>
       Private Property SAFConnect() As SAFTypeLib.ISAFConnect Implements SAFTypeLib.ISAFObject.SAFConnect
           Get
               SAFConnect = mSAFConnect
           End Get
           Set(ByVal Value As SAFTypeLib.ISAFConnect)
               mSAFConnect = Value
               If mData Is Nothing Then
                   mData = mSAFConnect.GetISAFObjectImpl()
                   mData.Parent = Me
                   mData.SAFConnect = mSAFConnect
                   InitFields()
               End If
           End Set
       End Property

       ''' <summary>
       ''' Only stored and returned here; it does not affect mData, whose Parent stays this wrapper.
       ''' </summary>
       Private Property Parent() As SAFTypeLib.ISAFObject Implements SAFTypeLib.ISAFObject.Parent
           Get
               Parent = mParent
           End Get
           Set(ByVal Value As SAFTypeLib.ISAFObject)
               mParent = Value
           End Set
       End Property


End Class

' Exposes a movement-row record as a COM-visible ISAFObject by handing nearly every interface
' member to an inner ISAFObject supplied by the connection. Assigning SAFConnect first creates
' that inner object, makes this class its parent and runs InitFields to define the columns, key,
' base query and links to related objects. Until SAFConnect has been assigned, mData is Nothing,
' so navigation, field access and Execute all depend on that call coming first. Only a few members
' add logic of their own: dotted field paths in Field, error capture in IsValid, and fixed key,
' index and child-table data in Attributes. Option Compare Text makes string comparisons here,
' such as Select Case on the command name, case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComVisible(True), _
ProgId("DPAMovementRow_NET.DPAMovementRow"), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject))> Public Class DPAMovementRow

	Implements SAFTypeLibNET.ISAFObject

	''' <summary>
	''' Connection given through the SAFConnect setter; it supplies the inner implementation object
	''' and every new params collection.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner implementation that holds the records, cursor, query and field definitions; nearly
	''' every ISAFObject member below returns its result.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Parent is only stored and returned here; it is not passed on to mData, whose own Parent is
	''' this object.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Set only by IsValid when the inner object reports a failure, and read back through
	''' Attributes(SAFErrorDescription); it stays at its last value until the next failed check.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' Every command name falls to Case Else, so whatever mData.Execute returns for the name is
	''' returned unchanged.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		Dim rowSet As Object

		' params is ByRef, so the collection created here is also handed back to the caller's
		' variable; when the caller passes its own params, pID is ignored even if it is not zero.
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			' A pID of 0 means no ID is given, so the new params stay empty; for example
			' Execute("X", Nothing, 42) sends params holding ID = 42.
			If (pID <> 0) Then
				ParamsValue(params, "ID") = pID
			End If
		End If

		Select Case name
			Case Else
				rowSet = mData.Execute(name, params)
		End Select

		ISAFObject_Execute = rowSet
	End Function

#Region "Fields"

	''' <summary>
	''' Rebuilds the inner object's schema from scratch; it runs once, when SAFConnect first creates
	''' mData, and the field order here is the order added to the collection.
	''' </summary>
	Private Sub InitFields()
		Dim Field As SAFTypeLibNET.ISAFField

		With mData.Fields
			' Clearing first means the definitions below are the whole schema, with nothing left
			' over from earlier definitions on the same mData.
			.Clear()

			'###-Field def
			Field = .newField
			With Field
				.Name = "ID"
				.FType = SAFTypeLibNET.SAFDataType.adInteger
				' ID is marked key, required and uniquely indexed, but it is not given
				' SAFFieldPersistStore, unlike the value columns below; SYS_FLAGS is the same.
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldIsKey) = True
				.Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexUnique
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "SYS_FLAGS"
				.FType = SAFTypeLibNET.SAFDataType.adBoolean
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				' The amount and balance columns use adCurrency and the quantity columns adBigInt;
				' each is marked PersistStore and none is required.
				.Name = "SALESAMOUNT"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "SALESAMOUNTBASE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "SALESAMOUNTREF"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "QIBALANCE"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "QFBALANCE"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "OUTQUANTITY"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "OUTAMOUNT"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "OUTAMOUNTBASE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "OUTAMOUNTREF"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "OUTALTQUANTITY"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "INQUANTITY"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "INAMOUNT"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "INAMOUNTBASE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "INAMOUNTREF"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "INALTQUANTITY"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "IBALANCE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "IBALANCEBASE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "IBALANCEREF"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "FBALANCE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "FBALANCEBASE"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "FBALANCEREF"
				.FType = SAFTypeLibNET.SAFDataType.adCurrency
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "ALTQIBALANCE"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "ALTQFBALANCE"
				.FType = SAFTypeLibNET.SAFDataType.adBigInt
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				' The four ID* foreign-key columns are required and persisted; each one feeds the
				' LinkProperty of the matching linked field defined further down.
				.Name = "IDDPAMOVEMENT"
				.FType = SAFTypeLibNET.SAFDataType.adInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
				' IDDPAMOVEMENT and IDGRARTICLE are set to no index here, yet
				' Attributes(SAFAttributesEx) reports an index on each of them.
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexNoIndex
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "IDSAFUSER"
				.FType = SAFTypeLibNET.SAFDataType.adInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "IDGRARTICLE"
				.FType = SAFTypeLibNET.SAFDataType.adInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexNoIndex
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "IDDRSTORE"
				.FType = SAFTypeLibNET.SAFDataType.adInteger
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRequired) = True
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldPersistStore) = True
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "DPAMOVEMENT"
				' An adIDispatch field stands for a linked object rather than a stored value;
				' LinkObject names the object to open and SAFLinkPrimary marks a single referenced
				' record.
				.FType = SAFTypeLibNET.SAFDataType.adIDispatch
				.LinkObject = "DPAMOVEMENT"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkPrimary
				' LinkProperty pairs the placeholder with columns: Name is the column on the
				' linked object and Value is this row's column whose value fills the query, so
				' here the parent's ID is matched to this row's IDDPAMOVEMENT.
				.LinkQuery = "ID=<?>"

				With .LinkProperty
					.Name = "ID"
					.Value = "IDDPAMOVEMENT"
				End With
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "DPAMOVEMENTAMOUNT"
				.FType = SAFTypeLibNET.SAFDataType.adIDispatch
				.LinkObject = "DPAMOVEMENTAMOUNT"
				' These two child links combine the Clustered and RecordSet flags with Or and work
				' the other way round: the children's IDDPAMOVEMENTROW is matched to this row's
				' ID, the same pairing that Attributes(SAFSubRecordsList) lists.
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkClustered Or SAFTypeLibNET.LinkAttributeEnum.SAFLinkRecordSet
				.LinkQuery = "IDDPAMOVEMENTROW=<?>"

				With .LinkProperty
					.Name = "IDDPAMOVEMENTROW"
					.Value = "ID"
				End With
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "DPAMOVEMENTSERIES"
				.FType = SAFTypeLibNET.SAFDataType.adIDispatch
				.LinkObject = "DPAMOVEMENTSERIES"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkClustered Or SAFTypeLibNET.LinkAttributeEnum.SAFLinkRecordSet
				.LinkQuery = "IDDPAMOVEMENTROW=<?>"

				With .LinkProperty
					.Name = "IDDPAMOVEMENTROW"
					.Value = "ID"
				End With
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "SAFUSER"
				.FType = SAFTypeLibNET.SAFDataType.adIDispatch
				.LinkObject = "SAFUSER"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkPrimary
				.LinkQuery = "ID=<?>"

				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFUSER"
				End With
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "GRARTICLE"
				.FType = SAFTypeLibNET.SAFDataType.adIDispatch
				.LinkObject = "GRARTICLE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkPrimary
				.LinkQuery = "ID=<?>"

				With .LinkProperty
					.Name = "ID"
					.Value = "IDGRARTICLE"
				End With
			End With
			.Add(Field)

			'###-Field def
			Field = .newField
			With Field
				.Name = "DRSTORE"
				.FType = SAFTypeLibNET.SAFDataType.adIDispatch
				.LinkObject = "DRSTORE"
				.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkPrimary
				.LinkQuery = "ID=<?>"

				With .LinkProperty
					.Name = "ID"
					.Value = "IDDRSTORE"
				End With
			End With
			.Add(Field)

			' Default query for the inner object; callers can replace it through the Query
			' property before Requery.
			mData.Query = "SELECT * FROM DPAMOVEMENTROW"

		End With

	End Sub

#End Region

#Region "ISAFObject"

	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			' Fixed type name for this object, independent of the COM ProgId.
			ISAFObject_SAFType = "DPAMovementRow"
		End Get
	End Property

	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init
	End Function

	''' <summary>
	''' AddNew and Update copy the inner result into rc before returning it; no extra checks are
	''' made on the new or changed row.
	''' </summary>
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Dim rc As Boolean

		rc = mData.AddNew

		ISAFObject_AddNew = rc
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Dim rc As Boolean

		rc = mData.Update

		ISAFObject_Update = rc
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function

	''' <summary>
	''' off and start go to mData unchanged, so the meaning of the offset and of a Nothing start
	''' point is whatever the inner object defines.
	''' </summary>
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function

	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property

	''' <summary>
	''' The defaults shown here (memberQuery True, deep and localQuery False) are the values mData
	''' receives when the caller omits them.
	''' </summary>
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionNext) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	''' <summary>
	''' The defaults rows = -1, start and fields = Nothing, and includeBookmarks = True are passed
	''' on as is.
	''' </summary>
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' Reading a field is a plain delegation; writing supports a dotted path into a linked object
	''' as well as plain names.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object values other than strings skip the path parsing below and go to mData under
			' pIndex exactly as given.
			If IsReference(Value) Then
				If Not TypeOf Value Is String Then
					mData.Field(pIndex) = Value
					Exit Property
				End If
			End If

			' The path is split at the first dot only: for "SAFUSER.ID" i is 8, so Left$ gives
			' "SAFUSER" and Mid$ from position 9 gives "ID"; with a second dot, the rest such as
			' "B.C" is handed to the linked object, which parses it the same way.
			If InStr(1, pIndex, ".") > 0 Then
				' These flags are switched on in mData before the linked field is read, so that
				' reading the link field returns an object for the value to be written into.
				mData.Attributes(SAFLinkedObjectAttributeEnum.SAFUseRefObject Or SAFLinkedObjectAttributeEnum.SAFUseObjectFields Or SAFLinkedObjectAttributeEnum.SAFCreateUnexiting) = True
				Dim i As Integer = InStr(1, pIndex, ".")
				Dim linkedObject As SAFTypeLibNET.ISAFObject
				linkedObject = mData.Field(Left$(pIndex, i - 1))
				linkedObject.Field(Mid$(pIndex, i + 1)) = Value
			Else
				mData.Field(pIndex) = Value
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property

	''' <summary>
	''' On failure the inner object's error text is copied to mErrorDescription so
	''' Attributes(SAFErrorDescription) can report it; after a successful check both branches below
	''' return True.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim vRC As Boolean

			vRC = mData.IsValid
			If vRC = False Then
				mErrorDescription = mData.Attributes(SAFLinkedObjectAttributeEnum.SAFErrorDescription)
				ISAFObject_IsValid = False
				Exit Property
			End If

			If mData.EOF Then
				ISAFObject_IsValid = True
			Else
				ISAFObject_IsValid = vRC
			End If
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	''' <summary>
	''' A few attributes are answered here with fixed data describing this table; any other index is
	''' read from mData.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get

			Select Case index
				' Builds a new params set each time, naming ID as clustered and primary key and
				' one index per foreign key, each with a single field under the "Field_1" entry.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributesEx
					Dim params As ISAFParams
					params = mSAFConnect.Parent.newISAFParams
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_DPAMovementRow_IDDPAMOVEMENT", "Field_1") = "IDDPAMOVEMENT"
					ParamsValue(params, "I_DPAMovementRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
					ISAFObject_Attributes = params

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFSubRecordsList
					' ReDim(1, 2) gives a 2 by 3 array: each row holds a child object name, its
					' column that refers to this row's ID, and False.
					Dim iArray(,) As Object
					ReDim iArray(1, 2)
					iArray(0, 0) = "DPAMovementAmount" : iArray(0, 1) = "IDDPAMOVEMENTROW" : iArray(0, 2) = False
					iArray(1, 0) = "DPAMovementSeries" : iArray(1, 1) = "IDDPAMOVEMENTROW" : iArray(1, 2) = False
					ISAFObject_Attributes = iArray

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
					ISAFObject_Attributes = mErrorDescription

				' These two always read False from this object, even after the Field setter has
				' switched the matching flags on in mData.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFCreateUnexiting
					ISAFObject_Attributes = False

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFUseRefObject
					ISAFObject_Attributes = False

				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFFieldList
					ISAFObject_Attributes = 113

				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
			End Select


		End Get
		Set(ByVal Value As Object)
			' Both branches write the value to mData under the same index, so string and object
			' values are stored the same way.
			If IsReference(Value) Then
				If Not TypeOf Value Is String Then
					mData.Attributes(index) = Value
					Exit Property
				End If
			End If

			mData.Attributes(index) = Value
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal vNewValue As SAFTypeLibNET.ISAFConnect)
			' Only the first assignment creates mData and runs InitFields; a later assignment
			' replaces mSAFConnect but leaves mData and the connection it was given unchanged.
			mSAFConnect = vNewValue
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object's Parent is set to this wrapper before InitFields runs, so the
				' object and its fields report this object as their owner.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal vNewValue As SAFTypeLibNET.ISAFObject)
			' Stored only; nothing here checks the value or passes it to mData.
			mParent = vNewValue
		End Set
	End Property

#End Region


End Class

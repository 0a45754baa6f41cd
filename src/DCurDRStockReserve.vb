' Wraps a generic data object, obtained from the connection, as the COM-visible record type for
' the DCURDRSTOCKRESERVE table. Nearly every interface member forwards to that inner object.
' Setting SAFConnect must come first: it creates the inner object once and gives it the field
' layout and base query. The class adds its own handling in only a few places: a view-refresh step
' in UpdateTableStruc, dotted field paths in the Field setter, the index layout returned for
' JoinStruc, and error capture in IsValid. Text comparison makes the name checks in Execute and
' the "Update_View" test case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ProgId("DCurDRStockReserve_NET.DCurDRStockReserve"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class DCurDRStockReserve
Implements ISAFObject

    ''' <summary>
    ''' Connection that supplies the inner data object and runs SQL and options; every member that
    ''' uses it needs SAFConnect to have been set first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds records, fields and navigation. It stays Nothing until
    ''' SAFConnect is set, so any earlier call fails on it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent only; nothing else in the class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only by IsValid when validation fails and returned by the ErrorDescription attribute;
    ''' it stays empty until then and is not cleared when a later check passes.
    ''' </summary>
    Private mErrorDescription As String = ""

	''' <summary>
	''' Rebuilds the schema from scratch by clearing the inner field list first, so calling it again
	''' does not leave duplicates. The secondary indexes declared here on IDDRSTOCKRESERVE and
	''' IDDRSTORE must match those reported for JoinStruc in Attributes.
	''' </summary>
	Private Sub InitFields()
		Dim fs As ISAFFields
		Dim f As ISAFField

		fs = mData.Fields
		fs.Clear()

		f = fs.newField()
		With f
	        .Name = "ID"
	        .FType = SAFDataType.FTypeInteger
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeKey) = True
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeRequired) = True
	        .IndexType = IndexTypeEnum.IndexTypePrimaryKey
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "SYS_FLAGS"
	        .FType = SAFDataType.FTypeLong
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeRequired) = True
        End With
        fs.Add(f)

        f = fs.newField()
		With f
	        .Name = "RQUANTITY"
	        .FType = SAFDataType.FTypeCurrency
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeComputed) = True
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "RALTQUANTITY"
	        .FType = SAFDataType.FTypeCurrency
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeComputed) = True
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "QUANTITY"
	        .FType = SAFDataType.FTypeCurrency
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeComputed) = True
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "PQUANTITY"
	        .FType = SAFDataType.FTypeCurrency
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeComputed) = True
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "PALTQUANTITY"
	        .FType = SAFDataType.FTypeCurrency
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeComputed) = True
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "ALTQUANTITY"
	        .FType = SAFDataType.FTypeCurrency
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeComputed) = True
		End With
		fs.Add(f)

		' The three integer foreign keys below are required and not null; each one feeds the
		' matching object field declared after it.
		f = fs.newField()
		With f
	        .Name = "IDDRSTOCKRESERVE"
	        .FType = SAFDataType.FTypeInteger
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeRequired) = True
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeNotNull) = True
	        .IndexType = IndexTypeEnum.IndexTypePrimary
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "IDDRSTORE"
	        .FType = SAFDataType.FTypeInteger
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeRequired) = True
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeNotNull) = True
	        .IndexType = IndexTypeEnum.IndexTypePrimary
		End With
		fs.Add(f)

		f = fs.newField()
		With f
	        .Name = "IDGRARTICLE"
	        .FType = SAFDataType.FTypeInteger
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeRequired) = True
	        .Attributes(ISAFFieldAttributeEnum.FieldAttributeNotNull) = True
		End With
		fs.Add(f)

		' Object field linked to the DRSTOCKRESERVE record whose ID equals this row's
		' IDDRSTOCKRESERVE; the link is flagged to enforce integrity. DRSTORE and GRARTICLE follow
		' the same pattern with their own key fields.
		f = fs.newField()
        With f
            .Name = "DRSTOCKRESERVE"
            .FType = SAFDataType.FTypeObject
			.LinkObject = "DRSTOCKRESERVE"
            .LinkAttributes = LinkAttributeEnum.LinkAttributeEnforceIntegrity
            .LinkQuery = "ID=<?>"
            With .LinkProperty
              .Name = "ID"
              .Value = "IDDRSTOCKRESERVE"
            End With
        End With
        fs.Add(f)

		f = fs.newField()
        With f
            .Name = "DRSTORE"
            .FType = SAFDataType.FTypeObject
			.LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.LinkAttributeEnforceIntegrity
            .LinkQuery = "ID=<?>"
            With .LinkProperty
              .Name = "ID"
              .Value = "IDDRSTORE"
            End With
        End With
        fs.Add(f)

		f = fs.newField()
        With f
            .Name = "GRARTICLE"
            .FType = SAFDataType.FTypeObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.LinkAttributeEnforceIntegrity
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        fs.Add(f)

		mData.Query = "SELECT * FROM DCURDRSTOCKRESERVE"

	End Sub

	''' <summary>
	''' Always returns Nothing. It first lets the inner object run its own structure update. The
	''' balance rebuild then runs only for a view database when the Action parameter is
	''' "Update_View". Because And does not short-circuit, the Action parameter is converted to a
	''' string even when the database is not a view.
	''' </summary>
	Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
		Dim tmpValue As Integer
		UpdateTableStruc = Nothing
		mData.Execute("UpdateTableStruc", pParams, 0)
		If (mSAFConnect.DBType = DBTypeEnum.DBTypeVIEW And CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View") Then
			' A stored value of 0 skips the rebuild. Any nonzero value below 38728, for example
			' 100, truncates DCurBalanceStore and then re-runs Update_DCurBalance on the
			' connection. Values of 38728 or more skip it.
			tmpValue = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False))
  			If (tmpValue <> 0 And tmpValue < 38728) Then
    			mSAFConnect.ExecuteSQL("TRUNCATE TABLE DCurBalanceStore", SQLExecuteEnum.SQLExecuteNoRecords)
    			mSAFConnect.Execute("Update_DCurBalance", Nothing)
			End If
		End If
	End Function

    ''' <summary>
    ''' Routes by name: only "UpdateTableStruc" is handled here, and every other name goes to the
    ''' inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When no params are passed, fresh ones are created. A nonzero pID, for example 42, is
        ' written as "ID" in section "1". A pID of 0 leaves the params empty.
        If IsNothing(params) Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "UpdateTableStruc"
                ISAFObject_Execute = UpdateTableStruc(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function

	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "DCurDRStockReserve"
		End Get
	End Property

	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew
	End Function

	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		ISAFObject_Update = mData.Update
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function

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

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery( memberQuery,  deep,  localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FindDirectionNext) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' The getter reads straight from the inner object. The setter handles a dotted name by
	''' splitting it at the first dot.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Objects other than strings are assigned directly under the full name, even when the
			' name contains a dot.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				' For "DRSTORE.NAME" the dot is at position 8, so the linked field "DRSTORE" is
				' fetched and "NAME" is set on it. ForceSetting is switched on first and is left
				' on afterwards.
				If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
					mData.Attributes(ISAFObjectAttributeEnum.ObjectAttributeForceSetting) = True
					Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
					Dim tmpo As ISAFObject = mData.Field(Left(pIndex, pos - 1))
					tmpo.Field(Mid(pIndex, pos + 1)) = Value
				Else
					mData.Field(pIndex) = Value
				End If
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
	''' Returns False only when the inner object reports invalid, and in that case first copies the
	''' inner error text into mErrorDescription. At EOF it returns True, and otherwise it returns
	''' the inner result, which is then True.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			Dim b As Boolean = mData.IsValid
			If Not b Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ObjectAttributeErrorDescription))
				Return False
			End If
			If mData.EOF Then
				Return True
			End If
			Return b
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
	''' The getter answers four attributes locally and forwards all others to the inner object.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
			' Builds a new parameter set on each read that describes the table layout: clustered
			' on IDGRArticle, primary key ID, and one single-field index each on IDDRSTOCKRESERVE
			' and IDDRSTORE.
			Case ISAFObjectAttributeEnum.ObjectAttributeJoinStruc
				Dim sp As ISAFParams = mSAFConnect.Parent.newISAFParams
				SAFServFunctions.ParamsValue(sp, "Clustered") = "IDGRArticle"
				SAFServFunctions.ParamsValue(sp, "Primary") = "ID"
				SAFServFunctions.ParamsValue(sp, "I_DCurDRStockReserve_IDDRSTOCKRESERVE", "Field_1") = "IDDRSTOCKRESERVE"
				SAFServFunctions.ParamsValue(sp, "I_DCurDRStockReserve_IDDRSTORE", "Field_1") = "IDDRSTORE"
				ISAFObject_Attributes = sp
			' Returns the text captured by IsValid, not the inner object's own current value.
			Case ISAFObjectAttributeEnum.ObjectAttributeErrorDescription
				ISAFObject_Attributes = mErrorDescription
			' Both changing flags are fixed at False here and never forwarded.
			Case ISAFObjectAttributeEnum.ObjectAttributeChangingEF
				ISAFObject_Attributes = False
			Case ISAFObjectAttributeEnum.ObjectAttributeChangingFF
				ISAFObject_Attributes = False
			Case Else
				ISAFObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.Attributes(index) = Value
			End If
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

	''' <summary>
	''' The getter returns whatever was last assigned, which may be Nothing before setup.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			' Only the first assignment creates the inner object, makes this wrapper its parent,
			' and builds the fields. Later assignments replace mSAFConnect but leave the inner
			' object on the connection it got first.
			mSAFConnect = Value
			If (mData Is Nothing) Then
				mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Holds the parent reference only; assigning it does not pass it on to the inner object, whose
	''' parent stays this wrapper.
	''' </summary>
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property

End Class

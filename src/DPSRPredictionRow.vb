' Exposes one record type to COM clients through ISAFObject by passing nearly every member through
' to an inner ISAFObject that the connection supplies. Setting SAFConnect must come first: the
' first assignment fetches the inner object, points it back at this wrapper, and builds the field
' list and base query. Until then, every member that uses the inner object hits a null reference.
' Execute, Field, Attributes and IsValid add behaviour on top of the pass-through: default params,
' dotted-name routing to linked objects, fixed index metadata with a clean state, and caching of
' the inner error text that Attributes later returns.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' ClassInterfaceType.None stops .NET from generating a class interface, so COM clients that create
''' the object by ProgId see ISAFObject as the default interface and reach every member through it.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("DPSRPredictionRow_NET.DPSRPredictionRow"), ComDefaultInterface(GetType(ISAFObject))> _
Public Class DPSRPredictionRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection that supplies both the params factory used by Execute and Attributes and the
    ''' inner object; it is assigned only through the SAFConnect setter.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the fields, rows and cursor for every pass-through member. It stays
    ''' Nothing until SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored only so the Parent property can return it; no other member here reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner check fails and returned by
    ''' Attributes(sCls_ErrorDescription). It starts empty and keeps the last failure text after
    ''' later successful checks.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When no params come in, a fresh set is built from the connection. Because params is ByRef,
    ''' the caller gets that set back. For example, Execute("x", , 7) passes a new set whose ID
    ''' entry is 7, while pID 0 passes an empty set.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' Zero means no ID was given, so no ID entry is written and the created set stays
            ' empty.
            If Not pID = 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case Else
        End Select
        ' Every command name, known or not, reaches the inner object together with whichever
        ' params set is now in hand.
        Return mData.Execute(name:=name, params:=params)
    End Function

    ''' <summary>
    ''' Rebuilds the inner field list from scratch: the ID key, SYS_FLAGS, the read-only currency
    ''' quantities and balances, four numeric reference keys, and then four object fields that link
    ''' to parent records through those keys. It runs only from the SAFConnect setter, right after
    ''' the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField
        With mData.Fields
            ' Clearing first means a rebuild replaces the schema instead of appending duplicates
            ' of every field.
            .Clear()
            ' Each field comes from the collection's newField factory and is configured before
            ' Add. Reusing the one variable is fine because each Add receives the object created
            ' just before it.
            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFDataType.sCls_Numeric
                ' ID is key, not-null and primary. The Attributes(sCls_Param) metadata names the
                ' same column as Clustered and Primary, so the two must change together.
                .Attributes(ISAFFieldAttributeEnum.sCls_Key) = True
                .Attributes(ISAFFieldAttributeEnum.sCls_NotNull) = True
                .IndexType = IndexTypeEnum.sCls_Primary
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sCls_Bool
                .Attributes(ISAFFieldAttributeEnum.sCls_NotNull) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "RQIOUT"
                .FType = SAFDataType.sCls_Curr
                ' The quantity and balance columns from here to ALTQFBALANCE are read-only
                ' currency values. This class never writes them; they arrive only through the
                ' query.
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ROUTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ROUTALTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "RALTQIOUT"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "QIBALANCE"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "QFBALANCE"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "PQIOUT"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "PQIIN"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "POUTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "POUTALTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "PINQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "PINALTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "PALTQIOUT"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "PALTQIIN"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "OUTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "OUTALTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "INQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "INALTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "BQIOUT"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "BOUTQUANTITY"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ALTQIBALANCE"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "ALTQFBALANCE"
                .FType = SAFDataType.sCls_Curr
                .Attributes(ISAFFieldAttributeEnum.sCls_ReadOnly) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDDPSRPREDICTION"
                .FType = SAFDataType.sCls_Numeric
                .Attributes(ISAFFieldAttributeEnum.sCls_NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sCls_Unique) = True
                ' IDDPSRPREDICTION is the only other indexed column. Its index name and Field_1
                ' entry are reported in Attributes(sCls_Param) and must be kept in step with this
                ' definition.
                .IndexType = IndexTypeEnum.sCls_Index
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.sCls_Numeric
                ' The user, article and store keys carry NotNull and Unique but no IndexType, so
                ' they get no index entry in the Attributes metadata.
                .Attributes(ISAFFieldAttributeEnum.sCls_NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sCls_Unique) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.sCls_Numeric
                .Attributes(ISAFFieldAttributeEnum.sCls_NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sCls_Unique) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.sCls_Numeric
                .Attributes(ISAFFieldAttributeEnum.sCls_NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.sCls_Unique) = True
            End With
            .Add(newField)
            newField = .newField

            With newField
                .Name = "DPSRPREDICTION"
                ' Object field that links to a parent record. LinkObject names the target type,
                ' and LinkProperty pairs the target's ID with this row's IDDPSRPREDICTION column,
                ' tying the link to the numeric key defined above.
                .FType = SAFDataType.sCls_Object
                .LinkObject = "DPSRPREDICTION"
                .LinkAttributes = LinkAttributeEnum.sCls_Parent
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDPSRPREDICTION"
                End With
            End With
            .Add(newField)
            newField = .newField

            With newField
                ' The remaining three links follow the same pattern, each pairing the target's ID
                ' with its own numeric key column (IDSAFUSER, IDGRARTICLE, IDDRSTORE).
                .Name = "SAFUSER"
                .FType = SAFDataType.sCls_Object
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.sCls_Parent
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(newField)
            newField = .newField

            With newField
                .Name = "GRARTICLE"
                .FType = SAFDataType.sCls_Object
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.sCls_Parent
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(newField)
            newField = .newField

            With newField
                .Name = "DRSTORE"
                .FType = SAFDataType.sCls_Object
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.sCls_Parent
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(newField)
        End With
        ' Base query, set once the fields exist. The Query property can replace it later without
        ' touching the field list.
        mData.Query = "SELECT * FROM DPSRPREDICTIONROW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name reported to callers, independent of the COM ProgId.
            Return "DPSRPredictionRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Needs SAFConnect to have been set, since mData is created there.
        Return mData.Init()
    End Function

    ''' <summary>
    ''' AddNew, Update, CancelUpdate and Delete below return the inner result unchanged; no
    ''' validation or bookkeeping is added here.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim ret As Boolean = mData.AddNew()
        Return ret
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim ret As Boolean
        ret = mData.Update()
        Return ret
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation passes straight through, so the cursor lives only in the inner object and BOF,
    ''' EOF, Bookmark and Field all read that same position.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The flags reach the inner Requery unchanged, including the defaults memberQuery True,
        ' deep False and localQuery False.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sCls_Next) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' Arguments are forwarded as given, including the default rows value of -1.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner default property. Writes pick one of three paths depending on
    ''' the value's kind and the shape of the name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is also True for String, so the second test sends strings down the value
            ' paths. Only real object references take this branch, even with a dotted name.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Marks the inner object with ChangeParent before the linked object is even
                ' fetched. This happens whether or not the lookup and assignment that follow
                ' succeed.
                mData.let_Attributes(ISAFObjectAttributeEnum.sCls_ChangeParent, True)
                ' The name is split at its first dot. For "SAFUSER.NAME", i is 8, Left gives
                ' "SAFUSER" and Mid gives "NAME". A name such as "A.B.C" hands "B.C" on to the
                ' object in field A.
                Dim i As Integer = InStr(1, pIndex, ".")
                ' The field before the dot must hold an ISAFObject; otherwise CType throws an
                ' InvalidCastException.
                Dim obj As ISAFObject = CType(mData(Left(pIndex, i - 1)), ISAFObject)
                obj(Mid(pIndex, i + 1)) = value
            Else
                ' Plain names with value-type or string values go through the inner let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order() = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter()
        End Get
        Set(ByVal value As String)
            mData.Filter() = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query()
        End Get
        Set(ByVal value As String)
            mData.Query() = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' On failure the inner error text is copied into mErrorDescription so Attributes can
            ' return it. After a success the result is True whether or not the cursor is at EOF.
            Dim res As Boolean = mData.IsValid
            If Not res Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.sCls_ErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            Return res
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property

    ''' <summary>
    ''' sCls_Param builds index metadata on each call: ID as clustered and primary, plus a named
    ''' index on IDDPSRPREDICTION. IsDirty and IsNew always report False whatever the inner state.
    ''' Every other attribute is read from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.sCls_Param
                    ' A new params set is created on every read, so callers never share one
                    ' instance.
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_DPSRPredictionRow_IDDPSRPREDICTION", "Field_1") = "IDDPSRPREDICTION"
                    Return params
                Case ISAFObjectAttributeEnum.sCls_ErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.sCls_IsDirty
                    Return False
                Case ISAFObjectAttributeEnum.sCls_IsNew
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: object references other than strings are assigned
            ' directly, and everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored connection even before any inner object exists.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates the inner object. A later assignment replaces
            ' mSAFConnect here, but the inner object keeps the first connection and the fields are
            ' not rebuilt. A first value of Nothing throws at GetISAFObjectImpl.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object is linked back to this wrapper and given the connection before
                ' InitFields runs, so the field setup works on a fully wired object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain storage, kept apart from the inner object's Parent, which always points at this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class

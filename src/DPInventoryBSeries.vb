' Defines a COM-visible business object for the DPINVENTORYBSERIES table, implementing ISAFObject
' by delegating nearly every member to an inner generic object. Assigning SAFConnect creates that
' inner object once, makes this wrapper its parent, and builds its field schema and base query.
' Because of this, SAFConnect must be assigned before any other member is used, since most of them
' dereference mData or mSAFConnect. Most members forward unchanged; the exceptions are Execute,
' which supplies default params, the Field setter, which resolves dotted names, IsValid, which
' records error text, and Attributes, which answers several keys locally.
Option Compare Text
Option Explicit On
Option Infer Off

Imports System
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None suppresses an automatic class interface, so COM clients that create this
''' ProgId reach the object only through ISAFObject; that is why every member can be Private yet
''' still callable.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ProgId("DPInventoryBSeries_NET.DPInventoryBSeries")> _
<ComVisible(True), ComDefaultInterface(GetType(ISAFObject))> _
Public Class DPInventoryBSeries
    Implements ISAFObject


    ''' <summary>
    ''' Set only by the SAFConnect setter, and used to create parameter collections in Execute and
    ''' Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner implementation that does the real work; it is Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by Parent but never handed to mData, whose Parent is this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Written only when IsValid fails and read back through Attributes(Object_ErrorDescription);
    ''' it is never cleared, so after a later successful validation it still holds the last failure
    ''' text.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' When the caller passes no params, a new collection is created, and because params is ByRef
    ''' the caller receives it. A nonzero pID is stored under "ID" with key "1", for example
    ''' Execute("X", Nothing, 42). If params is supplied, pID is ignored. Every name is then
    ''' forwarded to mData.
    ''' </summary>
    Private Function mData_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
        End Select
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clear makes the schema rebuild from scratch; fields are added in this fixed order and the
    ''' query is set last. It runs only once, from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim p_Field As ISAFField

            ' ID is the only field flagged visible and the only one with a primary index; the
            ' three index entries in Attributes(Object_ClusterInfo) also name it as clustered and
            ' primary.
            p_Field = .newField
            With p_Field
                .Name = "ID"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.Field_Visible) = True
                .Attributes(ISAFFieldAttributeEnum.Field_KeyProperty) = True
                .IndexType = IndexTypeEnum.Index_Primary
            End With
            .Add(p_Field)

            ' SYS_FLAGS is a key property but carries no Field_Update flag, unlike the data
            ' columns that follow.
            p_Field = .newField
            With p_Field
                .Name = "SYS_FLAGS"
                .FType = 3
                .Attributes(ISAFFieldAttributeEnum.Field_KeyProperty) = True
            End With
            .Add(p_Field)

            ' Every data column from here through ALTQUANTITY is flagged Field_Update, so all of
            ' them take part in updates.
            p_Field = .newField
            With p_Field
                .Name = "TOTALQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "TOTALALTQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            ' SERIALNO is the only field marked required and the only one given an explicit size,
            ' 127.
            p_Field = .newField
            With p_Field
                .Name = "SERIALNO"
                .FType = 10
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.Field_Required) = True
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "RESERVEDQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "RALTQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "QUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "PRERESERVEDQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "PALTQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "LASTMOVEMENTDATE"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "ALTQUANTITY"
                .FType = 20
                .Attributes(ISAFFieldAttributeEnum.Field_Update) = True
            End With
            .Add(p_Field)


            ' Each of these three foreign-key columns gets a secondary index whose name appears in
            ' Attributes(Object_ClusterInfo), and each is referenced by name from a link field
            ' below. Renaming one means changing both of those places.
            p_Field = .newField
            With p_Field
                .Name = "IDDPINVENTORYBROW"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.Field_KeyProperty) = True
                .Attributes(ISAFFieldAttributeEnum.Field_ForeignKey) = True
                .IndexType = IndexTypeEnum.Index_Secundary
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "IDDPINVENTORYB"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.Field_KeyProperty) = True
                .Attributes(ISAFFieldAttributeEnum.Field_ForeignKey) = True
                .IndexType = IndexTypeEnum.Index_Secundary
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "IDDRSTOCKRESERVE"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.Field_KeyProperty) = True
                .Attributes(ISAFFieldAttributeEnum.Field_ForeignKey) = True
                .IndexType = IndexTypeEnum.Index_Secundary
            End With
            .Add(p_Field)

            ' Each link field names a target object and ties that object's ID to a local
            ' foreign-key column through LinkProperty.Value. Link_IgnoredForUpdate is set on all
            ' three link fields.
            p_Field = .newField
            With p_Field
                .Name = "DPINVENTORYBROW"
                .FType = 1000
                .LinkObject = "DPINVENTORYBROW"
                .LinkAttributes = LinkAttributeEnum.Link_IgnoredForUpdate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDPINVENTORYBROW"
                End With
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "DPINVENTORYB"
                .FType = 1000
                .LinkObject = "DPINVENTORYB"
                .LinkAttributes = LinkAttributeEnum.Link_IgnoredForUpdate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDPINVENTORYB"
                End With
            End With
            .Add(p_Field)

            p_Field = .newField
            With p_Field
                .Name = "DRSTOCKRESERVE"
                .FType = 1000
                .LinkObject = "DRSTOCKRESERVE"
                .LinkAttributes = LinkAttributeEnum.Link_IgnoredForUpdate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTOCKRESERVE"
                End With
            End With
            .Add(p_Field)


        End With
        ' Field names defined above must match columns returned by this query, which selects every
        ' column of the table.
        mData.Query = "SELECT * FROM DPINVENTORYBSERIES"

    End Sub


    ''' <summary>
    ''' Returns a constant type name; it does not depend on the connection or the inner object.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "DPInventoryBSeries"
        End Get
    End Property

    ''' <summary>
    ''' This and the following record and navigation members return mData's result unchanged. They
    ''' throw a NullReferenceException if called before SAFConnect has been assigned.
    ''' </summary>
    Private Function mData_Init() As Boolean Implements ISAFObject.Init
        mData_Init = mData.Init
    End Function

    Private Function mData_AddNew() As Boolean Implements ISAFObject.AddNew
        mData_AddNew = mData.AddNew
    End Function

    Private Function mData_Update() As Boolean Implements ISAFObject.Update
        mData_Update = mData.Update
    End Function

    Private Function mData_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        mData_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function mData_Delete() As Boolean Implements ISAFObject.Delete
        mData_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The offset and the optional start bookmark pass through untouched; this wrapper does no
    ''' range checking.
    ''' </summary>
    Private Function mData_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        mData_Move = mData.Move(off, start)
    End Function

    Private Function mData_FirstRec() As Boolean Implements ISAFObject.FirstRec
        mData_FirstRec = mData.FirstRec
    End Function

    Private Function mData_LastRec() As Boolean Implements ISAFObject.LastRec
        mData_LastRec = mData.LastRec
    End Function

    Private Function mData_PrevRec() As Boolean Implements ISAFObject.PrevRec
        mData_PrevRec = mData.PrevRec
    End Function

    Private Function mData_NextRec() As Boolean Implements ISAFObject.NextRec
        mData_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property mData_Count As Integer Implements ISAFObject.Count
        Get
            mData_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults here (memberQuery True, deep False, localQuery False) are what callers get when
    ''' they omit the arguments, whatever the inner object's own defaults are.
    ''' </summary>
    Private Function mData_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        mData_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function mData_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.Find_First) As Boolean Implements ISAFObject.Find
        mData_Find = mData.Find(vFind, direction)
    End Function

    Private Function mData_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        mData_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property mData_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            mData_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 is the default passed on when the caller gives no count.
    ''' </summary>
    Private Function mData_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        mData_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property mData_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            mData_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter passes any name, dotted or not, straight to mData.
    ''' </summary>
    Private Property mData_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            mData_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            Dim pos As Integer
            ' IsReference is also True for strings, so strings are excluded explicitly and
            ' assigned by value. Only true object references are assigned through the property Set
            ' path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name is split at its first dot. For "DPINVENTORYB.QUANTITY" the dot is
                ' at position 13, so Left gives "DPINVENTORYB", which is read as a sub-object. Mid
                ' from position 14 gives "QUANTITY", which is set on that sub-object. This object
                ' is marked Modified before the sub-object is looked up.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.Object_Modified, True)
                    pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim m_mDataObject As ISAFObject
                    m_mDataObject = mData.Field(Left(pIndex, pos - 1))
                    m_mDataObject.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    ' A plain name with a scalar or string value goes through let_Field.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property


    Private Property mData_Order As String Implements ISAFObject.Order
        Get
            mData_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property mData_Filter As String Implements ISAFObject.Filter
        Get
            mData_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property mData_Query As String Implements ISAFObject.Query
        Get
            mData_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property mData_BOF As Boolean Implements ISAFObject.BOF
        Get
            mData_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property mData_EOF As Boolean Implements ISAFObject.EOF
        Get
            mData_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' A failed inner validation copies the inner error description into mErrorDescription so
    ''' Attributes can report it. A record set at EOF that passes the first check counts as valid.
    ''' </summary>
    Private ReadOnly Property mData_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.Object_ErrorDescription))
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return mData.IsValid
        End Get
    End Property

    Private Property mData_BookMark As Object Implements ISAFObject.BookMark
        Get
            mData_BookMark = mData.BookMark
        End Get
        Set(ByVal Value As Object)
            mData.BookMark = Value
        End Set
    End Property

    ''' <summary>
    ''' Several keys are answered locally. OptimisticLock and QuerySync always read as False, even
    ''' after a value has been set through the setter, which still forwards to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            Select Case index
                ' A new params collection is built on every read. It names ID as clustered and
                ' primary, and lists one index per foreign-key column under its own name with
                ' Field_1 set to that column.
                Case ISAFObjectAttributeEnum.Object_ClusterInfo
                    lParams = mSAFConnect.Parent.NewISAFParams
                    SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "I_DPInventoryBSeries_IDDPINVENTORYBRO", "Field_1") = "IDDPINVENTORYBROW"
                    SAFServFunctions.ParamsValue(lParams, "I_DPInventoryBSeries_IDDPINVENTORYB", "Field_1") = "IDDPINVENTORYB"
                    SAFServFunctions.ParamsValue(lParams, "I_DPInventoryBSeries_IDDRSTOCKRESERVE", "Field_1") = "IDDRSTOCKRESERVE"
                    Return lParams
                ' Returns the text captured by IsValid, not the inner object's current error
                ' description.
                Case ISAFObjectAttributeEnum.Object_ErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.Object_OptimisticLock
                    Return False
                Case ISAFObjectAttributeEnum.Object_QuerySync
                    Return False
                Case ISAFObjectAttributeEnum.Object_SAFSuperType
                    ' Returns a fixed constant regardless of the inner object's own value.
                    Return 109
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' The same reference-versus-value split as the Field setter: non-string objects are
            ' assigned by reference, and everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property mData_Tag As Object Implements ISAFObject.Tag
        Get
            mData_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the wrapper's own copy of the connection.
    ''' </summary>
    Private Property mData_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            mData_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Only the first assignment creates mData, gives it this wrapper as its parent, passes
            ' it the connection and builds the schema. Later assignments replace only mSAFConnect,
            ' which Execute and Attributes use, while mData keeps the connection it received
            ' first.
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
    ''' The value is kept only here; setting it has no effect on mData's parent.
    ''' </summary>
    Private Property mData_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            mData_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class

' Exposes DPAMovement through the ISAFObject interface by forwarding most members to the inner
' object mData, which is created from the connection. SAFConnect must be assigned before the other
' members are used, because that setter creates mData, wires it back to this object and calls
' InitFields. Update runs OnUpdate and an ID-field check before saving. The Attributes getter
' answers index, child-link, error and cursor questions itself and passes any other attribute to
' mData. The Field and Attributes setters choose between reference assignment and value assignment
' from the value's type.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Partial Public Class DPAMovement
    Implements ISAFObject

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DPAMovement"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' OnUpdate runs first, so any field changes it makes are seen by the ID check and included
        ' in the save that follows.
        OnUpdate()
        ' The ID fields of mData are checked after OnUpdate and before mData.Update, so the save
        ' runs on whatever state that check leaves.
        SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The start argument defaults to vbNullString and is passed to mData.Move unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = vbNullString) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = vbNullString, Optional fields As Object = vbNullString, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Non-string object references take the reference-assignment path; strings and value
            ' types fall through to the value paths. Because this test comes first, a dotted name
            ' with an object value is still assigned directly on mData.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The multi-field attribute is set on mData before the nested assignment is made.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeIsMultiField, True)
                ' InStr is 1-based. For "A.B.C", pos is 2, Left gives "A" and Mid gives "B.C",
                ' which the child object receives as its own field name and may split again.
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim prop As ISAFObject

                prop = mData.Field(Left(pIndex, pos - 1))
                prop.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(value As String)
            mData.Query = value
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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim indexParams As ISAFParams
            Dim links(,) As Object
            Select Case index
                ' A new params object is built from the connection's parent on every read, naming
                ' ID as both the clustered and the primary index.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeIndexes
                    indexParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(indexParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(indexParams, "Primary") = "ID"
                    ISAFObject_Attributes = indexParams
                Case ISAFObjectAttributeEnum.SAFObjectAttributeChildObjects
                    ' The array is 2 by 3. Each row holds a child type name, the linking field
                    ' IDDPAMOVEMENT and a False flag, for the two child types DPAMovementRow and
                    ' DPAMovementAmount.
                    ReDim links(1, 2)
                    links(0, 0) = "DPAMovementRow"
                    links(0, 1) = "IDDPAMOVEMENT"
                    links(0, 2) = False
                    links(1, 0) = "DPAMovementAmount"
                    links(1, 1) = "IDDPAMOVEMENT"
                    links(1, 2) = False
                    ISAFObject_Attributes = links
                Case ISAFObjectAttributeEnum.SAFObjectAttributeError
                    ' The error text comes from mErrorDescription on this class, not from mData.
                    ISAFObject_Attributes = mErrorDescription
                ' Cursor use and bookmark use are always reported as False, and the cursor type is
                ' fixed at 112, whatever mData holds.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeUseCursor
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeUseBookmarks
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttributeCursorType
                    ISAFObject_Attributes = 112
                Case Else
                    ' Every other attribute index is delegated to mData.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' This setter follows the same split as the Field setter. The setter writes the cases
            ' that the getter answers locally to mData, but reading them back still returns the
            ' fixed values above.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' mData is created only on the first assignment. Later assignments replace mSAFConnect
            ' only, so mData keeps the connection it was built with.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData receives this object as its parent and the same connection before
                ' InitFields is called, and InitFields runs only on this first assignment.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' The parent is stored here only and is not passed on to mData, whose own Parent stays
            ' this object.
            mParent = Value
        End Set
    End Property
End Class

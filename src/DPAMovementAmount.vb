' Turns a COM client's calls into calls on an inner ISAFObject that the connection supplies, and
' adds the record layout of the DPAMOVEMENTAMOUNT table. Assigning SAFConnect first creates that
' inner object, makes this wrapper its parent and builds its fields and base query through
' InitFields; until then every member that reads mData hits a null reference. Navigation, editing,
' search and most properties pass straight through to mData. The wrapper adds behaviour in only a
' few places: Execute builds a parameter set when none is given, the Field setter sends dotted
' names to linked objects, Attributes answers some queries itself, and IsValid keeps the inner
' error text.
Imports System.Runtime.InteropServices

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the object
''' only through ISAFObject, which is also its default interface, and can create it late-bound by
''' the ProgId.
''' </summary>
<ComVisible(True)> _
<ProgId("DPAMovementAmount_NET.DPAMovementAmount")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class DPAMovementAmount
Implements ISAFObject

    ''' <summary>
    ''' Host connection. It creates parameter sets in Execute and Attributes and supplies the inner
    ''' object on the first SAFConnect assignment.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that holds the rows, cursor and field values. It is created once and
    ''' never replaced.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property. The inner object's Parent is this wrapper, not this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Starts empty and is overwritten only when IsValid sees a failing inner check, so it keeps
    ''' the most recent failure text.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Only the name and parameter set reach mData; pID matters only when the caller passes no
    ''' params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a set created here is handed back to the caller as well as
        ' forwarded.
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer is converted to Boolean, so any nonzero pID (negative ones too) adds the
            ' ID entry, while the default 0 leaves the new set empty.
            If (pID) Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' No command is handled locally; every name, known or not, goes to the inner object's
        ' Execute.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Defines the column list and base query of the inner object. It runs once, from the first
    ''' SAFConnect assignment, and the field order follows the order of the Add calls. Each
    ''' foreign-key integer column is marked NoSearch and ToUpdate and is paired with an ObjectLink
    ''' field of the matching name further down.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            ' Clearing first means the list holds exactly the fields below, whatever the inner
            ' object started with.
            .Clear()
            fld = .newField()
            With fld
                ' ID is the read-only key with a single-value index; Attributes reports the same
                ' column as the primary and clustered key.
                .Name = "ID"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .IndexType = IndexTypeEnum.SINGLE_IX
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.DataType_Flags
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                ' SOURCEDOCNO is the only mandatory field, and the only one with a size (127).
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.DataType_Text
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Mandatory) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "QUANTITY"
                .FType = SAFDataType.DataType_Long
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "ISOUTGO"
                .FType = SAFDataType.DataType_Boolean
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "DOCDATE"
                .FType = SAFDataType.DataType_DateTime
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "COSTREF"
                .FType = SAFDataType.DataType_Double
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "COST"
                .FType = SAFDataType.DataType_Double
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "AMOUNT"
                .FType = SAFDataType.DataType_Double
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.DataType_Double
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "AMOUNTREF"
                .FType = SAFDataType.DataType_Double
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "ALTQUANTITY"
                .FType = SAFDataType.DataType_Long
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_Visible) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                ' MULTIPLE_IX allows repeated values. This index and the one on IDDPAMOVEMENT
                ' match the two named indexes in the clustered set from Attributes.
                .Name = "IDDPAMOVEMENTROW"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
                .IndexType = IndexTypeEnum.MULTIPLE_IX
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDSAFUSER"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDDRSTORE"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDDDSTOREDROW"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "IDDPAMOVEMENT"
                .FType = SAFDataType.DataType_Int
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_NoSearch) = True
                .Attributes(ISAFFieldAttributeEnum.FieldAttrib_ToUpdate) = True
                .IndexType = IndexTypeEnum.MULTIPLE_IX
            End With
            .Add(fld)
            fld = .newField()
            With fld
                ' Each link field fills the query "ID=<?>" on its LinkObject, with its
                ' LinkProperty pairing the linked object's ID to the local integer column named in
                ' Value; here IDDPAMOVEMENTROW.
                .Name = "DPAMOVEMENTROW"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "DPAMOVEMENTROW"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDPAMOVEMENTROW"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "SAFUSER"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "DRSTORE"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "GRARTICLE"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "GRCOMPANY"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDDSTOREDROW"
                End With
            End With
            .Add(fld)
            fld = .newField()
            With fld
                .Name = "DPAMOVEMENT"
                .FType = SAFDataType.DataType_ObjectLink
                .LinkObject = "DPAMOVEMENT"
                .LinkAttributes = LinkAttributeEnum.SAF_LINKATTR_HARD
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDPAMOVEMENT"
                End With
            End With
            .Add(fld)
        End With
        ' This base query reads every column of the table; assigning Query later replaces it on
        ' the inner object.
        mData.Query = "SELECT * FROM DPAMOVEMENTAMOUNT"
    End Sub

    ''' <summary>
    ''' Fixed type name, independent of the ProgId string.
    ''' </summary>
    ReadOnly Private Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DPAMovementAmount"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record operations below (AddNew, Update, CancelUpdate, Delete and cursor
    ''' movement) only return the inner result; the wrapper adds no checks before or after.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim res As Boolean = mData.AddNew()
        Return res
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim res As Boolean = mData.Update()
        Return res
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and the optional start bookmark are passed through unchanged, so their meaning is
    ''' the inner object's.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ReadOnly Private Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (memberQuery True, deep False, localQuery False) are restated here, so a COM
    ''' caller that omits them gets these values.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FIND_FORWARD) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' The inner object receives the new field set directly; InitFields is not run again.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Private Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults (rows -1, no start, all fields, bookmarks included) are passed through as they
    ''' are; how -1 is read is up to the inner GetRows.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Private Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go to mData; writes take one of three routes depending on the value and the
    ''' name.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings use the plain property assignment; strings and
            ' value types go through let_Field, the by-value accessor of the COM property.
            If (IsReference(value) AndAlso Not (TypeOf (value) Is String)) Then
                mData.Field(pIndex) = value
            ElseIf (InStr(1, pIndex, ".") > 0) Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObject_AttribGettingFieldNames, True)
                Dim pos As Integer = InStr(1, pIndex, ".")
                ' The part before the dot must name an ObjectLink field, such as GRARTICLE or
                ' DRSTORE. A plain column fails the conversion to ISAFObject, or fails on the call
                ' that follows it.
                Dim obj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                obj.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the SELECT set in InitFields; the new text takes effect when the inner object next
    ''' queries.
    ''' </summary>
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    ReadOnly Private Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ReadOnly Private Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The inner result decides everything: a failing check returns False and a passing one returns
    ''' True, whether or not the cursor is at EOF.
    ''' </summary>
    ReadOnly Private Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean = mData.IsValid
            If (Not res) Then
                ' The text is copied because Attributes(LastError) on this wrapper reads
                ' mErrorDescription, not the inner object's error.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObject_AttribLastError)
                Return False
            End If
            If (mData.EOF) Then
                Return True
            Else
                Return res
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim p As ISAFParams
            Select Case index
                ' Builds a fresh parameter set on each read. It gives the clustered and primary
                ' key as ID, plus two named indexes of one field each on the two MULTIPLE_IX
                ' columns from InitFields.
                Case ISAFObjectAttributeEnum.SAFObject_AttribGetClusteredSet
                    p = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(p, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(p, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(p, "I_DPAMovementAmount_IDDPAMOVEMENTROW", "Field_1") = "IDDPAMOVEMENTROW"
                    SAFServFunctions.ParamsValue(p, "I_DPAMovementAmount_IDDPAMOVEMENT", "Field_1") = "IDDPAMOVEMENT"
                    Return p
                ' This is the wrapper's copy, filled only by a failing IsValid. The inner object's
                ' own last error is not consulted.
                Case ISAFObjectAttributeEnum.SAFObject_AttribLastError
                    Return mErrorDescription
                ' Binary, Synchronize and AccessLevel return fixed values whatever the inner
                ' object holds.
                Case ISAFObjectAttributeEnum.SAFObject_AttribBinary
                    Return False
                Case ISAFObjectAttributeEnum.SAFObject_AttribSynchronize
                    Return False
                Case ISAFObjectAttributeEnum.SAFObject_AttribAccessLevel
                    Return 114
                ' Every other attribute is read from the inner object.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Writes use the same reference-versus-value routing as the Field setter. All writes
            ' go to mData, so writing one of the attributes answered above does not change what
            ' the getter returns.
            If (IsReference(value) AndAlso Not (TypeOf (value) Is String)) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' The inner object is built only on the first assignment. Later assignments change
            ' mSAFConnect, used by Execute and Attributes, but leave mData holding the connection
            ' it was first given.
            If (mData Is Nothing) Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are given to the inner object before InitFields, so field
                ' setup runs only after it is connected.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored and returned; the inner object's Parent stays this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class

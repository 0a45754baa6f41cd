' Wraps an inner ISAFObject, obtained from the connection, as a COM-visible record object over the
' DPAMOVEMENTSERIES table, and passes nearly every ISAFObject member straight to it. The first
' assignment of SAFConnect creates the inner object, makes this wrapper its parent and builds its
' field layout, so SAFConnect must be set before any other member is used. The layout holds an ID
' key, a flags field, numeric balance and quantity fields, and two integer keys, each paired with
' an object field that links to a DPAMOVEMENTROW or DRSTOCKRESERVE record by ID. Execute, the
' Field setter, IsValid and the Attributes getter add their own handling; the rest only forward.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only the
''' ISAFObject members, so the Private implementations are reachable only through that interface.
''' </summary>
<ComVisible(True), ProgId("DPAMovementSeries_NET.DPAMovementSeries"),
 ComDefaultInterface(GetType(ISAFObject)),
 ClassInterface(ClassInterfaceType.None)> Public Class DPAMovementSeries : Implements ISAFObject
    ''' <summary>
    ''' Connection given through SAFConnect; it supplies the inner object and the factory for new
    ''' parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that stores and navigates the records; Nothing until SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned; the inner object's Parent is this wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set only when IsValid finds the inner object invalid, and kept until a later failure
    ''' overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' With no params given, a new params object is created and, for a nonzero pID, gets it as
    ''' "ID"; because params is ByRef the caller receives that object. Example: Execute("X", , 42)
    ''' sends params holding ID=42 and 0 as the third argument. When params is supplied, pID is
    ''' ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements _
        SAFTypeLibNET.ISAFObject.Execute
        If IsNothing(params) Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Dim OpName As String
        OpName = name
        Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Clears the inner field collection and rebuilds it; each field is taken from newField,
    ''' configured, then added, so the order of the Add calls is the field order. Runs once, from
    ''' the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        With mData.Fields
            .Clear()
            lField = .newField
            With lField
                ' ID is the primary, clustered key with a unique ascending index; the
                ' SAF_RELATEDMEMBERS attribute reports the same key, so both places must change
                ' together.
                .Name = "ID"
                .FType = 4  '4Number int
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDPRIMARY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDCLUSTERED) = True
                .IndexType = IndexTypeEnum.SAF_ASCENDING_UNIQUE_INDEX
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = 3  '3 Number Long Int
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDCLUSTERED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' The eight numeric balance and quantity fields below share this exact setup; a
                ' new field of the same kind copies this block.
                .Name = "QIBALANCE"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "QFBALANCE"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "OUTQUANTITY"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "OUTALTQUANTITY"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "INQUANTITY"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "INALTQUANTITY"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ALTQIBALANCE"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ALTQFBALANCE"
                .FType = SAFDataType.SAF_Number
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVECHANGED) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Key read by the DPAMOVEMENTROW link field; its non-unique ascending index is
                ' also described in the SAF_RELATEDMEMBERS attribute under
                ' I_DPAMovementSeries_IDDPAMOVEMENTROW.
                .Name = "IDDPAMOVEMENTROW"
                .FType = 4  '4Number int
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDCLUSTERED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVEDEFAULT) = True
                .IndexType = IndexTypeEnum.SAF_ASCENDING_INDEX
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Same flags as IDDPAMOVEMENTROW but with no index; it is the key for the
                ' DRSTOCKRESERVE link field.
                .Name = "IDDRSTOCKRESERVE"
                .FType = 4  '4Number int
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDCLUSTERED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FIELDSAVEDEFAULT) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Object field linked to DPAMOVEMENTROW; its LinkProperty pairs the linked
                ' object's ID with the local field IDDPAMOVEMENTROW, so that field must keep this
                ' exact name.
                .Name = "DPAMOVEMENTROW"
                .FType = 1000   'Object
                .LinkObject = "DPAMOVEMENTROW"
                .LinkAttributes = LinkAttributeEnum.SAF_DOALL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDPAMOVEMENTROW"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Same link pattern as DPAMOVEMENTROW, keyed by the local IDDRSTOCKRESERVE field.
                .Name = "DRSTOCKRESERVE"
                .FType = 1000   'Object
                .LinkObject = "DRSTOCKRESERVE"
                .LinkAttributes = LinkAttributeEnum.SAF_DOALL
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTOCKRESERVE"
                End With
            End With
            .Add(lField)
        End With
        ' Default query over the whole table; callers can replace it through Query.
        mData.Query = "SELECT * FROM DPAMOVEMENTSERIES"
    End Sub

    Private ReadOnly Property SAFType() As String Implements _
        SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "DPAMovementSeries"
        End Get
    End Property


    ''' <summary>
    ''' Like the editing and navigation members that follow, this only forwards to mData and returns
    ''' its result, so it raises a null reference error if SAFConnect was never set.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.Update
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Private Function Move(ByVal off As Integer,
                                Optional ByVal start As Object = Nothing) As Boolean Implements _
        SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean _
       Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements _
        SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As _
        Boolean = True, Optional ByVal deep As Boolean = False, _
        Optional ByVal localQuery As Boolean = False) As Boolean _
        Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, _
                                 Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean _
        Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As  _
        SAFTypeLibNET.ISAFFields) As Boolean Implements _
        SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function


    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements _
        SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
        Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields _
        Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property


    ''' <summary>
    ''' Reads go straight to the inner object; writes pick a path by value type and field name.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned through the property, while
            ' strings and value types go through let_Field, matching COM's Set and Let assignment.
            If IsReference(Value) _
                    AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name writes into a linked object, but only for non-object values. The
                ' name splits at the first dot: "DPAMOVEMENTROW.X" reads field DPAMOVEMENTROW and
                ' sets X on it, and "A.B.C" hands "B.C" to field A's object.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Switched on before the linked field is read, and left on afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAF_FIELDSALL, True)
                    Dim pos As Integer
                    Dim subO As SAFTypeLibNET.ISAFObject
                    pos = InStr(1, pIndex, ".")
                    ' The part before the dot must name a field whose value is an ISAFObject, such
                    ' as the two link fields, or this assignment fails.
                    subO = mData.Field(Left(pIndex, pos - 1))
                    subO.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are read and written straight on mData; Query starts as the SELECT
    ''' set in InitFields.
    ''' </summary>
    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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

    ''' <summary>
    ''' On failure the inner error text is copied so the SAF_ERRORDESCRIPTION attribute can return
    ''' it; when the inner check passes, the result is True whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim lIsValid As Boolean
            lIsValid = mData.IsValid
            If Not lIsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_ERRORDESCRIPTION)
                IsValid = False
            Else
                If mData.EOF Then
                    IsValid = True
                Else
                    IsValid = lIsValid
                End If
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers four indexes itself without consulting mData and forwards every other
    ''' index.
    ''' </summary>
    Private Property Attributes(ByVal index As _
        SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements _
        SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            Select Case index
                ' Builds a new params object each call: ID as the clustered and primary key, plus
                ' the single-field IDDPAMOVEMENTROW index declared in InitFields.
                Case ISAFObjectAttributeEnum.SAF_RELATEDMEMBERS
                    lParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lParams, "I_DPAMovementSeries_IDDPAMOVEMENTROW", "Field_1") = "IDDPAMOVEMENTROW"
                    Attributes = lParams
                    Exit Property
                Case ISAFObjectAttributeEnum.SAF_ERRORDESCRIPTION
                    Attributes = mErrorDescription
                    Exit Property
                ' Both filter attributes always read False here, whatever was set on the inner
                ' object.
                Case ISAFObjectAttributeEnum.SAF_FIELDPARENTFILTER
                    Attributes = False
                    Exit Property
                Case ISAFObjectAttributeEnum.SAF_FIELDFILTERMASTER
                    Attributes = False
                    Exit Property
            End Select

            Attributes = mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Same object-versus-Let split as the Field setter; every index is forwarded,
            ' including the four the getter answers itself, so setting those does not change what
            ' the getter returns.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection must be set before any forwarding member is used.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements _
        SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates and configures the inner object; later assignments
            ' replace mSAFConnect, while mData keeps the connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets this wrapper as its parent before InitFields runs, and
                ' InitFields needs mData to exist because it works on mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in mParent; it never reaches the inner object.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property

End Class

' Exposes one COM-visible business object for DRSTOCKRESERVEREL rows, each tying a DDSTOREDROW
' record to a DRSTOCKRESERVE record, by implementing ISAFObject almost entirely through an inner
' engine object held in mData. Setting SAFConnect must come first: that assignment creates mData,
' makes this class its parent and builds the field schema and base query in InitFields, and nearly
' every other member dereferences mData. The class adds its own logic in four places: a quantity
' check in IsValid, default params in Execute, dotted paths in the Field setter and fixed answers
' for some attributes. Option Compare Text makes the Select Case and "<>" string comparisons here
' case-insensitive.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("DRStockReserveRel_NET.DRStockReserveRel")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class DRStockReserveRel
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; used for user options, SQL lookups, translation
    ''' and new params objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner engine object that holds the rows and does the actual navigation, editing and
    ''' saving; created once, on the first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Local validation message; when it is non-empty, the ErrorDescription attribute returns it
    ''' instead of the engine's text.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs the engine validation first, then, if the CheckLotReserve option is on, refuses the
    ''' current row when the stock reserve it points to would go negative.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' Cleared on every call so an earlier failure message cannot outlive a later
            ' successful check.
            mErrorDescription = ""
            Dim res As Boolean = mData.IsValid
            If res Then
                ' With no current row there is nothing to look up, so the row check is skipped and
                ' the result is valid.
                If mData.EOF Then
                    Return True
                End If
                If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckLotReserve", 1, False)) <> 0 Then
                    ' Any non-zero StockReservePreReservation option adds C.PQuantity into the
                    ' summed quantity in the query below.
                    Dim check As Boolean = Not (CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "DRStore", "StockReservePreReservation", -1, False)) = 0)
                    ' Reads the current relation's reserve and the summed quantity for the same
                    ' article and sender store, without taking locks. Because of the LEFT JOIN and
                    ' isnull, a missing DCurDRStockReserve row, or a NULL part of the sum, gives Q
                    ' = 0. A row whose IDSENDERSTORE is NULL returns nothing. Both of these pass
                    ' the check.
                    Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("SELECT TOP 1 " & _
                        "RES.SerialNo, isnull(C.Quantity + C.RQuantity" & If(check, " + C.PQuantity", "") & ", 0) AS Q " & _
                        "FROM dbo.DRStockReserveRel REL WITH (NOLOCK) " & _
                        "INNER JOIN dbo.DRStockReserve RES WITH (NOLOCK) ON REL.IDDRStockReserve = RES.ID " & _
                        "INNER JOIN dbo.DDStoreDRow R WITH (NOLOCK) ON REL.IDDDSTOREDROW = R.ID " & _
                        "LEFT JOIN dbo.DCurDRStockReserve C WITH (NOLOCK) ON REL.IDDRSTOCKRESERVE = C.IDDRStockReserve AND R.IDGRARTICLE = C.IDGRArticle AND R.IDSENDERSTORE = C.IDDRStore " & _
                        "WHERE R.IDSENDERSTORE IS NOT NULL AND REL.ID = " & CStr(mData.Field("ID")))
                    ' Example: Quantity 5 and RQuantity -8 give Q = -3, so the row is rejected. If
                    ' PQuantity 4 is also added, Q = 1 and the row passes.
                    If Not rs.EOF AndAlso CDbl(rs.Field("Q")) < 0 Then
                        ' The message starts with the reserve's SerialNo in parentheses, followed
                        ' by the translated text.
                        mErrorDescription = "(" & CStr(rs.Field("SerialNo")) & ") " & mSAFConnect.Parent.Translate("Err_PassivePartialQuantity", Slovak, Czech)
                        Return False
                    End If
                End If
            Else
                ' When the engine itself rejects the row, its error text is copied so that
                ' ErrorDescription reports it.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription))
            End If
            Return res
        End Get
    End Property
    ''' <summary>
    ''' Forwards every command name to mData. When the caller passes no params, a new object is
    ''' created and, because the argument is ByRef, handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef [params] As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If [params] Is Nothing Then
            [params] = mSAFConnect.Parent.newISAFParams
            ' pID is converted to Boolean here, so a zero ID adds no "ID" value to the new params.
            If pID Then SAFServFunctions.ParamsValue([params], "ID", "1") = pID
        End If
        ' No name is handled locally; the Case Else sends each one to the engine.
        Select Case name
            Case Else
                Return mData.Execute(name, [params])
        End Select
    End Function


    ''' <summary>
    ''' Builds the column schema of the inner object and its base query; it is called once, right
    ''' after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim field As ISAFField

        fields = mData.Fields
        ' Clearing first means the fields below make up the whole structure, whatever the engine
        ' object held before.
        fields.Clear()

        'ID
        field = fields.newField
        With field
            .Name = "ID"
            .FType = SAFDataType.Double
            .Attributes(ISAFFieldAttributeEnum.BrowseOnly) = True
            .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
            ' ID is mandatory, cannot be edited and carries an increasing index; SAFFilterParams
            ' names it as the primary key.
            .IndexType = IndexTypeEnum.Increasing
        End With
        fields.Add(field)

        'SYS_FLAGS
        field = fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.Integer
            .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
        End With
        fields.Add(field)


        'QUANTITY
        field = fields.newField
        With field
            .Name = "QUANTITY"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
        End With
        fields.Add(field)

        'PARTIALQUANTITY
        field = fields.newField
        With field
            .Name = "PARTIALQUANTITY"
            .FType = SAFDataType.Double
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
        End With
        fields.Add(field)

        'EXPLANATION
        field = fields.newField
        With field
            .Name = "EXPLANATION"
            .FType = SAFDataType.String
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
        End With
        fields.Add(field)

        'ALTQUANTITY
        field = fields.newField
        With field
            .Name = "ALTQUANTITY"
            .FType = SAFDataType.Currency
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
        End With
        fields.Add(field)

        'IDDDSTOREDROW
        field = fields.newField
        With field
            .Name = "IDDDSTOREDROW"
            .FType = SAFDataType.Double
            .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
            ' Both foreign keys are mandatory and marked CascadeUpdate. Each one feeds the link
            ' field of the same name below.
            .Attributes(ISAFFieldAttributeEnum.CascadeUpdate) = True
        End With
        fields.Add(field)

        'IDDRSTOCKRESERVE
        field = fields.newField
        With field
            .Name = "IDDRSTOCKRESERVE"
            .FType = SAFDataType.Double
            .Attributes(ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(ISAFFieldAttributeEnum.CascadeUpdate) = True
            ' This normal index matches the I_DRStockReserveRel_IDDRSTOCKRESERVE entry returned in
            ' SAFFilterParams.
            .IndexType = IndexTypeEnum.Normal
        End With
        fields.Add(field)

        'DDSTOREDROW
        field = fields.newField
        With field
            .Name = "DDSTOREDROW"
            ' Link field: it pairs the linked object's ID with this row's IDDDSTOREDROW for the
            ' query ID=<?>, and the linked record must exist.
            .FType = SAFDataType.LinkObject
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.LinkFieldMustExist
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDDSTOREDROW"
            End With
        End With
        fields.Add(field)

        'DRSTOCKRESERVE
        field = fields.newField
        With field
            .Name = "DRSTOCKRESERVE"
            .FType = SAFDataType.LinkObject
            .LinkObject = "DRSTOCKRESERVE"
            .LinkAttributes = LinkAttributeEnum.LinkFieldMustExist
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTOCKRESERVE"
            End With
        End With
        fields.Add(field)

        ' Set after the fields so the query runs against the structure defined above.
        mData.Query = "SELECT * FROM DRSTOCKRESERVEREL"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DRStockReserveRel"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim res As Boolean = mData.AddNew
        Return res
    End Function

    ''' <summary>
    ''' Clears the local message so that, after an update, ErrorDescription reports the engine's
    ''' outcome.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        mErrorDescription = ""
        Dim res As Boolean = mData.Update
        Return res
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Clears the local message for the same reason as Update.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        mErrorDescription = ""
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData. Writes of strings and values accept a "link.field" path, which
    ''' sets the field on the linked object instead.
    ''' </summary>
    Private Property ISAFObject_Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object values are assigned as they are, with no path parsing.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Splits at the first dot. For "DDSTOREDROW.IDGRARTICLE" the dot is at position
                ' 12, so Left gives "DDSTOREDROW" (11 characters) and Mid from 13 gives
                ' "IDGRARTICLE".
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Enabled before the link field is read, so that reading it yields the linked
                    ' ISAFObject that the CType below expects.
                    mData.Attributes(ISAFObjectAttributeEnum.IncludeLinkedObjects) = True
                    Dim o As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim linked As ISAFObject = CType(mData.Field(Left(pIndex, o - 1)), ISAFObject)
                    linked.Field(Mid(pIndex, o + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Answers some attributes itself and passes all others to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a fresh params set on each read that names the clustered column, the
                ' primary key and the index on IDDRSTOCKRESERVE.
                Case ISAFObjectAttributeEnum.SAFFilterParams
                    Dim [params] As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue([params], "Clustered") = "IDDDStoreDRow"
                    SAFServFunctions.ParamsValue([params], "Primary") = "ID"
                    SAFServFunctions.ParamsValue([params], "I_DRStockReserveRel_IDDRSTOCKRESERVE", "Field_1") = "IDDRSTOCKRESERVE"
                    Return [params]

                Case ISAFObjectAttributeEnum.ErrorDescription
                    ' Returns the text set locally by IsValid when present, otherwise the engine's value.
                    If mErrorDescription <> "" Then Return mErrorDescription
                    Return mData.Attributes(index)

                ' InView and AllowNull always read False here, whatever mData holds.
                Case ISAFObjectAttributeEnum.InView
                    Return False

                Case ISAFObjectAttributeEnum.AllowNull
                    'pouziva sa to aj pri pravych objektoch, asi je to dobre na skrytie validacie
                    Return False

                ' A fixed state value returned regardless of the inner object.
                Case ISAFObjectAttributeEnum.ObjectState
                    Return 105

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Every value, of any type, is written to mData.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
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
    ''' The first assignment creates the inner object and its schema; later assignments only replace
    ''' mSAFConnect, and mData keeps the connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent and connection are set on the inner object before InitFields, which
                ' works on mData's fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only here; it is not passed to mData, whose parent is always this wrapper.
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

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class DDMovement
    Implements ISAFObject


#Region "Properties"

    ''Name of the SAF type of this object.
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DDMovement"
        End Get
    End Property

    ''Attributes that control the behaviour of the SAFObject
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim values(,) As Object
            ' Reading the clustering attribute goes through mSAFConnect.Parent, so SAFConnect must
            ' already be set.
            Dim sClustering As ISAFParams
            ' Clustering and rules are rebuilt on every read, so each caller gets a new params
            ' object or array. Changing the returned value does not change what later reads
            ' return.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFOBJECT_CLUSTERING
                    'Clustering for the main table fields. Before ver. 7.4, all fields
                    'were brought, so the first field there (IDPDORDER) accidently
                    'was the link in the clustering relationship. Now, specify it here.
                    sClustering = mSAFConnect.Parent.newISAFParams
                    ' Group "I_DDMovement_IDPDORDER" gets IDPDORDER as Field_1, making it the link
                    ' of the clustering relationship. IDREF is both the clustered key and the
                    ' primary key.
                    SAFServFunctions.ParamsValue(sClustering, "I_DDMovement_IDPDORDER", "Field_1") = "IDPDORDER"
                    SAFServFunctions.ParamsValue(sClustering, "Clustered") = "IDREF"
                    SAFServFunctions.ParamsValue(sClustering, "Primary") = "IDREF"
                    'Note that in this case you don't have to include a 
                    'VDVoucherRow because its clustering key already comes as Fields_1
                    'of the main table
                    Return sClustering
                Case ISAFObjectAttributeEnum.SAFOBJECT_RULES
                    ' 35 rules (rows 0 to 34), each with three columns: table name, link field in
                    ' that table, and a Boolean flag. Adding a rule means raising the first bound,
                    ' or the new index throws IndexOutOfRangeException.
                    ReDim values(34, 2)

                    values(0, 0) = "VDVoucherRow"
                    values(0, 1) = "IDSOURCEDOC"
                    values(0, 2) = True

                    values(1, 0) = "GRComment"
                    values(1, 1) = "IDGDOCUMENT"
                    values(1, 2) = False

                    values(2, 0) = "GDocRel"
                    values(2, 1) = "IDPREVDOC"
                    values(2, 2) = False

                    ' A table may appear in several rules, one per link field. GDocRel,
                    ' VPIBalanceDoc, SAFBTransaction, DDStoreDRow and GDDraft each appear more
                    ' than once.
                    values(3, 0) = "GDocRel"
                    values(3, 1) = "IDNEXTDOC"
                    values(3, 2) = False

                    values(4, 0) = "GDTax"
                    values(4, 1) = "IDGDOCUMENT"
                    values(4, 2) = False

                    values(5, 0) = "BBooking"
                    values(5, 1) = "IDDOC"
                    values(5, 2) = False

                    values(6, 0) = "BDBookingO"
                    values(6, 1) = "IDSOURCEDOC"
                    values(6, 2) = True

                    values(7, 0) = "BTBooking"
                    values(7, 1) = "IDDOC"
                    values(7, 2) = False

                    values(8, 0) = "BPBookingRow"
                    values(8, 1) = "IDDOC"
                    values(8, 2) = False

                    values(9, 0) = "BPDaybookRow"
                    values(9, 1) = "IDGDOCUMENT"
                    values(9, 2) = False

                    values(10, 0) = "VPBalanceVoucher"
                    values(10, 1) = "IDGDOCUMENT"
                    values(10, 2) = False

                    values(11, 0) = "VPBalanceDoc"
                    values(11, 1) = "IDGDOCUMENT"
                    values(11, 2) = False

                    values(12, 0) = "VPIBalanceRow"
                    values(12, 1) = "IDGDOCUMENT"
                    values(12, 2) = False

                    values(13, 0) = "VPIBalanceDoc"
                    values(13, 1) = "IDGDOCUMENT"
                    values(13, 2) = False

                    values(14, 0) = "VPIBalanceDoc"
                    values(14, 1) = "IDSOURCEDOC"
                    values(14, 2) = False

                    values(15, 0) = "VPIBalanceDoc"
                    values(15, 1) = "IDSDINVOICE"
                    values(15, 2) = False

                    values(16, 0) = "VPIMadeOutVoucher"
                    values(16, 1) = "IDGDOCUMENT"
                    values(16, 2) = False

                    values(17, 0) = "VPIMadeOutDoc"
                    values(17, 1) = "IDGDOCUMENT"
                    values(17, 2) = False

                    values(18, 0) = "VPIMadeOutPenalty"
                    values(18, 1) = "IDGDOCUMENT"
                    values(18, 2) = False

                    values(19, 0) = "VPFlowRow"
                    values(19, 1) = "IDGDOCUMENT"
                    values(19, 2) = False

                    values(20, 0) = "VPFlowDoc"
                    values(20, 1) = "IDGDOCUMENT"
                    values(20, 2) = False

                    values(21, 0) = "VPSettlVoucher"
                    values(21, 1) = "IDGDOCUMENT"
                    values(21, 2) = False

                    values(22, 0) = "VPSettlDoc"
                    values(22, 1) = "IDGDOCUMENT"
                    values(22, 2) = False

                    values(23, 0) = "SAFBTransaction"
                    values(23, 1) = "IDSOURCEDOC"
                    values(23, 2) = False

                    values(24, 0) = "SAFBTransaction"
                    values(24, 1) = "IDGDOCUMENT"
                    values(24, 2) = False

                    values(25, 0) = "VPTelebankRow"
                    values(25, 1) = "IDGDOCUMENT"
                    values(25, 2) = False

                    values(26, 0) = "DOPosition"
                    values(26, 1) = "IDGDOCUMENT"
                    values(26, 2) = True

                    values(27, 0) = "DDStoreDRow"
                    values(27, 1) = "IDGDOCUMENT"
                    values(27, 2) = False

                    values(28, 0) = "DDStoreDRow"
                    values(28, 1) = "IDDOC"
                    values(28, 2) = False

                    values(29, 0) = "SAFNoteRow"
                    values(29, 1) = "IDGDOCUMENT"
                    values(29, 2) = False

                    values(30, 0) = "SAFNote"
                    values(30, 1) = "IDGDOCUMENT"
                    values(30, 2) = False

                    values(31, 0) = "GDDraft"
                    values(31, 1) = "IDCREATEDDOC1"
                    values(31, 2) = False

                    values(32, 0) = "GDDraft"
                    values(32, 1) = "IDCREATEDDOC2"
                    values(32, 2) = False

                    values(33, 0) = "BPGLedgerRow"
                    values(33, 1) = "IDGDOCUMENT"
                    values(33, 2) = False

                    values(34, 0) = "VPIKMDInf"
                    values(34, 1) = "IDGDOCUMENT"
                    values(34, 2) = False

                    Return values

                Case ISAFObjectAttributeEnum.SAFOBJECT_LASTERROR
                    Return mErrorDescription

                ' This object always reports itself as writable, whatever mData would report.
                Case ISAFObjectAttributeEnum.SAFOBJECT_READONLY
                    Return False

                ' Always False here, whatever mData would report.
                Case ISAFObjectAttributeEnum.SAFOBJECT_REQUERYFAILEDREC
                    Return False

                ' The table number is answered here and never asked of mData.
                Case ISAFObjectAttributeEnum.SAFOBJECT_TABLEID
                    Return 116

                ' Every attribute not handled above is answered by mData.
                Case Else
                    Return mData.Attributes(index)

            End Select

        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter. Object values other than strings are assigned by
            ' reference. Strings and value types go through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''<see cref="SAFConnect" /> to the associated <c>SAFServer</c>.
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            ' mData is created only on the first assignment. Later assignments replace mSAFConnect
            ' but keep the existing mData and its connection. Every delegating member reads mData,
            ' so this property must be set before any of them is used.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData gets this object as parent and gets its connection before InitFields runs.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''The parent <see cref="ISAFObject" /> of this object.
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property


#End Region


#Region "SAF special methods"

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''Creates a new register
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ' The result of mData.AddNew is kept as the return value. OnAddNew runs after it whether
        ' it succeeded or not.
        ISAFObject_AddNew = mData.AddNew
        Call OnAddNew()
    End Function

    ''Marks the current register for not updating
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    ''Marks the current register for deletion. In the database the deletion
    ''will occur when: <c>mData.Update()</c>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' The hook runs before mData.Delete, while the record is not yet marked for deletion. It
        ' runs even if the Delete then returns False.
        Call OnDelete()
        ISAFObject_Delete = mData.Delete()
    End Function

    ''Moves the specified registers from the current.
    Private Function ISAFObject_Move(ByVal Off As Integer, Optional ByVal Start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(Off, Start)
    End Function

    ''Moves to the first register of the group.
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    ''Moves to the last register of the group.
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    ''Moves to the previous register of the group.
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    ''Moves to the next register of the group.
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ''Returns the number of registers in the object.
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''Re-initialization of the object.
    ''This process includes sending the server a request o load the group of
    ''registers and parameter checking and set-up. See <see cref="ISAFObjectAttributeEnum" />
    ''for more information on the special parameters.
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True,
                         Optional ByVal deep As Boolean = False,
                         Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' memberQuery, deep and localQuery are passed on unchanged. The defaults of True, False
        ' and False apply when the caller omits them.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''Finds the <c>vFind</c> value.
    Private Overloads Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''Requests a database change on the table and sets up the copies in the mirror objects
    ''without re-initializing the group if it is possible to newFields is the same as the 
    ''one defined. False is returned when the object requires re-initializing before it can 
    ''be used again.
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ''Returns the <see cref="ISAFProperty" /> that is used to
    ''control the positioning and cloning of the group of rows.
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    '''' <summary>
    '''' Retrieves a set of registers from the <c>SAFObject</c> buffer
    '''' </summary>
    '''' <param name="rows">Number of rows to be taken from the buffer, -1 for all rows.</param>
    '''' <param name="start">Index of the row to start with, a string containing the bookmark
    '''' or <c>Nothing</c> to begin with the current row </param>
    '''' <param name="fields"><c>Nothing</c> if all fields of the current group must be
    '''' returned or a string with a subset of the fields to be retrieved separated by semicolons </param>
    '''' <param name="includeBookmarks">True if the first field of the returned row 
    '''' must contain the bookmark.</param>
    '''' <returns></returns>
    '''' <remarks>The return value is a group of registers represented by a Variant /
    '''' array (nRowsxnCols). If <c>includeBookmarks=True</c>, every row starts with the
    '''' string containing the bookark.</remarks>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1,
                      Optional ByVal start As Object = Nothing,
                      Optional ByVal fields As Object = Nothing,
                      Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The defaults are all rows (-1), the current row, all fields, and bookmarks included.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''Returns the list of fields or columns of the <c>SAFObject</c>
    ''See <see cref="ISAFFields"/> for more information about the fields
    ''collection.
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''Returns the value of the specified field or property.
    ''  Returns or sets the value of the specified field or property in the diccionary
    '''' <param name="pIndex">Zero based index in the list of fields or Name of the
    '''' field or property or a combination of linked fields separated by points.</param>
    '''' <remarks>Call to <see cref="ISAFObject.GetRows"/> etc</remarks>
    Private Property ISAFObject_Item(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(Value As Object)
            ' Objects other than strings are passed by reference through the Field setter. Strings
            ' and value types go through let_Field, so COM gets value (Let) semantics. In .NET a
            ' string is a reference type, so it needs the explicit exclusion here.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name is split at its first dot only. For example "A.B.C" sets field
                ' "B.C" on the object held in field "A". The child's own Field setter handles the
                ' remaining dots.
                If InStr(1, pIndex, ".") > 0 Then
                    Dim sAttribute As String
                    Dim lIndex As Integer
                    ' Auto-expand is switched on before reading the linked field, so that
                    ' mData.Field(sAttribute) can return an ISAFObject to assign into. It is left
                    ' on after the assignment.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFOBJECT_AUTOEXPAND, True)
                    lIndex = InStr(1, pIndex, ".")
                    ' InStr is 1-based, so Left(pIndex, lIndex - 1) drops the dot. For "A.B",
                    ' lIndex is 2 and sAttribute is "A".
                    sAttribute = Left(pIndex, lIndex - 1)
                    With CType(mData.Field(sAttribute), ISAFObject)
                        .Field(Mid(pIndex, lIndex + 1)) = Value
                    End With
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    ''Returns or sets the join order of tables in SQL.
    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(Value As String)
            mData.Order = Value
        End Set
    End Property

    ''Returns or sets the filter property of the object.
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''Returns or sets the SQL query used during the initialization of the object.
    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(Value As String)
            mData.Query = Value
        End Set
    End Property

#End Region

#Region "Special properties"

    ''True if there is no current register in the <c>SAFObect</c> buffer. It is
    ''the result of calling <see cref="ISAFObject_PrevRec" /> from the first register
    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ''True if there is no current register in the <c>SAFObject</c> buffer. It is
    ''the result of calling <see cref="ISAFObject_NextRec" /> from the last register.
    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''Returns or sets the current bookmark.
    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''Attraction point for certain programs, not implemented in this layer.
    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(Value As Object)
            mData.Tag = Value
        End Set
    End Property

#End Region

End Class

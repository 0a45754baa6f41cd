' Wraps an inner data object, mData, so that this class can act as an ISAFObject of type
' "DDCostInvD". mData is created from the connection the first time SAFConnect is assigned, so
' that assignment must come before any other member is used; until then mData is Nothing.
' Navigation, querying and most properties pass straight to mData. AddNew and Delete also call the
' class's OnAddNew and OnDelete hooks. The Field setter can reach into nested objects through
' dotted names, and IsValid and Attributes keep a local error description and answer some
' attributes without asking mData.
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFFieldTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFNetFieldTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFPredefinedValuesEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFSubSystemEnum

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class DDCostInvD
    Implements ISAFObject

    'Interní promìnné

    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name reported to the framework, independent of any state in mData.
            Return "DDCostInvD"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Returns mData's result unchanged; nothing local is reset here.
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ' The result of mData.AddNew is stored first, and OnAddNew then runs whatever that result
        ' was, so the hook sees the record mData has just added.
        ISAFObject_AddNew = mData.AddNew
        OnAddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' OnDelete runs before mData.Delete, while the record being deleted is still the current
        ' one.
        OnDelete()
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Both the offset and the optional starting bookmark pass through untouched, so their
        ' meaning is whatever mData gives them.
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

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three flags pass through with their defaults (True, False, False) when the caller
        ' omits them.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default of -1 rows and the Nothing start and fields pass unchanged to mData.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types, so they are excluded here on purpose: only real object
            ' references use plain assignment, and strings and value types take the let_Field path
            ' below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' For a name such as "ADDR.CITY", InStr gives p1 = 5, Left gives "ADDR" and Mid
                ' gives "CITY". The value is then written to field CITY of the object held in
                ' field ADDR. Only the first dot splits the name, so "A.B.C" hands "B.C" whole to
                ' the nested object.
                If InStr(1, pIndex, ".") > 0 Then
                    Dim p1 As Integer
                    ' The write lands in the nested object and not in mData's own field, so this
                    ' object is flagged as modified by hand before the write.
                    mData.let_Attributes(SAFObjectAttributeEnumAttrModified, True)
                    p1 = InStr(1, pIndex, ".")
                    CType(mData.Field(Left(pIndex, p1 - 1)), ISAFObject).Field(Mid(pIndex, p1 + 1)) = Value
                Else
                    ' Plain names without a dot go to mData through the value-assignment path.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim bValid As Boolean
            ' On failure, mData's error text is copied into mErrorDescription, which is what
            ' Attributes(ErrorDescription) on this object returns later.
            bValid = mData.IsValid
            If Not bValid Then
                mErrorDescription = CStr(mData.Attributes(SAFObjectAttributeEnumErrorDescription))
                Return False
            End If

            ' Reached only when mData reported valid, so a record set positioned past its end is
            ' also treated as valid.
            If mData.EOF Then
                Return True
            Else
                Return bValid
            End If
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case SAFObjectAttributeEnumClustered
                    Dim parClustered As ISAFParams
                    ' Each call builds a new params object from the connection's parent, naming
                    ' IDREF as both the clustered and the primary key.
                    parClustered = mSAFConnect.Parent.newISAFParams
                    ParamsValue(parClustered, {"Clustered"}) = "IDREF"
                    ParamsValue(parClustered, {"Primary"}) = "IDREF"
                    Return parClustered
                Case SAFObjectAttributeEnumCascadeRelations
                    ' ReDim (34, 2) gives 35 rows of 3 columns: the related type name, the column
                    ' in that type, and a Boolean flag. Adding a relation means raising the first
                    ' bound as well as filling the new row.
                    Dim retval(,) As Object
                    ReDim retval(34, 2)
                    retval(0, 0) = "VDVoucherRow"
                    retval(0, 1) = "IDSOURCEDOC"
                    retval(0, 2) = True
                    retval(1, 0) = "GRComment"
                    retval(1, 1) = "IDGDOCUMENT"
                    retval(1, 2) = False
                    retval(2, 0) = "GDocRel"
                    retval(2, 1) = "IDPREVDOC"
                    retval(2, 2) = False
                    ' One type can appear on several rows with different columns, as GDocRel does
                    ' here for IDPREVDOC and IDNEXTDOC.
                    retval(3, 0) = "GDocRel"
                    retval(3, 1) = "IDNEXTDOC"
                    retval(3, 2) = False
                    retval(4, 0) = "GDTax"
                    retval(4, 1) = "IDGDOCUMENT"
                    retval(4, 2) = False
                    retval(5, 0) = "BBooking"
                    retval(5, 1) = "IDDOC"
                    retval(5, 2) = False
                    retval(6, 0) = "BDBookingO"
                    retval(6, 1) = "IDSOURCEDOC"
                    retval(6, 2) = True
                    retval(7, 0) = "BTBooking"
                    retval(7, 1) = "IDDOC"
                    retval(7, 2) = False
                    retval(8, 0) = "BPBookingRow"
                    retval(8, 1) = "IDDOC"
                    retval(8, 2) = False
                    retval(9, 0) = "BPDaybookRow"
                    retval(9, 1) = "IDGDOCUMENT"
                    retval(9, 2) = False
                    retval(10, 0) = "VPBalanceVoucher"
                    retval(10, 1) = "IDGDOCUMENT"
                    retval(10, 2) = False
                    retval(11, 0) = "VPBalanceDoc"
                    retval(11, 1) = "IDGDOCUMENT"
                    retval(11, 2) = False
                    retval(12, 0) = "VPIBalanceRow"
                    retval(12, 1) = "IDGDOCUMENT"
                    retval(12, 2) = False
                    retval(13, 0) = "VPIBalanceDoc"
                    retval(13, 1) = "IDGDOCUMENT"
                    retval(13, 2) = False
                    retval(14, 0) = "VPIBalanceDoc"
                    retval(14, 1) = "IDSOURCEDOC"
                    retval(14, 2) = False
                    retval(15, 0) = "VPIBalanceDoc"
                    retval(15, 1) = "IDSDINVOICE"
                    retval(15, 2) = False
                    retval(16, 0) = "VPIMadeOutVoucher"
                    retval(16, 1) = "IDGDOCUMENT"
                    retval(16, 2) = False
                    retval(17, 0) = "VPIMadeOutDoc"
                    retval(17, 1) = "IDGDOCUMENT"
                    retval(17, 2) = False
                    retval(18, 0) = "VPIMadeOutPenalty"
                    retval(18, 1) = "IDGDOCUMENT"
                    retval(18, 2) = False
                    retval(19, 0) = "VPFlowRow"
                    retval(19, 1) = "IDGDOCUMENT"
                    retval(19, 2) = False
                    retval(20, 0) = "VPFlowDoc"
                    retval(20, 1) = "IDGDOCUMENT"
                    retval(20, 2) = False
                    retval(21, 0) = "VPSettlVoucher"
                    retval(21, 1) = "IDGDOCUMENT"
                    retval(21, 2) = False
                    retval(22, 0) = "VPSettlDoc"
                    retval(22, 1) = "IDGDOCUMENT"
                    retval(22, 2) = False
                    retval(23, 0) = "SAFBTransaction"
                    retval(23, 1) = "IDSOURCEDOC"
                    retval(23, 2) = False
                    retval(24, 0) = "SAFBTransaction"
                    retval(24, 1) = "IDGDOCUMENT"
                    retval(24, 2) = False
                    retval(25, 0) = "VPTelebankRow"
                    retval(25, 1) = "IDGDOCUMENT"
                    retval(25, 2) = False
                    retval(26, 0) = "DOPosition"
                    retval(26, 1) = "IDGDOCUMENT"
                    retval(26, 2) = True
                    retval(27, 0) = "DDStoreDRow"
                    retval(27, 1) = "IDGDOCUMENT"
                    retval(27, 2) = False
                    retval(28, 0) = "DDStoreDRow"
                    retval(28, 1) = "IDDOC"
                    retval(28, 2) = False
                    retval(29, 0) = "SAFNoteRow"
                    retval(29, 1) = "IDGDOCUMENT"
                    retval(29, 2) = False
                    retval(30, 0) = "SAFNote"
                    retval(30, 1) = "IDGDOCUMENT"
                    retval(30, 2) = False
                    retval(31, 0) = "GDDraft"
                    retval(31, 1) = "IDCREATEDDOC1"
                    retval(31, 2) = False
                    retval(32, 0) = "GDDraft"
                    retval(32, 1) = "IDCREATEDDOC2"
                    retval(32, 2) = False
                    retval(33, 0) = "BPGLedgerRow"
                    retval(33, 1) = "IDGDOCUMENT"
                    retval(33, 2) = False
                    retval(34, 0) = "VPIKMDInf"
                    retval(34, 1) = "IDGDOCUMENT"
                    retval(34, 2) = False
                    Return retval
                Case SAFObjectAttributeEnumErrorDescription
                    ' Gives the text captured by the last failed IsValid check, not mData's own
                    ' attribute.
                    Return mErrorDescription
                Case SAFObjectAttributeEnumAttrGround
                    ' This attribute and the next are fixed to False here instead of being read
                    ' from mData.
                    Return False
                Case SAFObjectAttributeEnumAttrNoChangeStructure
                    Return False
                Case SAFObjectAttributeEnumTransactionMask
                    ' A constant returned without consulting mData.
                    Return 117
                Case Else
                    ' Every index not listed above is answered by mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same split between object references and strings or values as the Field
            ' setter. The setter never intercepts the indexes that the getter overrides, so
            ' writing ErrorDescription, for example, reaches mData while reading it still returns
            ' the local value.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' The connection is stored on every assignment, but mData is built only on the first
            ' one. A later assignment changes mSAFConnect here without passing the new connection
            ' to the existing mData.
            mSAFConnect = value
            'Založení dataobjektu, pokud již není
            If mData Is Nothing Then
                ' mData gets this object as its parent and the same connection before InitFields
                ' runs, so field setup can rely on both.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                'Vnitøní inicializace
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(Value As ISAFObject)
            ' The parent is kept only in this class; mData's own Parent stays this object, as set
            ' when it was created.
            mParent = Value
        End Set
    End Property

End Class

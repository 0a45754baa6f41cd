' SDExpenseD exposes the ISAFObject interface by forwarding almost every member to a wrapped
' implementation object, mData, which it gets from the connection the first time SAFConnect is
' assigned. SAFConnect must therefore be set before any other member is used: until then mData is
' Nothing, and every forwarding call would throw a null reference error. AddNew and Delete also
' call the class's OnAddNew and OnDelete hooks around the forwarded call. The Field setter follows
' dotted paths into a related object. The Attributes getter answers several attribute kinds itself
' with fixed index, relation and class-id data, and passes all other kinds to mData.
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class SDExpenseD
    Implements SAFTypeLibNET.ISAFObject


    ''' <summary>
    ''' Returns a constant type name instead of asking mData, so the name stays the same whatever
    ''' implementation the connection supplies.
    ''' </summary>
    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return ("SDExpenseD")
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    ''' <summary>
    ''' mData.AddNew runs before OnAddNew, so the hook sees the newly added record. The hook runs
    ''' even when mData.AddNew returns False, and its outcome does not change the returned result.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
        OnAddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' The order is the reverse of AddNew: OnDelete runs first, while mData still holds the current
    ''' record, and only then is the record deleted. The hook runs whatever mData.Delete later
    ''' returns.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        ISAFObject_Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and the optional start position, Nothing by default, are passed to mData
    ''' unchanged, so mData alone decides how they are interpreted.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags are forwarded with the same defaults this signature declares.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1 and is passed through as is, so mData alone decides what that value
    ''' selects.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to mData. Writes take one of three routes, depending on the value's
    ''' type and on whether the field name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Reference values other than String are stored with a property assignment, as object
            ' references. Strings and value types go through let_Field below. An object value is
            ' stored under pIndex even if the name contains a dot, because this test runs before
            ' the path check.
            If IsReference(value) AndAlso Not (TypeOf (value) Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' AttrAllowPathFields is switched on in mData before the related object is read,
                ' and nothing here switches it off again.
                mData.let_Attributes(ISAFObjectAttributeEnum.AttrAllowPathFields, True)
                Dim pPos As Integer
                ' Only the first dot splits the name. For "IDGRPRICELIST.NAME", pPos is 14, so
                ' Left gives "IDGRPRICELIST" and Mid gives "NAME". For "A.B.C", the remainder
                ' "B.C" is handed unchanged to the related object's Field setter.
                pPos = InStr(1, pIndex, ".")
                Dim objNext As ISAFObject = mData.Field(Left(pIndex, pPos - 1))
                objNext.Field(Mid(pIndex, pPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Order, Filter and Query are plain strings held and applied by mData.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The bookmark is stored and returned as an opaque object whose format is defined by mData.
    ''' </summary>
    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Each recognised index returns early from its Case. Case Else is empty, so any other index
    ''' falls through to the forwarding call at the end of the getter.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.AttrLoadByDefault
                    Dim xParamsI As ISAFParams
                    ' A new params object is built on every read, taken from the connection's
                    ' parent. Each of the six entries is named I_SDExpenseD_<column> and stores
                    ' that column under Field_1. Clustered and Primary both name IDREF.
                    xParamsI = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(xParamsI, "I_SDExpenseD_IDSDORDER", "Field_1") = "IDSDORDER"
                    ParamsValue(xParamsI, "I_SDExpenseD_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    ParamsValue(xParamsI, "I_SDExpenseD_IDGRCOMPCONTPERSON", "Field_1") = "IDGRCOMPCONTPERSON"
                    ParamsValue(xParamsI, "I_SDExpenseD_IDGRPRICELIST", "Field_1") = "IDGRPRICELIST"
                    ParamsValue(xParamsI, "I_SDExpenseD_IDDEBTACCOUNT", "Field_1") = "IDDEBTACCOUNT"
                    ParamsValue(xParamsI, "I_SDExpenseD_IDREALINCOMEACCOUNT", "Field_1") = "IDREALINCOMEACCOUNT"
                    ParamsValue(xParamsI, "Clustered") = "IDREF"
                    ParamsValue(xParamsI, "Primary") = "IDREF"
                    Return (xParamsI)

                Case ISAFObjectAttributeEnum.AttrTOData
                    ' VB array bounds are inclusive, so data(35, 2) holds 36 rows of 3 columns.
                    ' Each row holds an object type name, a column of that type, and a Boolean
                    ' flag. Some types appear on more than one row with different columns, such as
                    ' GDocRel with IDPREVDOC and IDNEXTDOC. The flag is True only on rows 1, 7 and
                    ' 27.
                    Dim data(35, 2) As Object

                    data(0, 0) = "GDPromptDate" : data(0, 1) = "IDSDCONSIGNMD" : data(0, 2) = False
                    data(1, 0) = "VDVoucherRow" : data(1, 1) = "IDSOURCEDOC" : data(1, 2) = True
                    data(2, 0) = "GRComment" : data(2, 1) = "IDGDOCUMENT" : data(2, 2) = False
                    data(3, 0) = "GDocRel" : data(3, 1) = "IDPREVDOC" : data(3, 2) = False
                    data(4, 0) = "GDocRel" : data(4, 1) = "IDNEXTDOC" : data(4, 2) = False
                    data(5, 0) = "GDTax" : data(5, 1) = "IDGDOCUMENT" : data(5, 2) = False
                    data(6, 0) = "BBooking" : data(6, 1) = "IDDOC" : data(6, 2) = False
                    data(7, 0) = "BDBookingO" : data(7, 1) = "IDSOURCEDOC" : data(7, 2) = True
                    data(8, 0) = "BTBooking" : data(8, 1) = "IDDOC" : data(8, 2) = False
                    data(9, 0) = "BPBookingRow" : data(9, 1) = "IDDOC" : data(9, 2) = False
                    data(10, 0) = "BPDaybookRow" : data(10, 1) = "IDGDOCUMENT" : data(10, 2) = False
                    data(11, 0) = "VPBalanceVoucher" : data(11, 1) = "IDGDOCUMENT" : data(11, 2) = False
                    data(12, 0) = "VPBalanceDoc" : data(12, 1) = "IDGDOCUMENT" : data(12, 2) = False
                    data(13, 0) = "VPIBalanceRow" : data(13, 1) = "IDGDOCUMENT" : data(13, 2) = False
                    data(14, 0) = "VPIBalanceDoc" : data(14, 1) = "IDGDOCUMENT" : data(14, 2) = False
                    data(15, 0) = "VPIBalanceDoc" : data(15, 1) = "IDSOURCEDOC" : data(15, 2) = False
                    data(16, 0) = "VPIBalanceDoc" : data(16, 1) = "IDSDINVOICE" : data(16, 2) = False
                    data(17, 0) = "VPIMadeOutVoucher" : data(17, 1) = "IDGDOCUMENT" : data(17, 2) = False
                    data(18, 0) = "VPIMadeOutDoc" : data(18, 1) = "IDGDOCUMENT" : data(18, 2) = False
                    data(19, 0) = "VPIMadeOutPenalty" : data(19, 1) = "IDGDOCUMENT" : data(19, 2) = False
                    data(20, 0) = "VPFlowRow" : data(20, 1) = "IDGDOCUMENT" : data(20, 2) = False
                    data(21, 0) = "VPFlowDoc" : data(21, 1) = "IDGDOCUMENT" : data(21, 2) = False
                    data(22, 0) = "VPSettlVoucher" : data(22, 1) = "IDGDOCUMENT" : data(22, 2) = False
                    data(23, 0) = "VPSettlDoc" : data(23, 1) = "IDGDOCUMENT" : data(23, 2) = False
                    data(24, 0) = "SAFBTransaction" : data(24, 1) = "IDSOURCEDOC" : data(24, 2) = False
                    data(25, 0) = "SAFBTransaction" : data(25, 1) = "IDGDOCUMENT" : data(25, 2) = False
                    data(26, 0) = "VPTelebankRow" : data(26, 1) = "IDGDOCUMENT" : data(26, 2) = False
                    data(27, 0) = "DOPosition" : data(27, 1) = "IDGDOCUMENT" : data(27, 2) = True
                    data(28, 0) = "DDStoreDRow" : data(28, 1) = "IDGDOCUMENT" : data(28, 2) = False
                    data(29, 0) = "DDStoreDRow" : data(29, 1) = "IDDOC" : data(29, 2) = False
                    data(30, 0) = "SAFNoteRow" : data(30, 1) = "IDGDOCUMENT" : data(30, 2) = False
                    data(31, 0) = "SAFNote" : data(31, 1) = "IDGDOCUMENT" : data(31, 2) = False
                    data(32, 0) = "GDDraft" : data(32, 1) = "IDCREATEDDOC1" : data(32, 2) = False
                    data(33, 0) = "GDDraft" : data(33, 1) = "IDCREATEDDOC2" : data(33, 2) = False
                    data(34, 0) = "BPGLedgerRow" : data(34, 1) = "IDGDOCUMENT" : data(34, 2) = False
                    data(35, 0) = "VPIKMDInf" : data(35, 1) = "IDGDOCUMENT" : data(35, 2) = False
                    Return (data)

                ' Returns the class's own error text rather than asking mData.
                Case ISAFObjectAttributeEnum.AttrObjectError
                    Return (mErrorDescription)

                ' Both this attribute and AttrBackupData are fixed at False for this type,
                ' whatever mData would report.
                Case ISAFObjectAttributeEnum.AttrDefaultFieldsCreated
                    Return (False)

                Case ISAFObjectAttributeEnum.AttrBackupData
                    Return (False)

                ' A fixed class number that belongs to this type and is never read from mData.
                Case ISAFObjectAttributeEnum.AttrSAFClassID
                    Return (3115)

                Case Else
            End Select
            ' Reached only for indices not handled above.
            ISAFObject_Attributes = mData.Attributes(index)
        End Get
        Set(value As Object)
            ' Uses the same split as the Field setter: non-String references are assigned as
            ' objects, and everything else goes through let_Attributes. There is no path handling
            ' here.
            If IsReference(value) AndAlso Not (TypeOf (value) Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' mSAFConnect is replaced on every assignment, but mData is created only on the first
            ' one. A later assignment leaves mData attached to the connection it was first given.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are set on mData before InitFields runs. InitFields runs
                ' only once, right after mData is first created.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is kept in mParent here and not forwarded. mData's own Parent is always this
    ''' object.
    ''' </summary>
    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class

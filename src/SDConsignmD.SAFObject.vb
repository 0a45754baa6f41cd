' Implements ISAFObject for the "SDConsignmD" type, mostly by forwarding each member to an inner
' implementation object, mData, that the connection supplies. Setting SAFConnect must happen
' first: it creates mData once, points mData's Parent back at this wrapper and runs InitFields,
' and nearly every other member dereferences mData. The class's own logic is in three places. The
' Field setter resolves dotted paths into linked objects. The Attributes getter builds the
' link-parameter set and the table of detail objects, and overrides a few flags with constants.
' Parent, the connection and the error text are kept in fields shared with the rest of the partial
' class.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SDConsignmD
	Implements ISAFObject

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Returns the type name as a fixed literal, identical to the class name.
            SAFType = "SDConsignmD"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
	End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        ' The inner object's result is what AddNew returns, but OnAddNew runs afterwards whether
        ' that result was True or False.
        AddNew = mData.AddNew()

        OnAddNew()
	End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
	End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
	End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
	End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
	End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
	End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
	End Function

    ''' <summary>
    ''' Implements ISAFObject.Count under the local name RecCount and returns mData.Count unchanged.
    ''' </summary>
    Private ReadOnly Property RecCount() As Integer Implements ISAFObject.Count
        Get
            RecCount = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three flags are passed through as given, so the defaults here (memberQuery True,
        ' deep False, localQuery False) are the ones mData receives when a caller omits them.
        Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
	End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
	End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default rows value of -1 and the Nothing start and fields values are forwarded
        ' untouched, so mData decides what they mean.
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' A non-string reference, such as a linked object, is stored with reference assignment
            ' through the Field property. Strings are excluded here so that they fall through to
            ' the scalar paths below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' A name containing a dot is treated as a path into a linked object. The Autoload
                ' attribute is switched on for mData before the linked field is read, and it is
                ' left on afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_Autoload, True)
                Dim dotPos As Integer
                ' Only the first dot splits the path. For "A.B.C", dotPos is 2, Left gives "A" and
                ' Mid gives "B.C", so the nested object's own Field setter resolves the rest of
                ' the path.
                dotPos = InStr(1, pIndex, ".", CompareMethod.Binary)

                Dim obj As ISAFObject
                obj = mData.Field(Left(pIndex, dotPos - 1))
                obj.Field(Mid(pIndex, dotPos + 1)) = Value
            Else
                ' Plain values and strings without a dot in the name are written through
                ' let_Field, the value-assignment form of the property.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Set(ByVal Value As String)
            mData.Order() = Value
        End Set
        Get
            Order = mData.Order
        End Get
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Set(ByVal Value As String)
            mData.Filter() = Value
        End Set
        Get
            Filter = mData.Filter
        End Get
    End Property


    Private Property Query() As String Implements ISAFObject.Query
        Set(ByVal Value As String)
            mData.Query() = Value
        End Set
        Get
            Query = mData.Query
        End Get
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
        Get
            Bookmark = mData.Bookmark
        End Get
    End Property

    Private Property Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim tmpParams As ISAFParams
            Dim objects(,) As Object
            Select Case pIndex
                Case ISAFObjectAttributeEnum.SAFObjectAttribute_LinkParams
                    ' A fresh parameter set is built from the connection's parent on every read,
                    ' so this case needs SAFConnect to have been set.
                    tmpParams = mSAFConnect.Parent.newISAFParams()
                    ' Each link is keyed by an index name of the form I_SDConsignmD_<column>, and
                    ' its Field_1 entry names that same column.
                    ParamsValue(tmpParams, "I_SDConsignmD_IDSDORDER", "Field_1") = "IDSDORDER"
                    ParamsValue(tmpParams, "I_SDConsignmD_IDSDINVOICE", "Field_1") = "IDSDINVOICE"
                    ParamsValue(tmpParams, "I_SDConsignmD_IDGRCOMPCONTPERSON", "Field_1") = "IDGRCOMPCONTPERSON"
                    ParamsValue(tmpParams, "I_SDConsignmD_IDGRPRICELIST", "Field_1") = "IDGRPRICELIST"
                    ParamsValue(tmpParams, "I_SDConsignmD_IDDEBTACCOUNT", "Field_1") = "IDDEBTACCOUNT"
                    ParamsValue(tmpParams, "I_SDConsignmD_IDREALINCOMEACCOUNT", "Field_1") = "IDREALINCOMEACCOUNT"

                    ' Both the clustered and the primary key use the single column IDREF.
                    ParamsValue(tmpParams, "Clustered") = "IDREF"
                    ParamsValue(tmpParams, "Primary") = "IDREF"

                    Attributes = tmpParams
                Case ISAFObjectAttributeEnum.SAFObjectAttribute_DetailsObjects
                    ' The bounds (35, 2) give 36 rows of 3 columns. Each row holds a detail object
                    ' type name, the column of that type that refers to this document, and a
                    ' Boolean flag.
                    ReDim objects(35, 2)
                    objects(0, 0) = "GDPromptDate" : objects(0, 1) = "IDSDCONSIGNMD" : objects(0, 2) = False
                    ' Only three rows set the flag to True: VDVoucherRow, BDBookingO and
                    ' DOPosition. Some type names appear more than once with different columns,
                    ' for example GDocRel with IDPREVDOC and IDNEXTDOC, and VPIBalanceDoc with
                    ' three columns.
                    objects(1, 0) = "VDVoucherRow" : objects(1, 1) = "IDSOURCEDOC" : objects(1, 2) = True
                    objects(2, 0) = "GRComment" : objects(2, 1) = "IDGDOCUMENT" : objects(2, 2) = False
                    objects(3, 0) = "GDocRel" : objects(3, 1) = "IDPREVDOC" : objects(3, 2) = False
                    objects(4, 0) = "GDocRel" : objects(4, 1) = "IDNEXTDOC" : objects(4, 2) = False
                    objects(5, 0) = "GDTax" : objects(5, 1) = "IDGDOCUMENT" : objects(5, 2) = False
                    objects(6, 0) = "BBooking" : objects(6, 1) = "IDDOC" : objects(6, 2) = False
                    objects(7, 0) = "BDBookingO" : objects(7, 1) = "IDSOURCEDOC" : objects(7, 2) = True
                    objects(8, 0) = "BTBooking" : objects(8, 1) = "IDDOC" : objects(8, 2) = False
                    objects(9, 0) = "BPBookingRow" : objects(9, 1) = "IDDOC" : objects(9, 2) = False
                    objects(10, 0) = "BPDaybookRow" : objects(10, 1) = "IDGDOCUMENT" : objects(10, 2) = False
                    objects(11, 0) = "VPBalanceVoucher" : objects(11, 1) = "IDGDOCUMENT" : objects(11, 2) = False
                    objects(12, 0) = "VPBalanceDoc" : objects(12, 1) = "IDGDOCUMENT" : objects(12, 2) = False
                    objects(13, 0) = "VPIBalanceRow" : objects(13, 1) = "IDGDOCUMENT" : objects(13, 2) = False
                    objects(14, 0) = "VPIBalanceDoc" : objects(14, 1) = "IDGDOCUMENT" : objects(14, 2) = False
                    objects(15, 0) = "VPIBalanceDoc" : objects(15, 1) = "IDSOURCEDOC" : objects(15, 2) = False
                    objects(16, 0) = "VPIBalanceDoc" : objects(16, 1) = "IDSDINVOICE" : objects(16, 2) = False
                    objects(17, 0) = "VPIMadeOutVoucher" : objects(17, 1) = "IDGDOCUMENT" : objects(17, 2) = False
                    objects(18, 0) = "VPIMadeOutDoc" : objects(18, 1) = "IDGDOCUMENT" : objects(18, 2) = False
                    objects(19, 0) = "VPIMadeOutPenalty" : objects(19, 1) = "IDGDOCUMENT" : objects(19, 2) = False
                    objects(20, 0) = "VPFlowRow" : objects(20, 1) = "IDGDOCUMENT" : objects(20, 2) = False
                    objects(21, 0) = "VPFlowDoc" : objects(21, 1) = "IDGDOCUMENT" : objects(21, 2) = False
                    objects(22, 0) = "VPSettlVoucher" : objects(22, 1) = "IDGDOCUMENT" : objects(22, 2) = False
                    objects(23, 0) = "VPSettlDoc" : objects(23, 1) = "IDGDOCUMENT" : objects(23, 2) = False
                    objects(24, 0) = "SAFBTransaction" : objects(24, 1) = "IDSOURCEDOC" : objects(24, 2) = False
                    objects(25, 0) = "SAFBTransaction" : objects(25, 1) = "IDGDOCUMENT" : objects(25, 2) = False
                    objects(26, 0) = "VPTelebankRow" : objects(26, 1) = "IDGDOCUMENT" : objects(26, 2) = False
                    objects(27, 0) = "DOPosition" : objects(27, 1) = "IDGDOCUMENT" : objects(27, 2) = True
                    objects(28, 0) = "DDStoreDRow" : objects(28, 1) = "IDGDOCUMENT" : objects(28, 2) = False
                    objects(29, 0) = "DDStoreDRow" : objects(29, 1) = "IDDOC" : objects(29, 2) = False
                    objects(30, 0) = "SAFNoteRow" : objects(30, 1) = "IDGDOCUMENT" : objects(30, 2) = False
                    objects(31, 0) = "SAFNote" : objects(31, 1) = "IDGDOCUMENT" : objects(31, 2) = False
                    objects(32, 0) = "GDDraft" : objects(32, 1) = "IDCREATEDDOC1" : objects(32, 2) = False
                    objects(33, 0) = "GDDraft" : objects(33, 1) = "IDCREATEDDOC2" : objects(33, 2) = False
                    objects(34, 0) = "BPGLedgerRow" : objects(34, 1) = "IDGDOCUMENT" : objects(34, 2) = False
                    objects(35, 0) = "VPIKMDInf" : objects(35, 1) = "IDGDOCUMENT" : objects(35, 2) = False
                    Attributes = objects
                Case ISAFObjectAttributeEnum.SAFObjectAttribute_Error
                    ' Returns the text held in mErrorDescription rather than asking mData.
                    Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectAttribute_AutoIncrement
                    ' AutoIncrement, FlowAutoInc and AccessLevel are answered with constants here
                    ' and are never read from mData.
                    Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectAttribute_FlowAutoInc
                    Attributes = True
                Case ISAFObjectAttributeEnum.SAFObjectAttribute_AccessLevel
                    Attributes = 9
                Case Else
                    ' Every attribute not handled above, including Autoload, is read from the
                    ' inner object.
                    Attributes = mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' The setter uses the same split as the Field setter. Object references go through
            ' reference assignment, while strings and plain values go through let_Attributes.
            ' Setting a constant-valued attribute still reaches mData but does not change what the
            ' getter returns.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(pIndex) = Value
            Else
                mData.let_Attributes(pIndex, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Set(ByVal Value As Object)
            mData.Tag() = Value
        End Set
        Get
            Tag = mData.Tag
        End Get
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Set(ByVal Value As ISAFConnect)
            ' The stored connection is replaced on every assignment. mData is created only when it
            ' is still Nothing, so later assignments leave the existing mData with the connection
            ' it received first.
            mSAFConnect = Value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent is this wrapper, not mParent, so calls made by mData
                ' reach this class's members.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only after mData has its parent and connection, and only on the
                ' first assignment.
                InitFields()
            End If
        End Set
        Get
            SAFConnect = mSAFConnect
        End Get
    End Property

    ''' <summary>
    ''' Parent is kept in mParent on this wrapper and is not passed on to mData.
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

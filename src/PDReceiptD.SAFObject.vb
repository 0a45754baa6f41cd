' Exposes a PDReceiptD record set through the ISAFObject interface by forwarding almost every
' member to mData, an inner implementation object that the connection supplies. mData is created
' only when SAFConnect is first assigned, so that assignment must come before any other member is
' used. Until then every forwarding member meets a Nothing mData. The Field and Attributes setters
' pick between object assignment and the Let_ methods depending on the value's type. The
' Attributes getter answers a few indices itself and passes the rest to mData. AddNew also runs
' the class's OnAddNew hook.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Partial Public Class PDReceiptD
    Implements ISAFObject, ISAFCallback


    ''' <summary>
    ''' Reports a fixed type name that matches the class name, independent of mData.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "PDReceiptD"
        End Get
    End Property

    ''' <summary>
    ''' Forwards to mData, so it needs SAFConnect to have been set first, or mData is still Nothing.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' OnAddNew runs after the inner AddNew whatever that call returned, and the stored result is
    ''' still returned to the caller.
    ''' </summary>
    Private Function iSAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        iSAFObject_AddNew = mData.AddNew()
        OnAddNew()
    End Function

    Private Function iSAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        iSAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' The offset and optional start position pass through unchanged; the outcome depends entirely
    ''' on mData.
    ''' </summary>
    Private Function iSAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function iSAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function iSAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function iSAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function iSAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property iSAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get

    End Property

    ''' <summary>
    ''' The optional flags keep these defaults (member query on, not deep, not local) when callers
    ''' omit them, and mData receives them as given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' When direction is omitted, Nothing converts to the enum's zero value before it is forwarded.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    ''' <summary>
    ''' The default of -1 rows and the other defaults are handed to mData without interpretation
    ''' here.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData; writes are routed below according to the value's type and the
    ''' shape of the name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' String is a .NET reference type, so it is excluded here so that strings take the
            ' value path. Non-string objects are assigned directly even if pIndex contains a dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' For a dotted name such as "Order.Code", s is 6. "Order" is read from mData as a
                ' child object, and "Code" is set on that child. Only the first dot splits here.
                ' Attribute 7 is set True on mData before the child is touched. If the named field
                ' is Nothing, or is not an ISAFObject, the assignment fails with an exception.
                mData.let_Attributes(7, True)
                Dim s As Integer
                Dim i As ISAFObject
                s = InStr(1, pIndex, ".")
                i = mData.Field(Left(pIndex, s - 1))
                i.Field(Mid(pIndex, s + 1)) = Value
            Else
                ' Plain values such as numbers, dates and strings go through Let_Field rather than
                ' the Field setter.
                mData.Let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query store and return strings in mData only; this class keeps no copy.
    ''' </summary>
    Private Property iSAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order()
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property iSAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter()
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property iSAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query()
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property iSAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get

    End Property

    Private ReadOnly Property iSAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get

    End Property

    ''' <summary>
    ''' The bookmark is kept opaque as Object and passed through both ways.
    ''' </summary>
    Private Property iSAFObject_BookMark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers indices 55, 39 and 37 and three named attributes itself, and forwards
    ''' every other index to mData.
    ''' </summary>
    Private Property iSAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Each read builds a fresh params object from the connection's parent. It fills keyed
            ' entries for three index names plus "Clustered" and "Primary", both "IDREF". Callers
            ' therefore never share one instance.
            If index = 55 Then
                Dim lParams As ISAFParams
                lParams = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(lParams, {"I_PDReceiptD_IDPURCHASEACCOUNT", "Field_1"}) = "IDPURCHASEACCOUNT"
                SAFServFunctions.ParamsValue(lParams, {"I_PDReceiptD_IDPDINVOICE", "Field_1"}) = "IDPDINVOICE"
                SAFServFunctions.ParamsValue(lParams, {"I_PDReceiptD_IDPDORDER", "Field_1"}) = "IDPDORDER"
                SAFServFunctions.ParamsValue(lParams, {"Clustered"}) = "IDREF"
                SAFServFunctions.ParamsValue(lParams, {"Primary"}) = "IDREF"

                Return lParams
            ElseIf index = 39 Then
                ' Bounds are inclusive, so this gives 36 rows of 3 untyped columns: a type name, a
                ' field name and a Boolean. Some type names repeat with different fields, e.g.
                ' VPIBalanceDoc three times. Only rows 1, 7 and 27 carry True. A new row needs a
                ' larger first bound.
                Dim joinfields(35, 2)
                joinfields(0, 0) = "GDPromptDate" : joinfields(0, 1) = "IDPDRECEIPTD" : joinfields(0, 2) = False
                joinfields(1, 0) = "VDVoucherRow" : joinfields(1, 1) = "IDSOURCEDOC" : joinfields(1, 2) = True
                joinfields(2, 0) = "GRComment" : joinfields(2, 1) = "IDGDOCUMENT" : joinfields(2, 2) = False
                joinfields(3, 0) = "GDocRel" : joinfields(3, 1) = "IDPREVDOC" : joinfields(3, 2) = False
                joinfields(4, 0) = "GDocRel" : joinfields(4, 1) = "IDNEXTDOC" : joinfields(4, 2) = False
                joinfields(5, 0) = "GDTax" : joinfields(5, 1) = "IDGDOCUMENT" : joinfields(5, 2) = False
                joinfields(6, 0) = "BBooking" : joinfields(6, 1) = "IDDOC" : joinfields(6, 2) = False
                joinfields(7, 0) = "BDBookingO" : joinfields(7, 1) = "IDSOURCEDOC" : joinfields(7, 2) = True
                joinfields(8, 0) = "BTBooking" : joinfields(8, 1) = "IDDOC" : joinfields(8, 2) = False
                joinfields(9, 0) = "BPBookingRow" : joinfields(9, 1) = "IDDOC" : joinfields(9, 2) = False
                joinfields(10, 0) = "BPDaybookRow" : joinfields(10, 1) = "IDGDOCUMENT" : joinfields(10, 2) = False
                joinfields(11, 0) = "VPBalanceVoucher" : joinfields(11, 1) = "IDGDOCUMENT" : joinfields(11, 2) = False
                joinfields(12, 0) = "VPBalanceDoc" : joinfields(12, 1) = "IDGDOCUMENT" : joinfields(12, 2) = False
                joinfields(13, 0) = "VPIBalanceRow" : joinfields(13, 1) = "IDGDOCUMENT" : joinfields(13, 2) = False
                joinfields(14, 0) = "VPIBalanceDoc" : joinfields(14, 1) = "IDGDOCUMENT" : joinfields(14, 2) = False
                joinfields(15, 0) = "VPIBalanceDoc" : joinfields(15, 1) = "IDSOURCEDOC" : joinfields(15, 2) = False
                joinfields(16, 0) = "VPIBalanceDoc" : joinfields(16, 1) = "IDSDINVOICE" : joinfields(16, 2) = False
                joinfields(17, 0) = "VPIMadeOutVoucher" : joinfields(17, 1) = "IDGDOCUMENT" : joinfields(17, 2) = False
                joinfields(18, 0) = "VPIMadeOutDoc" : joinfields(18, 1) = "IDGDOCUMENT" : joinfields(18, 2) = False
                joinfields(19, 0) = "VPIMadeOutPenalty" : joinfields(19, 1) = "IDGDOCUMENT" : joinfields(19, 2) = False
                joinfields(20, 0) = "VPFlowRow" : joinfields(20, 1) = "IDGDOCUMENT" : joinfields(20, 2) = False
                joinfields(21, 0) = "VPFlowDoc" : joinfields(21, 1) = "IDGDOCUMENT" : joinfields(21, 2) = False
                joinfields(22, 0) = "VPSettlVoucher" : joinfields(22, 1) = "IDGDOCUMENT" : joinfields(22, 2) = False
                joinfields(23, 0) = "VPSettlDoc" : joinfields(23, 1) = "IDGDOCUMENT" : joinfields(23, 2) = False
                joinfields(24, 0) = "SAFBTransaction" : joinfields(24, 1) = "IDSOURCEDOC" : joinfields(24, 2) = False
                joinfields(25, 0) = "SAFBTransaction" : joinfields(25, 1) = "IDGDOCUMENT" : joinfields(25, 2) = False
                joinfields(26, 0) = "VPTelebankRow" : joinfields(26, 1) = "IDGDOCUMENT" : joinfields(26, 2) = False
                joinfields(27, 0) = "DOPosition" : joinfields(27, 1) = "IDGDOCUMENT" : joinfields(27, 2) = True
                joinfields(28, 0) = "DDStoreDRow" : joinfields(28, 1) = "IDGDOCUMENT" : joinfields(28, 2) = False
                joinfields(29, 0) = "DDStoreDRow" : joinfields(29, 1) = "IDDOC" : joinfields(29, 2) = False
                joinfields(30, 0) = "SAFNoteRow" : joinfields(30, 1) = "IDGDOCUMENT" : joinfields(30, 2) = False
                joinfields(31, 0) = "SAFNote" : joinfields(31, 1) = "IDGDOCUMENT" : joinfields(31, 2) = False
                joinfields(32, 0) = "GDDraft" : joinfields(32, 1) = "IDCREATEDDOC1" : joinfields(32, 2) = False
                joinfields(33, 0) = "GDDraft" : joinfields(33, 1) = "IDCREATEDDOC2" : joinfields(33, 2) = False
                joinfields(34, 0) = "BPGLedgerRow" : joinfields(34, 1) = "IDGDOCUMENT" : joinfields(34, 2) = False
                joinfields(35, 0) = "VPIKMDInf" : joinfields(35, 1) = "IDGDOCUMENT" : joinfields(35, 2) = False
                Return joinfields
            ElseIf index = 37 Then
                ' Returns this class's own mErrorDescription, not a value held by mData.
                Return mErrorDescription
            ElseIf index = SAFTypeLibNET.ISAFObjectAttributeEnum.saAllownodisc Then
                Return False
            ElseIf index = SAFTypeLibNET.ISAFObjectAttributeEnum.saLazyload Then
                Return True
            ElseIf index = SAFTypeLibNET.ISAFObjectAttributeEnum.saClustercount Then
                Return 21
            End If

            ' Every index not matched above gets mData's own answer.
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Same type split as the Field setter: non-string objects are assigned and everything
            ' else goes through Let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Let_Attributes(index, Value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on mData, so it exists only after SAFConnect has been assigned.
    ''' </summary>
    Private Property iSAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag() = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection is held here and also handed to mData, which is where record operations
    ''' actually run.
    ''' </summary>
    Private Property iSAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get

        Set(ByVal Value As ISAFConnect)
            Me.mSAFConnect = Value
            ' mData is created only on the first assignment. Later assignments replace
            ' mSAFConnect, but mData keeps the connection given here. Attribute 55 then uses the
            ' new connection while mData uses the old one.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and connection are set on mData before InitFields runs, so field setup
                ' already sees both.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If


        End Set
    End Property

    ''' <summary>
    ''' The outer parent is kept in this class and never passed to mData, whose Parent is always
    ''' this object.
    ''' </summary>
    Private Property iSAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class

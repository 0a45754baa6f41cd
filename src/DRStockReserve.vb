' Implements a COM-visible stock reserve business object that wraps a generic inner ISAFObject
' (mData) obtained from the connection, and forwards most interface members to it. Assigning
' SAFConnect creates mData and builds its field schema through InitFields, so that assignment must
' come before any other member is used, because nearly every member dereferences mData or
' mSAFConnect. Around the forwarding, the class adds a quantity check in IsValid, a refusal rule
' in Delete, DXCode generation in Update, one custom Execute command and index and dependent
' metadata in Attributes. Option Compare Text makes this module's string comparisons, including
' the Execute Select Case and the empty-DXCode test, case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None exposes no generated class interface, so COM clients created through the
''' ProgId reach the object only through ISAFObject.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("DRStockReserve_NET.DRStockReserve")> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class DRStockReserve
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied by the SAFConnect setter; its Parent provides the InitObject queries,
    ''' Translate, newISAFParams and user options used throughout.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records and does storage and navigation; it is created
    ''' once, on the first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; mData.Parent is set to this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Message from the last refusal by IsValid or Delete, returned for sdSAFAttrError; it keeps
    ''' its text until another refusal overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' The check runs only when the record is linked to a store row and the CheckLotReserve user
    ''' option (default 1) is nonzero; otherwise the record is valid. It finds that row's receiver
    ''' store and nets, over this reserve's other relation rows, the quantity that store sent minus
    ''' what it received. Example: receiver store 5, one other row sent from 5 with 10, one received
    ''' into 5 with 3, so summ = 7; Quantity 6 fails, Quantity 7 passes.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' And, not AndAlso, so the user option is read even when IDDDStoreDRow is 0.
            If CInt(mData.Field("IDDDStoreDRow")) <> 0 _
            And CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckLotReserve", 1, False)) <> 0 Then
                Dim receiverStore As Integer
                Dim obj As ISAFObject
                ' TOP 1 reads the single store row referenced by this reserve; its IDReceiverStore
                ' becomes the store the following sum is measured against.
                obj = mSAFConnect.Parent.InitObject("SELECT TOP 1 X.IDReceiverStore FROM DDStoreDRow X WHERE ID = " & CStr(mData.Field("IDDDStoreDRow")), "", "", 1, 4)
                receiverStore = obj.Field("IDReceiverStore")
                obj = Nothing
                ' The reserve's own store row is excluded. When the StockReservePreReservation
                ' option is 0, rows with DealState 'P' are also left out of the sum; its default
                ' of -1 keeps them in.
                obj = mSAFConnect.Parent.InitObject("SELECT SUM(case when B.IDSenderStore = " & receiverStore & _
                                " then  A.Quantity else 0 end)- SUM(case when B.IDReceiverStore = " &
                                receiverStore & " then A.Quantity else 0 end) AS summ FROM DRStockReserveRel A " &
                                "INNER JOIN DDStoreDRow B ON A.IDDDStoreDRow = B.ID " & _
                                "WHERE A.IDDRStockReserve = " & CStr(mData.Field("ID")) & _
                                " AND A.IDDDStoreDRow <> " & CStr(mData.Field("IDDDStoreDRow")) _
                                & _
                                 If(CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "DRStore", "StockReservePreReservation", -1, False)) = 0, " AND B.DealState <> 'P'", ""), "", "", "", 1)
                ' Quantity must not be smaller than the net amount already moved out of the
                ' receiver store by the other rows.
                If CDec(mData.Field("Quantity")) < CDec(obj.Field("summ")) Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_PassivePartialQuantity")
                    obj = Nothing
                    Return False
                End If
                obj = Nothing
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Deletion is refused while any relation row of this reserve points at a store row other than
    ''' its own IDDDStoreDRow; only rows tied to its own store row may exist.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Dim oTemp As ISAFObject
        oTemp = mSAFConnect.Parent.InitObject("SELECT * FROM DRStockReserveRel WHERE IDDRStockReserve=" & CStr(mData.Field("ID")) & _
                         " AND IDDDStoreDRow<>" & CStr(mData.Field("IDDDStoreDRow")), "", "", "", 1)
        If Not oTemp.EOF() Then
            ' The refusal is reported through mData's error and success attributes, and through
            ' mErrorDescription, which this object's sdSAFAttrError returns.
            mData.let_Attributes(ISAFObjectAttributeEnum.sdSAFAttrError, mSAFConnect.Parent.Translate("Err_DeleteSeries"))
            mErrorDescription = mSAFConnect.Parent.Translate("Err_DeleteSeries")
            mData.let_Attributes(ISAFObjectAttributeEnum.sdSAFAttrSuccess, False)
            ISAFObject_Delete = False
        Else
            ' No foreign relation rows, so the delete is left to mData and its result returned.
            ISAFObject_Delete = mData.Delete()
        End If

        oTemp = Nothing
    End Function

    ''' <summary>
    ''' A record with an empty DXCode gets one from GetDXCode, seeded with a fresh GUID, before
    ''' saving, because DXCODE is required and has a unique index.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        If CStr(mData.Field("DXCode")) = "" Then mData.let_Field("DXCode", GetDXCode(mData, System.Guid.NewGuid.ToString()))
        Return mData.Update()
    End Function

    ''' <summary>
    ''' Sums quantity times relation over Goods_SO rows of this article with sent = 0, whose TS is
    ''' later than the fix_date of the Stockres row with this record's ID. The params argument is
    ''' not read, and no value is returned, so Execute passes back Nothing for this command.
    ''' </summary>
    Public Function reduct_SO_amount(ByRef params As ISAFParams)
        Dim oTemp As ISAFObject
        oTemp = mSAFConnect.Parent.InitObject("SELECT SUM(quantity*relation) AS summ FROM Goods_SO, Unit, Stockres " & _
                    "WHERE Goods_SO.IDArticle=" & CStr(mData.Field("IDGRArticle")) & " AND sent=0 AND Unit.ID=Goods_SO.IDUnit " & _
                    "AND Goods_SO.TS>fix_date AND Stockres.ID=" & CStr(mData.Field("ID")), "", "", "", 4)
        ' The result is saved straight through mData.Update, so this path skips the DXCode step of
        ' this class's Update.
        mData.Field("SO_amount") = oTemp.Field("summ")
        mData.Update()
        oTemp = Nothing
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Both statements after Then belong to the single-line If, so pID is stored as "ID" only
        ' when the caller passed no params; for example, params Nothing and pID 12 gives new
        ' params with ID 12.
        If params Is Nothing Then params = mSAFConnect.Parent.newISAFParams : If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        ' Command names are matched case-insensitively under Option Compare Text; unknown names go
        ' to mData.
        Select Case name
            Case "reduct_SO_amount"
                Return Me.reduct_SO_amount(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears mData's fields and rebuilds the schema: system fields, data fields, three foreign
    ''' keys that must be set and cannot be modified, and four link fields that open related
    ''' objects. It runs only from the SAFConnect setter, when mData is first created.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim Field As ISAFField
            Field = .newField()
            With Field
                .Name = "ID"
                .FType = SAFDataType.sdSAFINTEGER
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldPrimary) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldCannotModify) = True
                .IndexType = IndexTypeEnum.sdSAFINDEXPRIMARY
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdSAFFLAGS
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldCannotModify) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "TS"
                .FType = SAFDataType.sdSAFTIMESTAMP
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldCannotModify) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "SERIALNO"
                .FType = SAFDataType.sdSAFSTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "QUANTITY"
                .FType = SAFDataType.sdSAFNUMERIC
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "PARTIALQUANTITY"
                .FType = SAFDataType.sdSAFINTEGER
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "NAME"
                .FType = SAFDataType.sdSAFSTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "DXCODE"
                .FType = SAFDataType.sdSAFSTRING
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldRequired) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
                .IndexType = IndexTypeEnum.sdSAFINDEXUNIQUE
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "DESCRIPTION"
                .FType = SAFDataType.sdSAFMEMO
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "BESTBEFORE"
                .FType = SAFDataType.sdSAFTIMESTAMP
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)


            Field = .newField()
            With Field
                .Name = "ALTQUANTITY"
                .FType = SAFDataType.sdSAFNUMERIC
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNoTransfer) = True
            End With
            .Add(Field)
            ' The open sales-order quantity that reduct_SO_amount writes.
            Field = .newField()
            Field.Name = "SO_AMOUNT"
            Field.FType = SAFDataType.sdSAFNUMERIC
            .Add(Field)

            ' IDDDSTOREDROW, IDDRSTORE and IDGRARTICLE get relation indexes, matching the index
            ' list returned for sdSAFAttrIndexes.
            Field = .newField()
            With Field
                .Name = "IDDDSTOREDROW"
                .FType = SAFDataType.sdSAFINTEGER
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldCannotModify) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNotNull) = True
                .IndexType = IndexTypeEnum.sdSAFINDEXREL
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "IDDRSTORE"
                .FType = SAFDataType.sdSAFINTEGER
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldCannotModify) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNotNull) = True
                .IndexType = IndexTypeEnum.sdSAFINDEXREL
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.sdSAFINTEGER
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldCannotModify) = True
                .Attributes(ISAFFieldAttributeEnum.sdSAFFldNotNull) = True
                .IndexType = IndexTypeEnum.sdSAFINDEXREL
            End With
            .Add(Field)

            ' One-to-many link: <?> in the link query is filled from this record's ID, so the
            ' field yields every DRSTOCKRESERVEREL record whose IDDRSTOCKRESERVE equals it.
            Field = .newField()
            With Field
                .Name = "DRSTOCKRESERVEREL"
                .FType = SAFDataType.sdSAFOBJECT
                .LinkObject = "DRSTOCKRESERVEREL"
                .LinkAttributes = LinkAttributeEnum.sdSAFLinkRecords + LinkAttributeEnum.sdSAFLinkMany
                .LinkQuery = "IDDRSTOCKRESERVE=<?>"
                With .LinkProperty
                    .Name = "IDDRSTOCKRESERVE"
                    .Value = "ID"
                End With
            End With
            .Add(Field)

            ' Single-record link: the DDSTOREDROW whose ID equals this record's IDDDSTOREDROW.
            ' DRSTORE and GRARTICLE below follow the same pattern with their own foreign keys.
            Field = .newField()
            With Field
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.sdSAFOBJECT
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.sdSAFLinkFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDDSTOREDROW"
                End With
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "DRSTORE"
                .FType = SAFDataType.sdSAFOBJECT
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.sdSAFLinkFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(Field)

            Field = .newField()
            With Field
                .Name = "GRARTICLE"
                .FType = SAFDataType.sdSAFOBJECT
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.sdSAFLinkFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(Field)
        End With

        ' Base query covering the whole table; Filter and Order are applied by mData on top of it.
        mData.Query = "SELECT * FROM DRSTOCKRESERVE"
    End Sub

    ''' <summary>
    ''' Type name the framework uses to identify this object kind.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "DRStockReserve"
        End Get
    End Property

    ''' <summary>
    ''' Init and the members below, through Bookmark, only forward to mData and add no rules of
    ''' their own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    ''' <summary>
    ''' No default values are set here; DXCode is filled only when Update runs.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim suc As Boolean

        suc = mData.AddNew()

        ISAFObject_AddNew = suc
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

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

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.sdSAFFindDirectionDown) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The setter has three paths. Object references other than strings are assigned by reference.
    ''' A dotted name is split at its first dot: "DDSTOREDROW.Quantity" has the dot at position 12,
    ''' so field "Quantity" of the object in link field "DDSTOREDROW" is written. Anything else is a
    ''' plain value assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) _
                AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' ForceRec is set on mData before the linked object's field is written.
                mData.let_Attributes(ISAFObjectAttributeEnum.sdSAFAttrForceRec, True)
                Dim lDel As Integer
                Dim oTemp As ISAFObject
                lDel = InStr(1, pIndex, ".")
                oTemp = mData.Field(Left(pIndex, lDel - 1))
                ' Only the first dot is split here; any further dots stay in the name passed to
                ' the linked object.
                oTemp.Field(Mid(pIndex, lDel + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Index metadata mirrors InitFields: ID is primary and clustered, DXCODE has a unique index
    ''' and each foreign key gets its own single-field index. The dependents array is declared (3,
    ''' 2), which gives four rows of three entries: table name, the column that references this
    ''' object and False. Other indexes fall through to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.sdSAFAttrIndexes
                    Dim oParams As ISAFParams
                    oParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(oParams, "Clustered") = "ID"
                    ParamsValue(oParams, "Primary") = "ID"

                    ParamsValue(oParams, New String() {"U_DRStockReserve_DXCODE", "Unique"}) = True
                    ParamsValue(oParams, New String() {"U_DRStockReserve_DXCODE", "Field_1"}) = "DXCODE"
                    ParamsValue(oParams, New String() {"I_DRStockReserve_IDDDSTOREDROW", "Field_1"}) = "IDDDSTOREDROW"
                    ParamsValue(oParams, New String() {"I_DRStockReserve_IDDRSTORE", "Field_1"}) = "IDDRSTORE"
                    ParamsValue(oParams, New String() {"I_DRStockReserve_IDGRARTICLE", "Field_1"}) = "IDGRARTICLE"

                    ISAFObject_Attributes = oParams
                Case ISAFObjectAttributeEnum.sdSAFAttrDependents
                    Dim dependentsList(3, 2)
                    dependentsList(0, 0) = "DRStockReserveRel" : dependentsList(0, 1) = "IDDRSTOCKRESERVE" : dependentsList(0, 2) = False
                    dependentsList(1, 0) = "DCurDRStockReserve" : dependentsList(1, 1) = "IDDRSTOCKRESERVE" : dependentsList(1, 2) = False
                    dependentsList(2, 0) = "DPAMovementSeries" : dependentsList(2, 1) = "IDDRSTOCKRESERVE" : dependentsList(2, 2) = False
                    dependentsList(3, 0) = "DPInventoryBSeries" : dependentsList(3, 1) = "IDDRSTOCKRESERVE" : dependentsList(3, 2) = False
                    ISAFObject_Attributes = dependentsList
                Case ISAFObjectAttributeEnum.sdSAFAttrError
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.sdSAFAttrCalculated
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.sdSAFAttrCalcFields
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.sdSAFAttrErrorNo
                    ' Fixed value returned for every record, whatever mErrorDescription holds.
                    ISAFObject_Attributes = 42
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same reference-versus-value split as the Field setter, so object attributes are
            ' assigned by reference.
            If IsReference(Value) _
                AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData from the connection, points mData's Parent at this
    ''' wrapper, hands it the connection and builds its fields. Later assignments change only
    ''' mSAFConnect, so mData keeps the connection it was first given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class

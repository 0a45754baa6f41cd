' Wraps a generic data object (mData) obtained from the connection and exposes it through
' ISAFObject for the DRINTRTERMDELIVERY table, passing nearly every member straight through.
' Assigning SAFConnect must come first: it creates mData, makes this class its parent and defines
' the field layout, and every other member dereferences mData. The class itself adds validation
' that Code is filled, DXCode filling and flag clearing before Update, record aggregation with
' audit logging, dotted member-field assignment, and fixed answers for a few attributes. Error
' text from validation and Update is kept locally and returned through the saErrorDescription
' attribute.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<System.Runtime.InteropServices.ProgId("DRIntrTermDelivery_NET.DRIntrTermDelivery")> <System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Partial Public Class DRIntrTermDelivery
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; it also supplies translations, parameter objects,
    ''' user options and logging.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work; it stays Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid and Update on failure and read back through
    ''' Attributes(saErrorDescription), so it holds the latest failure until overwritten.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Errors from the inner object take priority; its own description is copied so callers
            ' read it from this object.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so an empty or exhausted set
            ' counts as valid.
            If mData.EOF Then Return True
            ' OrElse keeps CStr from running on DBNull; under Option Compare Text the empty-string
            ' test is case-insensitive, which does not matter for "".
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If
            ' Re-asks the inner object rather than returning True, so its verdict still applies
            ' after the Code check passes.
            Return mData.IsValid
        End Get
    End Property


    ''' <summary>
    ''' Returns True if at least one listed ID was aggregated, otherwise Nothing; the audit/log step
    ''' runs either way.
    ''' </summary>
    Public Function AggregateRecords(ByRef pParams As ISAFParams) As Object
        Dim IDObjectVal As Integer
        Dim Resp2 As ISAFObject
        Dim pTempParams As ISAFParams
        AggregateRecords = Nothing
        ' Each sub-parameter under "ID" carries one source record ID as its unnamed value.
        For Each pTempParams In SAFServFunctions.ParamsObject(pParams, "ID")
            IDObjectVal = SAFServFunctions.ParamsValue(pTempParams, "")
            ' A non-zero Integer is treated as True, so an ID of 0 or an unparsable value is
            ' skipped.
            If IDObjectVal Then
                If Mellaria.SAF.ServFunctions.SAFServFunctions.AggrRec(mData, IDObjectVal, pParams) Then AggregateRecords = True
            End If
        Next
        ' Logging only happens when the audit lookup for this type returns 4.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, 4) = 4 Then
            ' Val reads the leading number and ignores the rest, so a TargetID of "12abc" becomes
            ' 12 and a non-numeric one becomes 0, which keeps the concatenated SQL numeric.
            Resp2 = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CLng(Val(CStr(SAFServFunctions.ParamsValue(pParams, "TargetID")))))
            If Not Resp2.EOF Then
                ' The log entry uses the target record's Code, so nothing is written when that
                ' target ID matches no row.
                mSAFConnect.WriteLog(LogActionEnum.UDPATE, SAFType, SAFServFunctions.ParamsValue(pParams, "TargetID"), SAFType & " Aggregated/Updated", Resp2.Field("Code"))
            End If
            Resp2 = Nothing
        End If
        Return AggregateRecords
    End Function
    ''' <summary>
    ''' Only "AggregateRecords" is handled here; every other command name is forwarded to the inner
    ''' object with the same parameters.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        ' A fresh parameter set is created when none was given, and because params is ByRef the
        ' caller receives it.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' For an Integer, Nothing means 0, so only a non-zero pID is stored as the ID value.
            If pID <> Nothing Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Runs once, from the SAFConnect setter, when the inner object is created; Clear drops any
    ''' previous layout so the fields below are the complete set.
    ''' </summary>
    Private Sub InitFields()
        Dim fds As ISAFFields
        Dim fld As ISAFField

        fds = mData.Fields

        fds.Clear()

        ' ID is the auto-incremented, read-only unique key that other types point to.
        fld = fds.newField()
        With fld
            .Name = "ID"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFAutoincrementField) = True
            .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
            .IndexType = IndexTypeEnum.IndexUnique
        End With
        fds.Add(fld)

        ' SYS_FLAGS is read-only here but Update rewrites it through let_Field.
        fld = fds.newField()
        With fld
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFDWord
            .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
        End With
        fds.Add(fld)

        fld = fds.newField()
        With fld
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFSys) = True
        End With
        fds.Add(fld)

        fld = fds.newField()
        With fld
            .Name = "TS"
            .FType = SAFDataType.SAFDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFReadOnly) = True
        End With
        fds.Add(fld)


        fld = fds.newField()
        With fld
            .Name = "NAME"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSys) = True
        End With
        fds.Add(fld)


        ' DXCODE and CODE get ordinary indexes here; uniqueness for both is declared separately
        ' under saUniqueClause and checked in Update.
        fld = fds.newField()
        With fld
            .Name = "DXCODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSys) = True
            .IndexType = IndexTypeEnum.Index
        End With
        fds.Add(fld)

        fld = fds.newField()
        With fld
            .Name = "CODE"
            .FType = SAFDataType.SAFString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFSys) = True
            .IndexType = IndexTypeEnum.Index
        End With
        fds.Add(fld)

        ' The query selects every column, so the field list above must match the table columns.
        mData.Query = "SELECT * FROM DRINTRTERMDELIVERY"
    End Sub
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DRIntrTermDelivery"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim Resp As Boolean
        Resp = mData.AddNew
        Return Resp
    End Function
    ''' <summary>
    ''' Order matters: DXCode and the system fields are set before the uniqueness check, so the
    ''' check sees the values that would be saved.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim strErrors As String
        ' An empty DXCode gets a generated value; a filled one is overwritten with Code only when
        ' the user option for register XML updates is on.
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData)
        Else
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then mData.Field("DXCode") = mData.Field("Code")
        End If
        ' TS is stamped on every save attempt, including ones later rejected by the uniqueness
        ' check.
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears bit value 256 and keeps the rest, e.g. 257 gives 257 And 1 = 1,
        ' while 5 stays 5.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        strErrors = SAFServFunctions.CheckUniqueFields(mData)
        ' On a duplicate, pending changes are cancelled and the error text is stored both on the
        ' inner object and locally before returning False.
        If Not strErrors = "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saJustErrorDescription) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = strErrors
            mErrorDescription = strErrors
            Return False
        End If

        Return mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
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
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionNone) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property
    ''' <summary>
    ''' Field names containing a dot address a field of a member object, e.g. "Sub.Name" sets Name
    ''' on the object held in field Sub.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings go through a property Set; values and strings
            ' go through let_Field or the dotted path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then ' The user requires a member field
                ' Flags the inner object before the member object is changed.
                mData.let_Attributes(ISAFObjectAttributeEnum.saDoNotUpdateParams, True)
                Dim idx As Integer

                ' Only the first dot splits the name, so "A.B.C" sets field "B.C" on the object in
                ' field A.
                idx = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim sdt As ISAFObject
                sdt = mData.Field(Left(pIndex, idx - 1))
                sdt.Field(Mid(pIndex, idx + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim pParams As ISAFParams
            Dim UniqueCode(,) As Object

            Select Case index
                ' Describes ID as clustered primary key and separate unique constraints on DXCODE
                ' and on CODE, matching what CheckUniqueFields enforces in Update.
                Case ISAFObjectAttributeEnum.saUniqueClause
                    pParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(pParams, "U_DRIntrTermDelivery_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(pParams, "U_DRIntrTermDelivery_DXCODE", "Field_1") = "DXCODE"

                    SAFServFunctions.ParamsValue(pParams, "U_DRIntrTermDelivery_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(pParams, "U_DRIntrTermDelivery_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = pParams
                Case ISAFObjectAttributeEnum.saInverseChkField
                    ' ReDim (8, 2) gives 9 rows by 3 columns: a type name, the column name
                    ' IDDRINTRTERMDELIVERY and True.
                    ReDim UniqueCode(8, 2)
                    UniqueCode(0, 0) = "GDDraft" : UniqueCode(0, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(0, 2) = True
                    UniqueCode(1, 0) = "GRCompany" : UniqueCode(1, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(1, 2) = True
                    UniqueCode(2, 0) = "PDInvoice" : UniqueCode(2, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(2, 2) = True
                    UniqueCode(3, 0) = "PDOrder" : UniqueCode(3, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(3, 2) = True
                    UniqueCode(4, 0) = "SDInvoice" : UniqueCode(4, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(4, 2) = True
                    UniqueCode(5, 0) = "SDOrder" : UniqueCode(5, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(5, 2) = True
                    UniqueCode(6, 0) = "SDSupply" : UniqueCode(6, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(6, 2) = True
                    UniqueCode(7, 0) = "SDConsignmD" : UniqueCode(7, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(7, 2) = True
                    UniqueCode(8, 0) = "PDReceiptD" : UniqueCode(8, 1) = "IDDRINTRTERMDELIVERY" : UniqueCode(8, 2) = True
                    ISAFObject_Attributes = UniqueCode
                Case ISAFObjectAttributeEnum.saErrorDescription
                    ' Returns the local text, not the inner object's, so messages from IsValid and
                    ' a failed uniqueness check in Update are reported here.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.saPersistent
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saWithLog
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.saAccessType
                    ISAFObject_Attributes = 3076
                ' Attributes not answered above come from the inner object.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Setting any attribute writes only to the inner object, so setting one answered
            ' locally above does not change what the getter returns.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' The inner object is built only on the first assignment; later assignments replace
            ' only mSAFConnect.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object gets this wrapper as its parent before InitFields defines the
                ' layout.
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
            ' Stored and returned only; nothing else in this class reads it.
            mParent = Value
        End Set
    End Property
End Class

' A COM-visible data object for the DRINTRTRANSPORT table that wraps an inner ISAFObject obtained
' from the connection and forwards navigation, field, query and most attribute calls to it.
' SAFConnect must be assigned before anything else. That first assignment creates the inner
' object, makes this object its parent, and builds the field list and query through InitFields;
' every other member uses mData and fails while it is Nothing. Update adds its own steps before
' saving: it fills DXCode, stamps TS, clears one SYS_FLAGS bit and checks unique fields.
' mErrorDescription is shared state: IsValid and Update write it, and the Attributes getter reads
' it back.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ComVisible(True)> _
<ProgId("DRIntrTransport_NET.DRIntrTransport")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class DRIntrTransport
Implements ISAFObject
    ''' <summary>
    ''' Connection set through the SAFConnect property; its first assignment also creates mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual data work; it stays Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text, returned by Attributes(sfcLastErrorDescription) instead of the inner
    ''' object's own error.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs the inner object's check first and copies its error text when that check fails. At EOF
    ''' there is no current record, so the result is True. Otherwise Code must be neither null nor
    ''' empty, and the message joins the translated "Code" label with the translated
    ''' "Err_MustHaveAValue" text.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sfcLastErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            Else
                ' OrElse makes the null check run first, so the comparison with an empty string is
                ' only made on a non-null value.
                If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.sfclngUser, SAFLanguageEnum.sfclngDefault) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.sfclngUser, SAFLanguageEnum.sfclngDefault)
                    Return False
                Else
                    Return True
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no params from the caller, a new set is created and, when pID is nonzero, pID is stored
    ''' as "ID" under "1". Because params is ByRef, the caller sees the created set. If the caller
    ''' supplies params, pID is ignored. The inner call always receives 0 as its ID, so pID reaches
    ''' it only through params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Dim tmpName As String = name

        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Clears the inner field collection and defines seven fields in a fixed order, then sets the
    ''' query. It is called once, from the SAFConnect setter, when the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        Dim fld As ISAFField
        With mData.Fields
            .Clear()
            fld = .newField
            With fld
                ' Record key, with a unique index; it is neither updated nor displayed.
                .Name = "ID"
                .FType = SAFDataType.sfcLong
                .Attributes(ISAFFieldAttributeEnum.sfcfldNoUpdate) = True
                .Attributes(ISAFFieldAttributeEnum.sfcfldNoDisplay) = True
                .IndexType = IndexTypeEnum.sfcindexUnique
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sfcInt
                .Attributes(ISAFFieldAttributeEnum.sfcfldNoDisplay) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' One-character internal state field.
                .Name = "RECORD_STATE"
                .FType = SAFDataType.sfcstring
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.sfcfldSysInternalUse) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TS"
                .FType = SAFDataType.sfcDateTime
                .Attributes(ISAFFieldAttributeEnum.sfcfldNoDisplay) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "NAME"
                .FType = SAFDataType.sfcstring
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfcfldMustHaveValue) = True
                .Attributes(ISAFFieldAttributeEnum.sfcfldSysInternalUse) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DXCODE and CODE both get fast indexes, while their uniqueness is declared
                ' separately in Attributes(sfcTableUserDefinedINFO).
                .Name = "DXCODE"
                .FType = SAFDataType.sfcstring
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfcfldMustHaveValue) = True
                .Attributes(ISAFFieldAttributeEnum.sfcfldSysInternalUse) = True
                .IndexType = IndexTypeEnum.sfcindexFast
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "CODE"
                .FType = SAFDataType.sfcstring
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.sfcfldMustHaveValue) = True
                .Attributes(ISAFFieldAttributeEnum.sfcfldSysInternalUse) = True
                .IndexType = IndexTypeEnum.sfcindexFast
            End With
            .Add(fld)
        End With
        ' Reads every column of the table; the fields defined above describe those columns to the
        ' inner object.
        mData.Query = "SELECT * FROM DRINTRTRANSPORT"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DRIntrTransport"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim res As Boolean
        res = mData.AddNew()
        Return res
    End Function

    ''' <summary>
    ''' Saving happens only after DXCode is settled, TS is stamped, SYS_FLAGS is adjusted and
    ''' uniqueness is checked. Any failure in the uniqueness check returns False without calling the
    ''' inner Update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim res As Boolean
        ' A blank DXCode gets a generated value. When DXCode is already set and the user option
        ' UpdateRegisterXML is on, it is overwritten with Code. Example: DXCode "A1" and Code "B2"
        ' with the option on gives DXCode "B2".
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, CBool(False))) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        ' The timestamp is refreshed on every save attempt, even one later rejected by the
        ' uniqueness check.
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps all other bits. Example: 260 Xor 256 = 4 and
        ' 260 And 4 = 4; for 4, 4 Xor 256 = 260 and 4 And 260 = 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' A non-empty result is a conflict message. The pending edit is then cancelled, AddNew is
        ' disabled on the inner object, and the message is stored on both objects.
        Dim result As String = CheckUniqueFields(mData)
        If result <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.sfcCanAddNew) = False
            ' This object's own Attributes getter returns mErrorDescription for
            ' sfcLastErrorDescription, so the message is kept there too.
            mData.Attributes(ISAFObjectAttributeEnum.sfcLastErrorDescription) = result
            mErrorDescription = result
            Return False
        End If
        res = mData.Update()
        Return res
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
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

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfcfindBiDirectional) As Boolean Implements ISAFObject.Find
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
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter reads straight from the inner object. In the setter, object values other than
    ''' strings are assigned as references. A dotted name is split at its first dot: the part before
    ''' it names a field holding an object, and the rest is assigned on that object. Example:
    ''' "A.B.C" gives lngpos1 = 2, so field "A" receives "B.C". Plain values go through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Field flattening is switched on for the inner object before the referenced
                ' object is read.
                mData.let_Attributes(ISAFObjectAttributeEnum.sfcObjFlattenFields, True)
                Dim lngpos1 As Integer = InStr(1, pIndex, ".")
                Dim rifObj As ISAFObject = mData.Field(Left(pIndex, lngpos1 - 1))
                rifObj.Field(Mid(pIndex, lngpos1 + 1)) = value
            Else
                mData.let_Field(pIndex, value)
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
    ''' The getter answers five attribute kinds itself and passes every other index to the inner
    ''' object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Index definitions: ID is the clustered primary key, and DXCODE and CODE each get
                ' a single-field unique index.
                Case ISAFObjectAttributeEnum.sfcTableUserDefinedINFO
                    Dim rifp As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(rifp, "Clustered") = "ID"
                    ParamsValue(rifp, "Primary") = "ID"
                    ParamsValue(rifp, "U_DRIntrTransport_DXCODE", "Unique") = True
                    ParamsValue(rifp, "U_DRIntrTransport_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(rifp, "U_DRIntrTransport_CODE", "Unique") = True
                    ParamsValue(rifp, "U_DRIntrTransport_CODE", "Field_1") = "CODE"
                    Return rifp
                Case ISAFObjectAttributeEnum.sfcTableUserDefinedGROUP_ACCESS_RIGHT
                    ' Bounds (8, 2) give nine rows of three columns. Each row holds an object type
                    ' name, its IDDRINTRTRANSPORT field and True.
                    Dim arrstrFields(8, 2) As Object
                    arrstrFields(0, 0) = "GRCompany"
                    arrstrFields(0, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(0, 2) = True
                    arrstrFields(1, 0) = "GDDraft"
                    arrstrFields(1, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(1, 2) = True
                    arrstrFields(2, 0) = "PDInvoice"
                    arrstrFields(2, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(2, 2) = True
                    arrstrFields(3, 0) = "PDOrder"
                    arrstrFields(3, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(3, 2) = True
                    arrstrFields(4, 0) = "SDInvoice"
                    arrstrFields(4, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(4, 2) = True
                    arrstrFields(5, 0) = "SDOrder"
                    arrstrFields(5, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(5, 2) = True
                    arrstrFields(6, 0) = "SDSupply"
                    arrstrFields(6, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(6, 2) = True
                    arrstrFields(7, 0) = "SDConsignmD"
                    arrstrFields(7, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(7, 2) = True
                    arrstrFields(8, 0) = "PDReceiptD"
                    arrstrFields(8, 1) = "IDDRINTRTRANSPORT"
                    arrstrFields(8, 2) = True
                    Return arrstrFields
                ' Returns this object's error text, so messages written by IsValid and Update are
                ' the ones reported.
                Case ISAFObjectAttributeEnum.sfcLastErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.sfcObjMustHaveValue
                    Return False
                Case ISAFObjectAttributeEnum.sfcObjCreateRecord
                    Return False
                Case ISAFObjectAttributeEnum.sfcobjModal
                    Return 3077
                ' Any attribute not handled above comes from the inner object.
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string objects are assigned as
            ' references and other values through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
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
    ''' Only the first assignment, while mData is Nothing, creates the inner object and its fields.
    ''' Later assignments replace mSAFConnect only, so the inner object keeps the connection it was
    ''' given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's parent is this wrapper and not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parent is only stored here and is never passed to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class

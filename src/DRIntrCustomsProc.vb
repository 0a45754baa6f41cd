' A COM-visible record object for the DRINTRCUSTOMSPROC table that wraps a generic inner
' ISAFObject from the connection and forwards nearly every ISAFObject member to it. Assigning
' SAFConnect must come first: it creates the inner object, points its Parent back at this wrapper
' and builds the field layout and query. The wrapper adds its own logic in a few places. IsValid
' requires a Code, and Update fills or syncs DXCode, stamps TS, clears a flag bit and checks
' unique fields before saving. The Attributes getter answers index definitions, binding relations
' and the error text itself.
Option Compare Text
Imports Mellaria.SAF.SAFParamsTypeLib
Imports MellaRia.SAF.SAFTypeLibNET
Imports MellaRia.SAF.ServFunctions
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("DRIntrCustomsProc_NET.DRIntrCustomsProc")> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(MellaRia.SAF.SAFTypeLibNET.ISAFObject))> _
Public Class DRIntrCustomsProc
    Implements ISAFObject
    ''' <summary>
    ''' Assigned only through the SAFConnect setter; Translate, newISAFParams and GetUserOption are
    ''' reached through it, so those members throw a NullReferenceException if used before the
    ''' connection is set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object, created once on the first SAFConnect assignment; cursor, field values
    ''' and most attributes live here, and every delegating member reads it.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation or update error text, returned by the Attributes getter for
    ''' ISAF_OA_DESCRIPTION; it starts empty and is never cleared after a later success.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's own validity is checked first, and its description is copied so
            ' the caller sees the inner reason.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAF_OA_DESCRIPTION)
                Return False
            End If
            ' At EOF there is no current record whose Code could be checked, so the object counts
            ' as valid.
            If mData.EOF Then Return True

            ' IsDBNull is tested first, and OrElse skips the second test for nulls; the & "" turns
            ' Nothing into an empty string, so null, Nothing and "" all fail.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") & "" = "" Then
                ' The message is the translated field name followed by the translated error text,
                ' each translated from English into the local language.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.ISAF_LAN_EN, SAFLanguageEnum.ISAF_LAN_LC) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.ISAF_LAN_EN, SAFLanguageEnum.ISAF_LAN_LC)
                Return False
            End If

            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' When no params are passed, a new set is created, so the inner Execute always receives one;
    ''' because params is ByRef, the caller gets that set back. pID is stored under "ID" (index 1)
    ''' only in that case and only when nonzero; with caller-supplied params it is ignored.
    ''' </summary>
    Private Function [Execute](ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams

            If pID <> 0 Then
                ParamsValue(params, "ID", 1) = pID
            End If

        End If

        Execute = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Called once, from the SAFConnect setter; clearing first makes the inner field list exactly
    ''' the fields added here, in this order.
    ''' </summary>
    Private Sub InitFields() 'Inserts the predefined Fields to the Fields collection of the object
        Dim pField As ISAFField
        Dim Fields As ISAFFields

        Fields = mData.Fields
        Fields.Clear()

        'ID field
        pField = Fields.newField
        ' Integer key, unique, with an ascending index.
        With pField
            .Name = "ID"
            .FType = SAFDataType.ISAF_FIELD_Integer
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_UNIQUE) = True
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_CASESENSITIVE) = True
            .IndexType = IndexTypeEnum.ISAF_IDX_Ascending
        End With
        Fields.Add(pField)

        pField = Fields.newField
        With pField
            .Name = "SYS_FLAGS"
            ' Bit set stored as Long; Update clears bit &H100 on every save.
            .FType = SAFDataType.ISAF_FIELD_Long
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_CASESENSITIVE) = True
        End With
        Fields.Add(pField)

        pField = Fields.newField
        With pField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.ISAF_FIELD_String
            ' Single-character system field.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_SYSTEM) = True
        End With
        Fields.Add(pField)

        'TS - Time Stamp field
        pField = Fields.newField
        With pField
            .Name = "TS"
            .FType = SAFDataType.ISAF_FIELD_DateTime
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_CASESENSITIVE) = True
        End With
        Fields.Add(pField)

        'NAME
        pField = Fields.newField
        With pField
            .Name = "NAME"
            .FType = SAFDataType.ISAF_FIELD_String
            ' Required text of up to 127 characters, without an index.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_SHOWNULL) = True
        End With
        Fields.Add(pField)

        'DXCODE
        pField = Fields.newField
        With pField
            .Name = "DXCODE"
            .FType = SAFDataType.ISAF_FIELD_String
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_SHOWNULL) = True
            ' Indexed non-unique here, although the default index definitions in the Attributes
            ' getter declare a unique index on it and Update checks unique fields before saving.
            .IndexType = IndexTypeEnum.ISAF_IDX_NonUnique
        End With
        Fields.Add(pField)

        'CODE
        pField = Fields.newField
        With pField
            .Name = "CODE"
            .FType = SAFDataType.ISAF_FIELD_String
            .Size = 127
            ' Required; IsValid also rejects a null or empty Code on the current record.
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.ISAF_FA_SHOWNULL) = True
            .IndexType = IndexTypeEnum.ISAF_IDX_NonUnique
        End With
        Fields.Add(pField)
        ' Default query over the whole table; a later Query assignment replaces it.
        mData.Query = "SELECT * FROM " & "DRINTRCUSTOMSPROC"
    End Sub

    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Fixed type name, independent of the table or query.
            SAFType = "DRIntrCustomsProc"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update


        ' DXCode is settled before the unique check, so a generated or copied value is checked
        ' too. Empty DXCode is filled by GetDXCode; otherwise, if the user option is on, it is
        ' overwritten with Code. Example: Code "A1", DXCode "X", option on → DXCode becomes "A1".
        If mData.Field("DXCode") & "" = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML") Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' Not &H100 is -257, so the And clears only bit 8. Example: flags &H105 become &H005.
        mData.Field("SYS_FLAGS") = mData.Field("SYS_FLAGS") And Not &H100

        Dim errs As String
        ' A nonempty result is the conflict message; an empty one lets the save go ahead.
        errs = CheckUniqueFields(mData)

        If errs <> "" Then
            ' On conflict the pending edit is cancelled, the error is recorded on the inner object
            ' and here, and False is returned without calling the inner Update.
            ISAFObject_CancelUpdate()
            'SetError
            mData.Attributes(ISAFObjectAttributeEnum.ISAF_OA_HASERROR) = True
            mData.Attributes(ISAFObjectAttributeEnum.ISAF_OA_ERRORDESCRIPTION) = errs
            mErrorDescription = errs
            Return False
        End If

        ' Only reached when no unique conflict was found; its result is returned as is.
        Update = mData.Update()

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation and counting from here on forward unchanged, so BOF, EOF and the current record
    ''' are those of the inner object.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.ISAF_FIND_NEXT) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' Arguments, including the default of -1 rows, pass through untouched.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Implements Field despite its name. The getter passes the whole name through, dots included.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get

            ISAFObject_Attributes = mData.Field(pIndex)

        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are stored directly, even if the name has a dot; strings
            ' and value types go to the dotted or plain path below.
            If IsReference(Value) AndAlso Not (TypeOf Value Is [String]) Then

                mData.Field(pIndex) = Value

            ElseIf InStr(1, pIndex, ".") > 0 Then

                ' Field mode is switched on before the sub-object is read and is not switched off
                ' afterwards.
                mData.Attributes(ISAFObjectAttributeEnum.ISAF_OA_FIELDMODE) = True
                Dim Dot As Integer
                Dim Obj As ISAFObject
                ' Example: "Owner.Name" gives Dot = 6, Obj = Field("Owner"), then
                ' Obj.Field("Name") = Value.
                Dot = InStr(1, pIndex, ".")
                Obj = mData.Field(Left(pIndex, Dot - 1))
                Obj.Field(Mid(pIndex, Dot + 1)) = Value
            Else

                mData.Field(pIndex) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Order, Filter and Query are stored on the inner object only.
    ''' </summary>
    Private Property Order() As String Implements ISAFObject.Order
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
        Get
            Order = mData.Order
        End Get
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
        Get
            Filter = mData.Filter
        End Get
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Set(ByVal Value As String)
            mData.Query = Value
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
            mData.Bookmark = Value
        End Set
        Get
            Bookmark = mData.Bookmark
        End Get
    End Property
    ''' <summary>
    ''' The setter forwards every value unchanged to the inner object; the getter answers several
    ''' attributes itself.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Set(ByVal Value As Object)

            If IsReference(Value) AndAlso Not (TypeOf Value Is [String]) Then

                mData.Attributes(index) = Value

            Else
                mData.Attributes(index) = Value
            End If
        End Set
        Get
            Dim params As ISAFParams
            Dim aFindInfo(,) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.ISAF_OA_DEFAULTINDEXFIELDS
                    ' A new params set is built on each call: clustered and primary key on ID,
                    ' plus unique indexes named U_DRIntrCustomsProc_DXCODE and
                    ' U_DRIntrCustomsProc_CODE on one field each.
                    params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "U_DRIntrCustomsProc_DXCODE", "Unique") = True
                    ParamsValue(params, "U_DRIntrCustomsProc_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_DRIntrCustomsProc_CODE", "Unique") = True
                    ParamsValue(params, "U_DRIntrCustomsProc_CODE", "Field_1") = "CODE"
                    Return params

                Case ISAFObjectAttributeEnum.ISAF_OA_BINDINGRELATIONS

                    ' Nine rows (0 to 8) by three columns: the related object type, its field
                    ' IDDRINTRCUSTOMSPROC, and True in the third column for every row.
                    aFindInfo = New Object(8, 2) {}
                    aFindInfo(0, 0) = "GRCompany"
                    aFindInfo(0, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(0, 2) = True
                    aFindInfo(1, 0) = "GDDraft"
                    aFindInfo(1, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(1, 2) = True
                    aFindInfo(2, 0) = "PDInvoice"
                    aFindInfo(2, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(2, 2) = True
                    aFindInfo(3, 0) = "PDOrder"
                    aFindInfo(3, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(3, 2) = True
                    aFindInfo(4, 0) = "SDInvoice"
                    aFindInfo(4, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(4, 2) = True
                    aFindInfo(5, 0) = "SDOrder"
                    aFindInfo(5, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(5, 2) = True
                    aFindInfo(6, 0) = "SDSupply"
                    aFindInfo(6, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(6, 2) = True
                    aFindInfo(7, 0) = "SDConsignmD"
                    aFindInfo(7, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(7, 2) = True
                    aFindInfo(8, 0) = "PDReceiptD"
                    aFindInfo(8, 1) = "IDDRINTRCUSTOMSPROC"

                    aFindInfo(8, 2) = True

                    Return aFindInfo

                Case ISAFObjectAttributeEnum.ISAF_OA_DESCRIPTION
                    ' Returns this wrapper's text, which IsValid and Update set, not the inner
                    ' object's description.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.ISAF_OA_HASERROR
                    ' Reports False regardless of the inner flag that Update sets on a unique
                    ' conflict.
                    Return False
                Case ISAFObjectAttributeEnum.ISAF_OA_CHECKDEPENDFIELDS
                    Return False
                Case ISAFObjectAttributeEnum.ISAF_OA_INTERNALVERSION
                    Return 3075
                Case Else
                    ' All other attributes come from the inner object.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get

    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Set(ByVal Value As Object)
            ' Tag is kept on the inner object.
            mData.Tag = Value

        End Set
        Get
            Tag = mData.Tag
        End Get
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal pSAFConnect As ISAFConnect)
            mSAFConnect = pSAFConnect
            ' The inner object is created only on the first assignment; later assignments replace
            ' only the connection held here. Parent is set to Me before InitFields, so the inner
            ' object refers to this wrapper while its fields are built.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()

            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal pParent As ISAFObject)
            ' Stored only here and not passed to the inner object, whose Parent stays this
            ' wrapper.
            mParent = pParent
        End Set
    End Property

End Class

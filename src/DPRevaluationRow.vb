' Wraps an inner ISAFObject and exposes it through COM as a row object with a fixed schema:
' quantity and cost columns, foreign keys, and linked article, store, user and revaluation
' objects. Nearly every member forwards to mData, which the SAFConnect setter creates the first
' time it runs. That setter also points mData's Parent back at this wrapper and calls InitFields
' to build the schema and base query, so SAFConnect must be assigned before any other member.
' Until then mData is Nothing and every forwarding call throws. The wrapper's own logic covers
' default Execute parameters, dotted field names in the Field setter, error capture in IsValid and
' the index list in Attributes.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients creating it by this
''' ProgId see ISAFObject as the default interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("DPRevaluationRow_NET.DPRevaluationRow")> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class DPRevaluationRow
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; its Parent is the factory for the params objects
    ''' built in Execute and Attributes.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that receives all forwarded calls; it is created once and never
    ''' replaced.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds mData invalid, and returned by
    ''' Attributes(SAFErrorDescription); a later successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' A params object is built only when the caller passes none; then a non-zero pID is stored
    ''' under key "ID", sub-key "1". For example, Execute("X", , 42) sends params with ID/1 = 42.
    ''' Because params is ByRef, the caller gets back the object created here. When params is
    ''' supplied, pID is ignored.
    ''' </summary>
    Private Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If Not pID = 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Dim lName As String = name
        ' Passes 0 as the ID because any ID is already carried inside params.
        Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the field list of mData from scratch and then sets its base query; called only from
    ''' the SAFConnect setter, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields = mData.Fields
        Dim Field As ISAFField

        ' Clearing first leaves only the definitions below, whatever mData held before.
        Fields.Clear()
        ' Each field follows the same pattern: create it blank with newField, configure it in the
        ' With block, then add it with Fields.Add.
        Field = Fields.newField
        With Field
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            ' ID is the sole primary key, read-only and hidden; Attributes also names it as the
            ' clustered and primary index.
            .IndexType = IndexTypeEnum.SAFIXPrimaryKey
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' Four groups (OUT, I, IN, F) each have a Double quantity plus Currency COSTREF and
            ' COST columns, followed by overall COSTREF, COST, AMOUNTREF and AMOUNT; every one of
            ' them is flagged SubTotal.
            .Name = "OUTQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "OUTCOSTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "OUTCOST"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "IQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "INQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "INCOSTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "INCOST"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "ICOSTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "ICOST"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "FQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "FCOSTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "FCOST"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "COSTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "COST"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "AMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "AMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSubTotal) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' The raw key columns are hidden and reserved; users reach the related records through
            ' the object fields defined further down.
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReserved) = True
            .IndexType = IndexTypeEnum.SAFIXForeignKey
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReserved) = True
            .IndexType = IndexTypeEnum.SAFIXForeignKey
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' Unlike the other three key columns, IDSAFUSER gets no foreign-key IndexType, and
            ' Attributes lists no index for it either.
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReserved) = True
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "IDDPREVALUATION"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldHidden) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldReserved) = True
            .IndexType = IndexTypeEnum.SAFIXForeignKey
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            ' Object field resolved by link: LinkObject names the target type, and LinkProperty
            ' pairs the target's ID with this row's IDGRARTICLE column for the ID=<?> query. The
            ' other three object fields repeat this with their own key columns.
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.SAFRuleCascade
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "DRSTORE"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.SAFRuleCascade
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.SAFRuleCascade
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        Fields.Add(Field)
        Field = Fields.newField
        With Field
            .Name = "DPREVALUATION"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DPREVALUATION"
            .LinkAttributes = LinkAttributeEnum.SAFRuleCascade
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDPREVALUATION"
            End With
        End With
        Fields.Add(Field)
        ' The base query is set only after every field exists; Requery, Filter and Order then act
        ' on this table.
        mData.Query = "SELECT * FROM DPREVALUATIONROW"
    End Sub

    ''' <summary>
    ''' Fixed type name reported to the framework, independent of mData.
    ''' </summary>
    Private ReadOnly Property GetSAFType As String Implements ISAFObject.SAFType
        Get
            Return "DPRevaluationRow"
        End Get
    End Property

    ''' <summary>
    ''' From here through GetRows, each member passes its arguments straight to mData and returns
    ''' its result unchanged.
    ''' </summary>
    Private Function GetInit() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function GetAddNew() As Boolean Implements ISAFObject.AddNew
            GetAddNew = mData.AddNew
    End Function
    Private Function GetUpdate() As Boolean Implements ISAFObject.Update
            GetUpdate = mData.Update
    End Function
    Private Function GetCancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function GetDelete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function
    Private Function GetMove(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function GetFirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function GetLastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function GetPrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function GetNextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property GetCount As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function GetRequery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function GetFind(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function GetChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property GetLinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property GetFields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' The getter forwards. The setter picks one of three routes by value type and by whether the
    ''' name contains a dot.
    ''' </summary>
    Private Property setGetProperty(pIndex As String) As Object Implements ISAFObject.Field
        Get
            setGetProperty = mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Non-string object references are assigned with reference semantics. Strings are
            ' reference types too, so they are excluded here and fall through to the value
            ' branches.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' SAFUseFullName is switched on in mData before the linked object is read; it is
                ' not reset afterwards.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFUseFullName, True)
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim o = CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                o.Field(Mid(pIndex, pos + 1)) = value
            Else
                ' Plain values such as numbers and strings are assigned by value through
                ' let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property
    Private Property setGetOrder As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property
    Private Property setGetFilter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property setGetQuery As String Implements ISAFObject.Query
        Get
            setGetQuery = mData.Query
        End Get
        Set(value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property GetBOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property GetEOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private ReadOnly Property GetIsValid As Boolean Implements ISAFObject.IsValid
        Get
            GetIsValid = mData.IsValid
            ' On failure the error text is copied from mData's attributes, so
            ' Attributes(SAFErrorDescription) on this wrapper can report it.
            If Not GetIsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            If mData.EOF Then
                GetIsValid = True
            End If
        End Get
    End Property
    Private Property setGetBookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Most attributes forward to mData. SAFParams, SAFErrorDescription, SAFIsProxy and
    ''' SAFIsPrimitive are answered here instead.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim lParams As ISAFParams
            Select Case index
                ' A fresh params object describing indexes is built on each read: Clustered and
                ' Primary both on ID, plus three single-field secondary indexes, one each on
                ' IDGRARTICLE, IDDRSTORE and IDDPREVALUATION.
                Case ISAFObjectAttributeEnum.SAFParams
                    lParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"
                    ParamsValue(lParams, "I_DPRevaluationRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(lParams, "I_DPRevaluationRow_IDDRSTORE", "Field_1") = "IDDRSTORE"
                    ParamsValue(lParams, "I_DPRevaluationRow_IDDPREVALUATION", "Field_1") = "IDDPREVALUATION"
                    ISAFObject_Attributes = lParams
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns the wrapper's copy from IsValid, not whatever mData holds at the
                    ' moment.
                    ISAFObject_Attributes = mErrorDescription
                ' The wrapper always reports itself as a full object, neither proxy nor primitive.
                Case ISAFObjectAttributeEnum.SAFIsProxy
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFIsPrimitive
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(value As Object)
            ' Same split as the Field setter: non-string references use reference assignment,
            ' everything else uses let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property setGetTag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns only the stored connection.
    ''' </summary>
    Private Property setSetGetSAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' Later assignments replace only mSAFConnect. mData is created just once and keeps the
            ' connection it received at creation.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Pointing mData's Parent at this wrapper, not at mParent, ties the inner object
                ' to this wrapper; InitFields runs only after both Parent and the connection are
                ' in place.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only here and never handed to mData, whose Parent stays this wrapper.
    ''' </summary>
    Private Property setGetParent As ISAFObject Implements ISAFObject.Parent
        Get
            setGetParent = mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class

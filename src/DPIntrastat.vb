' Wraps a data object obtained from the connection and exposes it through ISAFObject as a record
' set over the DPINTRASTAT table. It adds a fixed field schema, a year/month period check and
' derived period dates. The first assignment to SAFConnect creates the inner object, points its
' Parent back at this wrapper and builds the schema, so that setter must run before the members
' that use mData. On Update, a zero year or month is taken from DocDate, and BeginDate/EndDate are
' filled before CheckIDFields and the inner Update run. IsValid rejects years outside 1900–2100
' and months outside 1–12, storing a translated message that Attributes(ErrorDescription) returns.
' Option Compare Text makes string comparisons case-insensitive, including the command names in
' Execute.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' Registered for COM under this ProgId with no generated class interface, so COM clients reach the
''' object only through ISAFObject, its default interface.
''' </summary>
<ComVisible(True),
 ProgId("DPIntrastat_NET.DPIntrastat"),
 ClassInterface(ClassInterfaceType.None),
 ComDefaultInterface(GetType(ISAFObject))>
Public Class DPIntrastat
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter; it creates mData, and its Parent supplies
    ''' parameter sets and translated messages.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the record work and that nearly every member forwards to; it stays
    ''' Nothing until SAFConnect is first assigned.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Held only here and never passed to mData, whose own Parent is this wrapper.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Last message set by IsValid and read back through Attributes(ErrorDescription): either the
    ''' inner object's message or the translated Err_IncorrectPeriod text.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Runs the inner check first, then the period rule; when every step passes, the result stays
    ''' True from the inner call, because the final branch only assigns on failure.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            With mData
                IsValid = .IsValid()

                If Not IsValid Then
                    mErrorDescription = CStr(.Attributes(ISAFObjectAttributeEnum.ErrorDescription))
                    Exit Property
                End If

                'Παρακάμπτουμε την αρχική εισαγωγή.
                If .EOF Then
                    ' With no current record there is no period to check, so an empty set counts
                    ' as valid once the inner check has passed.
                    IsValid = True
                    Exit Property
                End If

                ' YearNum 2024 with MonthNum 13 fails on the month bound, and YearNum 1899 fails
                ' on the year bound; OnUpdate uses the same bounds, so a period it declines to
                ' expand is the one reported here.
                If CInt(.Field("YearNum")) < 1900 Or CInt(.Field("YearNum")) > 2100 Or CInt(.Field("MonthNum")) < 1 Or CInt(.Field("MonthNum")) > 12 Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod")
                    Return False
                End If
            End With
        End Get
    End Property

    'Όταν γινεται αλλαγή σε συγκεκριμένα πεδία ενος record πρέπει να ενημερώνονται
    'αλλα πεδία που εξαρτόνται απο αυτα.
    Private Sub OnUpdate()
        ' Called from Update before CheckIDFields and the inner Update, so the derived fields are
        ' saved in the same store; year and month are each filled only when zero, so a month
        ' already set is kept.
        With mData
            If CInt(.Field("YearNum")) = 0 Then
                ' CDate needs DocDate to hold a convertible date; a DocDate in March 2024 with
                ' both fields zero gives YearNum 2024 and MonthNum 3.
                .Field("YearNum") = Year(CDate(.Field("DocDate")))
            End If
            If CInt(.Field("MonthNum")) = 0 Then
                .Field("MonthNum") = Month(CDate(.Field("DocDate")))
            End If

            'Ενημέρωση κατάλληλων πεδίων.
            If CInt(.Field("YearNum")) < 1900 Or CInt(.Field("YearNum")) > 2100 Or CInt(.Field("MonthNum")) < 1 Or CInt(.Field("MonthNum")) > 12 Then Exit Sub

            ' Reached only for a period in range; otherwise BeginDate and EndDate keep their old
            ' values and IsValid reports the period.
            .Field("BeginDate") = DateSerial(CInt(.Field("YearNum")), CInt(.Field("MonthNum")), 1)
            ' The last day is the first of the next month minus one day, which covers month length
            ' and year rollover: year 2024, month 2 gives 29 February; month 12 gives 1 January
            ' 2025 minus a day, 31 December 2024.
            .Field("EndDate") = DateSerial(CInt(.Field("YearNum")), CInt(.Field("MonthNum")), 1).AddMonths(1).AddDays(-1)

        End With
    End Sub

    ''' <summary>
    ''' Handler for the AfterUpdate command routed from Execute; it returns Nothing without reading
    ''' pParams.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object

        Return Nothing
    End Function

    ''' <summary>
    ''' When the caller passes no params, a new set is created here and, because params is ByRef,
    ''' handed back to the caller.
    ''' </summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object _
        Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' pID is only used when params was omitted, by folding it into the new set under
                ' ID; a pID given together with params is not used, since the forwarded call
                ' always passes 0.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Under Option Compare Text this match ignores case, so afterupdate also reaches the local
        ' handler; every other name goes to mData.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Builds the schema, called only from the SAFConnect setter right after mData is created;
    ''' Clear runs first so the collection holds just the fields added here, in this order.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As ISAFFields
        Dim lField As ISAFField

        With mData
            lFields = .Fields
            lFields.Clear()

            ' Every field follows the same steps: take a new field from the collection, set name,
            ' type and attributes, then Add it.
            lField = lFields.newField

            With lField
                ' ID is the primary key with a unique index, the same column Attributes reports as
                ' both clustered and primary key.
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFIsPrimary) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With

            lFields.Add(lField)

            lField = lFields.newField

            With lField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                ' YEARNUM and MONTHNUM hold the period that IsValid checks and that OnUpdate
                ' expands into BEGINDATE and ENDDATE.
                .Name = "YEARNUM"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "TYPE"
                .FType = SAFDataType.SAFString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                ' Text fields from here on are size 127 with SAFCopy and SAFRequired; TYPE (size
                ' 1) and CurrencyMode (size 10) are the only text fields without SAFCopy.
                .Name = "STOWN_COUNTY"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "SREGNO"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "SNAME"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "SLOCATIONADDR"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "SINDEX"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "SE_MAIL"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "SDEPARTMENT"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "MONTHNUM"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FPHONE"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FFAX"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FE_MAIL"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCTOWN_COUNTY"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCREGNO"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCONTPERSON"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCNAME"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCLOCATIONADDR"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCINDEX"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "FCE_MAIL"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                ' ENDDATE, DOCDATE and BEGINDATE are the date fields; DOCDATE is what OnUpdate
                ' reads when the year or month is zero.
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "DPHONE"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "DNAME"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFCopy) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                ' IDSAFUSER, IDSAFShortCut and IDSAFForms are all not-null foreign keys, and only
                ' the last two get a normal index.
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFIsForeign) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFIsForeign) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFIsForeign) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFString
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With

            lFields.Add(lField)

            lField = lFields.newField
            With lField
                ' Object-typed field linked to SAFUSER by the query ID=<?> and a link property
                ' pairing ID with IDSAFUSER; object fields like this are what the dotted names in
                ' the Field setter reach into.
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFSystemLinkMask
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With

            lFields.Add(lField)

            ' Default query over the whole table; assigning the Query property later replaces it.
            .Query = "SELECT * FROM DPINTRASTAT"
        End With
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, independent of mData.
            ISAFObject_SAFType = "DPIntrastat"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Forwarded as is; the schema is already in place at this point only if SAFConnect was
        ' assigned first.
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew

        Dim lReturn As Boolean

        ' No defaults are set here; a zero year or month is filled from DocDate at Update instead.
        lReturn = mData.AddNew()

        Return lReturn
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        Dim lReturn As Boolean

        ' Order matters: the derived period fields are set first, CheckIDFields then works on the
        ' same inner object, and only then does mData store the record; IsValid is not called
        ' here.
        OnUpdate()
        CheckIDFields(mData)

        lReturn = mData.Update()

        Return lReturn
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate

        ' CancelUpdate, Delete and the navigation methods below forward unchanged, so BOF and EOF
        ' follow mData's cursor.
        ISAFObject_CancelUpdate = mData.CancelUpdate()

    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete

        ISAFObject_Delete = mData.Delete()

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
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' Options are passed as given; by default memberQuery is on and deep and localQuery are
        ' off.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFirst) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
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
        ' Defaults are forwarded too, including rows of -1, which goes straight to mData.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to mData; writes choose between reference assignment, a dotted path into a
    ''' linked object, and a plain value assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned by reference and skip the dotted-path check; strings
            ' are reference types too, so the second test sends them on to the paths below.
            If IsReference(value) Then
                If TypeOf (value) Is String = False Then
                    mData.Field(pIndex) = value
                    Exit Property
                End If
            End If

            ' Only the first dot splits the name: SAFUSER.Name gives lIndex 8, object field
            ' SAFUSER and sub-field Name, while A.B.C passes B.C to object A.
            If InStr(1, pIndex, ".") > 0 Then
                ' The flag is set on mData itself even though the value is written into the linked
                ' object.
                mData.LetAttributes(ISAFObjectAttributeEnum.SAFDirtyLocalFields) = True
                Dim lIndex As Integer = InStr(1, pIndex, ".")
                Dim lObject As ISAFObject
                ' The part before the dot must name a field that holds an ISAFObject, since the
                ' result is assigned to lObject.
                lObject = mData.Field(Left(pIndex, lIndex - 1))
                lObject.Field(Mid(pIndex, lIndex + 1)) = value
                Exit Property
            End If

            ' Plain values, strings included, go through LetField.
            mData.LetField(pIndex) = value
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query pass through; setting Query replaces the SELECT built in
            ' InitFields.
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
            ' Bookmarks are mData's own values, returned and accepted unchanged.
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Five keys are answered locally; every other key is forwarded to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFPrimaryKeyProperty
                    ' A new parameter set is built on each read, naming ID as both clustered and
                    ' primary key to match the ID field.
                    Dim lParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(lParams, "Clustered") = "ID"
                    ParamsValue(lParams, "Primary") = "ID"

                    Return lParams

                Case ISAFObjectAttributeEnum.ErrorDescription
                    ' Filled by IsValid, so read it after IsValid returns False.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.SAFIsTree
                    Return False

                Case ISAFObjectAttributeEnum.SAFHasMembers
                    Return False

                Case ISAFObjectAttributeEnum.SAFNumericKey
                    ' A constant, not taken from mData.
                    Return 3068

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter; a write to one of the keys answered locally above
            ' still goes to mData, so the getter does not return the written value.
            If IsReference(value) Then
                If TypeOf (value) Is String = False Then
                    mData.Attributes(index) = value
                    Exit Property
                End If
            End If

            mData.LetAttributes(index) = value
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

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Assign this before any member that uses mData.
            mSAFConnect = Value

            ' Only the first assignment creates mData, links it back to this wrapper and builds
            ' the schema; later assignments replace mSAFConnect only, and mData.SAFConnect is not
            ' reassigned.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is set to Me before InitFields, so the inner object refers to this
                ' wrapper from the start.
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
        Set(ByVal value As ISAFObject)
            ' Kept locally only; nothing here forwards it to mData.
            mParent = value
        End Set
    End Property

End Class

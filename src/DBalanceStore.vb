' Exposes the DBalanceStore table as a COM-visible ISAFObject holding periodic snapshots of stock
' movement per store and article. Almost every interface member forwards to mData, an inner object
' built from the connection the first time SAFConnect is set, which is also when InitFields
' defines the columns and base query; SAFConnect must therefore be set before any other member is
' used. Execute adds three operations: ComputeBalance rebuilds the snapshot dated the day before a
' given date from DDStoreDRow movement rows, GetBalance adds up debit less credit across
' snapshots, and GetLastDate reports the newest snapshot date.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None, COM clients reach the object only through ISAFObject, so the
''' public GetBalance, ComputeBalance and GetLastDate are reached through Execute by name; the
''' ProgId is the name COM clients create it by.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)>
<ProgId("DBalanceStore_NET.DBalanceStore")> Public Class DBalanceStore
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect setter; it supplies InitObject, new params, Execute
    ''' calls and the transaction used by ComputeBalance.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real storage, editing and navigation; it is created once and
    ''' nearly every interface member forwards to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Set and read only through the Parent property; the inner object's own Parent is this
    ''' instance, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text, captured when IsValid finds the inner object invalid and returned by the
    ''' OBJECT_LAST_ERROR attribute.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' The balance that the snapshots hold for the store and article of Params IDDRStore and
    ''' IDGRArticle: their debit less their credit flows, up to Params "Date" when it is given. It is
    ''' returned and written into Params "Balance".
    ''' </summary>
    Public Function GetBalance(ByRef Params As ISAFParams)
        ' Loads the whole DBalanceStore object and filters in the loop rather than in the query,
        ' so the cost grows with the full table, not with one store and article.
        Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("DBalanceStore")
        Dim balance As Decimal = 0
        Do While Not rs.EOF
            ' Both sides are converted to Long so an ID stored in one numeric type still matches
            ' the same ID given in another.
            If CLng(rs("IDDRStore")) = CLng(ParamsValue(Params, "IDDRStore")) And CLng(rs("IDGRArticle")) = CLng(ParamsValue(Params, "IDGRArticle")) Then
                ' With no Date every matching snapshot counts; with a Date, snapshots dated on
                ' that day are included.
                If IsNothing(ParamsValue(Params, "Date")) OrElse CDate(rs("DocDate")) <= CDate(ParamsValue(Params, "Date")) Then
                    ' Snapshots of debit 10 and credit 4, then debit 3 and credit 5, give 10 - 4 +
                    ' 3 - 5 = 4.
                    balance = balance + CDec(rs("DebitQFlow")) - CDec(rs("CreditQFlow"))
                End If
            End If
            rs.NextRec()
        Loop
        ParamsValue(Params, "Balance") = balance
        Return balance
    End Function

    Public Function ComputeBalance(ByRef Params As ISAFParams)
        ' Any failure jumps to EndProc, which rolls back the delete and the new rows, and hands
        ' the error on to the caller. The function returns Nothing when it succeeds.
        On Error GoTo EndProc
        Dim Flt As String
        Dim rs As ISAFObject
        Dim tmpTable As String
        Dim tmpParams As ISAFParams

        ' The date is moved back one day and written back into the caller's Params, so the caller
        ' sees the shifted value and every later use of "Date" here means that day; a Date of the
        ' 10th builds a snapshot dated the 9th.
        ParamsValue(Params, "Date") = CDate(ParamsValue(Params, "Date")).AddDays(-1)

        ' Finds the newest snapshot strictly before the shifted day; snapshots on or after that
        ' day are deleted and rebuilt below.
        rs = mSAFConnect.Parent.InitObject("SELECT max(DocDate) AS D FROM DBalanceStore WHERE DocDate < " & SQLDate(ParamsValue(Params, "Date"), False, False))
        ' A D equal to 12/30/1899 is taken as no earlier snapshot and every movement up to the day
        ' is summed; otherwise only movements after D count, so each snapshot holds its own
        ' interval and GetBalance's sum gives the running total.
        If CDate(rs("D")) = #12/30/1899# Then
            Flt = "DocDate <= " & SQLDate(ParamsValue(Params, "Date"), False, False)
        Else
            Flt = "(DocDate > " & SQLDate(rs("D"), False, False) & " AND DocDate <= " & SQLDate(ParamsValue(Params, "Date"), False, False) & ")"
        End If

        With mSAFConnect
            '6.3.0 -- delete temporary tables
            .Execute("DropBalanceObjects")

            '6.4.22 -- Compute balance on a temporary structure
            tmpTable = "tmpBalanceStore_" & Int((10000 * Rnd()) + 1)

            '2.5.3 -- Delete before creating
            .BeginTrans()
            ' Runs inside the transaction so the deleted snapshots come back if any later
            ' statement fails; every snapshot from the shifted day onward is removed, not only the
            ' one rebuilt here.
            .ExecuteSQL("DELETE FROM DBalanceStore WHERE DocDate >= " & SQLDate(ParamsValue(Params, "Date"), False, False))

            .ExecuteSQL("CREATE TABLE " & tmpTable & " (IsDB tinyint, IDDRStore int, IDGRArticle int, Q decimal(19,5), AltQ decimal(19,5), C money, CRef money)")
            ' Sending store totals go in with IsDB = 0 and become the credit side; service
            ' articles (ArticleType 'S') and rows with a non-empty DealState are left out.
            .ExecuteSQL("INSERT INTO " & tmpTable & "(IsDB, IDDRStore, IDGRArticle, Q, AltQ, C, CRef) SELECT 0, IDSenderStore, IDGRArticle, SUM(BaseQuantity), SUM(AltQuantity), SUM(Cost), SUM(CostRef) FROM DDStoreDRow WHERE IDSenderStore IS NOT NULL AND ArticleType<>'S' AND DealState=N'' AND " & Flt & " GROUP BY IDSenderStore, IDGRArticle")
            ' Receiving store totals go in with IsDB = 1 and become the debit side, under the same
            ' exclusions and date filter.
            .ExecuteSQL("INSERT INTO " & tmpTable & "(IsDB, IDDRStore, IDGRArticle, Q, AltQ, C, CRef) SELECT 1, IDReceiverStore, IDGRArticle, SUM(BaseQuantity), SUM(AltQuantity), SUM(Cost), SUM(CostRef) FROM DDStoreDRow WHERE IDReceiverStore Is Not Null AND ArticleType<>N'S' AND DealState=N'' AND " & Flt & " GROUP BY IDReceiverStore, IDGRArticle")
            .ExecuteSQL("CREATE INDEX IDDRStore ON " & tmpTable & " (IDDRStore)")
            .ExecuteSQL("CREATE INDEX IDGRArticle ON " & tmpTable & " (IDGRArticle)")

            ' One snapshot row is written per store and article that received anything, carrying
            ' its debit totals.
            .ExecuteSQL("INSERT INTO DBalanceStore (DocDate, DebitQFlow, DebitAltQFlow, DebitFlowBase, DebitFlowRef, IDGRArticle, IDDRStore) SELECT " & SQLDate(ParamsValue(Params, "Date"), False, False) & ", Q, AltQ, C, CRef, IDGRArticle, IDDRStore FROM " & tmpTable & " WHERE IsDB=1")
            ' Credit totals are then joined onto those rows for pairs that also sent; this needs
            ' the debit rows above to exist already.
            .ExecuteSQL("UPDATE A SET CreditQFlow=B.Q, CreditAltQFlow=B.AltQ, CreditFlowBase=B.C, CreditFlowRef=B.CRef  from DBalanceStore A, " & tmpTable & " B WHERE A.IDDRStore=B.IDDRStore AND A.IDGRArticle=B.IDGRArticle AND B.IsDB=0 AND A.DocDate=" & SQLDate(ParamsValue(Params, "Date"), False, False))
            ' Pairs that only sent get their own row with just credit columns, and NOT EXISTS
            ' keeps them from duplicating rows already updated. Store 5 receiving 10 and sending 4
            ' of article 7 gives one row of debit 10 and credit 4; store 6 only sending 3 gives
            ' one row of credit 3.
            .ExecuteSQL("INSERT INTO DBalanceStore (DocDate, CreditQFlow, CreditAltQFlow, CreditFlowBase, CreditFlowRef, IDGRArticle, IDDRStore) SELECT " & SQLDate(ParamsValue(Params, "Date"), False, False) & ", A.Q, A.AltQ, A.C, A.CRef, A.IDGRArticle, A.IDDRStore FROM " & tmpTable & " A WHERE IsDB=0 AND Not Exists (SELECT * FROM " & tmpTable & " X WHERE A.IDGRArticle=X.IDGRArticle AND A.IDDRStore=X.IDDRStore AND X.IsDB=1)")
            .CommitTrans()

            If Trim(tmpTable) <> "" Then
                ' The work table is dropped after commit, and only if a user table of that name
                ' exists.
                .ExecuteSQL("IF OBJECT_ID (N'" & tmpTable & "', N'U') IS NOT NULL DROP TABLE " & tmpTable, SQLExecuteEnum.OBJECT_FLAG_USER_TABLE)
            End If

            tmpParams = .Parent.newISAFParams()
            ' The current mode from BalanceMode is passed back unchanged with Recompute set to 1
            ' to SetBalanceMode.
            ParamsValue(tmpParams, "Mode") = .Execute("BalanceMode")
            ParamsValue(tmpParams, "Recompute") = 1
            .Execute("SetBalanceMode", tmpParams)
        End With

        Exit Function
EndProc:
        ' The error is read before Rollback so the exception rethrown is the one that caused the
        ' jump.
        Dim Failure As Exception = Err.GetException()
        mSAFConnect.Rollback()
        Throw Failure
    End Function

    ''' <summary>
    ''' The date of the latest snapshot (Nothing when there is none), returned and written into
    ''' Params "Date".
    ''' </summary>
    Public Function GetLastDate(ByRef Params As ISAFParams)
        ' On an empty table the maximum has no date, and rs("D") is passed on exactly as it comes
        ' back.
        Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("SELECT max(DocDate) AS D FROM DBalanceStore")
        ParamsValue(Params, "Date") = rs("D")
        Return rs("D")
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A missing params object is replaced by a new one; as params is ByRef, the caller's
        ' argument then refers to it. A pID of 0 means no ID is stored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams

            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Option Compare Text makes these name matches case-insensitive; names not listed here go
        ' to the inner object's Execute.
        Select Case name
            Case "ComputeBalance"
                ISAFObject_Execute = ComputeBalance(params)
            Case "GetBalance"
                ISAFObject_Execute = GetBalance(params)
            Case "GetLastDate"
                ISAFObject_Execute = GetLastDate(params)
            Case Else
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears the inner object's field list and rebuilds it, then sets the base query; it runs only
    ''' when the SAFConnect setter first creates mData. The column names match those ComputeBalance
    ''' writes, and the ID and IDGRARTICLE index types agree with the OBJECT_INDEX_DEFS attribute.
    ''' </summary>
    Private Sub InitFields()
        Dim F1 As ISAFField
        Dim Flds As ISAFFields

        Flds = mData.Fields
        Flds.Clear()

        F1 = Flds.newField()
        With F1
            .Name = "ID"
            .FType = SAFDataType.adBigInt
            .Attributes(ISAFFieldAttributeEnum.Required) = True
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .IndexType = IndexTypeEnum.CLUSTERED
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.adSmallInt
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "DOCDATE"
            .FType = SAFDataType.adDBTimeStamp
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "DEBITQFLOW"
            .FType = SAFDataType.adNumeric
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "DEBITFLOWREF"
            .FType = SAFDataType.adDBMoney
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "DEBITFLOWBASE"
            .FType = SAFDataType.adDBMoney
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "DEBITALTQFLOW"
            .FType = SAFDataType.adNumeric
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "CREDITQFLOW"
            .FType = SAFDataType.adNumeric
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "CREDITFLOWREF"
            .FType = SAFDataType.adDBMoney
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "CREDITFLOWBASE"
            .FType = SAFDataType.adDBMoney
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "CREDITALTQFLOW"
            .FType = SAFDataType.adNumeric
            .Attributes(ISAFFieldAttributeEnum.Indexed) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "IDDRSTORE"
            .FType = SAFDataType.adBigInt
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.adBigInt
            .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
            .IndexType = IndexTypeEnum.NONCLUSTERED
        End With
        Flds.Add(F1)

        ' DRSTORE and GRARTICLE are link fields rather than columns: each names a linked object,
        ' with LinkQuery "ID=<?>" and a LinkProperty pairing the linked ID with this row's
        ' IDDRSTORE or IDGRARTICLE.
        F1 = Flds.newField()
        With F1
            .Name = "DRSTORE"
            .FType = SAFDataType.adInteger
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.CASCADEORDER
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        Flds.Add(F1)

        F1 = Flds.newField()
        With F1
            .Name = "GRARTICLE"
            .FType = SAFDataType.adInteger
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.CASCADEORDER
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        Flds.Add(F1)

        mData.Query = "SELECT * FROM DBALANCESTORE"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The same name GetBalance passes to InitObject to load snapshots.
            ISAFObject_SAFType = "DBalanceStore"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ' Editing and navigation calls from here on pass straight to mData; this class adds no
        ' checks of its own.
        ISAFObject_AddNew = mData.AddNew
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    'Navigation
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FIND_NEXT) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_SafLink() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_SafLink = mData.LinkProperty
        End Get
    End Property


    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get

            ISAFObject_Field = mData.Field(pIndex)

        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned through the property setter, while
            ' strings and plain values go through let_Field.
            If IsReference(value) = True AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                Dim n As Integer
                Dim o As ISAFObject

                mData.let_Attributes(ISAFObjectAttributeEnum.SAF_OBJ_UPDATABLE_CHILDREN, True)
                n = InStr(1, pIndex, ".", CompareMethod.Binary)
                o = mData.Field(Left(pIndex, n - 1))

                o.Field(Mid(pIndex, n + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If

        End Set
    End Property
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
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid

            ' An invalid state copies the inner object's last error into mErrorDescription, where
            ' OBJECT_LAST_ERROR reads it.
            If ISAFObject_IsValid = False Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.OBJECT_LAST_ERROR)
            Else
                If mData.EOF Then
                    ISAFObject_IsValid = True
                End If
            End If

        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' These attributes answer with fixed values here; any other attribute comes from the
            ' inner object.
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJECT_INDEX_DEFS
                    Dim p As ISAFParams
                    p = mSAFConnect.Parent.newISAFParams

                    ' Describes ID as the clustered primary key and one named index on
                    ' IDGRARTICLE, matching the field definitions.
                    ParamsValue(p, "Clustered") = "ID"
                    ParamsValue(p, "Primary") = "ID"
                    ParamsValue(p, "I_DBalanceStore_IDGRARTICLE", "Field_1") = "IDGRARTICLE"

                    Return p
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJECT_LAST_ERROR
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJECT_ATTRIBUTES
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJECT_LOADED
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.OBJECT_DEFAULT_ORDER
                    Return 110
                Case ISAFObjectAttributeEnum.OBJECT_SYSTEM
                    Return True
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Values are passed as in the Field setter: references other than strings by property
            ' assignment, the rest through let_Attributes.
            If IsReference(value) = True AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    '[PropertySet Method]
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' The inner object is built only on the first call, so setting a second connection
            ' replaces mSAFConnect while mData stays bound to the first one; its Parent is set to
            ' this instance before InitFields runs.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                Me.InitFields()
            End If
        End Set
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class

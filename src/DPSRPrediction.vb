' Computes opening balances, period movements and open order quantities per article, and
' optionally per store, for one report header record, and exposes that record as a COM object.
' MakeReport reads the header, turns its list fields, the user's table filters and its date range
' into SQL fragments, collects balance, store document and order rows into a per-user temporary
' table, and aggregates that table into DPSRPredictionRow. Most other interface members forward to
' an inner framework object. That object is built the first time SAFConnect is set, so the
' connection must be assigned before anything else is called. Execute is the named entry point
' that reaches MakeReport and AfterUpdate. Option Compare Text makes string equality, Select Case
' on names and InStr calls without an explicit mode case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None generates no class interface, so COM clients see this class only through
''' ISAFObject. From COM, the public MakeReport and AfterUpdate are therefore reached through
''' Execute; the ProgId is the name COM uses to create the object.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<ProgId("DPSRPrediction_NET.DPSRPrediction")> _
<ComVisible(True)> _
Public Class DPSRPrediction
Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect property. MakeReport uses it for options, SQL
    ''' execution, the user ID and loading records, so every member except that setter needs it to
    ''' be set first.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner framework object created from the connection on the first SAFConnect assignment. Most
    ''' interface members delegate to it, and InitFields defines its field list and base query.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Error description copied from the inner object when IsValid fails; starts empty and is
    ''' returned by the sfaErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Rebuilds the detail rows of the header record named by the ID parameter. The return value
    ''' stays False on every path. Success shows as ReturnID written into Params, a user cancel as
    ''' Cancelled = True, and a failure as a message box through the optional callback. Steps run in
    ''' a fixed order: old rows deleted, filters built, temporary table filled, aggregated into
    ''' DPSRPredictionRow, rows of articles whose RECORD_STATE is 'A' removed, derived balances
    ''' updated, table registered, temporary table dropped.
    ''' </summary>
    Public Function MakeReport(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        ' Set True only after the last step. At L1 it decides whether the error box appears, so
        ' reaching L1 early (no ID, missing header, any error) is reported as a failure.
        Dim Ok As Boolean

        ' Copy of the filter taken before any DocDate condition is added. Only the opening balance
        ' query uses it, and that query supplies its own DocDate bound against StartDate.
        Dim StoreWhere As String
        ' Boundary between summarised balances and detail rows: DBalanceStore rows dated before it
        ' form the opening balance, and movement rows are taken from it onward. It starts from the
        ' store fixed-date option read as an OLE date, so an unset option yields the zero OLE
        ' date, which every comparison below treats as no boundary.
        Dim StartDate As Date
        ' Condition on temporary-table alias T that selects rows inside the report period. It
        ' feeds InQuantity, OutQuantity and the PIn/POut/ROut/BOut columns of the aggregation and
        ' their Alt counterparts.
        Dim M2BWhereStart As String
        ' Condition on alias T that selects rows before the report period. It feeds QIBalance
        ' (incoming minus outgoing Q) and the PQI/RQI/BQI columns. When it is ' AND 1=0', all of
        ' those opening columns come out 0 through isnull.
        Dim M2BWhereEnd As String

        ' Optional progress sink taken from Params. When absent, all notifications and the error
        ' box are skipped and nothing can cancel the run.
        Dim CallBack As Mellaria.SAF.SAFTypeLibNET.ISAFCallback
        ' User option. When set, the open sales order insert counts only rows with BookedOrder=0.
        Dim BookedOrder As Boolean
        ' Option read once per run. When False, every Alt column in the temporary table is filled
        ' with 0 instead of summed, so all Alt totals come out zero.
        Dim CountAlternativeQuantity As Boolean

        ' Error text saved at L1 before On Error Resume Next resets Err; shown in the message box.
        Dim Err_Desc As String = ""
        ' Chain of ' AND ...' conditions on aliases R (source row) and S (DRStore) plus any joined
        ' tables. After the inserts it is overwritten and reused as the optional WHERE on A.S_ID
        ' for the per-store aggregation; without CountStores, rows are grouped per article only
        ' and IDDRStore is NULL.
        Dim StoreField As String
        ' Extra tables appended to every FROM list as ', Name' implicit joins. InStr checks keep a
        ' name from being appended twice, because the same unaliased table twice in one FROM fails
        ' in SQL.
        Dim PrevTableNames As String

        ' Erl gives the latest numeric statement label before the failing statement, so this
        ' number names the failing step in the message. It is 0 when L1 is reached without an
        ' error.
        Dim ErrorNumber As Integer

        ' Flag returned by GetTableFilter and reset to False before each call. For the category
        ' tables, True means records with no category relation at all also pass.
        Dim DefaultArticleWhere As Boolean
        ' Filter text from GetTableFilter for one table, placed inside IN (...); after Trim, empty
        ' means no restriction.
        Dim TableFilter As String
        ' Filter for the open-order inserts. It is the filter before date conditions plus, only
        ' when just an end date is set, an upper bound on the delivery date column. It never
        ' carries the StartDate bound, so open orders are not cut off by the balance date.
        Dim DeliveryDateWhere As String
        ' Date column that places open-order rows in time. The four order inserts run only when
        ' CountOrders is set: purchase orders in, sales orders out, DDOrder rows in to IDDRStore
        ' and out from IDSenderStore. Each sets PQ to the ordered quantity minus what linked
        ' follow-up DDStoreDRow rows already hold. Grouping per document, and per row for purchase
        ' and sales orders, computes each remainder before the sums.
        Dim DeliveryDateName As String
        ' Temporary table name built from the connection's user ID. Each user gets a separate
        ' table, and reruns by the same user reuse the same name.
        Dim TempoTabelName As String

        ' Header record loaded with a report cursor; its ID scopes the delete, the inserted rows,
        ' the final update and ReturnID. SET expressions in that update read pre-update values.
        ' Example: QIBalance 10, In 5, Out 3, ROut 1, BOut 2 gives QFBalance 10+5-3-1-2 = 9, while
        ' ROutQuantity becomes 3. The Alt balance has no B term.
        Dim ISAFOb As Mellaria.SAF.SAFTypeLibNET.ISAFObject

1:      MakeReport = False

        ' From here any error jumps to L1 with Ok still False. This includes exceptions thrown by
        ' IDList on a malformed list and failing SQL statements.
        On Error GoTo L1

2:      If Params.Exists("CallBack") Then
3:          CallBack = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "CallBack")
4:      End If
5:      If Not CallBack Is Nothing Then
6:          CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarInit, "", 12)
7:      End If

8:      Select Case Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsCount(Params, "ID")
            ' Runs only when Params holds an ID. With none, control falls through End Select into
            ' L1 with Ok False, so a callback gets the error box with step 0 and then Terminate.
            ' The ID goes through CLng before it is concatenated into the SELECT. A missing header
            ' (EOF) also jumps to L1. Detail rows of this ID and rows with a NULL header ID are
            ' deleted before the filters are built.
            Case Is >= 1

9:              ISAFOb = mSAFConnect.Parent.InitObject("SELECT * FROM DPSRPrediction WHERE ID=" & CStr(CLng(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "ID", "1"))), , , , Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.sstReportCursor)
                ' Reset because every filter step appends to these strings. Each non-blank header
                ' list field adds an IN condition built by IDList. Each category-name field adds a
                ' join through PrevTableNames, with apostrophes doubled so A'B becomes N'A''B'.
                ' For company categories, PrevTableNames & ',' is searched for ', GRArticle,' so
                ' that GRArticleCatRel does not count as GRArticle. For example, ',
                ' GRArticleCatRel, GRArticleCat,' gives no match, so GRArticle is still added.
                PrevTableNames = ""
                ' The user's table filters for articles, company categories, stores and store
                ' categories are then appended. For the two category tables, a True
                ' DefaultArticleWhere makes the test 'no relation OR a relation in the filter', so
                ' uncategorised companies or stores still pass. Otherwise a matching relation is
                ' required.
                StoreField = ""
                ' StoreWhere and DeliveryDateWhere copy the filter before any date condition. The
                ' date branch then depends on which header dates are set, each tested against the
                ' zero OLE date.
                StoreWhere = ""
                ' Values per branch. No dates with StartDate set: DocDate >= StartDate. Only an
                ' end date: DocDate <= end. Only a begin date: DocDate >= begin. Both dates:
                ' BETWEEN begin AND end. With no dates and no StartDate it stays empty, so every
                ' row counts as in-period.
                M2BWhereStart = ""
                ' Values per branch: DocDate < StartDate or DocDate < begin date, or ' AND 1=0'
                ' when only an end date is set or when neither dates nor StartDate are set.
                ' Opening balance rows carry the zero date. They therefore land before the period
                ' whenever a lower bound exists, and inside it when only an end date is set.
                M2BWhereEnd = ""
                ' StartDate moves earlier when the period starts before it. If the begin date, or
                ' the end date when only that is set, precedes StartDate, StartDate becomes
                ' GetBalanceDate for that date plus one day, unless the result is the zero date.
                ' Example: begin day 10, StartDate day 20, balance date day 5 gives StartDate day
                ' 6. Balances before day 6 and movement rows from day 6 both enter, and R.DocDate
                ' >= StartDate is added when StartDate is set.
                DeliveryDateWhere = ""
                ' Chosen from the same CountDeliveryDate flag that picked the column for
                ' DeliveryDateWhere's end-date bound, so the order inserts filter and group on the
                ' same date column.
                DeliveryDateName = ""

10:             CountAlternativeQuantity = mSAFConnect.GetOption(0, "DRStore", "CountAlternativeQuantity", 0, False)

11:             With ISAFOb
12:                 If .EOF Then GoTo L1

13:                 If Not CallBack Is Nothing Then
14:                     If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
15:                 End If

16:                 mSAFConnect.ExecuteSQL("DELETE FROM DPSRPredictionRow WHERE (IDDPSRPrediction=" & CStr(.Field("ID")) & " OR IDDPSRPrediction IS NULL)")

17:                 If Not CallBack Is Nothing Then
18:                     If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
19:                 End If

                    ' Формируем фильтр по табличным частям 
20:                 If Trim(.Field("GRArticleIDs")) <> "" Then
21:                     StoreField = StoreField & " AND R.IDGRArticle IN (" & IDList(.Field("GRArticleIDs")) & ")"
22:                 End If
23:                 If Trim(.Field("GRArticleCatIDs")) <> "" Then
24:                     StoreField = StoreField & " AND EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & IDList(.Field("GRArticleCatIDs")) & "))"
26:                 End If
27:                 If Trim(.Field("GRArticleCtgr")) <> "" Then
28:                     PrevTableNames = PrevTableNames & If(InStr(1, PrevTableNames, ", GRArticleCatRel", vbTextCompare) = 0, ", GRArticleCatRel", "") & _
                            ", GRArticleCat"
29:                     StoreField = StoreField & _
                            If(InStr(1, StoreField, " AND R.IDGRArticle=GRArticleCatRel.IDGRArticle", vbTextCompare) = 0, " AND R.IDGRArticle=GRArticleCatRel.IDGRArticle", "") & _
                            " AND GRArticleCatRel.IDGRArticleCat=GRArticleCat.ID AND GRArticleCat.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "'"
30:                 End If
31:                 If Trim(.Field("ArtCompanyIDs")) <> "" Then
32:                     PrevTableNames = PrevTableNames & ", GRArticle"
33:                     StoreField = StoreField & " AND GRArticle.ID=R.IDGRArticle AND GRArticle.IDGRCompany IN (" & IDList(.Field("ArtCompanyIDs")) & ")"
34:                 End If
35:                 If Trim(.Field("ArtCompanyCatIDs")) <> "" Then
36:                     StoreField = StoreField & " AND EXISTS (SELECT * FROM GRArticle X INNER JOIN GRCompanyCatRel Y ON X.IDGRCompany=Y.IDGRCompany WHERE X.ID=R.IDGRArticle AND Y.IDGRCompanyCat IN (" & IDList(.Field("ArtCompanyCatIDs")) & "))"
38:                 End If
39:                 If Trim(.Field("ArtCompanyCtgr")) <> "" Then
40:                     PrevTableNames = PrevTableNames & If(InStr(1, PrevTableNames & ",", ", GRArticle,", vbTextCompare) = 0, ", GRArticle", "") & _
                            If(InStr(1, PrevTableNames, ", GRCompanyCatRel", vbTextCompare) = 0, ", GRCompanyCatRel", "") & _
                            ", GRCompanyCat"
41:                     StoreField = StoreField & If(InStr(1, StoreField, " AND GRArticle.ID=R.IDGRArticle", vbTextCompare) = 0, " AND GRArticle.ID=R.IDGRArticle", "") & _
                            If(InStr(1, StoreField, " AND GRArticle.IDGRCompany=GRCompanyCatRel.IDGRCompany", vbTextCompare) = 0, " AND GRArticle.IDGRCompany=GRCompanyCatRel.IDGRCompany", "") & _
                            " AND GRCompanyCatRel.IDGRCompanyCat=GRCompanyCat.ID AND GRCompanyCat.Category=N'" & Replace(Trim(.Field("ArtCompanyCtgr")), "'", "''") & "'"
42:                 End If
43:                 If Trim(.Field("DRStoreIDs")) <> "" Then
44:                     StoreField = StoreField & " AND S.ID IN (" & IDList(.Field("DRStoreIDs")) & ")"
45:                 End If
46:                 If Trim(.Field("DRStoreCatIDs")) <> "" Then
47:                     StoreField = StoreField & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & IDList(.Field("DRStoreCatIDs")) & "))"
49:                 End If
50:                 If Trim(.Field("DRStoreCtgr")) <> "" Then
51:                     PrevTableNames = PrevTableNames & If(InStr(1, PrevTableNames, ", DRStoreCatRel", vbTextCompare) = 0, ", DRStoreCatRel", "") & _
                            ", DRStoreCat"
52:                     StoreField = StoreField & If(InStr(1, StoreField, " AND S.ID=DRStoreCatRel.IDDRStore", vbTextCompare) = 0, " AND S.ID=DRStoreCatRel.IDDRStore", "") & _
                            " AND DRStoreCatRel.IDDRStoreCat=DRStoreCat.ID AND DRStoreCat.Category=N'" & Replace(Trim(.Field("DRStoreCtgr")), "'", "''") & "'"
53:                 End If

54:                 DefaultArticleWhere = False
55:                 TableFilter = Trim(Mellaria.SAF.ServFunctions.SAFServFunctions.GetTableFilter(mSAFConnect, "GRArticle", True, , True, DefaultArticleWhere))
56:                 If TableFilter <> "" Then
57:                     StoreField = StoreField & " AND R.IDGRArticle IN (" & TableFilter & ")"
58:                 End If

59:                 DefaultArticleWhere = False
60:                 TableFilter = Trim(Mellaria.SAF.ServFunctions.SAFServFunctions.GetTableFilter(mSAFConnect, "GRCompanyCat", True, , True, DefaultArticleWhere))
61:                 If TableFilter <> "" Then
62:                     StoreField = StoreField & " AND EXISTS(SELECT * FROM GRArticle X WHERE X.ID=R.IDGRArticle" & _
                            If(DefaultArticleWhere, _
                            " AND (NOT EXISTS (SELECT * FROM GRCompanyCatRel Y WHERE X.IDGRCompany=Y.IDGRCompany) OR EXISTS (SELECT * FROM GRCompanyCatRel Y WHERE X.IDGRCompany=Y.IDGRCompany AND Y.IDGRCompanyCat IN (" & TableFilter & ")))", _
                            " AND EXISTS (SELECT * FROM GRCompanyCatRel Y WHERE X.IDGRCompany=Y.IDGRCompany AND Y.IDGRCompanyCat IN (" & TableFilter & "))") & ")"
63:                 End If

64:                 DefaultArticleWhere = False
65:                 TableFilter = Trim(Mellaria.SAF.ServFunctions.SAFServFunctions.GetTableFilter(mSAFConnect, "DRStore", True, , True, DefaultArticleWhere))
66:                 If TableFilter <> "" Then
67:                     StoreField = StoreField & " AND S.ID IN (" & TableFilter & ")"
68:                 End If

69:                 DefaultArticleWhere = False
70:                 TableFilter = Trim(Mellaria.SAF.ServFunctions.SAFServFunctions.GetTableFilter(mSAFConnect, "DRStoreCat", True, , True, DefaultArticleWhere))
71:                 If TableFilter <> "" Then
72:                     StoreField = StoreField & _
                            If(DefaultArticleWhere, _
                            " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & TableFilter & ")))", _
                            " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & TableFilter & "))")
73:                 End If

74:                 BookedOrder = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, False)

75:                 StartDate = Date.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False))

                    ' Таблица доп. фильтров для даты
76:                 StoreWhere = StoreField
77:                 DeliveryDateWhere = StoreField

                    ' Табличный фильтры ДК
78:                 If CDate(.Field("DocBegDate")) < #12/30/1899# And CDate(.Field("DocEndDate")) < #12/30/1899# Then

79:                     If StartDate > #12/30/1899# Then

80:                         StoreField = StoreField & " AND R.DocDate>=" & SAFServFunctions.SQLDate(StartDate)
81:                         M2BWhereStart = " AND T.DocDate>=" & SAFServFunctions.SQLDate(StartDate, , True)
82:                         M2BWhereEnd = " AND T.DocDate<" & SAFServFunctions.SQLDate(StartDate, , True)

83:                     Else
84:                         M2BWhereEnd = " AND 1=0"
85:                     End If

86:                 ElseIf CDate(.Field("DocBegDate")) < #12/30/1899# Then

87:                     M2BWhereStart = " AND T.DocDate<=" & SAFServFunctions.SQLDate(.Field("DocEndDate"), , True)
88:                     M2BWhereEnd = " AND 1=0"

89:                     StoreField = StoreField & " AND R.DocDate<=" & SAFServFunctions.SQLDate(.Field("DocEndDate"))
90:                     If .Field("CountDeliveryDate") Then
91:                         DeliveryDateWhere = DeliveryDateWhere & " AND R.DeliveryDate<=" & SAFServFunctions.SQLDate(.Field("DocEndDate"))
92:                     Else
93:                         DeliveryDateWhere = DeliveryDateWhere & " AND D.DocDate<=" & SAFServFunctions.SQLDate(.Field("DocEndDate"))
94:                     End If
95:                     If CDate(.Field("DocEndDate")) < StartDate Then

96:                         StartDate = CDate(SAFServFunctions.GetBalanceDate(mSAFConnect, CDate(.Field("DocEndDate")), "DBalanceStore"))
97:                         StartDate = If(StartDate > #12/30/1899#, StartDate.AddDays(1), StartDate)

98:                     End If

99:                     If StartDate > #12/30/1899# Then
100:                        StoreField = StoreField & " AND R.DocDate>=" & SAFServFunctions.SQLDate(StartDate)
101:                    End If

102:                ElseIf CDate(.Field("DocEndDate")) < #12/30/1899# Then

103:                    M2BWhereStart = " AND T.DocDate>=" & SAFServFunctions.SQLDate(.Field("DocBegDate"), , True)
104:                    M2BWhereEnd = " AND T.DocDate<" & SAFServFunctions.SQLDate(.Field("DocBegDate"), , True)

105:                    If (CDate(.Field("DocBegDate")) < StartDate) Then

106:                        StartDate = CDate(SAFServFunctions.GetBalanceDate(mSAFConnect, CDate(.Field("DocBegDate")), "DBalanceStore"))
107:                        StartDate = If(StartDate > #12/30/1899#, StartDate.AddDays(1), StartDate)
108:                    End If

109:                    If StartDate > #12/30/1899# Then
110:                        StoreField = StoreField & " AND R.DocDate>=" & SAFServFunctions.SQLDate(StartDate)
111:                    End If

112:                Else
                        ' Общий случай

113:                    M2BWhereStart = " AND T.DocDate BETWEEN " & SAFServFunctions.SQLDate(.Field("DocBegDate"), , True) & _
                            " AND " & SAFServFunctions.SQLDate(.Field("DocEndDate"), , True)
114:                    M2BWhereEnd = " AND T.DocDate<" & SAFServFunctions.SQLDate(.Field("DocBegDate"), , True)

115:                    If (CDate(.Field("DocBegDate")) < StartDate) Then

116:                        StartDate = CDate(SAFServFunctions.GetBalanceDate(mSAFConnect, CDate(.Field("DocBegDate")), "DBalanceStore"))
117:                        StartDate = If(StartDate > #12/30/1899#, StartDate.AddDays(1), StartDate)
118:                    End If

119:                    If StartDate > #12/30/1899# Then
120:                        StoreField = StoreField & " AND R.DocDate>=" & SAFServFunctions.SQLDate(StartDate)
121:                    End If

122:                End If

123:                If .Field("CountDeliveryDate") Then
124:                    DeliveryDateName = "R.DeliveryDate"
125:                Else
126:                    DeliveryDateName = "D.DocDate"
127:                End If

128:                TempoTabelName = "tmpSRPrediction_" & CStr(mSAFConnect.UserID)

                    ' A table with this name may remain from an earlier failed or cancelled run.
                    ' It is dropped only if it exists, and errors in this step are ignored.
                    On Error Resume Next

                    ' Удаляем в случае, если таблица вдруг осталась после ошибки
129:                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TempoTabelName & "', N'U') IS NOT NULL DROP TABLE " & TempoTabelName, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

                    ' Errors go to L1 again. The table is created and then filled. An opening
                    ' balance row (debit minus credit, IsOutgo 0, zero date) is added only when
                    ' StartDate is set. Store document rows with ArticleType other than 'S' are
                    ' added as incoming for the receiver store and outgoing for the sender store,
                    ' their quantity split by DealState into Q, PQ and, for outgoing rows, RQ. An
                    ' index on A_ID supports the correlated subqueries of the aggregation.
                    On Error GoTo L1

130:                mSAFConnect.ExecuteSQL("CREATE TABLE " & TempoTabelName & " (A_ID int, S_ID int, DocDate datetime, IsOutgo tinyint" & _
                        vbTab & ", Q decimal(19,5), PQ decimal(19,5), RQ decimal(19,5), BQ decimal(19,5)" & _
                        ", AltQ decimal(19,5), PAltQ decimal(19,5), RAltQ decimal(19,5))", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

                    ' Расчитываем входной остаток
131:                If Not CallBack Is Nothing Then
132:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
133:                End If

134:                If StartDate > #12/30/1899# Then

135:                    mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & _
                            vbCrLf & "SELECT R.IDGRArticle, S.ID, " & SAFServFunctions.SQLDate(0) & ", 0" & vbCrLf & _
                            vbTab & ", SUM(isnull(DebitQFlow,0))-SUM(isnull(CreditQFlow,0)), 0, 0, 0" & vbCrLf & _
                            If(CountAlternativeQuantity, vbTab & ", SUM(isnull(DebitAltQFlow,0))-SUM(isnull(CreditAltQFlow,0)), 0, 0", vbTab & ", 0, 0, 0") & vbCrLf & _
                            "FROM DBalanceStore R, DRStore S" & PrevTableNames & vbCrLf & _
                            "WHERE S.ID=R.IDDRStore AND R.DocDate<" & SAFServFunctions.SQLDate(StartDate) & StoreWhere & vbCrLf & _
                            "GROUP BY R.IDGRArticle, S.ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

136:                End If


                    ' Расчитываем поступления по приходным накладным
137:                If Not CallBack Is Nothing Then
138:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
139:                End If

140:                mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & vbCrLf & _
                        "SELECT R.IDGRArticle, S.ID, R.DocDate, 0" & vbCrLf & _
                        vbTab & ", SUM(case when R.DealState=N'" & "" & "' then R.BaseQuantity else 0 end), SUM(case when R.DealState=N'" & "P" & "' then R.BaseQuantity else 0 end), 0, 0" & vbCrLf & _
                            If(CountAlternativeQuantity, vbTab & ", SUM(case when R.DealState=N'" & "" & "' then R.AltQuantity else 0 end), SUM(case when R.DealState=N'" & "P" & "' then R.AltQuantity else 0 end), 0", vbTab & ", 0, 0, 0") & vbCrLf & _
                        "FROM DDStoreDRow R, DRStore S" & PrevTableNames & vbCrLf & _
                        "WHERE S.ID=R.IDReceiverStore AND R.ArticleType<>'S'" & StoreField & vbCrLf & _
                        "GROUP BY R.IDGRArticle, S.ID, R.DocDate")

                    ' Расчитываем перемещения
141:                If Not CallBack Is Nothing Then
142:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
143:                End If

144:                mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & vbCrLf & _
                        "SELECT R.IDGRArticle, S.ID, R.DocDate, 1" & vbCrLf & _
                        vbTab & ", SUM(case when R.DealState=N'" & "" & "' then R.BaseQuantity else 0 end), SUM(case when R.DealState=N'" & "P" & "' then R.BaseQuantity else 0 end), SUM(case when R.DealState=N'" & "R" & "' then R.BaseQuantity else 0 end), 0" & vbCrLf & _
                            If(CountAlternativeQuantity, vbTab & ", SUM(case when R.DealState=N'" & "" & "' then R.AltQuantity else 0 end), SUM(case when R.DealState=N'" & "P" & "' then R.AltQuantity else 0 end), SUM(case when R.DealState=N'" & "R" & "' then R.AltQuantity else 0 end)", vbTab & ", 0, 0, 0") & vbCrLf & _
                        "FROM DDStoreDRow R, DRStore S" & PrevTableNames & vbCrLf & _
                        "WHERE S.ID=R.IDSenderStore AND R.ArticleType<>'S'" & StoreField & vbCrLf & _
                        "GROUP BY R.IDGRArticle, S.ID, R.DocDate", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)


                    ' Расчитываем заказы на расход с датой поставки
145:                If Not CallBack Is Nothing Then
146:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
147:                End If

148:                If CInt(.Field("CountOrders")) Then

                        ' Система с заказами покупки
149:                    mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & vbCrLf & _
                            "SELECT R.IDGRArticle, S.ID, " & DeliveryDateName & ", 0" & vbCrLf & _
                            vbTab & ", 0, SUM(R.BaseQuantity)-isnull((SELECT SUM(X.BaseQuantity) FROM DDStoreDRow X INNER JOIN GDocRel REL ON REL.IDNextDoc=X.IDDoc" & _
                            " WHERE R.ID=X.OrderRowID AND (REL.NextDocName=N'" & "PDReceiptD" & "' OR REL.NextDocName=N'" & "DDMovement" & "')),0), 0, 0" & vbCrLf & _
                                    If(CountAlternativeQuantity, vbTab & ", 0, SUM(R.AltQuantity)-isnull((SELECT SUM(X.AltQuantity) FROM DDStoreDRow X INNER JOIN GDocRel REL ON REL.IDNextDoc=X.IDDoc" & _
                            " WHERE R.ID=X.OrderRowID AND (REL.NextDocName=N'" & "PDReceiptD" & "' OR REL.NextDocName=N'" & "DDMovement" & "')),0), 0", vbTab & ", 0, 0, 0") & vbCrLf & _
                            "FROM GDocument D, PDOrderRow R, DRStore S" & PrevTableNames & vbCrLf & _
                            "WHERE D.DocName<>'" & "DDOrder" & "' AND D.ID=R.IDDoc AND S.ID=R.IDDRStore AND R.ArticleType<>'S' AND D.DocState<>'F'" & DeliveryDateWhere & _
                            " AND D.DocName<>'" & "DDOrder" & "'" & vbCrLf & _
                            "GROUP BY R.IDGRArticle, S.ID, " & DeliveryDateName & ", D.ID, R.ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

150:                End If

151:                If Not CallBack Is Nothing Then
152:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
153:                End If

154:                If CInt(.Field("CountOrders")) Then

                        ' Система с заказами расхода
155:                    mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & vbCrLf & _
                            "SELECT R.IDGRArticle, S.ID, " & DeliveryDateName & ", 1" & vbCrLf & _
                            vbTab & ", 0, SUM(R.BaseQuantity)-isnull((SELECT SUM(X.BaseQuantity) FROM DDStoreDRow X INNER JOIN GDocRel REL ON REL.IDNextDoc=X.IDDoc" & _
                            " WHERE R.ID=X.OrderRowID AND (REL.NextDocName=N'" & "SDConsignmD" & "' OR REL.NextDocName=N'" & "DDProduction" & "') AND X.IDReceiverStore IS NULL),0), 0, 0" & vbCrLf & _
                                    If(CountAlternativeQuantity, vbTab & ", 0, SUM(R.AltQuantity)-isnull((SELECT SUM(X.AltQuantity) FROM DDStoreDRow X INNER JOIN GDocRel REL ON REL.IDNextDoc=X.IDDoc" & _
                            " WHERE R.ID=X.OrderRowID AND (REL.NextDocName=N'" & "SDConsignmD" & "' OR REL.NextDocName=N'" & "DDProduction" & "') AND X.IDReceiverStore IS NULL),0), 0", vbTab & ", 0, 0, 0") & vbCrLf & _
                            "FROM GDocument D, SDOrderRow R, DRStore S" & PrevTableNames & vbCrLf & _
                            "WHERE D.ID=R.IDDoc AND S.ID=R.IDDRStore AND R.ArticleType<>'S' AND D.DocName<>'" & "DDOrder" & "' AND D.DocState<>'F'" & DeliveryDateWhere & If(BookedOrder, " and R.BookedOrder=0", "") & vbCrLf & _
                            "GROUP BY R.IDGRArticle, S.ID, " & DeliveryDateName & ", D.ID, R.ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

156:                End If

157:                If Not CallBack Is Nothing Then
158:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
159:                End If

160:                If CInt(.Field("CountOrders")) Then

                        ' Система с заказами на перемещение (накладные)
161:                    mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & vbCrLf & _
                            "SELECT R.IDGRArticle, S.ID, " & DeliveryDateName & ", 0" & vbCrLf & _
                            vbTab & ", 0, SUM(R.BaseQuantity)-isnull((SELECT SUM(X.BaseQuantity) FROM DDStoreDRow X, GDocRel REL WHERE REL.IDPrevDoc=D.ID AND REL.IDNextDoc=X.IDDoc AND X.IDGRArticle=R.IDGRArticle" & _
                            " AND X.IDReceiverStore=S.ID),0), 0, 0" & vbCrLf & _
                                    If(CountAlternativeQuantity, vbTab & ", 0, SUM(R.AltQuantity)-isnull((SELECT SUM(X.AltQuantity) FROM DDStoreDRow X, GDocRel REL WHERE REL.IDPrevDoc=D.ID AND REL.IDNextDoc=X.IDDoc AND X.IDGRArticle=R.IDGRArticle" & _
                            " AND X.IDReceiverStore=S.ID),0), 0", vbTab & ", 0, 0, 0") & vbCrLf & _
                            "FROM GDocument D, PDOrderRow R, DRStore S" & PrevTableNames & vbCrLf & _
                            "WHERE D.DocName=N'" & "DDOrder" & "' AND D.ID=R.IDDoc AND S.ID=R.IDDRStore AND R.ArticleType<>'S' AND D.DocState<>'F'" & DeliveryDateWhere & vbCrLf & _
                            "GROUP BY R.IDGRArticle, S.ID, " & DeliveryDateName & ", D.ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

162:                End If

163:                If Not CallBack Is Nothing Then
164:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
165:                End If

166:                If CInt(.Field("CountOrders")) Then

167:                    mSAFConnect.ExecuteSQL("INSERT INTO " & TempoTabelName & " (A_ID, S_ID, DocDate, IsOutgo, Q, PQ, RQ, BQ, AltQ, PAltQ, RAltQ)" & vbCrLf & _
                            "SELECT R.IDGRArticle, S.ID, " & DeliveryDateName & ", 1" & vbCrLf & _
                            vbTab & ", 0, SUM(R.BaseQuantity)-isnull((SELECT SUM(X.BaseQuantity) FROM DDStoreDRow X, GDocRel REL WHERE REL.IDPrevDoc=D.ID AND REL.IDNextDoc=X.IDDoc AND X.IDGRArticle=R.IDGRArticle" & _
                            " AND X.IDSenderStore=S.ID),0), 0, 0" & vbCrLf & _
                                    If(CountAlternativeQuantity, vbTab & ", 0, SUM(R.AltQuantity)-isnull((SELECT SUM(X.AltQuantity) FROM DDStoreDRow X, GDocRel REL WHERE REL.IDPrevDoc=D.ID AND REL.IDNextDoc=X.IDDoc AND X.IDGRArticle=R.IDGRArticle" & _
                            " AND X.IDSenderStore=S.ID),0), 0", vbTab & ", 0, 0, 0") & vbCrLf & _
                            "FROM GDocument D, PDOrderRow R, DRStore S" & PrevTableNames & vbCrLf & _
                            "WHERE D.DocName=N'" & "DDOrder" & "' AND D.ID=R.IDDoc AND S.ID=R.IDSenderStore AND R.ArticleType<>'S' AND D.DocState<>'F'" & DeliveryDateWhere & vbCrLf & _
                            "GROUP BY R.IDGRArticle, S.ID, " & DeliveryDateName & ", D.ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)

168:                End If

169:                If Not CallBack Is Nothing Then
170:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
171:                End If

172:                mSAFConnect.ExecuteSQL("CREATE INDEX A_ID ON " & TempoTabelName & " (A_ID)")

173:                If Not CBool(.Field("CountStores")) Then
                        ' Если не надо показывать кол-во по разным складам по номенклатуре

174:                    mSAFConnect.ExecuteSQL("insert into DPSRPredictionRow (IDDPSRPrediction, IDGRArticle, IDDRStore" & vbCrLf & _
                            "   , QIBalance, AltQIBalance" & vbCrLf & _
                            vbTab & ", InQuantity, InAltQuantity" & vbCrLf & _
                            vbTab & ", OutQuantity, OutAltQuantity" & vbCrLf & _
                            "   , PQIIn, PAltQIIn" & vbCrLf & _
                            vbTab & ", PQIOut, PAltQIOut" & vbCrLf & _
                            "   , RQIOut, RAltQIOut" & vbCrLf & _
                            "   , BQIOut" & vbCrLf & _
                            vbTab & ", PInQuantity, PInAltQuantity" & vbCrLf & _
                            vbTab & ", POutQuantity, POutAltQuantity" & vbCrLf & _
                            vbTab & ", ROutQuantity, ROutAltQuantity" & vbCrLf & _
                            vbTab & ", BOutQuantity)" & vbCrLf & _
                            "select " & CStr(.Field("ID")) & ", A.A_ID, NULL" & vbCrLf & _
                            "   , isnull((select sum(case when T.IsOutgo=1 then -T.Q else T.Q end) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & "),0), isnull((select sum(case when T.IsOutgo=1 then -T.AltQ else T.AltQ end) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & "),0)" & vbCrLf & _
                            "   , isnull((select sum(T.Q) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=0),0), isnull((select sum(T.AltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=0),0)" & vbCrLf & _
                            "   , isnull((select sum(T.Q) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0), isnull((select sum(T.AltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=0),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=0),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=1),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.RQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=1),0), isnull((select sum(T.RAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.BQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereEnd & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=0),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=0),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.RQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0), isnull((select sum(T.RAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.BQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "from " & TempoTabelName & " A" & vbCrLf & _
                            "group by A.A_ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlReturnRowsCount)

175:                Else
                        ' С учетом махинаций с табличным фильтром

176:                    DefaultArticleWhere = False
177:                    TableFilter = Trim(Mellaria.SAF.ServFunctions.SAFServFunctions.GetTableFilter(mSAFConnect, "DRStore", True, , True, DefaultArticleWhere))
178:                    If TableFilter <> "" Then
179:                        StoreField = "where A.S_ID IN (" & TableFilter & ")" & vbCrLf
180:                    Else
181:                        StoreField = ""
182:                    End If

183:                    mSAFConnect.ExecuteSQL("insert into DPSRPredictionRow (IDDPSRPrediction, IDGRArticle, IDDRStore" & vbCrLf & _
                            "   , QIBalance, AltQIBalance" & vbCrLf & _
                            vbTab & ", InQuantity, InAltQuantity" & vbCrLf & _
                            vbTab & ", OutQuantity, OutAltQuantity" & vbCrLf & _
                            "   , PQIIn, PAltQIIn" & vbCrLf & _
                            vbTab & ", PQIOut, PAltQIOut" & vbCrLf & _
                            "   , RQIOut, RAltQIOut" & vbCrLf & _
                            "   , BQIOut" & vbCrLf & _
                            vbTab & ", PInQuantity, PInAltQuantity" & vbCrLf & _
                            vbTab & ", POutQuantity, POutAltQuantity" & vbCrLf & _
                            vbTab & ", ROutQuantity, ROutAltQuantity" & vbCrLf & _
                            vbTab & ", BOutQuantity)" & vbCrLf & _
                            "select " & CStr(.Field("ID")) & ", A.A_ID, A.S_ID" & vbCrLf & _
                            "   , isnull((select sum(case when T.IsOutgo=1 then -T.Q else T.Q end) from " & TempoTabelName & " T" & _
                                " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & "),0), isnull((select sum(case when T.IsOutgo=1 then -T.AltQ else T.AltQ end) from " & TempoTabelName & " T" & _
                                " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & "),0)" & vbCrLf & _
                            "   , isnull((select sum(T.Q) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=0),0), isnull((select sum(T.AltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=0),0)" & vbCrLf & _
                            "   , isnull((select sum(T.Q) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0), isnull((select sum(T.AltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=0),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=0),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=1),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.RQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=1),0), isnull((select sum(T.RAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.BQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereEnd & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=0),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=0),0)" & vbCrLf & _
                            "   , isnull((select sum(T.PQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0), isnull((select sum(T.PAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.RQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0), isnull((select sum(T.RAltQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "   , isnull((select sum(T.BQ) from " & TempoTabelName & " T" & _
                                    " where A.A_ID=T.A_ID and A.S_ID=T.S_ID" & M2BWhereStart & " and T.IsOutgo=1),0)" & vbCrLf & _
                            "from " & TempoTabelName & " A" & vbCrLf & _
                            StoreField & _
                            "group by A.A_ID, A.S_ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlReturnRowsCount)

184:                End If


185:                mSAFConnect.ExecuteSQL("DELETE A FROM DPSRPredictionRow A" & vbCrLf & _
                        "WHERE A.IDDPSRPrediction=" & CStr(.Field("ID")) & vbCrLf & _
                        vbTab & "AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=A.IDGRArticle AND X.RECORD_STATE=N'A')")

186:                If Not CallBack Is Nothing Then
187:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
188:                End If

                    ' Рассчитываем остаток фактический
189:                mSAFConnect.ExecuteSQL("update DPSRPredictionRow" & vbCrLf & _
                        "set RQIOut=RQIOut+BQIOut" & vbCrLf & _
                        vbTab & ", ROutQuantity=ROutQuantity+BOutQuantity" & vbCrLf & _
                        "   , QFBalance=QIBalance+PQIIn-PQIOut-RQIOut-BQIOut+InQuantity+PInQuantity-OutQuantity-POutQuantity-ROutQuantity-BOutQuantity" & vbCrLf & _
                        "   , AltQFBalance=AltQIBalance+PAltQIIn-PAltQIOut-RAltQIOut+InAltQuantity+PInAltQuantity-OutAltQuantity-POutAltQuantity-ROutAltQuantity" & vbCrLf & _
                        "where IDDPSRPrediction=" & CStr(.Field("ID")), Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlReturnRowsCount)


190:                If Not CallBack Is Nothing Then
191:                    If Not CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "") Then GoTo L2
192:                End If


193:                Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "ReturnID") = .Field("ID")

194:            End With

195:            mSAFConnect.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFConnectAttributeEnum.sacaRegisterTable) = "DPSRPredictionRow"

196:            If Trim(TempoTabelName) <> "" Then
197:                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TempoTabelName & "', N'U') IS NOT NULL DROP TABLE " & TempoTabelName, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.sqlRowsCount)
198:            End If

199:            Ok = True

        End Select

' Common exit for success, errors, a missing header and a missing ID, since no Exit precedes it. A
' callback gets a last progress notify, the translated error box with step number and text when Ok
' is False, and then Terminate. The temporary table is dropped only on the success path, so after
' an error it stays until the next run drops it.
L1:
200:    ErrorNumber = Erl()
201:    Err_Desc = Err.Description

        ' Failures in the cleanup calls are ignored. This statement also resets Err, which is why
        ' the number and text were saved just before.
        On Error Resume Next

202:    ISAFOb = Nothing

203:    If Not CallBack Is Nothing Then
204:        CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarUpdateProgress, "")
205:        If Not Ok Then
206:            CallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.slConnectionUILng, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.slSystem) & " (" & ErrorNumber & ")" & vbCrLf & Err_Desc, Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle.sasExclamation)
207:        End If
208:        CallBack.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.sarTerminate, "")
209:    End If

210:    Exit Function

' Cancel path, taken when a progress notify returns False. It sets Cancelled in Params and ends
' without the L1 notifications or the temporary table drop.
L2:
211:    Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "Cancelled") = True

    End Function

    ''' <summary>
    ''' Rewrites a comma-separated ID list for an IN (...) clause. Each piece is trimmed of spaces,
    ''' parsed as a signed 64-bit integer with the invariant culture, and rejoined with commas: '
    ''' 12, -3,4' becomes '12,-3,4'. An empty piece, a non-numeric piece or a value outside the Long
    ''' range throws, and MakeReport's handler reports that. Callers skip blank values, because an
    ''' empty string would split into one empty piece.
    ''' </summary>
    Private Function IDList(ByVal value As Object) As String
        Dim ids As New System.Collections.Generic.List(Of String)
        For Each part As String In Split(Trim(CStr(value)), ",")
            ' Formatting back with the invariant culture leaves only digits and an optional minus
            ' sign, so nothing else from the field reaches the SQL text.
            ids.Add(Long.Parse(Trim(part), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>
    ''' Reloads the record named by the ID parameter, using this object's SAFType, and passes it to
    ''' FillCodes. When FillCodes returns True, the record's ID is written back as ReturnID. The
    ''' function returns Nothing, so callers read the outcome from ReturnID.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        ' Процедура для оформления
        Dim vResult As Object
        Dim ISAFOb As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        vResult = Nothing
        ' CLng turns the ID parameter into a number before it enters the filter text. A
        ' non-numeric value throws here, and this method has no handler.
        ISAFOb = mSAFConnect.Parent.InitObject(Me.ISAFObject_SAFType, , "ID=" & CStr(CLng(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1"))), , Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.sstReportCursor)
        With ISAFOb
            If Mellaria.SAF.ServFunctions.SAFServFunctions.FillCodes(ISAFOb) Then
                Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ReturnID") = .Field("ID")
            End If
        End With
        ' Releases the loaded record before returning.
        ISAFOb = Nothing
        AfterUpdate = vResult
    End Function

    ''' <summary>
    ''' Entry point for named actions. When no params arrive, a new set is created and pID is copied
    ''' into ID. pID = 0 counts as absent, because comparing an Int32 with Nothing compares it with
    ''' 0.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Int32 = Nothing) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If Not pID = Nothing Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Under Option Compare Text the names match case-insensitively, so 'makereport' also runs
        ' MakeReport. Other names go to the inner object's Execute with the same params and no ID.
        Select Case name
            Case "AfterUpdate"
                ISAFObject_Execute = AfterUpdate(params)

            Case "MakeReport"
                ISAFObject_Execute = MakeReport(params)

            Case Else
                ISAFObject_Execute = mData.Execute(name, params, Nothing)

        End Select

    End Function

    ''' <summary>
    ''' Defines the inner object's field list from scratch plus its base query. It runs once, when
    ''' SAFConnect first creates the inner object. ID is the key. The list fields hold the
    ''' comma-separated IDs and category names that MakeReport reads, the date and Boolean fields
    ''' drive its branches, and the two link fields bind the detail rows and the user record.
    ''' </summary>
    Private Sub InitFields()
        Dim ISAFF As Mellaria.SAF.SAFTypeLibNET.ISAFFields
        Dim ISAFOb As Mellaria.SAF.SAFTypeLibNET.ISAFField
        Dim ISAFP As Mellaria.SAF.SAFTypeLibNET.ISAFProperty
        ISAFF = mData.Fields
        ' Clearing first leaves exactly the fields added below.
        ISAFF.Clear()

        ' Required key with an index; MakeReport and AfterUpdate both select the record by this
        ' value.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "ID"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLong
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaKey) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaRequired) = True
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.safIndex
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "SYS_FLAGS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtInteger
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaRequired) = True
        End With
        ISAFF.Add(ISAFOb)


        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "STORECODES"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ' MakeReport passes this through IDList, so it must hold comma-separated whole numbers or
        ' be blank.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "GRARTICLEIDS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' MakeReport compares the trimmed text with GRArticleCat.Category, doubling any
        ' apostrophes.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "GRARTICLECTGR"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtStringCB
            .Size = 127
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaMultiSelect) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ' Category IDs tested through GRArticleCatRel in an EXISTS subquery, so articles with
        ' several categories are not counted twice.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "GRARTICLECATIDS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ' Store IDs matched directly against S.ID in every source query.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "DRSTOREIDS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ' Store category name joined through DRStoreCatRel and DRStoreCat.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "DRSTORECTGR"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtStringCB
            .Size = 127
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaMultiSelect) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "DRSTORECATIDS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ' MakeReport compares DOCENDDATE and DOCBEGDATE with the zero OLE date, so an empty value
        ' leaves that side of the period open.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "DOCENDDATE"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtDate
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "DOCBEGDATE"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtDate
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ' True produces one detail row per article and store; False produces one row per article
        ' with a NULL store.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "COUNTSTORES"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' Gates all four open-order inserts; MakeReport reads it with CInt.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "COUNTORDERS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' Chooses R.DeliveryDate over the order document date for placing open orders in time.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "COUNTDELIVERYDATE"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)


        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "ARTICLECODES"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' Company IDs matched through a join to GRArticle.IDGRCompany.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "ARTCOMPANYIDS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' Company category name joined through GRCompanyCatRel and GRCompanyCat.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "ARTCOMPANYCTGR"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtStringCB
            .Size = 127
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaMultiSelect) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "ARTCOMPANYCODES"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' Company category IDs tested in an EXISTS subquery through GRArticle and GRCompanyCatRel.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "ARTCOMPANYCATIDS"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtString
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        ' Required and read-only; also the source value of the SAFUSER link below.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "IDSAFUSER"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLong
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaRequired) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaReadOnly) = True
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "IDSAFShortCut"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLong
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaRequired) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaReadOnly) = True
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.safEqFields
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "IDSAFForms"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLong
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaRequired) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaReadOnly) = True
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.safEqFields
        End With
        ISAFF.Add(ISAFOb)

        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "CurrencyMode"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtStringCB
            .Size = 10
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.safaArray) = True
        End With
        ISAFF.Add(ISAFOb)

        'Связки
        ISAFOb = ISAFF.newField
        ' Link to the detail table that MakeReport fills. LinkProperty pairs the detail column
        ' IDDPSRPREDICTION with this record's ID. The sfaDetailsArray attribute lists the same
        ' table and column.
        With ISAFOb
            .Name = "DPSRPREDICTIONROW"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLink
            .LinkObject = "DPSRPREDICTIONROW"
            ' The two link flags are combined by adding their values.
            .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.samTable + Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.samLocal
            .LinkQuery = "IDDPSRPREDICTION=<?>"
            ISAFP = .LinkProperty
            ISAFP.Name = "IDDPSRPREDICTION"
            ISAFP.Value = "ID"
            ISAFP = Nothing
        End With
        ISAFF.Add(ISAFOb)

        ' Server-side link to the user record, paired through IDSAFUSER.
        ISAFOb = ISAFF.newField
        With ISAFOb
            .Name = "SAFUSER"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.sdtLink
            .LinkObject = "SAFUSER"
            .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.samServer
            .LinkQuery = "ID=<?>"
            ISAFP = .LinkProperty
            ISAFP.Name = "ID"
            ISAFP.Value = "IDSAFUSER"
            ISAFP = Nothing
        End With
        ISAFF.Add(ISAFOb)


        ' Base query over the whole header table; MakeReport and AfterUpdate load single records
        ' through InitObject instead.
        mData.Query = "SELECT * FROM DPSRPREDICTION"
    End Sub

#Region " ISAFObject implementation "

    '+ From ISAFObject :
    Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Type name; AfterUpdate passes it to InitObject to load a record of this type.
            ISAFObject_SAFType = "DPSRPrediction"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Dim vResult As Boolean
        vResult = mData.AddNew()
        ISAFObject_AddNew = vResult
    End Function

    ''' <summary>
    ''' CheckIDFields runs on the inner object before its Update, so it applies to every save made
    ''' through this interface.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        SAFServFunctions.CheckIDFields(mData)
        Dim vResult As Boolean
        vResult = mData.Update
        ISAFObject_Update = vResult
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The offset and optional start bookmark are passed through unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults apply when the caller omits arguments (memberQuery True, deep and localQuery False)
    ''' and are passed on as they are.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.sfdNext) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults, rows -1 and includeBookmarks True, are passed through; what they select is
    ''' decided by the inner object.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Reads go straight to the inner object. Writes choose by value. Objects other than strings
    ''' use reference assignment. A name containing a dot sets force refresh, loads the object held
    ''' in the field named before the first dot, and assigns the rest of the name on it. Everything
    ''' else goes through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaForceRefresh, True)
                Dim sPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim vISAFOb As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                ' Left keeps the text before the first dot and Mid the rest, so 'A.B.C' assigns
                ' field 'B.C' on the object in field A.
                vISAFOb = mData.Field(Left(pIndex, sPos - 1))
                vISAFOb.Field(Mid(pIndex, sPos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property


    Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' On failure, copies the inner object's error description into mErrorDescription so the
    ''' sfaErrorDescription attribute can return it. A valid inner object at EOF gives True;
    ''' otherwise the inner result is returned.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim vResult As Boolean
            vResult = mData.IsValid
            If Not vResult Then
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaErrorDescription)
                ISAFObject_IsValid = False
                Exit Property
            End If
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            ISAFObject_IsValid = vResult
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    ''' <summary>
    ''' Answers some attributes locally and delegates the rest. The clustered and primary key is ID.
    ''' Read-only and list paging are False. The default list style is a fixed value.
    ''' sfaErrorDescription returns the text saved by IsValid.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
            Dim idxParams(,) As Object
            Select Case index

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaClusteredFields
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ISAFObject_Attributes = params

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaDetailsArray
                    ' ReDim (0, 2) creates one row with elements 0 to 2: detail table name, link
                    ' column and False.
                    ReDim idxParams(0, 2)
                    idxParams(0, 0) = "DPSRPredictionRow"
                    idxParams(0, 1) = "IDDPSRPREDICTION"
                    idxParams(0, 2) = False
                    ISAFObject_Attributes = idxParams

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaErrorDescription
                    ISAFObject_Attributes = mErrorDescription

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaReadOnly
                    ISAFObject_Attributes = False

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaListAllowPage
                    ISAFObject_Attributes = False

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sfaDefaultListStyle
                    ISAFObject_Attributes = 3071
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: objects other than strings are assigned by
            ' reference, everything else through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection is stored on every assignment, but the inner object is built only on the
    ''' first one. It receives this object as Parent, the same connection, and its field list from
    ''' InitFields. A later assignment replaces only mSAFConnect; the inner object keeps the
    ''' connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' Stored for the Parent getter; nothing else in this class reads it.
            mParent = Value
        End Set
    End Property

#End Region

End Class

Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' COM-visible wrapper for DPRevaluation records. ClassInterfaceType.None with ISAFObject as the
''' default interface means COM clients reach it only through ISAFObject, whose members are
''' implemented privately below. Record handling is delegated to an inner ISAFObject (mData) that is
''' created when SAFConnect is assigned. The class adds named operations that callers reach through
''' Execute. MakeReport fills DPRevaluationRow for one revaluation. CorrectDocuments then joins
''' those rows to rewrite document costs, so it only has something to apply once lines exist.
''' </summary>
<System.Runtime.InteropServices.ProgId("DPRevaluation_NET.DPRevaluation"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> Public Class DPRevaluation
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property. Every SQL statement, option lookup and object
    ''' creation in this class goes through it or its Parent, so it must be assigned before any
    ''' other member is used.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object holding fields, query and record navigation. It is created once, on the
    ''' first SAFConnect assignment, and most ISAFObject members simply forward to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept for the Parent property.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object reports an invalid record, and returned through
    ''' Attributes(SAFObjectErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Rebuilds the DPRevaluationRow lines of the revaluation whose ID is the first "ID" parameter.
    ''' It validates the period, deletes the old lines and turns the record's article, category and
    ''' store selections into SQL filter fragments. It accumulates per-article, per-store quantities
    ''' and costs in a scratch table, aggregates them into DPRevaluationRow and computes the
    ''' revalued cost. The function value is always Nothing. Results go back through pParams:
    ''' "ReturnID" on success, or "Cancelled" when the callback stops the run.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams)
        Dim vOK As Boolean
        Dim vQFilterAmend As String = ""
        Dim vTmpTable As String
        Dim oCallBack As ISAFCallback = Nothing
1:
        MakeReport = Nothing
        ' From here any runtime error jumps to LError with vOK still False, so the caller gets the
        ' generic report error message.
        On Error GoTo LError
2:
        ' The callback is optional; without a "CallBack" entry, progress notifications are
        ' skipped.
        If pParams.Exists("CallBack") Then
3:
            oCallBack = ParamsValue(pParams, "CallBack")
4:
        End If
5:
        If Not oCallBack Is Nothing Then
6:
            oCallBack.Notify(, NOTIFY_ROUTINESTART, , 11)
7:
        End If
8:
        Dim VFIFO As Boolean = mSAFConnect.GetOption(0, "CostCounting", "CostByStore")
9:
        ' With no "ID" entry the function returns here, before LError, so the start notification
        ' sent above is followed by neither a message nor an end notification.
        If ParamsCount(pParams, "ID") < 1 Then
10:
            Exit Function
11:
        End If
12:
        ' Only the first ID is used, even when several are passed.
        Dim oRSCount As ISAFObject = mSAFConnect.Parent.InitObject("DPRevaluation", , "ID=" & ParamsValue(pParams, "ID", 1))
13:
        ' Or evaluates both sides, so a Nothing result raises an error on .EOF. That error and an
        ' empty result both end at LError with vOK False.
        If oRSCount Is Nothing Or oRSCount.EOF Then
14:
            GoTo LError
15:
        End If
        ' Filter fragments each start with " AND" and are appended to WHERE clauses; they differ
        ' only in alias and column. vQStoreFilter targets the receiving store of document rows and
        ' vQStoreFilter2 the sending store. vQFilterAmend targets the DBalanceStore query, and
        ' vADocFilter the X alias inside the article subquery.
        Dim vQStoreFilter As String = "" : Dim vQStoreFilter2 As String = ""
        Dim vQArtFilter As String = ""
        Dim vADocFilter As String = "" : Dim vQDocFilter As String : Dim vQPrevFilter As String : Dim vADateFilter As String : Dim vXDocFilter As String
16:
        With oRSCount
17:
            ' The store's fixed date is stored as an OLE Automation date number. A value of 0
            ' converts to 12/30/1899, which the code below treats as "no fixed date set".
            Dim vBeginDate As Date = Date.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Store"))
18:
            ' Any date before 1900, including an unset one, counts as missing. These three checks
            ' set vOK to True before leaving, so LError shows only their specific message and not
            ' the generic report error.
            If .Field("BeginDate") < #1/1/1900# Then
19:
                oCallBack.MsgBox(, mSAFConnect.Parent.Translate("Err_DocDateMissing"))
20:
                vOK = True
21:
                GoTo LError
22:
            ElseIf .Field("EndDate") < #1/1/1900# Then
23:
                oCallBack.MsgBox(, mSAFConnect.Parent.Translate("EndDate") & " " & mSAFConnect.Parent.Translate("Err_MustHaveaValue"))
24:
                vOK = True
25:
                GoTo LError
26:
            ' The period must not be inverted and must not start before the fixed date. The
            ' opening position is built from balances before the fixed date plus documents after
            ' it, and an earlier start would count documents twice or miss them.
            ElseIf .Field("EndDate") < .Field("BeginDate") OrElse .Field("BeginDate") < vBeginDate Then
27:
                oCallBack.MsgBox(, mSAFConnect.Parent.Translate("Err_DocDateOutOfRange"))
28:
                vOK = True
29:
                GoTo LError
30:
            End If
31:
            ' The opening position is assembled differently depending on the fixed date. Without
            ' one, it comes entirely from documents dated before BeginDate. With one, it comes
            ' from DBalanceStore rows dated before the fixed date (vQFilterAmend) plus documents
            ' dated from the fixed date to before BeginDate (vQPrevFilter).
            If vBeginDate = #12/30/1899# Then
32:
                vQPrevFilter = " AND R.DocDate<" & SQLDate(.Field("BeginDate"))
33:
                vADateFilter = " AND R.DocDate<=" & SQLDate(.Field("EndDate"))
34:
            Else
35:
                vQFilterAmend = " AND R.DocDate<" & SQLDate(vBeginDate)
36:
                vQPrevFilter = " AND R.DocDate>=" & SQLDate(vBeginDate) & " AND R.DocDate<" & SQLDate(.Field("BeginDate"))
37:
                vADateFilter = " AND R.DocDate BETWEEN " & SQLDate(vBeginDate) & " AND " & SQLDate(.Field("EndDate"))
38:
            End If
39:
            ' vQDocFilter selects rows inside the period under alias R. vXDocFilter does the same
            ' for alias X, which the article subquery below uses.
            vQDocFilter = " AND R.DocDate BETWEEN " & SQLDate(.Field("BeginDate")) & " AND " & SQLDate(.Field("EndDate"))
40:
            vXDocFilter = " AND X.DocDate BETWEEN " & SQLDate(.Field("BeginDate")) & " AND " & SQLDate(.Field("EndDate"))
41:
            ' Refuses to run when any SDConsignmD or DDMovement document in the period is
            ' certified. The check comes before the delete, so the existing lines survive a
            ' refusal.
            Dim oRS As ISAFObject = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument R WHERE (R.RefType=N'SDConsignmD' OR R.RefType=N'DDMovement') AND R.IsCertified<>0" & vQDocFilter)
42:
            If oRS.Field("C") > 0 Then
43:
                If Not oCallBack Is Nothing Then
44:
                    oCallBack.MsgBox(, mSAFConnect.Parent.Translate("Err_ExistsCertifiedDoc"))
45:
                End If
46:
                vOK = True
47:
                GoTo LError
48:
            End If
49:
            oRS = Nothing
50:
            ' Previous lines of this revaluation are removed first, so every run rebuilds the
            ' report from scratch. This delete is not undone if a later step fails.
            mSAFConnect.ExecuteSQL("DELETE FROM DPRevaluationRow WHERE IDDPRevaluation=" & .Field("ID"))
51:
            ' Selection fields hold comma-separated ID lists that go straight inside IN (...). A
            ' blank field adds no condition, and every filled field adds another AND, so the
            ' selections combine as an intersection.
            If Trim(.Field("GRArticleIDs")) <> "" Then
52:
                vQArtFilter = vQArtFilter & " AND R.IDGRArticle IN (" & .Field("GRArticleIDs") & ")"
53:
            End If
54:
            If Trim(.Field("GRArticleCatIDs")) <> "" Then
55:
                vQArtFilter = vQArtFilter & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & Trim(.Field("GRArticleCatIDs")) & "))"
56:
            End If
57:
            ' Category names are matched literally, with single quotes doubled so the value stays
            ' inside its N'...' literal.
            If Trim(.Field("GRArticleCtgr")) <> "" Then
58:
                vQArtFilter = vQArtFilter & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
59:
            End If
60:
            ' Each store selection is written into all four store strings, so every query below
            ' sees the same set of stores.
            If Trim(.Field("DRStoreIDs")) <> "" Then
61:
                vQStoreFilter = vQStoreFilter & " AND R.IDReceiverStore IN (" & .Field("DRStoreIDs") & ")"
62:
                vQStoreFilter2 = vQStoreFilter2 & " AND R.IDSenderStore IN (" & .Field("DRStoreIDs") & ")"
63:
                vQFilterAmend = vQFilterAmend & " AND R.IDDRStore IN (" & Trim(.Field("DRStoreIDs")) & ")"
64:
                vADocFilter = vADocFilter & " AND X.IDSenderStore IN (" & .Field("DRStoreIDs") & ")"
65:
            End If
66:
            If Trim(.Field("DRStoreCatIDs")) <> "" Then
67:
                vQStoreFilter = vQStoreFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel REL WHERE R.IDReceiverStore=REL.IDDRStore AND REL.IDDRStoreCat IN (" & Trim(.Field("DRStoreCatIDs")) & "))"
68:
                vQStoreFilter2 = vQStoreFilter2 & " AND EXISTS (SELECT * FROM DRStoreCatRel REL WHERE R.IDSenderStore=REL.IDDRStore AND REL.IDDRStoreCat IN (" & Trim(.Field("DRStoreCatIDs")) & "))"
69:
                vQFilterAmend = vQFilterAmend & " AND EXISTS (SELECT * FROM DRStoreCatRel REL WHERE R.IDDRStore=REL.IDDRStore AND REL.IDDRStoreCat IN (" & Trim(.Field("DRStoreCatIDs")) & "))"
70:
                vADocFilter = vADocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel REL WHERE X.IDSenderStore=REL.IDDRStore AND REL.IDDRStoreCat IN (" & Trim(.Field("DRStoreCatIDs")) & "))"
71:
            End If
72:
            If Trim(.Field("DRStoreCtgr")) <> "" Then
73:
                vQStoreFilter = vQStoreFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel REL INNER JOIN DRStoreCat AC ON AC.ID=REL.IDDRStoreCat WHERE R.IDReceiverStore=REL.IDDRStore AND AC.Category=N'" & Replace(Trim(.Field("DRStoreCtgr")), "'", "''") & "')"
74:
                vQStoreFilter2 = vQStoreFilter2 & " AND EXISTS (SELECT * FROM DRStoreCatRel REL INNER JOIN DRStoreCat AC ON AC.ID=REL.IDDRStoreCat WHERE R.IDSenderStore=REL.IDDRStore AND AC.Category=N'" & Replace(Trim(.Field("DRStoreCtgr")), "'", "''") & "')"
75:
                vQFilterAmend = vQFilterAmend & " AND EXISTS (SELECT * FROM DRStoreCatRel REL INNER JOIN DRStoreCat AC ON AC.ID=REL.IDDRStoreCat WHERE R.IDDRStore=REL.IDDRStore AND AC.Category=N'" & Replace(Trim(.Field("DRStoreCtgr")), "'", "''") & "')"
76:
                vADocFilter = vADocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel REL INNER JOIN DRStoreCat AC ON AC.ID=REL.IDDRStoreCat WHERE X.IDSenderStore=REL.IDDRStore AND AC.Category=N'" & Replace(Trim(.Field("DRStoreCtgr")), "'", "''") & "')"
77:
            End If
78:
            ' Whatever else is selected, an article enters the report only if it has at least one
            ' row in the period with a sending store, a type other than 'S' and a DealState other
            ' than 'P', in the selected stores. Articles with no such row produce no lines.
            vQArtFilter = vQArtFilter & " AND R.IDGRArticle IN(SELECT X.IDGRArticle FROM DDStoreDRow X WHERE X.ArticleType<>'S' AND X.DealState<>'P' AND X.IDSenderStore IS NOT NULL" & vXDocFilter & vADocFilter & ")"
79:
            ' vQFilterAmend is non-empty whenever a fixed date exists, which is the only case
            ' where the balance query runs, so the article filter always reaches that query. Its
            ' alias R there is DBalanceStore.
            If vQFilterAmend <> "" Then
80:
                vQFilterAmend = vQFilterAmend & vQArtFilter
81:
            End If
82:
            ' A one-character ArticleType restricts rows to exactly that type; otherwise only type
            ' 'S' is excluded. The balance query checks the type on GRArticle (alias A), and the
            ' document queries check it on the row itself. This runs after the article filter was
            ' copied into vQFilterAmend, so the condition is appended to both strings separately.
            If Len(Trim(.Field("ArticleType"))) = 1 Then
83:
                vQArtFilter = vQArtFilter & " AND R.ArticleType=N'" & Replace(Trim(.Field("ArticleType")), "'", "''") & "'"
84:
                vQFilterAmend = vQFilterAmend & " AND A.ArticleType=N'" & Replace(Trim(.Field("ArticleType")), "'", "''") & "'"
85:
            Else
86:
                vQArtFilter = vQArtFilter & " AND R.ArticleType<>'S'"
87:
                vQFilterAmend = vQFilterAmend & " AND A.ArticleType<>'S'"
88:
            End If
89:
            ' The scratch table is named per user, so two runs by the same user share it while
            ' runs by different users do not. A table left by an earlier run is dropped first, and
            ' a failing drop is ignored.
            vTmpTable = "tmpRevaluation_" & mSAFConnect.UserID
            On Error Resume Next
90:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vTmpTable & "', N'U') IS NOT NULL DROP TABLE " & vTmpTable, SQLExecuteEnum.SQLLocalConnection)
            On Error GoTo LError
91:
            ' Columns hold three groups per article and store: I* for the opening position, In*
            ' for receipts in the period and Out* for issues in the period, each as quantity, base
            ' cost and reference cost. The balance and receipt inserts fill NegativeConsignment
            ' with the current user ID, while the issue inserts leave it NULL. The value ends up
            ' in DPRevaluationRow.IDSAFUser.
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vTmpTable & " " & _
                "(ArticleID int, StoreID int, IDReceiverStore int, ArticleType nvarchar(1)" & _
                ", ProjectID int, DepartmentID int, WorkerID int" & _
                ", CompanyID int, AccountID int, GARegister1ID int, GARegister2ID int, GARegister3ID int, GARegister4ID int, GARegister5ID int" & _
                ", GBRegister1ID int, GBRegister2ID int, GBRegister3ID int, GBRegister4ID int, GBRegister5ID int" & _
                ", IQuantity decimal(19,5), ICost money, ICostRef money" & _
                ", InQuantity decimal(19,5), InCost money, InCostRef money" & _
                ", OutQuantity decimal(19,5), OutCost money, OutCostRef money" & _
                ", NegativeConsignment int" & _
                ")", SQLExecuteEnum.SQLLocalConnection)
92:
            If Not oCallBack Is Nothing Then
93:
                ' A False return from Notify means the user cancelled. LCancel only sets
                ' "Cancelled" in pParams, so neither the scratch-table drop nor the end
                ' notification runs on that path.
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
94:
            End If
95:
            ' Only with a fixed date: store balances before it seed the opening position. Quantity
            ' and both costs are taken as debit minus credit, one scratch row per balance row.
            If vBeginDate <> #12/30/1899# Then
                ' saldo documenti rettifiche
96:
                mSAFConnect.ExecuteSQL( _
                    "INSERT INTO " & vTmpTable & " (ArticleID, ArticleType, StoreID" & _
                    vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef, NegativeConsignment)" & _
                    vbCrLf & "SELECT " & _
                    "A.ID, A.ArticleType, R.IDDRStore" & _
                    vbCrLf & vbTab & ", isnull(R.DebitQFlow,0)-isnull(R.CreditQFlow,0), isnull(R.DebitFlowBase,0)-isnull(R.CreditFlowBase,0), isnull(R.DebitFlowRef,0)-isnull(R.CreditFlowRef,0), 0, 0, 0, 0, 0, 0, " & _
                    mSAFConnect.UserID & _
                    vbCrLf & "FROM DBalanceStore R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" & _
                    vbCrLf & "WHERE 1=1" & _
                    vQFilterAmend)
97:
            End If
98:
            ' After this check, receipts before the period (rows with a receiving store and an
            ' empty DealState) are summed per article, type and receiving store into the opening
            ' columns.
            If Not oCallBack Is Nothing Then
99:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
100:
            End If
101:
            ' giacenza COG/RES
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vTmpTable & "(ArticleID, ArticleType, StoreID" & _
                vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef, NegativeConsignment)" & _
                vbCrLf & "SELECT R.IDGRArticle, R.ArticleType, R.IDReceiverStore" & _
                vbCrLf & vbTab & ", SUM(R.BaseQuantity), SUM(R.Cost), SUM(R.CostRef), 0, 0, 0, 0, 0, 0, " & mSAFConnect.UserID & _
                vbCrLf & "FROM DDStoreDRow R" & _
                vbCrLf & "WHERE R.DealState=N'' AND R.IDReceiverStore IS NOT NULL" & vQPrevFilter & vQStoreFilter & vQArtFilter & _
                vbCrLf & "GROUP BY R.IDGRArticle, R.ArticleType, R.IDReceiverStore", SQLExecuteEnum.SQLLocalConnection)
102:
            ' Next, rows with a sending store and a DealState other than 'P', dated before the
            ' period, are summed per sending store with their sign flipped into the opening
            ' columns. So the opening is receipts minus issues: BaseQuantity sums of 20 received
            ' and 12 issued give scratch rows of +20 and −12, which total 8.
            If Not oCallBack Is Nothing Then
103:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
104:
            End If
105:
            ' carichi SDC/DDM
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vTmpTable & "(ArticleID, ArticleType, StoreID" & _
                vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef)" & _
                vbCrLf & "SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore" & _
                vbCrLf & vbTab & ", -SUM(R.BaseQuantity), -SUM(R.Cost), -SUM(R.CostRef), 0, 0, 0, 0, 0, 0" & _
                vbCrLf & "FROM DDStoreDRow R" & _
                vbCrLf & "WHERE R.DealState<>'P' AND R.IDSenderStore IS NOT NULL" & vQPrevFilter & vQStoreFilter2 & vQArtFilter & _
                vbCrLf & "GROUP BY R.IDGRArticle, R.ArticleType, R.IDSenderStore", SQLExecuteEnum.SQLLocalConnection)
106:
            ' Then receipts inside the period are summed per receiving store into the In* columns.
            If Not oCallBack Is Nothing Then
107:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
108:
            End If
109:
            ' scarichi DDM
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vTmpTable & "(ArticleID, ArticleType, StoreID" & _
                vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef, NegativeConsignment)" & _
                vbCrLf & "SELECT R.IDGRArticle, R.ArticleType, R.IDReceiverStore" & _
                vbCrLf & vbTab & ", 0, 0, 0, SUM(R.BaseQuantity), SUM(R.Cost), SUM(R.CostRef), 0, 0, 0, " & mSAFConnect.UserID & _
                vbCrLf & "FROM DDStoreDRow R" & _
                vbCrLf & "WHERE R.DealState=N'' AND R.IDReceiverStore IS NOT NULL" & vQDocFilter & vQStoreFilter & vQArtFilter & _
                vbCrLf & "GROUP BY R.IDGRArticle, R.ArticleType, R.IDReceiverStore", SQLExecuteEnum.SQLLocalConnection)
110:
            If Not oCallBack Is Nothing Then
111:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
112:
            End If
113:
            ' The index serves the next insert, which reads the scratch table back through a
            ' grouped LEFT JOIN on ArticleID.
            mSAFConnect.ExecuteSQL("CREATE INDEX ArticleID ON " & vTmpTable & " (ArticleID)", SQLExecuteEnum.SQLLocalConnection)
114:
            ' Rows in the period with a sending store and a negative quantity are handled here.
            ' With NegativeConsignment set, each article and store is checked against the opening
            ' plus receipts already in the scratch table (T.Q). If that is 0 or absent, the rows
            ' are negated into In* as receipts; otherwise they stay negative in Out*, reducing
            ' issues. Example: a row of −5 costing −50 becomes InQuantity 5 and InCost 50 when
            ' Q=0, or OutQuantity −5 and OutCost −50 when Q=10. Without the flag, such rows always
            ' go to In* as positive values.
            If .Field("NegativeConsignment") Then
115:
                ' scarichi ND con carichi annullati SDC/DDM
                mSAFConnect.ExecuteSQL( _
                    "INSERT INTO " & vTmpTable & "(ArticleID, ArticleType, StoreID" & _
                    vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef)" & _
                    vbCrLf & "SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore" & _
                    vbCrLf & vbTab & ", 0, 0, 0, case when isnull(T.Q,0)=0 then -SUM(R.BaseQuantity) else 0 end, case when isnull(T.Q,0)=0 then -SUM(R.Cost) else 0 end, case when isnull(T.Q,0)=0 then -SUM(R.CostRef) else 0 end, case when isnull(T.Q,0)=0 then 0 else SUM(R.BaseQuantity) end, case when isnull(T.Q,0)=0 then 0 else SUM(R.Cost) end, case when isnull(T.Q,0)=0 then 0 else SUM(R.CostRef) end" & _
                    vbCrLf & "FROM DDStoreDRow R" & _
                    vbCrLf & vbTab & "LEFT JOIN (SELECT ArticleID, StoreID, SUM(IQuantity+InQuantity) AS Q" & _
                    vbCrLf & vbTab & vbTab & vbTab & "FROM " & vTmpTable & _
                    vbCrLf & vbTab & vbTab & vbTab & "GROUP BY ArticleID, StoreID) T ON R.IDGRArticle=T.ArticleID AND R.IDSenderStore=T.StoreID" & _
                    vbCrLf & "WHERE R.DealState<>'P' AND R.BaseQuantity<0 AND R.IDSenderStore IS NOT NULL" & vQDocFilter & vQStoreFilter2 & vQArtFilter & _
                    vbCrLf & "GROUP BY R.IDGRArticle, R.ArticleType, R.IDSenderStore, T.Q", SQLExecuteEnum.SQLLocalConnection)
116:
            Else
117:
                mSAFConnect.ExecuteSQL( _
                    "INSERT INTO " & vTmpTable & "(ArticleID, ArticleType, StoreID" & _
                    vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef)" & _
                    vbCrLf & "SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore" & _
                    vbCrLf & vbTab & ", 0, 0, 0, -SUM(R.BaseQuantity), -SUM(R.Cost), -SUM(R.CostRef), 0, 0, 0" & _
                    vbCrLf & "FROM DDStoreDRow R" & _
                    vbCrLf & "WHERE R.DealState<>'P' AND R.BaseQuantity<0 AND R.IDSenderStore IS NOT NULL" & vQDocFilter & vQStoreFilter2 & vQArtFilter & _
                    vbCrLf & "GROUP BY R.IDGRArticle, R.ArticleType, R.IDSenderStore", SQLExecuteEnum.SQLLocalConnection)
118:
            End If
119:
            ' Last, rows in the period with a sending store and a zero or positive quantity are
            ' summed per sending store into the Out* columns.
            If Not oCallBack Is Nothing Then
120:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
121:
            End If
122:
            ' storni DDM
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vTmpTable & "(ArticleID, ArticleType, StoreID" & _
                vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef)" & _
                vbCrLf & "SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore" & _
                vbCrLf & vbTab & ", 0, 0, 0, 0, 0, 0, SUM(R.BaseQuantity), SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R" & _
                vbCrLf & "WHERE R.DealState<>'P' AND R.BaseQuantity>=0 AND R.IDSenderStore IS NOT NULL" & vQDocFilter & vQStoreFilter2 & vQArtFilter & _
                vbCrLf & "GROUP BY R.IDGRArticle, R.ArticleType, R.IDSenderStore", SQLExecuteEnum.SQLLocalConnection)
123:
            If Not oCallBack Is Nothing Then
124:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
125:
            End If
126:
            ' When cost counting is not kept per store, there is one line per article across all
            ' stores and IDDRStore stays unset; otherwise there is one line per article and store.
            ' In both cases FQuantity = opening + receipts − issues (e.g. 10 + 5 − 8 = 7).
            ' IDSAFUser takes the largest NegativeConsignment value: the user ID when any
            ' contributing row came from a balance or receipt insert, else 0.
            If mSAFConnect.GetOption(0, "CostCounting", "CostByStore") = 0 Then
127:
                mSAFConnect.ExecuteSQL( _
                    "INSERT INTO DPRevaluationRow (IDGRArticle, IDDPRevaluation" & _
                    vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef, FQuantity, IDSAFUser)" & _
                    vbCrLf & "SELECT T.ArticleID, " & .Field("ID") & _
                    vbCrLf & vbTab & ", SUM(T.IQuantity), SUM(T.ICost), SUM(T.ICostRef), SUM(T.InQuantity), SUM(T.InCost), SUM(T.InCostRef), SUM(T.OutQuantity), SUM(T.OutCost), SUM(T.OutCostRef), SUM(T.IQuantity)+SUM(T.InQuantity)-SUM(T.OutQuantity), MAX(isnull(T.NegativeConsignment,0))" & _
                    vbCrLf & "FROM " & vTmpTable & " T" & _
                    vbCrLf & "GROUP BY T.ArticleID", SQLExecuteEnum.SQLLocalConnection)
128:
            Else
129:
                mSAFConnect.ExecuteSQL( _
                    "INSERT INTO DPRevaluationRow (IDGRArticle, IDDRStore, IDDPRevaluation" & _
                    vbCrLf & vbTab & ", IQuantity, ICost, ICostRef, InQuantity, InCost, InCostRef, OutQuantity, OutCost, OutCostRef, FQuantity, IDSAFUser)" & _
                    vbCrLf & "SELECT T.ArticleID, T.StoreID, " & .Field("ID") & _
                    vbCrLf & vbTab & ", SUM(T.IQuantity), SUM(T.ICost), SUM(T.ICostRef), SUM(T.InQuantity), SUM(T.InCost), SUM(T.InCostRef), SUM(T.OutQuantity), SUM(T.OutCost), SUM(T.OutCostRef), SUM(T.IQuantity)+SUM(T.InQuantity)-SUM(T.OutQuantity), MAX(isnull(T.NegativeConsignment,0))" & _
                    vbCrLf & "FROM " & vTmpTable & " T" & _
                    vbCrLf & "GROUP BY T.ArticleID, T.StoreID", SQLExecuteEnum.SQLLocalConnection)
130:
            End If
131:
            If Not oCallBack Is Nothing Then
132:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
133:
            End If
134:
            ' Unit cost is (opening + receipt cost) / (opening + receipt quantity). FCost values
            ' the final quantity at that unit cost, and Amount is that value minus the book
            ' remainder (opening + receipt − issue cost). Example: costs of 100 + 60 over 10 + 5
            ' units give 10.6667. FQuantity 7 then gives FCost 74.67, and with issues costing 80
            ' the remainder is 80, so Amount = −5.33. Lines with zero opening-plus-receipt
            ' quantity are skipped to avoid division by zero, and only updated lines get a zero
            ' IDSAFUser turned into NULL.
            mSAFConnect.ExecuteSQL( _
                "UPDATE DPRevaluationRow" & _
                vbCrLf & "SET FCost=round((ICost+InCost)/(IQuantity+InQuantity)*FQuantity,2), FCostRef=round((ICostRef+InCostRef)/(IQuantity+InQuantity)*FQuantity,2)" & _
                vbCrLf & vbTab & ", Cost=(ICost+InCost)/(IQuantity+InQuantity), CostRef=(ICostRef+InCostRef)/(IQuantity+InQuantity)" & _
                vbCrLf & vbTab & ", Amount=round((ICost+InCost)/(IQuantity+InQuantity)*FQuantity-(ICost+InCost-OutCost),2), AmountRef=round((ICostRef+InCostRef)/(IQuantity+InQuantity)*FQuantity-(ICostRef+InCostRef-OutCostRef),2)" & _
                vbCrLf & vbTab & ", IDSAFUser=nullif(IDSAFUser,0)" & _
                vbCrLf & "WHERE IDDPRevaluation=" & _
                .Field("ID") & " AND IQuantity+InQuantity<>0", SQLExecuteEnum.SQLLocalConnection)
135:
            If Not oCallBack Is Nothing Then
136:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
137:
            End If
138:
            ' With SubtotalFilled, every line whose Amount is zero in both currencies is dropped.
            ' Otherwise such a line stays if it carries any ICost, InCost or ICostRef. A line
            ' skipped by the update above keeps the Amount it was inserted with, and a NULL never
            ' matches Amount=0.
            If .Field("SubtotalFilled") Then
139:
                mSAFConnect.ExecuteSQL( _
                    "DELETE FROM DPRevaluationRow" & _
                    vbCrLf & "WHERE IDDPRevaluation=" & .Field("ID") & " AND Amount=0 AND AmountRef=0", SQLExecuteEnum.SQLLocalConnection)
140:
            Else
141:
                mSAFConnect.ExecuteSQL( _
                    "DELETE FROM DPRevaluationRow" & _
                    vbCrLf & "WHERE IDDPRevaluation=" & .Field("ID") & _
                    vbCrLf & vbTab & "AND Amount=0 AND AmountRef=0 AND ICost=0 AND InCost=0 AND ICostRef=0", SQLExecuteEnum.SQLLocalConnection)
142:
            End If
143:
            ' TS records when the lines were last rebuilt.
            mSAFConnect.ExecuteSQL( _
                "UPDATE DPRevaluation SET TS=" & SQLDate(Now, True) & " WHERE ID=" & .Field("ID"), SQLExecuteEnum.SQLLocalConnection)
144:
            If Not oCallBack Is Nothing Then
145:
                If Not oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing) Then GoTo LCancel
146:
            End If
147:
            ' The filter restricts the call to this revaluation's lines. A False result ends with
            ' the generic report error.
            If Not SwitchCurFields(mSAFConnect, "DPRevaluationRow", pParams, "IDDPRevaluation=" & .Field("ID")) Then
148:
                GoTo LError
149:
            End If
150:
            ' The caller reads the revaluation's ID back from "ReturnID".
            ParamsValue(pParams, "ReturnID") = .Field("ID")
151:
        End With
152:
        ' vTmpTable is always set by the time this is reached, so the scratch table is dropped on
        ' the success path.
        If Trim(vTmpTable) <> "" Then
            ' Cancello la tabella temporanea
153:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vTmpTable & "', N'U') IS NOT NULL DROP TABLE " & vTmpTable, SQLExecuteEnum.SQLLocalConnection)
154:
        End If
155:
        vOK = True
' Success and the validation failures both arrive here, and errors during cleanup are ignored. The
' generic message appears only while vOK is False, so paths that set vOK show just their own
' message. The end notification is sent on every path that reaches this label.
LError:
        On Error Resume Next
156:
        oRSCount = Nothing
157:
        If Not oCallBack Is Nothing Then
158:
            oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
159:
            If Not vOK Then
160:
                oCallBack.MsgBox(, mSAFConnect.Parent.Translate("Mes_ReportError"))
161:
            End If
162:
            oCallBack.Notify(, NOTIFY_ROUTINEEND, , Nothing)
163:
        End If
164:
        ' Keeps the normal path from falling into LCancel.
        Exit Function
LCancel:
165:
        ParamsValue(pParams, "Cancelled") = True
    End Function

    ''' <summary>
    ''' Hook with no action, reachable through Execute("AfterUpdate").
    ''' </summary>
    Function AfterUpdate(ByRef pParams As ISAFParams)
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies the unit costs of the revaluation lines (first "ID" parameter) to rows of
    ''' SDConsignmD, SDExpenseD and DDMovement documents in the revaluation period. For each
    ''' document kind it sets row costs and re-totals parent rows through IDFirst; for all kinds
    ''' except consignment documents it also rewrites header and tax totals. It then posts leftover
    ''' rounding differences and logs changed costs when the audit setting applies. Finally it
    ''' deletes the documents' bookings and can re-enter them.
    ''' </summary>
    Function CorrectDocuments(ByRef pParams As ISAFParams)
        Dim CostByStore As Boolean : Dim LinkID As Integer : Dim vDateBegin As Date = #12/30/1899# : Dim vDateEnd As Date = #12/30/1899# : Dim vNegativeConsignment As Boolean
        Dim vFilterUser As Integer : Dim vOK As Boolean
        Dim vErrorDescription As String = "" : Dim DocDate As Date : Dim IDDoc As Integer
        Dim oRS As ISAFObject : Dim oCallBack As ISAFCallback = Nothing
        Dim oDocs As ISAFObject : Dim oArgs As ISAFParams : Dim oServer As ISAFServer
        Dim vDocsTable As String = ""
1:
        oServer = mSAFConnect.Parent
        On Error GoTo LError
2:
        vFilterUser = mSAFConnect.UserID
3:
        CostByStore = mSAFConnect.GetOption(0, "CostCounting", "CostByStore")
4:
        ' A zero ID skips all work. LError then sets Err_CreateDoc, but no callback exists yet to
        ' show it.
        LinkID = ParamsValue(pParams, "ID", 1)
5:
        If LinkID <> 0 Then
6:
            If pParams.Exists("CallBack") Then
7:
                oCallBack = ParamsValue(pParams, "CallBack")
8:
                oCallBack.Notify(, NOTIFY_ROUTINESTART, , 15)
9:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
10:
            End If
11:
            ' Forward-only read of the period and flags of the revaluation record.
            oRS = oServer.InitObject("SELECT BeginDate, EndDate, NegativeConsignment, CurrencyMode FROM DPRevaluation WHERE ID=" & LinkID, , , , SAFRecordSetType.SAFForwardOnly)
12:
            If Not oRS.EOF Then
13:
                ' A CurrencyMode beginning with "R" is refused with its own message, which LError
                ' shows instead of the generic one.
                If Left(oRS.Field("CurrencyMode"), 1) = "R" Then
14:
                    vErrorDescription = mSAFConnect.Parent.Translate("Err_CurrencyMode")
15:
                    GoTo LError
16:
                End If
17:
                vDateBegin = oRS.Field("BeginDate")
18:
                vDateEnd = oRS.Field("EndDate")
19:
                vNegativeConsignment = oRS.Field("NegativeConsignment")
20:
            End If
21:
            oRS = Nothing
22:
            ' If the record was not found, the dates keep their 12/30/1899 initial value, so this
            ' check also catches a missing record. That path ends with the generic Err_CreateDoc
            ' message.
            If vDateBegin = #12/30/1899# OrElse vDateEnd = #12/30/1899# Then
23:
                GoTo LError
24:
            End If
25:
            ' Same certified-document guard as in MakeReport. Because the refusal sets vOK, LError
            ' adds no second message and does not roll back.
            oRS = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GDocument R" & _
            vbCrLf & "WHERE (R.RefType=N'SDConsignmD' OR R.RefType=N'DDMovement') AND R.IsCertified<>0" & _
            vbCrLf & vbTab & "AND R.DocDate BETWEEN " & SQLDate(vDateBegin) & " AND " & SQLDate(vDateEnd))
26:
            If oRS.Field("C") > 0 Then
27:
                If Not oCallBack Is Nothing Then
28:
                    oCallBack.MsgBox(, mSAFConnect.Parent.Translate("Err_ExistsCertifiedDoc"))
29:
                End If
30:
                vOK = True
31:
                GoTo LError
32:
            End If
33:
            oRS = Nothing
34:
            If Not oCallBack Is Nothing Then
35:
                ' Asks for confirmation, showing the period; answering No leaves quietly with vOK
                ' True. Without a callback there is no question and the run proceeds.
                If oCallBack.MsgBox(, oServer.Translate("Replace") & " " & oServer.Translate("OutCost") & " " & vDateBegin & " - " & vDateEnd & "?", vbYesNo + vbQuestion) = vbNo Then
36:
                    vOK = True
37:
                    GoTo LError
38:
                End If
39:
            End If
40:
            oRS = Nothing
41:
            If Not oCallBack Is Nothing Then
42:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
43:
            End If
44:
            ' Four per-user scratch tables hold the selected documents, the per-parent or
            ' per-document sums (recreated for each phase), the residual differences and the cost
            ' snapshot for the log. vDocsTable is named first, so the LError cleanup can drop it
            ' on any later exit.
            vDocsTable = "tmpReplaceOutCost_" & vFilterUser
45:
            Dim vCostTable As String = "tmpReplaceOutCost2_" & vFilterUser
46:
            Dim vCostTable2 As String = "tmpReplaceOutCost3_" & vFilterUser
47:
            Dim vPrevCostTable As String = "tmpReplaceOutCost4_" & vFilterUser
            ' The drops are guarded by OBJECT_ID and any error is ignored, so leftovers from an
            ' earlier run by the same user are cleared.
            On Error Resume Next
48:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vDocsTable & "', N'U') IS NOT NULL DROP TABLE " & vDocsTable, SQLExecuteEnum.SQLLocalConnection)
49:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
50:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable2 & "', N'U') IS NOT NULL DROP TABLE " & vCostTable2, SQLExecuteEnum.SQLLocalConnection)
51:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vPrevCostTable & "', N'U') IS NOT NULL DROP TABLE " & vPrevCostTable, SQLExecuteEnum.SQLLocalConnection)
            ' Valorizzazione UL da rivalutazione
            On Error GoTo LError
52:
            ' RefType is declared but not filled by the insert below. DocType is the column the
            ' later phases filter on.
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vDocsTable & " (ID int, RefType nvarchar(20), DocType nvarchar(20), DocDate datetime, DocName nvarchar(20))", SQLExecuteEnum.SQLLocalConnection)
53:
            ' Selects SDConsignmD and DDMovement documents in the period that meet three
            ' conditions. Each must have a row for an article of this revaluation (only
            ' positive-quantity rows count unless NegativeConsignment is set). It must not be
            ' referenced by an L_SDConsignmD link of type 'R', and its DealState must not be 'P'.
            ' DocType becomes 'SDExpenseD' when DocName says so and the RefType otherwise, which
            ' splits the documents into three kinds.
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vDocsTable & " (ID, DocType, DocDate, DocName)" & _
                vbCrLf & "SELECT D.ID, case when D.DocName=N'SDExpenseD' then D.DocName else D.RefType end, D.DocDate, case when D.DocName=N'' then D.RefType else D.DocName end" & _
                vbCrLf & "FROM GDocument D" & _
                vbCrLf & "WHERE (D.RefType=N'SDConsignmD' OR D.RefType=N'DDMovement')" & _
                    vbCrLf & vbTab & "AND (D.DocDate BETWEEN " & SQLDate(vDateBegin) & " AND " & SQLDate(vDateEnd) & ")" & _
                    vbCrLf & vbTab & "AND EXISTS (SELECT * FROM DDStoreDRow X INNER JOIN DPRevaluationRow Y ON X.IDGRArticle=Y.IDGRArticle" & _
                        vbCrLf & vbTab & vbTab & vbTab & "WHERE D.ID=X.IDDoc AND Y.IDDPRevaluation=" & LinkID & If(vNegativeConsignment, "", " AND X.BaseQuantity>0") & ")" & _
                    vbCrLf & vbTab & "AND NOT EXISTS(SELECT * FROM L_SDConsignmD X WHERE X.IDRef=D.ID AND X.Type=N'R')" & _
                    vbCrLf & vbTab & "AND D.DealState<>'P'", SQLExecuteEnum.SQLLocalConnection)
54:
            If Not oCallBack Is Nothing Then
55:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
56:
            End If
57:
            ' When the audit setting for SDConsignmD documents returns 4, the current Cost and
            ' CostRef of every row of the selected documents are snapshotted, so the changed costs
            ' can be logged at the end.
            If mSAFConnect.GetAudit(0, "Document", "SDConsignmD") = 4 Then
58:
                mSAFConnect.ExecuteSQL( _
                    "CREATE TABLE " & vPrevCostTable & " (ID int, IDDoc int, Cost money, CostRef money, IDGRArticle int)", SQLExecuteEnum.SQLLocalConnection)
59:
                mSAFConnect.ExecuteSQL( _
                    "INSERT INTO " & vPrevCostTable & " (ID, IDDoc, Cost, CostRef, IDGRArticle)" & _
                    vbCrLf & "SELECT R.ID, R.IDDoc, R.Cost, R.CostRef, R.IDGRArticle" & _
                    vbCrLf & "FROM DDStoreDRow R INNER JOIN " & vDocsTable & " T ON R.IDDoc=T.ID", SQLExecuteEnum.SQLLocalConnection)
60:
            End If
61:
            If Not oCallBack Is Nothing Then
62:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
63:
            End If
64:
            ' vCostTable collects summed costs for one phase. It is dropped and recreated empty
            ' before each later phase, so sums never carry over between phases.
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)", SQLExecuteEnum.SQLLocalConnection)
65:
            ' The three updates for consignment documents run in one serializable transaction. A
            ' failure leaves it open, and LError rolls it back.
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
66:
            ' Row cost = revalued unit cost × row quantity, rounded to 2 decimals; e.g. 10.6667 ×
            ' 3 gives 32.00. Rows with a positive quantity qualify, and with NegativeConsignment
            ' so do rows of articles whose line has a non-null IDSAFUser. With per-store costing
            ' the line must match the row's sending store; otherwise only the article is matched.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Cost=round(P.Cost*R.BaseQuantity,2), CostRef=round(P.CostRef*R.BaseQuantity,2)" & _
                vbCrLf & "from DDStoreDRow R, DPRevaluationRow P, " & vDocsTable & " T" & _
                vbCrLf & "WHERE P.IDDPRevaluation=" & LinkID & " AND R.IDDoc=T.ID AND T.DocType=N'SDConsignmD' AND R.IDGRArticle=P.IDGRArticle" & vbCrLf & _
                If(vNegativeConsignment, " AND (R.BaseQuantity>0 OR P.IDSAFUser IS NOT NULL)", " AND R.BaseQuantity>0") & _
                If(CostByStore, " AND R.IDSenderStore=P.IDDRStore", ""), SQLExecuteEnum.SQLLocalConnection)
67:
            ' Parent rows (IDFirst) of these documents receive the sum of their children's new
            ' costs.
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable & " (ID, Cost, CostRef)" & _
                vbCrLf & "SELECT R.IDFirst, SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R INNER JOIN " & vDocsTable & " T ON T.ID=R.IDDoc" & _
                vbCrLf & "WHERE T.DocType=N'SDConsignmD' AND R.IDFirst IS NOT NULL" & _
                vbCrLf & "GROUP BY R.IDFirst", SQLExecuteEnum.SQLLocalConnection)
68:
            ' Type 'P' rows that have a sending store keep their own cost rather than the
            ' children's sum.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Cost=T.Cost, CostRef=T.CostRef" & _
                vbCrLf & "from DDStoreDRow R, " & vCostTable & " T" & _
                vbCrLf & "WHERE R.ID=T.ID and not (R.ArticleType=N'P' AND R.IDSenderStore IS NOT NULL)", SQLExecuteEnum.SQLLocalConnection)
69:
            ' Committing per kind means a failure in a later phase leaves the earlier kinds'
            ' changes in place; only the open transaction is rolled back.
            mSAFConnect.CommitTrans()
70:
            ' The name is always set here, so the drop always runs, clearing the table for the
            ' SDExpenseD phase.
            If Trim(vCostTable) <> "" Then ' Cancello la tabella temporanea
71:
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
72:
            End If
73:
            If Not oCallBack Is Nothing Then
74:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
75:
            End If
76:
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)", SQLExecuteEnum.SQLLocalConnection)
77:
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
78:
            ' Same costing for SDExpenseD documents, with the same quantity, NegativeConsignment
            ' and store rules.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Cost=round(P.Cost*R.BaseQuantity,2), CostRef=round(P.CostRef*R.BaseQuantity,2)" & _
                vbCrLf & "from DDStoreDRow R, DPRevaluationRow P, " & vDocsTable & " T" & _
                vbCrLf & "WHERE P.IDDPRevaluation=" & LinkID & " AND R.IDDoc=T.ID AND T.DocType=N'SDExpenseD' AND R.IDGRArticle=P.IDGRArticle" & vbCrLf & _
                If(vNegativeConsignment, " AND (R.BaseQuantity>0 OR P.IDSAFUser IS NOT NULL)", " AND R.BaseQuantity>0") & vbCrLf & _
                If(CostByStore, " AND R.IDSenderStore=P.IDDRStore", ""), SQLExecuteEnum.SQLLocalConnection)
79:
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable & " (ID, Cost, CostRef)" & _
                vbCrLf & "SELECT R.IDFirst, SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R INNER JOIN " & vDocsTable & " T ON T.ID=R.IDDoc" & _
                vbCrLf & "WHERE T.DocType=N'SDExpenseD' AND R.IDFirst IS NOT NULL" & _
                vbCrLf & "GROUP BY R.IDFirst", SQLExecuteEnum.SQLLocalConnection)
80:
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Cost=T.Cost, CostRef=T.CostRef" & _
                vbCrLf & "from DDStoreDRow R, " & vCostTable & " T" & _
                vbCrLf & "WHERE R.ID=T.ID and not (R.ArticleType=N'P' AND R.IDSenderStore IS NOT NULL)", SQLExecuteEnum.SQLLocalConnection)
81:
            mSAFConnect.CommitTrans()
82:
            If Not oCallBack Is Nothing Then
83:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
84:
            End If
85:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
86:
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)")
87:
            ' Document total per SDExpenseD document. Rows of completion type 'D' are excluded,
            ' and a child row counts only when its parent is a 'D' row of the same document. As a
            ' result, a parent and its own children are never both summed.
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable & " (ID, Cost, CostRef)" & _
                vbCrLf & "SELECT R.IDDoc, SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R INNER JOIN " & vDocsTable & " T ON R.IDDoc=T.ID" & _
                vbCrLf & "WHERE T.DocType=N'SDExpenseD' AND R.CompletionType<>'D'" & _
                vbCrLf & vbTab & "AND (R.IDFirst IS NULL OR EXISTS (SELECT * FROM DDStoreDRow X WHERE X.ID=R.IDFirst AND X.IDDoc=R.IDDoc AND X.CompletionType=N'D'))" & _
                vbCrLf & "GROUP BY R.IDDoc", SQLExecuteEnum.SQLLocalConnection)
88:
            ' The totals go into the document header, with the base cost written to both
            ' TotalAmount and TotalAmountBase, and into the document's GDTax rows, within one
            ' transaction.
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
89:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D" & _
                vbCrLf & "SET TotalAmount=T.Cost, TotalAmountBase=T.Cost, TotalAmountRef=T.CostRef" & _
                vbCrLf & "from GDocument D, " & vCostTable & " T" & _
                vbCrLf & "WHERE D.ID=T.ID")
90:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D" & _
                vbCrLf & "SET Amount=T.Cost, AmountBase=T.Cost, AmountRef=T.CostRef" & _
                vbCrLf & "from GDTax D, " & vCostTable & " T" & _
                vbCrLf & "WHERE D.IDGDocument=T.ID", SQLExecuteEnum.SQLLocalConnection)
91:
            mSAFConnect.CommitTrans()
92:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
93:
            If Not oCallBack Is Nothing Then
94:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
95:
            End If
96:
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)", SQLExecuteEnum.SQLLocalConnection)
97:
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
98:
            ' DDMovement rows get the same costing. The store condition comes before the quantity
            ' condition here, which does not change the result.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET R.Cost=round(P.Cost*R.BaseQuantity,2), R.CostRef=round(P.CostRef*R.BaseQuantity,2)" & _
                vbCrLf & "from DDStoreDRow R, DPRevaluationRow P, " & vDocsTable & " T" & _
                vbCrLf & "WHERE P.IDDPRevaluation=" & LinkID & " AND R.IDDoc=T.ID AND T.DocType=N'DDMovement' AND R.IDGRArticle=P.IDGRArticle" & vbCrLf & _
                If(CostByStore, " AND R.IDSenderStore=P.IDDRStore", "") & vbCrLf & _
                If(vNegativeConsignment, " AND (R.BaseQuantity>0 OR P.IDSAFUser IS NOT NULL)", " AND R.BaseQuantity>0"), SQLExecuteEnum.SQLLocalConnection)
99:
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable & " (ID, Cost, CostRef)" & _
                vbCrLf & "SELECT R.IDFirst, SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R INNER JOIN " & vDocsTable & " T ON T.ID=R.IDDoc" & _
                vbCrLf & "WHERE T.DocType=N'DDMovement' AND R.IDFirst IS NOT NULL" & _
                vbCrLf & "GROUP BY R.IDFirst", SQLExecuteEnum.SQLLocalConnection)
100:
            ' For movement documents, parents also get Amount, AmountBase and AmountRef set to the
            ' children's sum. Their Cost is replaced as well, except on type 'P' rows that have a
            ' receiving or sending store.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Amount=T.Cost, AmountBase=T.Cost, AmountRef=T.CostRef" & _
                vbCrLf & vbTab & ", Cost=case when R.ArticleType=N'P' AND (R.IDReceiverStore IS NOT NULL OR R.IDSenderStore IS NOT NULL) then R.Cost else T.Cost end, CostRef=case when R.ArticleType=N'P' AND (R.IDReceiverStore IS NOT NULL OR R.IDSenderStore IS NOT NULL) then R.CostRef else T.CostRef end" & _
                vbCrLf & "from DDStoreDRow R, " & vCostTable & " T" & _
                vbCrLf & "WHERE R.ID=T.ID", SQLExecuteEnum.SQLLocalConnection)
101:
            mSAFConnect.CommitTrans()
102:
            If Not oCallBack Is Nothing Then
103:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
104:
            End If
105:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
106:
            mSAFConnect.ExecuteSQL( _
                "CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)")
107:
            ' Movement document totals use the same counting rule as SDExpenseD.
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable & " (ID, Cost, CostRef) SELECT R.IDDoc, SUM(R.Cost), SUM(R.CostRef) FROM DDStoreDRow R INNER JOIN " & vDocsTable & " T ON R.IDDoc=T.ID WHERE T.DocType=N'DDMovement' AND R.CompletionType<>'D' AND (R.IDFirst IS NULL OR EXISTS (SELECT * FROM DDStoreDRow X WHERE X.ID=R.IDFirst AND X.IDDoc=R.IDDoc AND X.CompletionType=N'D')) GROUP BY R.IDDoc", SQLExecuteEnum.SQLLocalConnection)
108:
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
109:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D" & _
                vbCrLf & "SET TotalAmount=T.Cost, TotalAmountBase=T.Cost, TotalAmountRef=T.CostRef" & _
                vbCrLf & "from GDocument D, " & vCostTable & " T" & _
                vbCrLf & "WHERE D.ID=T.ID")
110:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D" & _
                vbCrLf & "SET Amount=T.Cost, AmountBase=T.Cost, AmountRef=T.CostRef" & _
                vbCrLf & "from GDTax D, " & vCostTable & " T" & _
                vbCrLf & "WHERE D.IDGDocument=T.ID", SQLExecuteEnum.SQLLocalConnection)
111:
            mSAFConnect.CommitTrans()
112:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
113:
            If Not oCallBack Is Nothing Then
114:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
115:
            End If
116:
            mSAFConnect.ExecuteSQL("CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)")
117:
            ' One residual per revaluation line. ID and DocType are filled afterwards from the row
            ' the residual is posted to.
            mSAFConnect.ExecuteSQL("CREATE TABLE " & vCostTable2 & " (ID int, RowID int, DocType nvarchar(20), Amount money, AmountRef money)", SQLExecuteEnum.SQLLocalConnection)
118:
            ' For lines whose final quantity is 0, all opening and receipt cost should now sit on
            ' the revalued rows. Any difference left by rounding goes onto the row with the
            ' highest ID among them; e.g. ICost+InCost of 160 against rows summing 159.99 leaves
            ' 0.01. HAVING drops lines with no difference. The rows considered follow the same
            ' store and quantity rules as the costing updates but span every document kind.
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable2 & " (RowID, Amount, AmountRef)" & _
                vbCrLf & "SELECT MAX(R.ID), P.ICost+P.InCost-isnull(SUM(R.Cost),0), P.ICostRef+P.InCostRef-isnull(SUM(R.CostRef),0)" & _
                vbCrLf & "FROM (DDStoreDRow R INNER JOIN " & vDocsTable & " T ON R.IDDoc=T.ID)" & _
                vbCrLf & vbTab & "INNER JOIN DPRevaluationRow P ON P.IDGRArticle=R.IDGRArticle" & _
                vbCrLf & "WHERE P.IDDPRevaluation=" & LinkID & " AND P.FQuantity=0" & If(CostByStore, " AND R.IDSenderStore=P.IDDRStore", "") & vbCrLf & _
                If(vNegativeConsignment, vbTab & "AND (R.BaseQuantity>0 OR P.IDSAFUser IS NOT NULL)", " AND R.BaseQuantity>0") & _
                vbCrLf & "GROUP BY P.ID, P.ICost, P.ICostRef, P.InCost, P.InCostRef" & _
                vbCrLf & "HAVING P.ICost+P.InCost<>isnull(SUM(R.Cost),0) OR P.ICostRef+P.InCostRef<>isnull(SUM(R.CostRef),0)", SQLExecuteEnum.SQLLocalConnection)
119:
            ' Each residual learns which document its target row belongs to and that document's
            ' kind, derived from GDocument the same way as DocType in vDocsTable.
            mSAFConnect.ExecuteSQL( _
                "UPDATE T" & _
                vbCrLf & "SET ID=R.IDDoc, DocType=case when D.DocName=N'SDExpenseD' then D.DocName else D.RefType end" & _
                vbCrLf & "from DDStoreDRow R, " & vCostTable2 & " T, GDocument D" & _
                vbCrLf & "WHERE R.ID=T.RowID AND D.ID=R.IDDoc", SQLExecuteEnum.SQLLocalConnection)
120:
            If Not oCallBack Is Nothing Then
121:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
122:
            End If
123:
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
124:
            ' The residual is added to the target row's Cost in both currencies. Its Amount fields
            ' are raised too, except on consignment documents.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Cost=R.Cost+T.Amount, CostRef=R.CostRef+T.AmountRef" & _
                vbCrLf & vbTab & ", Amount=case when T.DocType=N'SDConsignmD' then R.Amount else R.Amount+T.Amount end, AmountBase=case when T.DocType=N'SDConsignmD' then R.AmountBase else R.AmountBase+T.Amount end, AmountRef=case when T.DocType=N'SDConsignmD' then R.AmountRef else R.AmountRef+T.AmountRef end" & _
                vbCrLf & "from DDStoreDRow R, " & vCostTable2 & " T" & _
                vbCrLf & "WHERE R.ID=T.RowID", SQLExecuteEnum.SQLLocalConnection)
125:
            ' Only documents that received a residual are re-totalled. DISTINCT keeps a document
            ' with several residuals from joining more than once.
            mSAFConnect.ExecuteSQL( _
                "INSERT INTO " & vCostTable & " (ID, Cost, CostRef)" & _
                vbCrLf & "SELECT R.IDFirst, SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R INNER JOIN (select distinct ID from " & vCostTable2 & ") T ON T.ID=R.IDDoc" & _
                vbCrLf & "WHERE R.IDFirst IS NOT NULL" & _
                vbCrLf & "GROUP BY R.IDFirst", SQLExecuteEnum.SQLLocalConnection)
126:
            ' Same parent rule as in the movement phase.
            mSAFConnect.ExecuteSQL( _
                "UPDATE R" & _
                vbCrLf & "SET Amount=T.Cost, AmountBase=T.Cost, AmountRef=T.CostRef" & _
                vbCrLf & vbTab & ", Cost=case when R.ArticleType=N'P' AND (R.IDReceiverStore IS NOT NULL OR R.IDSenderStore IS NOT NULL) then R.Cost else T.Cost end, CostRef=case when R.ArticleType=N'P' AND (R.IDReceiverStore IS NOT NULL OR R.IDSenderStore IS NOT NULL) then R.CostRef else T.CostRef end" & _
                vbCrLf & "from DDStoreDRow R, " & vCostTable & " T" & _
                vbCrLf & "WHERE R.ID=T.ID", SQLExecuteEnum.SQLLocalConnection)
127:
            mSAFConnect.CommitTrans()
128:
            If Not oCallBack Is Nothing Then
129:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
130:
            End If
131:
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
132:
            mSAFConnect.ExecuteSQL("CREATE TABLE " & vCostTable & " (ID int, Cost money, CostRef money)")
133:
            ' Header and tax totals are recomputed only for non-consignment documents. This
            ' matches the earlier phases, none of which updates the totals of SDConsignmD
            ' documents.
            mSAFConnect.ExecuteSQL("INSERT INTO " & vCostTable & " (ID, Cost, CostRef)" & _
                vbCrLf & "SELECT R.IDDoc, SUM(R.Cost), SUM(R.CostRef)" & _
                vbCrLf & "FROM DDStoreDRow R INNER JOIN (select distinct ID, DocType from " & vCostTable2 & ") T ON T.ID=R.IDDoc" & _
                vbCrLf & "WHERE T.DocType<>'SDConsignmD' AND R.CompletionType<>'D'" & _
                vbCrLf & vbTab & "AND (R.IDFirst IS NULL OR EXISTS (SELECT * FROM DDStoreDRow X WHERE X.ID=R.IDFirst AND X.IDDoc=R.IDDoc AND X.CompletionType=N'D'))" & _
                vbCrLf & "GROUP BY R.IDDoc", SQLExecuteEnum.SQLLocalConnection)
134:
            mSAFConnect.BeginTrans(SAFTransactionType.SAFTransactionSerializable)
135:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D" & _
                vbCrLf & "SET TotalAmount=T.Cost, TotalAmountBase=T.Cost, TotalAmountRef=T.CostRef" & _
                vbCrLf & "from GDocument D, " & vCostTable & " T" & _
                vbCrLf & "WHERE D.ID=T.ID")
136:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D" & _
                vbCrLf & "SET Amount=T.Cost, AmountBase=T.Cost, AmountRef=T.CostRef" & _
                vbCrLf & "from GDTax D, " & vCostTable & " T" & _
                vbCrLf & "WHERE D.IDGDocument=T.ID", SQLExecuteEnum.SQLLocalConnection)
137:
            mSAFConnect.CommitTrans()
138:
            If Trim(vCostTable) <> "" Then ' Cancello la tabella temporanea
139:
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable & "', N'U') IS NOT NULL DROP TABLE " & vCostTable, SQLExecuteEnum.SQLLocalConnection)
140:
            End If
141:
            If Trim(vCostTable2) <> "" Then ' Cancello la tabella temporanea
142:
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vCostTable2 & "', N'U') IS NOT NULL DROP TABLE " & vCostTable2, SQLExecuteEnum.SQLLocalConnection)
143:
            End If
144:
            If Not oCallBack Is Nothing Then
145:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
146:
            End If
            Dim vErrorText As String = "" : Dim vDocName As String = ""
147:
            ' Rows whose cost differs from the snapshot come back ordered by document and article
            ' code, and are folded into one text per document. A SAFLog entry is written whenever
            ' the document changes and once more after the last row. IDDoc starts at 0, so the
            ' first row always opens a new text and nothing is written before it.
            If mSAFConnect.GetAudit(0, "Document", "SDConsignmD") = 4 Then
148:
                oRS = mSAFConnect.Parent.InitObject("SELECT R.IDDoc, A.Code, T.Cost AS OldCost, R.Cost AS NewCost, D.RefType, D.DocDate" & _
                vbCrLf & "FROM ((" & vPrevCostTable & " T INNER JOIN DDStoreDRow R ON R.ID=T.ID)" & _
                vbCrLf & vbTab & "INNER JOIN GRArticle A ON A.ID=R.IDGRArticle)" & _
                vbCrLf & vbTab & "INNER JOIN GDocument D ON D.ID=R.IDDoc" & _
                vbCrLf & "WHERE T.Cost<>R.Cost" & _
                vbCrLf & "ORDER BY R.IDDoc, A.Code", , , , SAFRecordSetType.SAFForwardOnly)
149:
                With oRS
150:
                    While Not .EOF
151:
                        If IDDoc <> .Field("IDDoc") Then
152:
                            If IDDoc <> 0 And vErrorText <> "" Then
153:
                                mSAFConnect.ExecuteSQL( _
                                    "INSERT INTO SAFLog (TS, Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser)" & _
                                    vbCrLf & "VALUES (" & SQLDate(Now, True) & ", 2, '" & vErrorText & "', '" & vDocName & "', " & IDDoc & ", '', " & SQLDate(DocDate) & ", " & vFilterUser & ")")
154:
                            End If
155:
                            IDDoc = .Field("IDDoc")
156:
                            DocDate = .Field("DocDate")
157:
                            vDocName = .Field("RefType")
158:
                            ' Quotes in the code are doubled once here. The surrounding '' pairs
                            ' and the doubled quotes become single quotes once the whole text is
                            ' embedded in the SQL literal, so a code such as O'K is logged as
                            ' 'O'K'.
                            vErrorText = "Cost updated through revaluation report ID: " & LinkID & vbCrLf & vbTab & _
                                "DDStoreDRow (GRArticle.Code ''" & Replace(.Field("Code"), "'", "''") & "'') updated: " & _
                                " COST: " & .Field("OldCost") & " -> " & .Field("NewCost")
159:
                        Else
160:
                            vErrorText = vErrorText & vbCrLf & vbTab & _
                                "DDStoreDRow (GRArticle.Code ''" & Replace(.Field("Code"), "'", "''") & "'') updated: " & _
                                " COST: " & .Field("OldCost") & " -> " & .Field("NewCost")
161:
                        End If
162:
                        .NextRec()
163:
                    End While
164:
                End With
165:
                ' Writes the text of the last document, which the loop leaves pending.
                If IDDoc <> 0 And vErrorText <> "" Then
166:
                    mSAFConnect.ExecuteSQL( _
                        "INSERT INTO SAFLog (TS, Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser)" & _
                        vbCrLf & "VALUES (" & SQLDate(Now, True) & ", 2, '" & vErrorText & "', '" & vDocName & "', " & IDDoc & ", '', " & SQLDate(DocDate) & ", " & vFilterUser & ")")
167:
                End If
168:
                oRS = Nothing
169:
                ' The snapshot table exists only when this branch created it, so it is dropped
                ' here.
                If Trim(vPrevCostTable) <> "" Then ' Cancello la tabella temporanea
170:
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vPrevCostTable & "', N'U') IS NOT NULL DROP TABLE " & vPrevCostTable, SQLExecuteEnum.SQLLocalConnection)
171:
                End If
172:
            End If
173:
            If Not oCallBack Is Nothing Then
174:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
175:
            End If
176:
            ' Bookings of the selected documents are removed children first: BTBooking rows, then
            ' BTBooking headers, then uncertified BBooking entries. Each document's BookState is
            ' then reset to an empty value. These statements run outside any transaction.
            mSAFConnect.ExecuteSQL( _
                "DELETE R FROM BTBookingRow R" & _
                vbCrLf & "WHERE " & _
                vbCrLf & "EXISTS (SELECT * FROM BTBooking B INNER JOIN " & vDocsTable & " T ON B.IDDoc=T.ID WHERE B.ID=R.IDBTBooking)")
177:
            mSAFConnect.ExecuteSQL( _
                "DELETE B FROM BTBooking B WHERE EXISTS (SELECT * FROM " & vDocsTable & " T WHERE B.IDDoc=T.ID)")
178:
            mSAFConnect.ExecuteSQL( _
                "DELETE B FROM BBooking B WHERE B.IsCertified=0 AND EXISTS (SELECT * FROM " & vDocsTable & " T WHERE B.IDDoc=T.ID)")
179:
            mSAFConnect.ExecuteSQL( _
                "UPDATE D SET D.BookState=N'' from GDocument D WHERE EXISTS (SELECT * FROM " & vDocsTable & " T WHERE D.ID=T.ID)", SQLExecuteEnum.SQLLocalConnection)
180:
            If Not oCallBack Is Nothing Then
181:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
182:
            End If
            Dim vListOfIDs As String = ""
183:
            ' When the user option is on, the selected documents are handed to GDocument's
            ' EnterDocuments as an ID filter. The list is built with a leading comma that Mid
            ' strips, so ",12,15" becomes "ID in(12,15)". An empty selection skips the call.
            If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "EnterDocument")) Then
184:
                oRS = oServer.InitObject("SELECT distinct ID FROM " & vDocsTable, , , , SAFRecordSetType.SAFForwardOnly)
185:
                With oRS
186:
                    While Not .EOF
187:
                        vListOfIDs = vListOfIDs & "," & .Field("ID")
188:
                        .NextRec()
189:
                    End While
190:
                    oRS = Nothing
191:
                End With
192:
                If vListOfIDs <> "" Then
193:
                    oArgs = mSAFConnect.Parent.newISAFParams
194:
                    ParamsValue(oArgs, "Filter") = "ID in(" & Mid(vListOfIDs, 2) & ")"
195:
                    oDocs = mSAFConnect.Parent.NewObject("GDocument")
196:
                    oDocs.Execute("EnterDocuments", oArgs)
197:
                    oDocs = Nothing
198:
                    oArgs = Nothing
199:
                End If
200:
            End If
201:
            If Not oCallBack Is Nothing Then
202:
                oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
203:
            End If
204:
            ' Reached only after every phase has committed.
            vOK = True
        End If
' Every exit after the first statements arrives here, including refusals and a No answer. Errors
' are cleared and ignored from this point on.
LError:
205:
        Err.Clear()
        On Error Resume Next
        ' A failure inside one of the transactions above leaves it open: roll it back.
        If Not vOK Then mSAFConnect.Rollback()
206:
        ' The documents table is dropped on every path that named it.
        If Trim(vDocsTable) <> "" Then ' Cancello la tabella temporanea
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & vDocsTable & "', N'U') IS NOT NULL DROP TABLE " & vDocsTable)
        End If
207:
        ' Err_CreateDoc is only the fallback. A specific description, such as the currency-mode
        ' one, takes precedence, and paths that set vOK (certified documents, declined
        ' confirmation) show nothing further.
        If Not vOK And vErrorDescription = "" Then
208:
            vErrorDescription = mSAFConnect.Parent.Translate("Err_CreateDoc")
209:
        End If
210:
        If Not oCallBack Is Nothing Then
211:
            oCallBack.Notify(, NOTIFY_ROUTINEPROGRESS, , Nothing)
212:
            If vErrorDescription <> "" Then
213:
                oCallBack.MsgBox(, vErrorDescription, vbOKOnly + vbExclamation)
214:
            End If
215:
            oCallBack.Notify(, NOTIFY_ROUTINEEND, , Nothing)
216:
        End If
    End Function

    ''' <summary>
    ''' Runs SwitchCurFields on the lines of the revaluation given as the first "ID". Errors are
    ''' ignored and the function returns Nothing.
    ''' </summary>
    Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
        On Error Resume Next
1:
        Dim VLinkID As Integer = ParamsValue(pParams, "ID", 1)
2:
        SwitchCurFields(mSAFConnect, "DPRevaluationRow", pParams, "IDDPRevaluation=" & VLinkID)
    End Function

    ''' <summary>
    ''' Entry point for named operations; Option Compare Text makes the Select Case match names
    ''' case-insensitively. Without params, a fresh set is created holding pID as the first "ID"
    ''' when non-zero. Because params is ByRef, the caller receives that new set. Unknown names are
    ''' passed on to the inner object.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", 1) = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Execute = AfterUpdate(params)
            Case "CorrectDocuments"
                Execute = CorrectDocuments(params)
            Case "SwitchBaseRefFields"
                Execute = SwitchBaseRefFields(params)
            Case "MakeReport"
                Execute = MakeReport(params)
            Case Else
                Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Defines the DPREVALUATION columns on the inner object, clearing any previous definition
    ''' first. The two SAFObject fields are links. SAFUSER resolves the user by ID = IDSAFUSER, and
    ''' DPREVALUATIONROW is the collection of lines with IDDPREVALUATION = ID, the same table
    ''' MakeReport fills.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        With mData.Fields
            .Clear()
            vField = .NewField
            With vField
                .Name = "ID"
                .FType = SAFDataType.SAFInt
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .IndexType = IndexTypeEnum.SAFUnique
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "SUBTOTALFILLED"
                .FType = SAFDataType.SAFBool
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "NEGATIVECONSIGNMENT"
                .FType = SAFDataType.SAFBool
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "GRARTICLECTGR"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFMustLookup) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "GRARTICLECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "DRSTOREIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "DRSTORECTGR"
                .FType = SAFDataType.SAFString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFMustLookup) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "DRSTORECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "ARTICLETYPE"
                .FType = SAFDataType.SAFString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFInt
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNoBrowse) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFInt
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNoBrowse) = True
                .IndexType = IndexTypeEnum.SAFIndex
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFInt
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNoBrowse) = True
                .IndexType = IndexTypeEnum.SAFIndex
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFString
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.SAFNoAudit) = True
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFIsMember + LinkAttributeEnum.SAFNoLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(vField)
            vField = .NewField
            With vField
                .Name = "DPREVALUATIONROW"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DPREVALUATIONROW"
                .LinkAttributes = LinkAttributeEnum.SAFIsMember + LinkAttributeEnum.SAFIsCollection + LinkAttributeEnum.SAFLookupOnly
                .LinkQuery = "IDDPREVALUATION=<?>"
                With .LinkProperty
                    .Name = "IDDPREVALUATION"
                    .Value = "ID"
                End With
            End With
            .Add(vField)
        End With
        ' The base query reads the whole table; narrowing comes from Filter or the caller.
        mData.Query = "SELECT * FROM DPREVALUATION"
    End Sub

    ''' <summary>
    ''' Same type name that MakeReport passes to InitObject to load a record.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "DPRevaluation"
        End Get
    End Property
    ''' <summary>
    ''' From here on, most ISAFObject members forward directly to mData.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim vOK As Boolean = mData.AddNew()
        Return vOK
    End Function
    ''' <summary>
    ''' CheckIDFields runs on the pending record before it is written. Its return value is not
    ''' checked.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        CheckIDFields(mData)
        Dim vOK As Boolean = mData.Update()
        Return vOK
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' The getter forwards to the inner object. In the setter, object references other than strings
    ''' are assigned by reference, and plain values use let_Field. A dotted name such as
    ''' "SAFUSER.ID" splits at the first dot. Deep-path and auto-create attributes are switched on
    ''' for the inner object, the part before the dot is read as a sub-object, and the remainder is
    ''' assigned on it. The attributes are left on after the assignment.
    ''' </summary>
    Private Property DefaultProperty(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAutoCreateField Or ISAFObjectAttributeEnum.SAFObjectDeepAssignPath, True)
                    Dim vPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary) : Dim vObject As ISAFObject
                    vObject = mData.Field(Left(pIndex, vPos - 1))
                    vObject.Field(Mid(pIndex, vPos + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' On failure, the inner object's error text is copied to mErrorDescription for Attributes to
    ''' return. When the record is valid, the result is True whether or not the recordset is at EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim vOK As Boolean = mData.IsValid
            If Not vOK Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorDescription)
                Return False
            Else
                If mData.EOF Then
                    Return True
                Else
                    Return vOK
                End If
            End If
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed answers for this type. The init parameters name ID as both the clustered and primary
    ''' key. The object-link table has one row pairing DPRevaluationRow with its IDDPREVALUATION
    ''' column and False. Deleted and Calculate are always False, Flags is a fixed value, and the
    ''' error text is the one IsValid stored. Other attributes come from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim vParams As ISAFParams : Dim vArr(,) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjectInitParams
                    vParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vParams, "Clustered") = "ID"
                    ParamsValue(vParams, "Primary") = "ID"
                    ISAFObject_Attributes = vParams
                Case ISAFObjectAttributeEnum.SAFObjectObjectLinks
                    ReDim vArr(0, 2)
                    vArr(0, 0) = "DPRevaluationRow"
                    vArr(0, 1) = "IDDPREVALUATION"
                    vArr(0, 2) = False
                    ISAFObject_Attributes = vArr
                Case ISAFObjectAttributeEnum.SAFObjectErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjectDeleted
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectCalculate
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjectFlags
                    ISAFObject_Attributes = 3070
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same reference-versus-value rule as the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property
    ''' <summary>
    ''' Must be assigned first. The first assignment creates mData from the connection, links it
    ''' back to this object and builds its fields. Later assignments only replace mSAFConnect, and
    ''' mData keeps the connection it was given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored and returned as given; no other member of the class reads it.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class

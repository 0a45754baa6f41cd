' Builds the lines of a FIFO cost inventory document. It reads the parent DDCostInvD document's
' date, store, article and register filters, then runs a per-user physical inventory report
' (DPInventoryB) up to the document date. For every reported article and store it values the
' on-hand quantity by walking stock inflows from newest to oldest. The difference between the
' reported amount and that FIFO value is written as a DDStoreDRow row of the parent, in base and
' reference currency. The filter fragments built first feed both the report settings and the flow
' queries, so both see the same articles and stores. Afterwards the rows are rounded, numbered and
' pruned, and the parent's AfterUpdate runs.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DDCostInvD
    Implements ISAFObject

    ''' <summary>
    ''' Expects ID in pParams, whose first value is the parent document ID, and an optional CallBack
    ''' for progress and error messages. On success it writes ReturnID back into pParams. The
    ''' function result is Nothing on every path, and failures are reported only through the
    ''' callback.
    ''' </summary>
    Public Function CreateFIFOCostInventoryDoc(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object ' Δημιουργία εγγράφου απογραφής FIFO
        Dim sItem As Integer
        Dim bOk As Boolean
        Dim oParentDoc As ISAFObject, oDoc As ISAFObject, oFlowRS As ISAFObject, oDocRows As ISAFObject
        Dim oCallBack As ISAFCallback = Nothing
        Dim lParentDocID As Integer, lStoreID As Integer, lGRArticleID As Integer, lPhysicalInventoryID As Integer
        Dim sStoreSelect As String = "", sOthers1 As String, sOthers2 As String, sDateCriteria As String, sRegFields As String, sRegValues As String
        Dim dtStartDate As Date, dtEndDate As Date
        Dim dblAmountBase As Decimal, dblAmountRef As Decimal, dblFIFOBase As Decimal, dblFIFORef As Decimal, dblCostBase As Decimal, dblCostRef As Decimal, dblQuantity As Decimal, dblQuantitySum As Decimal
        Dim bCostByStore As Boolean
        Dim dblExchangeRate As Double

        CreateFIFOCostInventoryDoc = Nothing
        ' Any runtime error jumps to ErrHandler with bOk still False, which leads to the error
        ' message box there.
        On Error GoTo ErrHandler

        If pParams.Exists("CallBack") Then
            oCallBack = ParamsValue(pParams, "CallBack")
        End If
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStartIndeterminate, "", 7)
        End If

        ' Without an ID the function returns here, before ErrHandler, so no message is shown.
        If ParamsCount(pParams, "ID") < 1 Then
            Exit Function
        Else
            lParentDocID = ParamsValue(pParams, "ID", "1")
        End If

        oParentDoc = mSAFConnect.Parent.InitObject("DDCostInvD", "", "ID=" & lParentDocID, "", SAFRecordSetType.enmObject)
        ' A parent document that cannot be loaded is treated as a failure.
        If oParentDoc Is Nothing Or oParentDoc.EOF Then
            GoTo ErrHandler
        End If

        ' CostByStore decides whether FIFO layers are kept per article and store or per article
        ' across all stores. It changes which flow subqueries are unioned and adds the per-row
        ' store filter.
        bCostByStore = mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)
        ' The fixed store date becomes the start of the period. An option value of 0 converts to
        ' 12/30/1899, the OLE zero date, which the code below treats as no start date.
        dtStartDate = Date.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False))
        ' Three filter fragments, all on alias R, are built side by side: sOthers1 for rows
        ' received into a store, sOthers2 for rows sent from a store, and sStoreSelect for the
        ' DBalanceStore opening balance.
        sOthers1 = ""
        sOthers2 = ""
        With oParentDoc
            dblExchangeRate = CDec(.Field("ExchangeRateRef"))
            dtEndDate = .Field("DocDate")
            ' A store ID of 0 means all stores, so no store condition is added.
            If CInt(.Field("IDDRStore")) <> 0 Then
                sOthers1 = " AND R.IDReceiverStore=" & CStr(.Field("IDDRStore"))
                sOthers2 = " AND R.IDSenderStore=" & CStr(.Field("IDDRStore"))
                sStoreSelect = " AND R.IDDRStore=" & CStr(.Field("IDDRStore"))
            End If
            ' Article IDs, article category IDs and a category name each add the same condition to
            ' all three fragments.
            If Trim(.Field("GRArticleIDs")) <> "" Then
                Dim sArticleIDs As String = FormatIDList(CStr(Trim(.Field("GRArticleIDs"))))
                sOthers1 = sOthers1 & " AND R.IDGRArticle IN (" & sArticleIDs & ")"
                sOthers2 = sOthers2 & " AND R.IDGRArticle IN (" & sArticleIDs & ")"
                sStoreSelect = sStoreSelect & " AND R.IDGRArticle IN (" & sArticleIDs & ")"
            End If
            If Trim(.Field("GRArticleCatIDs")) <> "" Then
                Dim sArticleCatIDs As String = FormatIDList(CStr(Trim(.Field("GRArticleCatIDs"))))
                sOthers1 = sOthers1 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & sArticleCatIDs & "))"
                sOthers2 = sOthers2 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & sArticleCatIDs & "))"
                sStoreSelect = sStoreSelect & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & sArticleCatIDs & "))"
            End If
            If Trim(.Field("GRArticleCtgr")) <> "" Then
                ' The category text is embedded as an N'' literal with its single quotes doubled.
                sOthers1 = sOthers1 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
                sOthers2 = sOthers2 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
                sStoreSelect = sStoreSelect & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
            End If
            ' sRegFields and sRegValues are appended to each INSERT so that every new row takes
            ' the parent's company, department, project, worker and register fields. An ID of 0
            ' becomes SQL NULL, and IDBRAccount is always NULL.
            sRegFields = ", IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
            sRegValues = ", " & If(CInt(.Field("IDGRCompany")) = 0, "NULL", CStr(.Field("IDGRCompany"))) & ", " & _
                        If(CInt(.Field("IDGRDepartment")) = 0, "NULL", CStr(.Field("IDGRDepartment"))) & ", " & _
                        If(CInt(.Field("IDGRProject")) = 0, "NULL", CStr(.Field("IDGRProject"))) & ", " & _
                        If(CInt(.Field("IDWorker")) = 0, "NULL", CStr(.Field("IDWorker"))) & ", NULL, " & _
                        If(CInt(.Field("IDGARegister1")) = 0, "NULL", CStr(.Field("IDGARegister1"))) & ", " & _
                        If(CInt(.Field("IDGARegister2")) = 0, "NULL", CStr(.Field("IDGARegister2"))) & ", " & _
                        If(CInt(.Field("IDGARegister3")) = 0, "NULL", CStr(.Field("IDGARegister3"))) & ", " & _
                        If(CInt(.Field("IDGARegister4")) = 0, "NULL", CStr(.Field("IDGARegister4"))) & ", " & _
                        If(CInt(.Field("IDGARegister5")) = 0, "NULL", CStr(.Field("IDGARegister5"))) & ", " & _
                        If(CInt(.Field("IDGBRegister1")) = 0, "NULL", CStr(.Field("IDGBRegister1"))) & ", " & _
                        If(CInt(.Field("IDGBRegister2")) = 0, "NULL", CStr(.Field("IDGBRegister2"))) & ", " & _
                        If(CInt(.Field("IDGBRegister3")) = 0, "NULL", CStr(.Field("IDGBRegister3"))) & ", " & _
                        If(CInt(.Field("IDGBRegister4")) = 0, "NULL", CStr(.Field("IDGBRegister4"))) & ", " & _
                        If(CInt(.Field("IDGBRegister5")) = 0, "NULL", CStr(.Field("IDGBRegister5")))
        End With

        ' An empty document date, or one before the start date, aborts through the error path.
        If dtEndDate = #12/30/1899# Or dtEndDate < dtStartDate Then
            GoTo ErrHandler
        End If
        ' With no start date, every document up to the end date counts. With a start date,
        ' movements are limited to the period, and the stock before it comes from DBalanceStore as
        ' an opening row (sSelect1).
        If dtStartDate = #12/30/1899# Then
            sDateCriteria = " AND R.DocDate<=" & SQLDate(dtEndDate, False, False)
        Else
            sDateCriteria = " AND R.DocDate>=" & SQLDate(dtStartDate, False, False) & " AND R.DocDate<=" & SQLDate(dtEndDate, False, False)
            sStoreSelect = sStoreSelect & " AND R.DocDate<" & SQLDate(dtStartDate, False, False)
        End If

        ' Existing rows of the parent are removed first, so a repeated run replaces the lines
        ' rather than adding to them.
        mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & lParentDocID, SQLExecuteEnum.enmExecuteNoRecords)

        ' One DPInventoryB record per user holds the report settings. It is created if absent;
        ' otherwise the filters not set below are reset to neutral values so that an earlier use
        ' of the report does not narrow this run.
        oDoc = mSAFConnect.Parent.InitObject("DPInventoryB", "", "IDSAFUser=" & mSAFConnect.UserID, "", SAFRecordSetType.enmObject)
        With oDoc
            If .EOF Then
                .AddNew()
                .Field("IDSAFUser") = mSAFConnect.UserID
            Else
                .Field("DRStoreCatIDs") = ""
                .Field("ArtCompanyIDs") = ""
                .Field("IsSeriesRequired") = False
                .Field("ShowOnlyCriticalQ") = ""
                .Field("ShowNullFlows") = False
                .Field("PreReservedD") = False
                .Field("ReservedD") = False
                .Field("CountOrders") = False
                .Field("WithoutStore") = False
            End If
            ' The report gets the same article, category and store filters as the flow queries,
            ' with the document date as its end date.
            .Field("GRArticleIDs") = oParentDoc.Field("GRArticleIDs")
            .Field("GRArticleCatIDs") = oParentDoc.Field("GRArticleCatIDs")
            If CInt(oParentDoc.Field("IDDRStore")) <> 0 Then
                .Field("DRStoreIDs") = CStr(oParentDoc.Field("IDDRStore"))
            Else
                .Field("DRStoreIDs") = ""
            End If
            .Field("EndDate") = dtEndDate
            .Update()
            ' The ID read after Update identifies the report whose DPInventoryBRow rows are read
            ' below, and MakeReport must run first to fill them.
            lPhysicalInventoryID = .Field("ID")
            Dim oParams As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams()
            ParamsValue(oParams, "ID", "1") = lPhysicalInventoryID
            .Execute("MakeReport", oParams, 0)
            oParams = Nothing
        End With
        oDoc = Nothing

        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
        End If

        ' All five subqueries return the same columns (date, TS, article, store, type, cost,
        ' reference cost, quantity), and service items ('S') are excluded throughout.
        Dim sSelect1 As String = "", sSelect2 As String = "", sSelect3 As String = "", sSelect4 As String = "", sSelect5 As String = ""
        ' sSelect2 holds receipts counted at the receiving store. Without CostByStore it keeps
        ' only rows with no sender store, so transfers are left to sSelect3 and sSelect4.
        sSelect2 = vbTab & vbTab & "SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDReceiverStore AS IDDRStore, R.ArticleType, R.Cost, R.CostRef, R.BaseQuantity" & vbNewLine & _
                    vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID=R.IDDoc" & vbNewLine & _
                    vbTab & vbTab & "WHERE R.ArticleType<>'S' AND R.DealState=N''" & _
                        " AND R.IDReceiverStore IS NOT NULL" & sDateCriteria & sOthers1 & _
                        If(bCostByStore, "", " AND R.IDSenderStore IS NULL")
        If dtStartDate <> #12/30/1899# Then
            ' sSelect1 is the net opening balance per article and store before the start date. It
            ' is dated at the latest balance date with the zero date as TS, so it sorts after
            ' every period flow and is reached last in the newest-first walk.
            sSelect1 = vbTab & vbTab & "UNION ALL SELECT MAX(R.DocDate) AS DocDate, " & SQLDate(#12/30/1899#, False, False) & " AS TS, R.IDGRArticle, R.IDDRStore, 'G' AS ArticleType, SUM(R.DebitFlowBase-R.CreditFlowBase) AS Cost, SUM(R.DebitFlowRef-R.CreditFlowRef) AS CostRef, SUM(R.DebitQFlow-R.CreditQFlow)" & vbNewLine & _
                        vbTab & vbTab & "FROM DBalanceStore R" & vbNewLine & _
                        vbTab & vbTab & "WHERE 1=1" & sStoreSelect & _
                        " GROUP BY R.IDGRArticle, R.IDDRStore"
        End If
        ' sSelect3 and sSelect4 are unioned only without CostByStore: every transfer counted at
        ' the receiving store, plus transfers with negative quantity, negated and counted at the
        ' sending store.
        sSelect3 = vbTab & vbTab & "UNION ALL SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDReceiverStore AS IDDRStore, R.ArticleType, R.Cost, R.CostRef, R.BaseQuantity" & vbNewLine & _
                    vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID=R.IDDoc" & vbNewLine & _
                    vbTab & vbTab & "WHERE R.ArticleType<>'S' AND R.DealState=N''" & _
                        " AND R.IDSenderStore IS NOT NULL AND R.IDReceiverStore IS NOT NULL" & sDateCriteria & sOthers1
        sSelect4 = vbTab & vbTab & "UNION ALL SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDSenderStore AS IDDRStore, R.ArticleType, -R.Cost, -R.CostRef, -R.BaseQuantity" & vbNewLine & _
                    vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID=R.IDDoc" & vbNewLine & _
                    vbTab & vbTab & "WHERE R.ArticleType<>'S' AND R.DealState=N''" & _
                        " AND R.IDSenderStore IS NOT NULL AND R.IDReceiverStore IS NOT NULL AND R.BaseQuantity<0" & sDateCriteria & sOthers1
        ' sSelect5 holds rows leaving a store with negative quantity, negated so that they add
        ' stock. It excludes DealState 'P' and documents named DDCostInvD, and without CostByStore
        ' it keeps only rows with no receiving store.
        sSelect5 = vbTab & vbTab & "UNION ALL SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDSenderStore AS IDDRStore, R.ArticleType, -R.Cost, -R.CostRef, -R.BaseQuantity" & vbNewLine & _
                        vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID=R.IDDoc" & vbNewLine & _
                        vbTab & vbTab & "WHERE R.ArticleType<>'S' AND R.DealState<>'P'" & _
                            " AND R.IDSenderStore IS NOT NULL AND R.BaseQuantity<0" & _
                            " AND D.DocName<>'DDCostInvD'" & sDateCriteria & sOthers2 & _
                            If(bCostByStore, "", " AND R.IDReceiverStore IS NULL")

        ' Each report row gives one article's quantity and amounts at the end date for one store.
        oDoc = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, A.ArticleType, R.IDDRStore, R.AmountBase, R.AmountRef, R.Quantity" & vbNewLine & _
                                            "FROM DPInventoryBRow R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle" & vbNewLine & _
                                            "WHERE R.IDDPInventoryB=" & lPhysicalInventoryID, "", "", "", SAFRecordSetType.enmRecordSet)
        With oDoc
            While Not .EOF
                lGRArticleID = .Field("IDGRArticle")
                lStoreID = .Field("IDDRStore")
                dblAmountBase = .Field("AmountBase")
                dblAmountRef = .Field("AmountRef")
                dblQuantity = .Field("Quantity")
                ' Per-row accumulators: quantity of flows taken so far, the FIFO value, and cost
                ' from zero-quantity flows waiting to be added to the next flow that has a
                ' quantity.
                dblQuantitySum = CDec(0)
                dblFIFOBase = CDec(0)
                dblFIFORef = CDec(0)
                dblCostBase = CDec(0)
                dblCostRef = CDec(0)
                ' Only positive stock is valued. For zero or negative quantity, the whole reported
                ' amount is kept as the difference.
                If dblQuantity > 0 Then
                    With mSAFConnect.Parent
                        ' Newest flows come first, because under FIFO the stock still on hand is
                        ' what arrived last. With CostByStore, the flows are also restricted to
                        ' the report row's store.
                        oFlowRS = .InitObject("SELECT X.DocDate, X.TS, X.Cost, X.CostRef, X.BaseQuantity AS Quantity" & vbNewLine & _
                                                "FROM (" & vbNewLine & _
                                                sSelect2 & vbNewLine & sSelect1 & vbNewLine & _
                                                If(bCostByStore, "", sSelect3) & vbNewLine & _
                                                If(bCostByStore, "", sSelect4) & vbNewLine & _
                                                sSelect5 & _
                                                ") X" & vbNewLine & _
                                                "WHERE X.IDGRArticle=" & lGRArticleID & If(bCostByStore, " AND X.IDDRStore=" & lStoreID, "") & vbNewLine & _
                                                "ORDER BY X.DocDate DESC, X.TS DESC", "", "", "", SAFRecordSetType.enmRecordSet)
                    End With
                    While Not oFlowRS.EOF
                        ' A zero-quantity flow carries only a cost. It is accumulated and added to
                        ' the cost of the next, older, flow that has a quantity.
                        If CDec(oFlowRS.Field("Quantity")) = 0 Then
                            dblCostBase = dblCostBase + CDec(oFlowRS.Field("Cost"))
                            dblCostRef = dblCostRef + CDec(oFlowRS.Field("CostRef"))
                        Else
                            dblQuantitySum = dblQuantitySum + CDec(oFlowRS.Field("Quantity"))
                            ' Example: on hand 10, flows newest first are 6 units costing 60, then
                            ' 8 units costing 100. After the first, the sum is 6 < 10, so all 60
                            ' is taken. After the second, the sum is 14 > 10, so 10-14+8 = 4 units
                            ' are taken at 100/8, adding 50, for a FIFO value of 110.
                            If dblQuantity > dblQuantitySum Then
                                dblFIFOBase = dblFIFOBase + CDec(oFlowRS.Field("Cost")) + dblCostBase
                                dblFIFORef = dblFIFORef + CDec(oFlowRS.Field("CostRef")) + dblCostRef
                            ElseIf dblQuantity < dblQuantitySum Then
                                dblFIFOBase = dblFIFOBase + (((dblQuantity - dblQuantitySum + CDec(oFlowRS.Field("Quantity"))) * (CDec(oFlowRS.Field("Cost")) + dblCostBase)) / CDec(oFlowRS.Field("Quantity")))
                                dblFIFORef = dblFIFORef + (((dblQuantity - dblQuantitySum + CDec(oFlowRS.Field("Quantity"))) * (CDec(oFlowRS.Field("CostRef")) + dblCostRef)) / CDec(oFlowRS.Field("Quantity")))
                                ' Once the on-hand quantity is covered, the remaining older flows
                                ' belong to stock already gone.
                                Exit While
                            Else
                                dblFIFOBase = dblFIFOBase + CDec(oFlowRS.Field("Cost")) + dblCostBase
                                dblFIFORef = dblFIFORef + CDec(oFlowRS.Field("CostRef")) + dblCostRef
                                Exit While
                            End If
                            ' Pending zero-quantity cost is cleared only after a fully taken flow
                            ' has absorbed it.
                            dblCostBase = CDec(0)
                            dblCostRef = CDec(0)
                        End If
                        oFlowRS.NextRec()
                    End While
                    ' If the flows never reach the on-hand quantity, all of them are valued and
                    ' the loop ends at EOF.
                    oFlowRS = Nothing
                    ' The stored amount becomes the report amount minus the FIFO value, rounded to
                    ' two decimals; for example, 125 - 110 = 15.
                    dblAmountBase = Round(dblAmountBase - dblFIFOBase, 2)
                    dblAmountRef = Round(dblAmountRef - dblFIFORef, 2)
                End If
                ' Only nonzero differences produce a row. It is booked as leaving the report row's
                ' store, or the parent's store when the row has none, dated on the document date,
                ' with both IDGDocument and IDDoc set to the parent.
                If Not (dblAmountBase = 0 And dblAmountRef = 0) Then
                    mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGRArticle, ArticleType, IDSenderStore, IDGDocument, IDDoc, DocDate, Cost, CostRef" & sRegFields & ")" & vbNewLine & "VALUES (" & _
                        lGRArticleID & ", '" & _
                        Replace(CStr(.Field("ArticleType")), "'", "''") & "', " & _
                        If(CInt(.Field("IDDRStore")) = 0, CStr(oParentDoc.Field("IDDRStore")), CStr(.Field("IDDRStore"))) & ", " & _
                        lParentDocID & ", " & _
                        lParentDocID & ", " & _
                        SQLDate(dtEndDate, False, False) & ", " & _
                        SQLDouble(dblAmountBase) & ", " & _
                        SQLDouble(dblAmountRef) & sRegValues & ")", SQLExecuteEnum.enmExecuteNoRecords)
                End If
                .NextRec()
            End While
        End With
        oDoc = Nothing
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
        End If

        ' A second pass over the parent's rows rounds both costs to two decimals and gives nonzero
        ' rows consecutive SortNo values starting at 1, since sItem starts at 0.
        oDocRows = mSAFConnect.Parent.InitObject("SELECT ID, Cost, CostRef, 0 AS SYS_FLAGS, SortNo FROM DDStoreDRow WHERE IDDoc=" & lParentDocID, "", "", "", SAFRecordSetType.enmObject)
        With oDocRows
            While Not .EOF
                .Field("Cost") = CDbl(Round(.Field("Cost"), 2))
                .Field("CostRef") = CDbl(Round(.Field("CostRef"), 2))
                If CDec(.Field("Cost")) <> 0 Or CDec(.Field("CostRef")) <> 0 Then
                    sItem = sItem + 1
                    .Field("SortNo") = sItem
                End If
                .Update()
                .NextRec()
            End While
        End With
        oDocRows = Nothing
        ' With HideRefDifference set, rows whose base cost is zero are removed even if their
        ' reference cost differs; otherwise only rows that are zero in both are removed.
        If mSAFConnect.GetUserOption(0, "Reports", "HideRefDifference", 0, False) Then
            mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & lParentDocID & " AND Cost=0", SQLExecuteEnum.enmExecuteNoRecords)
        Else
            mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & lParentDocID & " AND Cost=0 and CostRef=0", SQLExecuteEnum.enmExecuteNoRecords)
        End If
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
        End If
        ' Marks the document's L_DDCostInvD entry as type F before the parent's AfterUpdate runs
        ' with the caller's parameters.
        mSAFConnect.ExecuteSQL("UPDATE L_DDCostInvD SET DocType=N'F' WHERE IDRef=" & lParentDocID, SQLExecuteEnum.enmExecuteNoRecords)
        Call oParentDoc.Execute("AfterUpdate", pParams, 0)
        ParamsValue(pParams, "ReturnID") = lParentDocID

        ' Success falls through into ErrHandler, and bOk suppresses the error message there.
        bOk = True

ErrHandler:
        ' Cleanup runs under On Error Resume Next, so a failing callback call cannot raise an
        ' error from here.
        On Error Resume Next
        oParentDoc = Nothing
        If Not oCallBack Is Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyStopIndeterminate, "", Nothing)
            If Not bOk Then oCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.enmLangLocal, SAFLanguageEnum.enmLangEnglish), SAFMsgBoxStyle.enmMsgBoxOkOnly, "", "", 0)
            oCallBack.Notify(1001, enuSAFNotifies.enmNotifyAlarm, "", Nothing)
        End If
    End Function

#If False Then ' The class's FormatIDList is the one in DDCostInvD.FIFODetailCostInventoryDoc.vb.
    Private Function FormatIDList(ByVal sIDs As String) As String
        Dim sResult As String = ""
        Dim lID As Long
        For Each sPart As String In Split(sIDs, ",")
            If Trim(sPart) <> "" Then
                If Not Long.TryParse(Trim(sPart), lID) Then Err.Raise(5)
                sResult = sResult & If(sResult = "", "", ",") & CStr(lID)
            End If
        Next
        If sResult = "" Then Err.Raise(5)
        Return sResult
    End Function
#End If

End Class

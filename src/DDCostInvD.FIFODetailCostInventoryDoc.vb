' Builds a FIFO cost inventory document. For each article, or each article and store, it compares
' the value the inventory report gives at the document date with the cost of the newest receipt
' layers that cover the quantity on hand. The difference is booked as document rows.
' CreateFIFODetailCostInventoryDoc reads the document's filters, runs the user's DPInventoryB
' report, walks the flows newest first and writes each non-zero difference to a per-user temporary
' table. SpreadDifferences then splits those differences over the period's issues in proportion to
' quantity, writing DDStoreDRow rows. The temporary tables are dropped both after success and
' after an error, and FormatIDList turns the document's comma lists into integer lists for the
' SQL.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Globalization

Partial Public Class DDCostInvD
    Implements ISAFObject

    ''' <summary>
    ''' Returns Nothing on every path. The document ID reaches the caller as ReturnID in pParams,
    ''' and progress and failure go through the optional CallBack. It needs an ID parameter that
    ''' names an existing DDCostInvD record.
    ''' </summary>
    Function CreateFIFODetailCostInventoryDoc(ByRef pParams As ISAFParams) As Object
#If SAFTRIAL <> 1 Then
        Dim i As Integer
        Dim CostByStore As Boolean
        Dim sWhereRel As String = ""
        Dim wFlag As Boolean
        Dim CallBack As ISAFCallback = Nothing
        Dim rsObj As ISAFObject
        Dim rsObj2 As ISAFObject
        Dim rsObj3 As ISAFObject
        Dim idSAFUser As Integer
        Dim idSkl As Integer
        Dim idArt As Integer
        Dim wDate As Date
        Dim wQuantity As Decimal
        Dim wCost As Decimal
        Dim wCostRef As Decimal
        Dim wAmount As Decimal
        Dim wAmountRef As Decimal
        ' wQuantityRem is the quantity on hand that the layers must cover. wCostRem and
        ' wCostRefRem carry cost from flow rows that have zero quantity into the next row that has
        ' quantity.
        Dim wQuantityRem As Decimal
        Dim wCostRem As Decimal
        Dim wCostRefRem As Decimal
        Dim sFlows As String = ""
        Dim wRate As Double
        Dim wStartDate As Date
        Dim oParams As ISAFParams
        Dim id As Integer
        Dim wTT As String = ""
        Dim wTT2 As String = ""
        Dim wID As String
        Dim wWhere As String
        Dim wWhere2 As String
        Dim wWhere3 As String
        Dim sArtIDs As String
        Dim sArtCatIDs As String

        CreateFIFODetailCostInventoryDoc = Nothing
        ' Any error from here jumps to err_. There the temporary tables are dropped and, because
        ' wFlag is still False, the Err_CreateDoc message is shown.
        On Error GoTo err_

        If pParams.Exists("CallBack") Then
            CallBack = CType(SAFServFunctions.ParamsValue(pParams, "CallBack"), SAFTypeLibNET.ISAFCallback)
        End If
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Initiate, "", 12)
        End If

        ' Without an ID the function leaves at once, before any table exists.
        If SAFServFunctions.ParamsCount(pParams, "ID") < 1 Then
            Exit Function
        Else
            idSAFUser = CType(SAFServFunctions.ParamsValue(pParams, "ID", "1"), Integer)
        End If

        rsObj = mSAFConnect.Parent.InitObject("DDCostInvD", "", "ID=" & idSAFUser, "", SAFRecordSetType.SAFOpenDynamic)
        ' A missing document is handled as a failure through err_.
        If rsObj Is Nothing Or rsObj.EOF Then
            GoTo err_
        End If

        ' CostByStore switches between costing per article and per article and store. It
        ' decides the grouping, the joins and which flow parts are used.
        CostByStore = CBool(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False))
        ' The DateFixed option is read as an OLE date number. A value of 0 gives 12/30/1899, which
        ' the code below treats as no fixed store date.
        wStartDate = Date.FromOADate(CDbl(mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False)))

        ' The table names carry the user ID, so users running this at the same time get separate
        ' tables.
        wTT = "tmpCostInv_" & mSAFConnect.UserID
        wTT2 = "tmpCostInv2_" & mSAFConnect.UserID

        ' Errors while dropping tables left by an earlier run are ignored. The error handler is
        ' restored before the tables are created.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT & "', N'U') IS NOT NULL DROP TABLE " & wTT, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT2 & "', N'U') IS NOT NULL DROP TABLE " & wTT2, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        On Error GoTo err_

        ' wTT holds one difference per article, or per article and store. wTT2 holds the period's
        ' issues grouped by their analytic columns and is filled in SpreadDifferences.
        mSAFConnect.ExecuteSQL("CREATE TABLE " & wTT & " (IDGRArticle int, IDSenderStore int, Cost money, CostRef money)", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If
        mSAFConnect.ExecuteSQL("CREATE TABLE " & wTT2 & " (IDGRArticle int, ArticleType nvarchar(1), IDSenderStore int" &
            ", IDGRProject int, IDGRDepartment int, IDWorker int, IDGRCompany int, IDBRAccount int" &
            ", IDGARegister1 int, IDGARegister2 int, IDGARegister3 int, IDGARegister4 int, IDGARegister5 int" &
            ", IDGBRegister1 int, IDGBRegister2 int, IDGBRegister3 int, IDGBRegister4 int, IDGBRegister5 int" &
            ", Cost money, CostRef money" &
            ", Quantity decimal(19,5))", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        wWhere = ""
        wWhere2 = ""
        wWhere3 = ""
        wID = ""
        With rsObj
            wRate = CDbl(CDec(.Field("ExchangeRateRef")))
            wDate = CDate(.Field("DocDate"))
            ' wID limits rows to the document's period, from EndDate to DocDate. SpreadDifferences
            ' uses it to choose the issues that take the differences.
            wID = " AND R.DocDate BETWEEN " & SQLDate(.Field("EndDate"), False, False) & " AND " & SQLDate(wDate, False, False)

            ' wWhere2 filters on the receiver store, wWhere3 on the sender store, and sWhereRel
            ' filters the opening balances in DBalanceStore. All three get the same article
            ' filters below.
            If CInt(.Field("IDDRStore")) <> 0 Then
                wWhere2 = " AND R.IDReceiverStore = " & CStr(.Field("IDDRStore"))
                wWhere3 = " AND R.IDSenderStore = " & CStr(.Field("IDDRStore"))
                sWhereRel = " AND R.IDDRStore = " & CStr(.Field("IDDRStore"))
            End If

            ' FormatIDList throws on an item that is not an integer, which ends the run through
            ' err_.
            sArtIDs = FormatIDList(CStr(.Field("GRArticleIDs")))
            sArtCatIDs = FormatIDList(CStr(.Field("GRArticleCatIDs")))
            If sArtIDs <> "" Then
                wWhere2 = wWhere2 & " AND R.IDGRArticle IN (" & sArtIDs & ")"
                wWhere3 = wWhere3 & " AND R.IDGRArticle IN (" & sArtIDs & ")"
                sWhereRel = sWhereRel & " AND R.IDGRArticle IN (" & sArtIDs & ")"
            End If
            If sArtCatIDs <> "" Then
                wWhere2 = wWhere2 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & sArtCatIDs & "))"
                wWhere3 = wWhere3 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & sArtCatIDs & "))"
                sWhereRel = sWhereRel & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & sArtCatIDs & "))"
            End If
            If Trim(CStr(.Field("GRArticleCtgr"))) <> "" Then
                ' The category text is quoted by doubling apostrophes before it goes into the SQL.
                wWhere2 = wWhere2 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(CStr(.Field("GRArticleCtgr"))), "'", "''") & "')"
                wWhere3 = wWhere3 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(CStr(.Field("GRArticleCtgr"))), "'", "''") & "')"
                sWhereRel = sWhereRel & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(CStr(.Field("GRArticleCtgr"))), "'", "''") & "')"
            End If
        End With
        ' A document without a date, or dated before the fixed store date, cannot be costed and
        ' fails.
        If wDate = #12/30/1899# OrElse wDate < wStartDate Then
            GoTo err_
        End If

        ' With no fixed date, flows count from the beginning up to the document date. With a fixed
        ' date, flows count from that date, and the balance before it comes from DBalanceStore
        ' through sWhereRel.
        If wStartDate = #12/30/1899# Then
            wWhere = " AND R.DocDate<=" & SQLDate(wDate, False, False)
        Else
            wWhere = " AND R.DocDate>=" & SQLDate(wStartDate, False, False) & " AND R.DocDate<=" & SQLDate(wDate, False, False)
            sWhereRel = sWhereRel & " AND R.DocDate<" & SQLDate(wStartDate, False, False)
        End If

        ' Rows left for this document by an earlier run are removed, so a rerun replaces them.
        mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idSAFUser, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        ' Each user has one DPInventoryB record. When it is reused, its other filters are reset,
        ' so only the article, store and date filters set here shape the report.
        rsObj2 = mSAFConnect.Parent.InitObject("DPInventoryB", "", "IDSAFUser = " & mSAFConnect.UserID, "", SAFRecordSetType.SAFOpenDynamic)
        With rsObj2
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
            .Field("GRArticleIDs") = rsObj.Field("GRArticleIDs")
            .Field("GRArticleCatIDs") = rsObj.Field("GRArticleCatIDs")
            If CInt(rsObj.Field("IDDRStore")) <> 0 Then
                .Field("DRStoreIDs") = CStr(rsObj.Field("IDDRStore"))
            Else
                .Field("DRStoreIDs") = ""
            End If
            .Field("EndDate") = wDate
            .Update()
            id = CType(.Field("ID"), Integer)
            oParams = mSAFConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(oParams, "ID", "1") = id
            ' MakeReport runs on the saved record. The rows it leaves in DPInventoryBRow under
            ' this ID are read below as the quantity and value to check.
            .Execute("MakeReport", oParams, 0)
            oParams = Nothing
        End With
        rsObj2 = Nothing

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        Dim wSQL_2 As String = ""
        Dim wSQL_3 As String = ""
        Dim wSQL_4 As String = ""
        Dim wSQL_5 As String = ""
        Dim wSQL_0 As String = ""
        ' Each flow part yields date, TS, article, store, type, cost, reference cost and quantity,
        ' so the parts can be united. This part takes receipts into a store. Without CostByStore
        ' it keeps only rows with no sender store, and transfers come from the parts below.
        wSQL_3 = vbTab & vbTab & "SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDReceiverStore AS IDDRStore, R.ArticleType, R.Cost, R.CostRef, R.BaseQuantity" & vbCrLf &
            vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID = R.IDDoc" & vbCrLf &
            vbTab & vbTab & "WHERE R.ArticleType <> 'S' AND R.DealState = '' AND R.IDReceiverStore IS NOT NULL" & wWhere & wWhere2 & If(CostByStore, "", " AND R.IDSenderStore IS NULL")
        If wStartDate <> #12/30/1899# Then
            ' Adds the opening balance before the fixed date, one row per article and store, with
            ' MAX(DocDate) as its date and the zero date as TS. That date lies before the fixed
            ' date, so in newest-first order it follows every flow of the period.
            wSQL_2 = vbTab & vbTab & "UNION ALL SELECT MAX(R.DocDate), " & SQLDate(#12/30/1899#, False, False) & ", R.IDGRArticle, R.IDDRStore, 'G', SUM(R.DebitFlowBase - R.CreditFlowBase), SUM(R.DebitFlowRef - R.CreditFlowRef), SUM(R.DebitQFlow - R.CreditQFlow)" & vbCrLf &
                vbTab & vbTab & "FROM DBalanceStore R" & vbCrLf &
                vbTab & vbTab & "WHERE 1=1" & sWhereRel & vbCrLf &
                vbTab & vbTab & "GROUP BY R.IDGRArticle, R.IDDRStore"
        End If
        ' Transfers counted at the receiving store. This part is used only without CostByStore.
        wSQL_4 = vbTab & vbTab & "UNION ALL SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDReceiverStore, R.ArticleType, R.Cost, R.CostRef, R.BaseQuantity" & vbCrLf &
            vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID = R.IDDoc" & vbCrLf &
            vbTab & vbTab & "WHERE R.ArticleType <> 'S' AND R.DealState = '' AND R.IDSenderStore IS NOT NULL AND R.IDReceiverStore IS NOT NULL" & wWhere & wWhere2
        ' Transfers with negative quantity are repeated with cost and quantity negated and counted
        ' under the sender store. This part is used only without CostByStore.
        wSQL_5 = vbTab & vbTab & "UNION ALL SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDSenderStore, R.ArticleType, -R.Cost, -R.CostRef, -R.BaseQuantity" & vbCrLf &
            vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID = R.IDDoc" & vbCrLf &
            vbTab & vbTab & "WHERE R.ArticleType <> 'S' AND R.DealState = '' AND R.IDSenderStore IS NOT NULL AND R.IDReceiverStore IS NOT NULL AND R.BaseQuantity < 0" & wWhere & wWhere2
        ' Negative issues from a store count as incoming, with signs flipped. Rows of DDCostInvD
        ' documents are left out, so earlier cost documents do not enter the layers. Without
        ' CostByStore, only rows with no receiver store are taken.
        wSQL_0 = vbTab & vbTab & "UNION ALL SELECT D.DocDate, D.TS, R.IDGRArticle, R.IDSenderStore, R.ArticleType, -R.Cost, -R.CostRef, -R.BaseQuantity" & vbCrLf &
            vbTab & vbTab & "FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID = R.IDDoc" & vbCrLf &
            vbTab & vbTab & "WHERE R.ArticleType <> 'S' AND R.DealState <> 'P' AND R.IDSenderStore IS NOT NULL AND R.BaseQuantity < 0 AND D.DocName <> 'DDCostInvD'" & wWhere & wWhere3 & If(CostByStore, "", " AND R.IDReceiverStore IS NULL")

        ' Report rows are summed per article, or per article and store. Each key therefore appears
        ' once, and wTT gets at most one row per key, so the joins in SpreadDifferences do not
        ' multiply rows.
        If Not CostByStore Then
            rsObj2 = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, NULL AS IDDRStore, SUM(R.AmountBase) AS AmountBase, SUM(R.AmountRef) AS AmountRef, SUM(R.Quantity) AS Quantity" & vbCrLf &
                "FROM DPInventoryBRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle" & vbCrLf &
                "WHERE R.IDDPInventoryB = " & id & vbCrLf &
                "GROUP BY R.IDGRArticle", "", "", "", SAFRecordSetType.SAFOpenForwardOnly)
        Else
            rsObj2 = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDDRStore, SUM(R.AmountBase) AS AmountBase, SUM(R.AmountRef) AS AmountRef, SUM(R.Quantity) AS Quantity" & vbCrLf &
                "FROM DPInventoryBRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle" & vbCrLf &
                "WHERE R.IDDPInventoryB = " & id & vbCrLf &
                "GROUP BY R.IDGRArticle, R.IDDRStore", "", "", "", SAFRecordSetType.SAFOpenForwardOnly)
        End If

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        With rsObj2
            Do While Not .EOF
                'nov zapis, selektiraj promet prema fifo na 0

                idArt = CInt(.Field("IDGRArticle"))
                ' Without CostByStore the store is 0; it then serves only as a placeholder, and
                ' the insert below writes NULL.
                idSkl = If(CostByStore, CInt(.Field("IDDRStore")), 0)
                wAmount = CType(.Field("AmountBase"), Decimal)
                wAmountRef = CType(.Field("AmountRef"), Decimal)
                wQuantityRem = CType(.Field("Quantity"), Decimal)

                wQuantity = 0
                wCost = 0
                wCostRem = 0
                wCostRefRem = 0
                wQuantity = 0
                wCostRef = 0

                ' Only a positive quantity on hand is matched to layers. With zero or less, the
                ' whole report value stays as the difference.
                If wQuantityRem > 0 Then
                    ' The parts are joined with UNION ALL, so rows identical in every selected
                    ' column are all kept.
                    sFlows = "SELECT X.DocDate, X.TS, X.Cost, X.CostRef, X.BaseQuantity AS Quantity" & vbCrLf &
                        "FROM (" & vbCrLf &
                        wSQL_3 & vbCrLf &
                        wSQL_2 & vbCrLf &
                        If(CostByStore, "", wSQL_4) & vbCrLf &
                        If(CostByStore, "", wSQL_5) & vbCrLf &
                        wSQL_0 & ") X" & vbCrLf &
                        "WHERE X.IDGRArticle = " & idArt & If(CostByStore, " AND X.IDDRStore=" & idSkl, "") & vbCrLf &
                        "ORDER BY X.DocDate DESC, X.TS DESC"

                    ' Rows come newest first, so the walk takes the latest receipts until the
                    ' quantity on hand is covered. This is FIFO as seen from the stock that
                    ' remains.
                    rsObj3 = mSAFConnect.Parent.InitObject(sFlows, "", "", "", SAFRecordSetType.SAFOpenForwardOnly)
                    Do While Not rsObj3.EOF
                        ' A row with no quantity has its cost carried forward and added to the
                        ' next row that has quantity.
                        If CType(rsObj3.Field("Quantity"), Decimal) = 0 Then
                            wCostRem = wCostRem + CType(rsObj3.Field("Cost"), Decimal)
                            wCostRefRem = wCostRefRem + CType(rsObj3.Field("CostRef"), Decimal)
                        Else

                            ' wQuantity is the quantity taken so far, including this row.
                            wQuantity = wQuantity + CType(rsObj3.Field("Quantity"), Decimal)
                            ' Not yet covered, so the whole row cost plus any carried cost is
                            ' taken.
                            If wQuantityRem > wQuantity Then
                                wCost = wCost + CType(rsObj3.Field("Cost"), Decimal) + wCostRem
                                wCostRef = wCostRef + CType(rsObj3.Field("CostRef"), Decimal) + wCostRefRem
                            ElseIf wQuantityRem < wQuantity Then
                                If CType(rsObj3.Field("Quantity"), Decimal) <> 0 Then
                                    wCost = wCost + ((wQuantityRem - wQuantity + CType(rsObj3.Field("Quantity"), Decimal)) * (CType(rsObj3.Field("Cost"), Decimal) + wCostRem)) / CType(rsObj3.Field("Quantity"), Decimal)
                                    wCostRef = wCostRef + ((wQuantityRem - wQuantity + CType(rsObj3.Field("Quantity"), Decimal)) * (CType(rsObj3.Field("CostRef"), Decimal) + wCostRefRem)) / CType(rsObj3.Field("Quantity"), Decimal)
                                End If
                                Exit Do
                            Else
                                ' Exactly covered, so the row is taken whole and the walk stops.
                                wCost = wCost + CType(rsObj3.Field("Cost"), Decimal) + wCostRem
                                wCostRef = wCostRef + CType(rsObj3.Field("CostRef"), Decimal) + wCostRefRem
                                Exit Do
                            End If
                            ' This row has used the carried cost, so the carry starts again at
                            ' zero.
                            wCostRem = 0
                            wCostRefRem = 0
                        End If
                        rsObj3.NextRec()
                    Loop
                    ' If the flows end before the quantity is covered, wCost is the cost of all of
                    ' them. The difference is the report value minus this cost, rounded to two
                    ' decimals; for example, 120 - 100 = 20.
                    rsObj3 = Nothing
                    'razlika
                    wAmount = CType(SAFServFunctions.Round((wAmount - wCost), 2), Decimal)
                    wAmountRef = CType(SAFServFunctions.Round((wAmountRef - wCostRef), 2), Decimal)
                End If


                ' Only non-zero differences go to wTT. Without CostByStore the store column stays
                ' NULL.
                If wAmount <> 0 Or wAmountRef <> 0 Then
                    mSAFConnect.ExecuteSQL("INSERT INTO " & wTT & " (IDGRArticle, IDSenderStore, Cost, CostRef)" & vbCrLf &
                        "VALUES (" & idArt & ", " & If(CostByStore, CStr(idSkl), "NULL") & ", " & SQLDouble(wAmount) & ", " & SQLDouble(wAmountRef) & ")", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
                End If
                .NextRec()
            Loop
        End With

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        ' This must run after wTT is filled, because it reads wTT and fills wTT2 and the document
        ' rows.
        SpreadDifferences(idSAFUser, wDate, wID, wWhere3, CostByStore, wTT, wTT2, CallBack)
        rsObj2 = Nothing

        ' The document's L_DDCostInvD rows get DocType FD.
        mSAFConnect.ExecuteSQL("UPDATE L_DDCostInvD SET DocType=N'FD' WHERE IDRef=" & idSAFUser, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        ' AfterUpdate runs on the document with the caller's parameters, and the document ID is
        ' returned as ReturnID.
        rsObj.Execute("AfterUpdate", pParams, 0)
        SAFServFunctions.ParamsValue(pParams, "ReturnID") = idSAFUser

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If
        ' Success falls through into err_, so the cleanup below runs in both cases. wFlag tells
        ' them apart for the error message.
        wFlag = True
err_:
        ' Cleanup errors are ignored so that every cleanup step still runs.
        On Error Resume Next
        If Trim(wTT) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT & "', N'U') IS NOT NULL DROP TABLE " & wTT, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If
        If Trim(wTT) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT2 & "', N'U') IS NOT NULL DROP TABLE " & wTT2, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If
        rsObj = Nothing

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
            If Not wFlag Then
                CallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFLanguageDB, SAFLanguageEnum.SAFLanguageEXE), 0, "", "", 0)
            End If
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Terminate, "", Nothing)
        End If

#End If
    End Function

#If SAFTRIAL <> 1 Then
    ''' <summary>Spreads the differences in wTT (per article, or per article and store when CostByStore) over
    ''' the period's issues that wID and wWhere3 pick, as rows of the cost inventory document
    ''' idSAFUser dated wDate; zero rows are then deleted. wTT2 holds the issues meanwhile.</summary>
    Private Sub SpreadDifferences(ByVal idSAFUser As Integer, ByVal wDate As Date, ByVal wID As String, ByVal wWhere3 As String, ByVal CostByStore As Boolean, ByVal wTT As String, ByVal wTT2 As String, ByVal CallBack As ISAFCallback)
        Dim i As Integer
        Dim rsObj3 As ISAFObject

        ' Issues of the period that are not transfers and have non-negative quantity are summed
        ' per article, store and analytic columns. The account comes from the document through a
        ' left join, so a row without a document still counts, with a NULL account.
        mSAFConnect.ExecuteSQL("INSERT INTO " & wTT2 & "(IDGRArticle, ArticleType, IDSenderStore, IDGRProject, IDGRDepartment, IDWorker, IDGRCompany, IDBRAccount" & vbCrLf &
            "	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
            "	, Cost, CostRef, Quantity)" & vbCrLf &
            "SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore, R.IDGRProject, R.IDGRDepartment, R.IDWorker, R.IDGRCompany, D.IDBRAccount" & vbCrLf &
            "	, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf &
            "	, SUM(R.Cost), SUM(R.CostRef), SUM(R.BaseQuantity)" & vbCrLf &
            "FROM DDStoreDRow R left join GDocument D on R.IDDoc=D.ID" & vbCrLf &
            "WHERE R.ArticleType <> 'S' AND R.DealState <> 'P' AND R.BaseQuantity >= 0" & vbCrLf &
            "	AND R.IDReceiverStore IS NULL AND R.IDSenderStore IS NOT NULL" & wID & wWhere3 & vbCrLf &
            "GROUP BY R.IDGRArticle, R.ArticleType, R.IDSenderStore, R.IDGRProject, R.IDGRDepartment, R.IDWorker, R.IDGRCompany, D.IDBRAccount" &
            ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5" &
            ", R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5", SQLExecuteEnum.SQLExecuteRunOnLocalServer) 'faktor punjenja

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If
        ' The index on IDGRArticle serves the joins with wTT below.
        mSAFConnect.ExecuteSQL("CREATE INDEX IDGRArticle ON " & wTT & " (IDGRArticle)", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        ' Without CostByStore, wTT rows have no store and join by article only, so a difference is
        ' spread over the article's issues from every store. Each group gets the difference times
        ' its quantity over the article's total, rounded to two decimals. For example, 100 over
        ' quantities 30 and 70 gives 30 and 70, but three equal quantities give 33.33 each, 99.99
        ' in all. Articles with no issue in the period, or whose issues sum to 0, get no rows.
        If Not CostByStore Then
            mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGRArticle, ArticleType, IDSenderStore, IDGDocument, IDDoc, DocDate" & vbCrLf &
                "	, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount" & vbCrLf &
                "	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
                "	, Cost, CostRef)" & vbCrLf &
                "SELECT T.IDGRArticle, T.ArticleType, T.IDSenderStore, " & idSAFUser & ", " & idSAFUser & ", " & SQLDate(wDate, False, False) & vbCrLf &
                "	, T.IDGRCompany, T.IDGRDepartment, T.IDGRProject, T.IDWorker, T.IDBRAccount" & vbCrLf &
                "	, T.IDGARegister1, T.IDGARegister2, T.IDGARegister3, T.IDGARegister4, T.IDGARegister5, T.IDGBRegister1, T.IDGBRegister2, T.IDGBRegister3, T.IDGBRegister4, T.IDGBRegister5" & vbCrLf &
                "	, ROUND(T1.Cost * T.Quantity / S.Quantity, 2), ROUND(T1.CostRef * T.Quantity / S.Quantity, 2)" & vbCrLf &
                "FROM (" & wTT2 & " T INNER JOIN " & wTT & " T1 ON T.IDGRArticle = T1.IDGRArticle)" & vbCrLf &
                "	INNER JOIN (SELECT X.IDGRArticle, SUM(X.Quantity) AS Quantity FROM " & wTT2 & " X GROUP BY X.IDGRArticle) S ON T.IDGRArticle = S.IDGRArticle" & vbCrLf &
                "WHERE S.Quantity <> 0", SQLExecuteEnum.SQLExecuteRunOnLocalServer) 'faktor prodaje po skladistima
        Else
            ' With CostByStore, each article and store difference is spread only over issues from
            ' that same store, by the same ratio.
            mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGRArticle, ArticleType, IDSenderStore, IDGDocument, IDDoc, DocDate" & vbCrLf &
                "	, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount" & vbCrLf &
                "	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
                "	, Cost, CostRef)" & vbCrLf &
                "SELECT T.IDGRArticle, T.ArticleType, T.IDSenderStore, " & idSAFUser & ", " & idSAFUser & ", " & SQLDate(wDate, False, False) & vbCrLf &
                "	, T.IDGRCompany, T.IDGRDepartment, T.IDGRProject, T.IDWorker, T.IDBRAccount" & vbCrLf &
                "	, T.IDGARegister1, T.IDGARegister2, T.IDGARegister3, T.IDGARegister4, T.IDGARegister5, T.IDGBRegister1, T.IDGBRegister2, T.IDGBRegister3, T.IDGBRegister4, T.IDGBRegister5" & vbCrLf &
                "	, ROUND((T1.Cost * T.Quantity / S.Quantity), 2), ROUND((T1.CostRef * T.Quantity / S.Quantity), 2)" & vbCrLf &
                "FROM (" & wTT2 & " T INNER JOIN " & wTT & " T1 ON T.IDGRArticle = T1.IDGRArticle AND T.IDSenderStore = T1.IDSenderStore)" & vbCrLf &
                "	INNER JOIN (SELECT X.IDGRArticle, X.IDSenderStore, SUM(X.Quantity) AS Quantity FROM " & wTT2 & " X GROUP BY X.IDGRArticle, X.IDSenderStore) S ON T.IDGRArticle = S.IDGRArticle AND T.IDSenderStore = S.IDSenderStore" & vbCrLf &
                "WHERE S.Quantity <> 0", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        'brojac stavki
        rsObj3 = mSAFConnect.Parent.InitObject("SELECT ID, Cost, CostRef, 0 AS SYS_FLAGS, SortNo FROM DDStoreDRow WHERE IDDoc=" & idSAFUser, "", "", "", SAFRecordSetType.SAFOpenDynamic)
        With rsObj3
            Do While Not .EOF
                .Field("Cost") = CDbl(SAFServFunctions.Round(.Field("Cost"), 2))
                .Field("CostRef") = CDbl(SAFServFunctions.Round(.Field("CostRef"), 2))
                If CType(.Field("Cost"), Decimal) <> 0 Or CType(.Field("CostRef"), Decimal) <> 0 Then
                    'update sort number
                    i = i + 1
                    .Field("SortNo") = i
                End If
                .Update()
                .NextRec()
            Loop
        End With
        rsObj3 = Nothing

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        'brisi sifre koje su ok
        If CBool(mSAFConnect.GetUserOption(0, "Reports", "HideRefDifference", 0, False)) Then
            mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idSAFUser & " AND Cost=0", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        Else
            mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idSAFUser & " AND Cost=0 and CostRef=0", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If

        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If
    End Sub
#End If

    ''' <summary>
    ''' Turns a comma list into a list of integers in invariant form for an SQL IN clause. Items are
    ''' trimmed, empty ones are skipped, and any item that does not parse as an Integer raises
    ''' ArgumentException. Example: " 5, ,007" gives "5,7". An empty or blank input gives an empty
    ''' string, which callers take as no filter.
    ''' </summary>
    Private Function FormatIDList(ByVal pIDs As String) As String
        Dim sResult As String = ""
        Dim sItem As String
        Dim n As Integer
        For Each sPart As String In Split(Trim(pIDs), ",")
            sItem = Trim(sPart)
            If sItem <> "" Then
                If Not Integer.TryParse(sItem, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                    Throw New ArgumentException("pIDs")
                End If
                sResult = sResult & If(sResult = "", "", ",") & n.ToString(CultureInfo.InvariantCulture)
            End If
        Next
        Return sResult
    End Function

End Class

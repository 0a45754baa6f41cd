''' <summary>The stock movement report: DPAMovement with DPAMovementRow, DPAMovementAmount and DPAMovementSeries.</summary>
Public Class StockMovementReportTests

    ''' <summary>NAIL: 10 in on Jan 5 (cost 100, lot L1), 3 in on Feb 10 (36), 4 out on Feb 15 (cost 40,
    ''' sold for 60, from lot L1); BOLT: 5 pre-reserved in on Feb 10. Returns a report for February.</summary>
    Private Shared Function February(ByVal db As TestDb, ByVal ParamArray settings() As String) As Long
        db.SeedArticlesAndStores()
        ' These are the headers of the January receipt, the February issue and the February
        ' receipt.
        db.Sql("INSERT INTO GDocument (ID, DocName, DocDate) VALUES (90, 'PDReceiptD', '2026-01-05'), (91, 'SDConsignmD', '2026-02-15'), (92, 'PDReceiptD', '2026-02-10')")
        ' Cost is the stock value and AmountBase what the row brought, so the issue cost 40 but
        ' sold for 60. BOLT's row has DealState P and counts only with PreReservedD.
        db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDReceiverStore, IDSenderStore, BaseQuantity, Cost, AmountBase, ArticleType, DealState, DocDate) VALUES " &
               "(1, 90, 1, 1, NULL, 10, 100, 100, 'G', '', '2026-01-05'), (2, 91, 1, NULL, 1, 4, 40, 60, 'G', '', '2026-02-15'), " &
               "(3, 92, 1, 1, NULL, 3, 36, 36, 'G', '', '2026-02-10'), (4, 92, 2, 1, NULL, 5, 50, 50, 'G', 'P', '2026-02-10')")
        ' Lot L1 starts on the January receipt; the February receipt of 3 never enters it.
        Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=10", "IDDDStoreDRow=1", "IDDRStore=1", "IDGRArticle=1")
        ' The lot's relations record 10 in on the receipt and 4 out on the February issue.
        db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 1, 10), (@p0, 2, 4)", lot)
        ' Settings are appended after the February period.
        Return db.Add({"DPAMovement", "DocBegDate=2026-02-01", "DocEndDate=2026-02-28"}.Concat(settings).ToArray())
    End Function

    Private Shared Function Flows(ByVal db As TestDb) As String
        ' Reads every DPAMovementRow in the table, not one report's, as
        ' article:opening+in-out=closing.
        Return db.Text("SELECT group_concat(IDGRArticle || ':' || CAST(QIBalance AS INTEGER) || '+' || CAST(InQuantity AS INTEGER) || '-' || CAST(OutQuantity AS INTEGER) || '=' || CAST(QFBalance AS INTEGER), ' ') FROM (SELECT * FROM DPAMovementRow ORDER BY IDGRArticle)")
    End Function

    <Fact>
    Public Sub AddSetsDocumentsAndRefusesAnInvertedPeriod()
        Using db As New TestDb
            Dim report = db.Add("DPAMovement", "DocBegDate=2026-02-01", "DocEndDate=2026-02-28")
            ' A report added with no source chosen gets Documents=1.
            Assert.Equal(1D, db.Number("SELECT Documents FROM DPAMovement WHERE ID=@p0", report))
            ' A begin date after the end date is refused on add.
            Assert.Contains("error: Err_IncorrectPeriod", db.Run("DPAMovement", "add", "DocBegDate=2026-03-01", "DocEndDate=2026-02-28"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeReportGivesOpeningFlowsAndClosingPerArticleAndStore()
        Using db As New TestDb
            Dim report = February(db)
            Dim output = db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report)
            Assert.Contains("result: True", output)
            Assert.Contains("ReturnID=" & report, output)
            ' MakeReport sends progress notifications while it runs.
            Assert.Contains("[Notify saflNotifyProgress]", output)
            ' NAIL opens at 10 from January, then takes 3 in and 4 out in February, so 10 + 3 - 4
            ' = 9. BOLT's pre-reserved receipt is left out.
            Assert.Equal("1:10+3-4=9", Flows(db))
            ' The opening value is 100 and the closing value 100 + 36 - 40 = 96. The outflow is at
            ' cost, 40, and sales are the issue's AmountBase, 60.
            Assert.Equal("100|96|40|60", db.Text("SELECT CAST(IBalance AS INTEGER) || '|' || CAST(FBalance AS INTEGER) || '|' || CAST(OutAmount AS INTEGER) || '|' || CAST(SalesAmount AS INTEGER) FROM DPAMovementRow"))
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DPAMovementAmount WHERE IDDPAMovement=@p0", report))
            ' A second run replaces the single row and drops every tmpAMovement table.
            db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report)
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DPAMovementRow"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpAMovement%'"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutDatesThePeriodStartsAtTheFixedDateWithTheSnapshotAsOpening()
        Using db As New TestDb
            February(db)
            ' The snapshot before the fixed date of Feb 1 holds the 10 NAIL received on Jan 5.
            db.SetOption("DateFixed", "Store", #2/1/2026#.ToOADate())
            ' The snapshot is dated the day before the fixed date and holds 10 NAIL worth 100.
            db.Sql("INSERT INTO DBalanceStore (IDGRArticle, IDDRStore, DocDate, DebitQFlow, DebitFlowBase) VALUES (1, 1, '2026-01-31', 10, 100)")
            ' The report has neither DocBegDate nor DocEndDate.
            Dim report = db.Add("DPAMovement")
            db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report)
            ' The opening of 10 comes from the snapshot alone, not from 10 more on top of the
            ' January receipt, and February adds 3 in and 4 out as in the dated report.
            Assert.Equal("1:10+3-4=9", Flows(db))
        End Using
    End Sub

    <Theory>
    <InlineData("MovementType=I", "1:10+3-0=13")>
    <InlineData("MovementType=O", "1:10+0-4=6")>
    <InlineData("PreReservedD=1", "2:0+5-0=5")>
    Public Sub MovementTypeAndDealStateChooseTheFlows(ByVal setting As String, ByVal expected As String)
        Using db As New TestDb
            Dim report = February(db, setting)
            db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report)
            Assert.Equal(expected, Flows(db))
        End Using
    End Sub

    <Fact>
    Public Sub LotsGiveTheirOwnFiguresAndABadIDListIsRefusedBeforeAnythingIsDeleted()
        Using db As New TestDb
            ' IsSeriesRequired adds lot rows, and SeriesIDs=1 picks lot L1 by its ID.
            Dim report = February(db, "IsSeriesRequired=1", "SeriesIDs=1")
            Assert.DoesNotContain("Mes_ReportError", db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report))
            Assert.Equal("L1", db.Text("SELECT R.SerialNo FROM DPAMovementSeries S INNER JOIN DRStockReserve R ON R.ID=S.IDDRStockReserve"))
            ' The row gives the lot's quantities (the receipt of 3 is not in L1) and no amounts.
            Assert.Equal("1:10+0-4=6", Flows(db))
            ' The opening value and the outflow value sum to 0 because the lot row carries no
            ' amounts.
            Assert.Equal(0D, db.Number("SELECT IBalance + OutAmount FROM DPAMovementRow"))
            ' The article ID list now holds the non-number x.
            db.Run("DPAMovement", "edit", CStr(report), "GRArticleIDs=1,x")
            Assert.Contains("[MsgBox] Mes_ReportError", db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report))
            ' The earlier row is still there, so the bad list was refused before the old rows were
            ' deleted.
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DPAMovementRow"))
        End Using
    End Sub

    <Fact>
    Public Sub SwitchBaseRefFieldsAndAfterUpdate()
        Using db As New TestDb
            Dim report = February(db, "GRArticleIDs=1,2", "DRStoreIDs=1")
            db.Run("DPAMovement", "exec", "MakeReport", "ID=" & report)
            ' IBalanceRef 7 differs from IBalance 100, so the switch shows.
            db.Sql("UPDATE DPAMovementRow SET IBalanceRef=7")
            ' CurrencyMode=R copies the reference figures into the base-named columns, so IBalance
            ' becomes 7.
            db.Run("DPAMovement", "exec", "SwitchBaseRefFields", "ID=" & report, "CurrencyMode=R")
            Assert.Equal(7D, db.Number("SELECT IBalance FROM DPAMovementRow"))
            Assert.Contains("ReturnID=" & report, db.Run("DPAMovement", "exec", "AfterUpdate", "ID=" & report))
            ' AfterUpdate turns GRArticleIDs 1,2 into NAIL,BOLT.
            Assert.Equal("NAIL,BOLT", db.Text("SELECT ArticleCodes FROM DPAMovement WHERE ID=@p0", report))
        End Using
    End Sub

    <Fact>
    Public Sub RowsAmountsAndLotsListAddAndDeleteThroughTheStart()
        Using db As New TestDb
            ' Each pair names a child type and its parent-key field, in the upper case that list
            ' prints.
            For Each pair In {"DPAMovementRow IDDPAMOVEMENT", "DPAMovementAmount IDDPAMOVEMENTROW", "DPAMovementSeries IDDPAMOVEMENTROW"}
                Dim type = pair.Split(" "c)(0), parent = pair.Split(" "c)(1)
                ' Adds a record pointing at parent 1, which need not exist, then lists it and
                ' deletes it, leaving the table empty.
                Dim id = db.Add(type, parent & "=1")
                Assert.Contains(parent & "=1", db.Run(type, "list"))
                Assert.Contains("deleted", db.Run(type, "delete", CStr(id)))
                Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM " & type))
            Next
        End Using
    End Sub

End Class

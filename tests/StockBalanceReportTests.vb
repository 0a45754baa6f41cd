''' <summary>The stock balance report: DPInventoryB with DPInventoryBRow and DPInventoryBSeries.</summary>
Public Class StockBalanceReportTests

    ''' <summary>NAIL: 10 in, 4 out (lot L1 on both), 7 in after the end date; BOLT: 3 in, 1
    ''' pre-reserved out. Returns a report at Jan 31.</summary>
    Private Shared Function MakeSettings(ByVal db As TestDb, ByVal ParamArray settings() As String) As Long
        ' Articles 1 and 2 are NAIL and BOLT, and store 1 is MAIN, as the code lists that
        ' AfterUpdate fills further down show.
        db.SeedArticlesAndStores()
        ' Only BOLT gets MNQuantity 5, which is above its balance of 3; NAIL's is 0, which is
        ' below its balance of 6.
        db.Sql("UPDATE GRArticle SET MNQuantity=CASE ID WHEN 2 THEN 5 ELSE 0 END")
        ' Cost carries the value of each row, so NAIL's current value is 100 - 40 + 70 = 130.
        ' DealState 'P' marks BOLT's issue as pre-reserved, and the empty state marks ordinary
        ' movements.
        db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDReceiverStore, IDSenderStore, BaseQuantity, Cost, ArticleType, DealState, DocDate) VALUES " &
               "(1, 90, 1, 1, NULL, 10, 100, 'G', '', '2026-01-05'), (2, 91, 1, NULL, 1, 4, 40, 'G', '', '2026-01-15'), (3, 92, 2, 1, NULL, 3, 30, 'G', '', '2026-01-10'), " &
               "(4, 93, 2, NULL, 1, 1, 10, 'G', 'P', '2026-01-20'), (5, 94, 1, 1, NULL, 7, 70, 'G', '', '2026-03-01')")
        ' Lot L1 starts on NAIL's receipt row 1 in MAIN with its full 10.
        Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=10", "IDDDStoreDRow=1", "IDDRStore=1", "IDGRArticle=1")
        ' The lot's relations record 10 in on the receipt and 4 out on the issue, which leaves the
        ' lot at 10 - 4 = 6.
        db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 1, 10), (@p0, 2, 4)", lot)
        ' Extra settings are appended after the fixed end date, so a caller can add flags but
        ' cannot drop the date.
        Return db.Add({"DPInventoryB", "EndDate=2026-01-31"}.Concat(settings).ToArray())
    End Function

    Private Shared Function Balance(ByVal db As TestDb, ByVal report As Long) As String
        ' Writes each row as article:quantity/pre-reserved in article order, for example "1:6/0
        ' 2:3/-1", so one string compare checks a whole report.
        Return db.Text("SELECT group_concat(IDGRArticle || ':' || CAST(Quantity AS INTEGER) || '/' || CAST(PreReservedQuantity AS INTEGER), ' ') FROM (SELECT * FROM DPInventoryBRow WHERE IDDPInventoryB=@p0 ORDER BY IDGRArticle)", report)
    End Function

    <Fact>
    Public Sub AddSetsDocumentsWhenNoSourceIsChosen()
        Using db As New TestDb
            Dim report = db.Add("DPInventoryB", "EndDate=2026-01-31")
            ' A report added with none of the source flags set gets Documents=1.
            Assert.Equal(1D, db.Number("SELECT Documents FROM DPInventoryB WHERE ID=@p0", report))
        End Using
    End Sub

    <Fact>
    Public Sub MakeReportGivesTheBalanceAndPriceAtTheEndDateAndReplacesItsRows()
        Using db As New TestDb
            ' Pre-reserved rows are counted here, and prices are read from price list 1.
            Dim report = MakeSettings(db, "Documents=1", "PreReservedD=1", "IDGRPriceList=1")
            ' BOLT's price is open-ended (the zero date); NAIL's ended before the report's date.
            db.Sql("INSERT INTO GRPriceListRel (IDGRPriceList, IDGRArticle, Price, BeginDate, EndDate) VALUES (1, 2, 1.25, '2026-01-01', '1899-12-30'), (1, 1, 9, '2026-01-01', '2026-01-10')")
            Assert.Contains("ReturnID=" & report, db.Run("DPInventoryB", "exec", "MakeReport", "ID=" & report))
            ' NAIL is 10 in - 4 out = 6, and the March 1 receipt of 7 falls after the end date.
            ' BOLT is 3 posted, and its pre-reserved issue of 1 shows apart as -1.
            Assert.Equal("1:6/0 2:3/-1", Balance(db, report))
            ' NAIL has no valid price, so its Price is NULL and prints as '-'.
            Assert.Equal("-|1.25", db.Text("SELECT group_concat(IFNULL(Price, '-'), '|') FROM (SELECT Price FROM DPInventoryBRow WHERE IDDPInventoryB=@p0 ORDER BY IDGRArticle)", report))
            ' Running again must replace the rows, not add to them: there are still 2 rows, not 4.
            db.Run("DPInventoryB", "exec", "MakeReport", "ID=" & report)
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DPInventoryBRow"))
            ' Every tmpInvB temporary table is dropped once the report finishes.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpInvB%'"))
        End Using
    End Sub

    <Fact>
    Public Sub CriticalQuantityFilterAndLots()
        Using db As New TestDb
            ' With ShowOnlyCriticalQ=N only NAIL is kept (6 against a minimum of 0) and BOLT (3
            ' against 5) is not. Without PreReservedD, BOLT's pre-reserved issue does not count.
            Dim report = MakeSettings(db, "ShowOnlyCriticalQ=N", "IsSeriesRequired=1")
            db.Run("DPInventoryB", "exec", "MakeReport", "ID=" & report)
            Assert.Equal("1:6/0", Balance(db, report))
            ' Lots are listed per report, and L1 stands at 10 - 4 = 6.
            Assert.Equal("L1|6", db.Text("SELECT SerialNo || '|' || CAST(Quantity AS INTEGER) FROM DPInventoryBSeries WHERE IDDPInventoryB=@p0", report))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutAnEndDateTheReportGivesTodaysCurrentBalance()
        Using db As New TestDb
            MakeSettings(db)
            ' With no EndDate every movement counts, the March 1 receipt included. NAIL is 10 - 4
            ' + 7 = 13, worth 100 - 40 + 70 = 130, and BOLT is 3, worth 30, without its
            ' pre-reserved issue.
            Dim current = db.Add("DPInventoryB", "Documents=1")
            Dim today = db.Add("DPInventoryB", "EndDate=" & Date.Today.ToString("yyyy-MM-dd"), "Documents=1")
            For Each report In {current, today}
                db.Run("DPInventoryB", "exec", "MakeReport", "ID=" & report)
            Next
            Dim quantities = "SELECT group_concat(IDGRArticle || ':' || CAST(Quantity AS INTEGER) || '/' || CAST(AmountBase AS INTEGER), ' ') FROM (SELECT * FROM DPInventoryBRow WHERE IDDPInventoryB=@p0 ORDER BY IDGRArticle)"
            Assert.Equal("1:13/130 2:3/30", db.Text(quantities, current))
            ' A report dated today must give the same figures as the one with no date.
            Assert.Equal(db.Text(quantities, today), db.Text(quantities, current))
        End Using
    End Sub

    <Fact>
    Public Sub SwitchBaseRefFieldsAfterUpdateAndUpdateTableStruc()
        Using db As New TestDb
            ' These ID lists are what AfterUpdate turns into code lists below.
            Dim report = MakeSettings(db, "GRArticleIDs=1,2", "DRStoreIDs=1")
            db.Run("DPInventoryB", "exec", "MakeReport", "ID=" & report)
            ' Doubling AmountRef makes it differ from AmountBase, so each switch shows in Amount.
            db.Sql("UPDATE DPInventoryBRow SET AmountRef=AmountBase*2")
            ' CurrencyMode=R copies the reference-currency amounts into Amount; without it, the
            ' base amounts are copied back.
            db.Run("DPInventoryB", "exec", "SwitchBaseRefFields", "ID=" & report, "CurrencyMode=R")
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DPInventoryBRow WHERE Amount<>AmountRef"))
            db.Run("DPInventoryB", "exec", "SwitchBaseRefFields", "ID=" & report)
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DPInventoryBRow WHERE Amount<>AmountBase"))

            ' AfterUpdate turns the ID lists 1,2 and 1 into the codes NAIL,BOLT and MAIN.
            Assert.Contains("ReturnID=" & report, db.Run("DPInventoryB", "exec", "AfterUpdate", "ID=" & report))
            Assert.Equal("NAIL,BOLT|MAIN", db.Text("SELECT ArticleCodes || '|' || StoreCodes FROM DPInventoryB WHERE ID=@p0", report))

            db.Sql("DROP TABLE DPInventoryB")
            ' UpdateTableStruc recreates the dropped table, and sqlite_master holds its name in
            ' upper case.
            db.Run("DPInventoryB", "exec", "UpdateTableStruc")
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name='DPINVENTORYB'"))
        End Using
    End Sub

    <Fact>
    Public Sub RowsAndLotsListAddAndDeleteThroughTheStart()
        Using db As New TestDb
            ' The row and lot are added directly, without making a report, and list prints field
            ' names in upper case.
            Dim row = db.Add("DPInventoryBRow", "IDDPInventoryB=1", "IDGRArticle=1", "Quantity=4")
            Dim lot = db.Add("DPInventoryBSeries", "IDDPInventoryBRow=" & row, "SerialNo=L9", "Quantity=4")
            Assert.Contains("QUANTITY=4", db.Run("DPInventoryBRow", "list"))
            Assert.Contains("SERIALNO=L9", db.Run("DPInventoryBSeries", "list"))
            ' The lot is deleted before the row it hangs on.
            Assert.Contains("deleted", db.Run("DPInventoryBSeries", "delete", CStr(lot)))
            Assert.Contains("deleted", db.Run("DPInventoryBRow", "delete", CStr(row)))
            Assert.Equal(0D, db.Number("SELECT (SELECT COUNT(*) FROM DPInventoryBRow) + (SELECT COUNT(*) FROM DPInventoryBSeries)"))
        End Using
    End Sub

End Class

''' <summary>The cost revaluation report: DPRevaluation with DPRevaluationRow, and its correction of
''' the period's issues.</summary>
Public Class RevaluationTests

    ''' <summary>NAIL into MAIN: 10 for 100 (Jan 5), 10 for 200 (Feb 5); consignment 3 issues 5 at the
    ''' old cost 50 (Feb 10). Returns the revaluation of February.</summary>
    Private Shared Function Revaluation(ByVal db As TestDb, ByVal ParamArray settings() As String) As Long
        db.SeedArticlesAndStores()
        ' There are two receipts in MAIN and one consignment issue inside February.
        db.Sql("INSERT INTO GDocument (ID, DocName, RefType, DocDate) VALUES (1, 'PDReceiptD', 'PDReceiptD', '2026-01-05'), (2, 'PDReceiptD', 'PDReceiptD', '2026-02-05'), (3, 'SDConsignmD', 'SDConsignmD', '2026-02-10')")
        ' Each row's Cost is the row total: 10 for 100, then 10 for 200, and the issue of 5 is
        ' booked at 50.
        db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDReceiverStore, IDSenderStore, BaseQuantity, Cost, Amount, AmountBase, ArticleType, DealState, DocDate) VALUES " &
               "(1, 1, 1, NULL, 10, 100, 100, 100, 'G', '', '2026-01-05'), (2, 1, 1, NULL, 10, 200, 200, 200, 'G', '', '2026-02-05'), (3, 1, NULL, 1, 5, 50, 100, 100, 'G', '', '2026-02-10')")
        ' Extra field settings are appended to the Add arguments, so tests can set fields such as
        ' CurrencyMode on the report.
        Return db.Add({"DPRevaluation", "BeginDate=2026-02-01", "EndDate=2026-02-28"}.Concat(settings).ToArray())
    End Function

    Private Shared Function Row(ByVal db As TestDb, ByVal report As Long) As String
        ' Each report row is written as store:opening+in-out, followed by its cost and amount. The
        ' store shows as '-' when IDDRStore is NULL, which happens when cost is not counted by
        ' store.
        Return db.Text("SELECT group_concat(IFNULL(IDDRStore, '-') || ':' || CAST(IQuantity AS INTEGER) || '+' || CAST(InQuantity AS INTEGER) || '-' || CAST(OutQuantity AS INTEGER) || ' cost ' || ROUND(Cost, 2) || ' amount ' || ROUND(Amount, 2), ' ') FROM DPRevaluationRow WHERE IDDPRevaluation=@p0", report)
    End Function

    <Fact>
    Public Sub MakeReportGivesTheWeightedAverageCostAndReplacesItsRows()
        Using db As New TestDb
            Dim report = Revaluation(db)
            ' A balance snapshot counts only from the fixed date on; without one the movements give the opening.
            db.Sql("INSERT INTO DBalanceStore (DocDate, DebitQFlow, DebitFlowBase, IDDRStore, IDGRArticle) VALUES ('2026-01-19', 10, 100, 1, 1)")
            Assert.Contains("ReturnID=" & report, db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report))
            ' (100 + 200) / 20 = 15; 15 left at 15 against a book value of 300 - 50.
            Assert.Equal("-:10+10-5 cost 15.0 amount -25.0", Row(db, report))
            ' Running MakeReport again replaces its rows instead of adding to them, and its
            ' tmpRevaluation tables are dropped afterwards.
            db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report)
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DPRevaluationRow"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpRevaluation%'"))
        End Using
    End Sub

    <Fact>
    Public Sub CostByStoreAndTheOpeningFromTheFixedDate()
        Using db As New TestDb
            Dim report = Revaluation(db)
            ' Counting cost by store fills IDDRStore. DateFixed is stored as an OLE Automation
            ' date.
            db.SetOption("CostCounting", "CostByStore", 1)
            db.SetOption("DateFixed", "Store", #1/1/2026#.ToOADate())
            ' The snapshot is dated before the fixed date, so it gives an opening of 10, and the
            ' January receipt adds 10 more, for 20.
            db.Sql("INSERT INTO DBalanceStore (DocDate, DebitQFlow, DebitFlowBase, IDDRStore, IDGRArticle) VALUES ('2025-12-31', 10, 100, 1, 1)")
            db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report)
            ' (100 + 100 + 200) / 30 = 13.33. The 25 left at that cost is 333.33, against a book
            ' value of 400 - 50 = 350, so the amount is -16.67.
            Assert.Equal("1:20+10-5 cost 13.33 amount -16.67", Row(db, report))
        End Using
    End Sub

    <Fact>
    Public Sub MakeReportRefusesAMissingOrInvertedPeriodAndCertifiedDocuments()
        Using db As New TestDb
            Revaluation(db)
            ' The three cases cover a missing begin date, a missing end date and an end date
            ' before the begin date; each is reported through MsgBox.
            Dim cases = {({"EndDate=2026-02-28"}, "Err_DocDateMissing"), ({"BeginDate=2026-02-01"}, "EndDate Err_MustHaveaValue"),
                         ({"BeginDate=2026-02-28", "EndDate=2026-02-01"}, "Err_DocDateOutOfRange")}
            For Each c In cases
                Dim report = db.Add({"DPRevaluation"}.Concat(c.Item1).ToArray())
                Assert.Contains("[MsgBox] " & c.Item2, db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report))
            Next
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=3")
            ' A certified document inside the period blocks the report, and the zero count shows
            ' no rows were written for any of the refused runs.
            Assert.Contains("[MsgBox] Err_ExistsCertifiedDoc", db.Run("DPRevaluation", "exec", "MakeReport", "ID=1"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DPRevaluationRow"))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectDocumentsWritesTheRevaluedCostLogsItAndDropsTheBookings()
        Using db As New TestDb
            Dim report = Revaluation(db)
            db.SetOption("Audit", "Document.SDConsignmD", 4)
            db.SetOption("GDocument", "EnterDocument", 1)
            ' BTBooking 1 and its row belong to the issue (doc 3), and BTBooking 2 belongs to a
            ' receipt (doc 1). Doc 3 has one uncertified and one certified BBooking.
            db.Sql("INSERT INTO BTBooking (ID, IDDoc) VALUES (1, 3), (2, 1)")
            db.Sql("INSERT INTO BTBookingRow (IDBTBooking) VALUES (1), (2)")
            db.Sql("INSERT INTO BBooking (IDDoc, IsCertified) VALUES (3, 0), (3, 1)")
            db.Sql("UPDATE GDocument SET BookState='B'")
            db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report)
            Dim output = db.Run("DPRevaluation", "exec", "CorrectDocuments", "ID=" & report)
            ' The issue is rewritten to 5 at the average 15, which is 75, while the receipt row
            ' keeps its 100.
            Assert.Equal(75D, db.Number("SELECT Cost FROM DDStoreDRow WHERE IDDoc=3"))
            Assert.Equal(100D, db.Number("SELECT Cost FROM DDStoreDRow WHERE IDDoc=1"))
            Assert.Contains("COST: 50 -> 75", db.Text("SELECT Description FROM SAFLog WHERE SAFType='SDConsignmD' AND RecID=3"))
            ' Doc 3's BTBooking and its row are gone while doc 1's stay, and the certified
            ' BBooking remains.
            Assert.Equal("1|1|1", db.Text("SELECT (SELECT COUNT(*) FROM BTBooking) || '|' || (SELECT COUNT(*) FROM BTBookingRow) || '|' || (SELECT COUNT(*) FROM BBooking WHERE IsCertified=1)"))
            ' Only the corrected document loses its BookState. Because EnterDocument is on, it is
            ' then entered again, filtered to ID 3 alone.
            Assert.Equal("B|", db.Text("SELECT group_concat(BookState, '|') FROM (SELECT BookState FROM GDocument WHERE ID IN (1, 3) ORDER BY ID)"))
            Assert.Contains("[GDocument] EnterDocuments Filter=ID in(3)", output)
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpReplaceOutCost%'"))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectDocumentsPutsTheRoundingOnTheLastRowAndTotalsEachExpenseOnce()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, DocDate) VALUES (1, 'PDReceiptD', 'PDReceiptD', '2026-01-05'), (2, 'SDExpenseD', 'SDConsignmD', '2026-02-10')")
            db.Sql("INSERT INTO GDTax (IDGDocument, Amount) VALUES (2, 18)")
            ' Each article comes in as 3 units at a total of 10.
            db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDReceiverStore, BaseQuantity, Cost, ArticleType, DealState, DocDate) VALUES (1, 1, 1, 3, 10, 'G', '', '2026-01-05'), (1, 2, 1, 3, 10, 'G', '', '2026-01-05')")
            ' Both articles leave in three rows of 1 (amount 5, base 4): 10 / 3 each.
            For Each article In {1, 1, 1, 2, 2, 2}
                db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, Cost, Amount, AmountBase, ArticleType, DealState, DocDate) VALUES (2, @p0, 1, 1, 3, 5, 4, 'G', '', '2026-02-10')", article)
            Next
            Dim report = db.Add("DPRevaluation", "BeginDate=2026-02-01", "EndDate=2026-02-28")
            ' Each issued unit is revalued at 10 / 3 = 3.333.
            db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report)
            db.Run("DPRevaluation", "exec", "CorrectDocuments", "ID=" & report)
            ' Rounded rows give 3.33 and 3.33, and the last row takes the remainder, 3.34, so each
            ' article's three rows sum to 10. The last row's AmountBase also changes from 4 to
            ' 4.01.
            Assert.Equal("3.33 3.33 3.34|4.01 3.33 3.33 3.34|4.01", db.Text("SELECT group_concat(Cost || IIF(AmountBase<>4, '|' || AmountBase, ''), ' ') FROM (SELECT * FROM DDStoreDRow WHERE IDDoc=2 ORDER BY ID)"))
            ' The header total and the tax amount both become 20, the sum of the two articles'
            ' revalued costs, even though the document has six rows.
            Assert.Equal("20.0|20.0", db.Text("SELECT TotalAmount || '|' || (SELECT Amount FROM GDTax) FROM GDocument WHERE ID=2"))
        End Using
    End Sub

    <Fact>
    Public Sub SwitchBaseRefFieldsShowsTheRefCostsAndCorrectDocumentsRefusesThemOrAMissingReport()
        Using db As New TestDb
            Dim report = Revaluation(db, "CurrencyMode=R")
            db.Run("DPRevaluation", "exec", "MakeReport", "ID=" & report)
            ' CostRef is doubled so that the switch can be seen: 15 becomes 30.
            db.Sql("UPDATE DPRevaluationRow SET CostRef=Cost*2")
            db.Run("DPRevaluation", "exec", "SwitchBaseRefFields", "ID=" & report, "CurrencyMode=R")
            Assert.Equal(30D, db.Number("SELECT Cost FROM DPRevaluationRow"))
            ' CorrectDocuments refuses a report in CurrencyMode R, and the issue keeps its old
            ' cost of 50.
            Assert.Contains("[MsgBox] Err_CurrencyMode", db.Run("DPRevaluation", "exec", "CorrectDocuments", "ID=" & report))
            Assert.Equal(50D, db.Number("SELECT Cost FROM DDStoreDRow WHERE IDDoc=3"))
            ' For a report ID that does not exist, the output gives Err_CreateDoc and the cost
            ' replacement step does not run.
            Dim missing = db.Run("DPRevaluation", "exec", "CorrectDocuments", "ID=99")
            Assert.Contains("[MsgBox] Err_CreateDoc", missing)
            Assert.DoesNotContain("Replace OutCost", missing)
        End Using
    End Sub

    <Fact>
    Public Sub RowsListAddAndDelete()
        Using db As New TestDb
            Dim report = Revaluation(db)
            ' A row added by hand is listed for its report and deleted by its own ID, leaving no
            ' rows.
            Dim row = db.Add("DPRevaluationRow", "IDDPRevaluation=" & report, "IDGRArticle=2", "Cost=4")
            Assert.Contains("COST=4", db.Run("DPRevaluationRow", "list", "IDDPRevaluation=" & report))
            Assert.Contains("deleted: " & row, db.Run("DPRevaluationRow", "delete", CStr(row)))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DPRevaluationRow"))
        End Using
    End Sub
End Class

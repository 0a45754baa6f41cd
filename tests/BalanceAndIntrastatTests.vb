''' <summary>Balance snapshots (DBalanceStore) and the Intrastat report (DPIntrastat).</summary>
Public Class BalanceAndIntrastatTests

    ''' <summary>
    ''' Seeds five stock flows. Article 1 gets 10 into store 1 on Mar 1, then 4 moves to store 2 on
    ''' Mar 5, and a further 7 comes in on Mar 12. A transfer of 1 carries DealState 'P', and
    ''' article 2 has type 'S'. The counts asserted below show that neither of those two rows
    ''' reaches the snapshots.
    ''' </summary>
    Private Shared Sub SeedFlows(ByVal db As TestDb)
        db.Sql("INSERT INTO DDStoreDRow (IDGRArticle, IDReceiverStore, IDSenderStore, BaseQuantity, ArticleType, DealState, DocDate) VALUES " &
               "(1, 1, NULL, 10, 'G', '', '2026-03-01'), (1, 2, 1, 4, 'G', '', '2026-03-05'), (1, 2, 1, 1, 'G', 'P', '2026-03-05'), " &
               "(2, 1, NULL, 5, 'S', '', '2026-03-01'), (1, 1, NULL, 7, 'G', '', '2026-03-12')")
    End Sub

    <Fact>
    Public Sub ComputeBalanceSnapshotsTheFlowsUpToTheDayBefore()
        Using db As New TestDb
            SeedFlows(db)
            ' A snapshot requested for Mar 10 is dated the day before, Mar 9, so it takes in flows
            ' up to and including Mar 9.
            Assert.Contains("Date=2026-03-09", db.Run("DBalanceStore", "exec", "ComputeBalance", "Date=2026-03-10"))
            ' Running the same date a second time must still leave two rows, so a recompute
            ' replaces the snapshot instead of adding to it.
            db.Run("DBalanceStore", "exec", "ComputeBalance", "Date=2026-03-10")
            ' There are two rows, store 1 and store 2 for article 1. The 'S' article and the 'P'
            ' transfer give no row and add nothing; with the 'P' transfer the credit would read 5.
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DBalanceStore"))
            Assert.Equal(10D, db.Number("SELECT DebitQFlow FROM DBalanceStore WHERE IDDRStore=1 AND IDGRArticle=1"))
            Assert.Equal(4D, db.Number("SELECT CreditQFlow FROM DBalanceStore WHERE IDDRStore=1 AND IDGRArticle=1"))
            Assert.Equal(4D, db.Number("SELECT DebitQFlow FROM DBalanceStore WHERE IDDRStore=2"))

            ' The Mar 14 row holds only the 7 received on Mar 12, so each snapshot carries the
            ' flows since the previous one rather than a running total.
            db.Run("DBalanceStore", "exec", "ComputeBalance", "Date=2026-03-15")
            Assert.Equal(7D, db.Number("SELECT DebitQFlow FROM DBalanceStore WHERE DocDate='2026-03-14'"))
            ' No work table named tmpBalanceStore may outlive the computation.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpBalanceStore%'"))

            Assert.Contains("result: 2026-03-14", db.Run("DBalanceStore", "exec", "GetLastDate"))
            ' The balance as of Mar 10 is 10 in minus 4 out, which gives 6.
            Assert.Contains("Balance=6", db.Run("DBalanceStore", "exec", "GetBalance", "IDDRStore=1", "IDGRArticle=1", "Date=2026-03-10"))
            ' Without a date every flow counts: 10 - 4 + 7 = 13.
            Assert.Contains("Balance=13", db.Run("DBalanceStore", "exec", "GetBalance", "IDDRStore=1", "IDGRArticle=1"))
        End Using
    End Sub

    <Fact>
    Public Sub IntrastatFillsThePeriodAndRefusesOneOutOfRange()
        Using db As New TestDb
            ' From the date alone, add derives year, month and the first and last day of that
            ' month; for February 2026 the last day is the 28th.
            Dim id = db.Add("DPIntrastat", "DocDate=2026-02-14")
            Assert.Equal("2026|2|2026-02-01|2026-02-28", db.Text("SELECT YearNum || '|' || MonthNum || '|' || BeginDate || '|' || EndDate FROM DPIntrastat WHERE ID=@p0", id))
            ' A year of 1800, or a month of 13 on the next line, is refused before anything is
            ' saved, as the count of one row shows.
            Assert.Contains("error: Err_IncorrectPeriod", db.Run("DPIntrastat", "add", "DocDate=2026-02-14", "YearNum=1800"))
            Assert.Contains("error: Err_IncorrectPeriod", db.Run("DPIntrastat", "add", "DocDate=2026-02-14", "MonthNum=13"))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DPIntrastat"))
        End Using
    End Sub

End Class

''' <summary>The stock forecast: DPSRPrediction with DPSRPredictionRow.</summary>
Public Class StockForecastTests

    ''' <summary>NAIL: 10 into MAIN (Jan 5); in February 3 out, 2 pre-reserved out, 1 reserved out, a
    ''' purchase order of 4 and a sales order of 6. BOLT: 5 into SHOP (Feb 5), in category 5 "Iron".
    ''' Returns the forecast of February.</summary>
    Private Shared Function Prediction(ByVal db As TestDb, ByVal ParamArray settings() As String) As Long
        db.SeedArticlesAndStores()
        ' Category 5, Iron, holds only BOLT, and the category filters below select on it.
        db.Sql("INSERT INTO GRArticleCat (ID, Category) VALUES (5, 'Iron')")
        db.Sql("INSERT INTO GRArticleCatRel (IDGRArticle, IDGRArticleCat) VALUES (2, 5)")
        ' The headers are a receipt before the period, a February consignment, a purchase order
        ' and a sales order.
        db.Sql("INSERT INTO GDocument (ID, DocName, RefType, DocDate) VALUES (1, 'PDReceiptD', 'PDReceiptD', '2026-01-05'), (2, 'SDConsignmD', 'SDConsignmD', '2026-02-10'), (3, 'PDOrder', 'PDOrder', '2026-02-01'), (4, 'SDOrder', 'SDOrder', '2026-02-02')")
        ' Opening stock is NAIL's 10 received on January 5, before the period. In February, BOLT's
        ' 5 go into SHOP, and NAIL is issued 3 as ordinary, 2 as pre-reserved (P) and 1 as
        ' reserved (R).
        db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDReceiverStore, IDSenderStore, BaseQuantity, ArticleType, DealState, DocDate) VALUES " &
               "(1, 1, 1, NULL, 10, 'G', '', '2026-01-05'), (1, 2, 2, NULL, 5, 'G', '', '2026-02-05'), (2, 1, NULL, 1, 3, 'G', '', '2026-02-10'), " &
               "(2, 1, NULL, 1, 2, 'G', 'P', '2026-02-11'), (2, 1, NULL, 1, 1, 'G', 'R', '2026-02-12')")
        ' This is an open purchase order of 4 NAIL for MAIN, due February 20, and it counts only
        ' with CountOrders.
        db.Sql("INSERT INTO PDOrderRow (IDDoc, IDGRArticle, IDDRStore, BaseQuantity, ArticleType, DeliveryDate) VALUES (3, 1, 1, 4, 'G', '2026-02-20')")
        ' This is a sales order of 6 NAIL for MAIN with BookedOrder 0, and it also counts only
        ' with CountOrders.
        db.Sql("INSERT INTO SDOrderRow (IDDoc, IDGRArticle, IDDRStore, BaseQuantity, ArticleType, BookedOrder, DeliveryDate) VALUES (4, 1, 1, 6, 'G', 0, '2026-02-21')")
        ' Extra settings follow the February period and can add filters or flags.
        Return db.Add({"DPSRPrediction", "DocBegDate=2026-02-01", "DocEndDate=2026-02-28"}.Concat(settings).ToArray())
    End Function

    ''' <summary>Per row: article/store opening in-out pre-reserved(in-out) reserved = final.</summary>
    Private Shared Function Rows(ByVal db As TestDb, ByVal forecast As Long) As String
        ' Writes one entry per row in article order: article/store (a dash when there is no
        ' store), opening + in - out, pre-reserved in - out, reserved out, and the final balance.
        Return db.Text("SELECT group_concat(r, ' ') FROM (SELECT CAST(IDGRArticle AS INTEGER) || '/' || IFNULL(CAST(IDDRStore AS INTEGER), '-') || ' ' || CAST(QIBalance AS INTEGER) || '+' || CAST(InQuantity AS INTEGER) || '-' || CAST(OutQuantity AS INTEGER) || ' p' || CAST(PInQuantity AS INTEGER) || '-' || CAST(POutQuantity AS INTEGER) || ' r' || CAST(ROutQuantity AS INTEGER) || ' =' || CAST(QFBalance AS INTEGER) AS r FROM DPSRPredictionRow WHERE IDDPSRPrediction=@p0 ORDER BY IDGRArticle)", forecast)
    End Function

    <Fact>
    Public Sub MakeReportGivesBalancesReservationsAndOpenOrdersAndReplacesItsRows()
        Using db As New TestDb
            ' CountOrders=1 brings the purchase order into PInQuantity and the sales order into
            ' POutQuantity.
            Dim forecast = Prediction(db, "CountOrders=1")
            Assert.Contains("ReturnID=" & forecast, db.Run("DPSRPrediction", "exec", "MakeReport", "ID=" & forecast))
            ' NAIL: 10 - 3 + 4 ordered - (2 pre-reserved + 6 ordered) - 1 reserved = 2.
            Assert.Equal("1/- 10+0-3 p4-8 r1 =2 2/- 0+5-0 p0-0 r0 =5", Rows(db, forecast))
            ' A second run must replace the rows, leaving 2, and drop its tmpSRPrediction tables.
            db.Run("DPSRPrediction", "exec", "MakeReport", "ID=" & forecast)
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DPSRPredictionRow"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpSRPrediction%'"))
        End Using
    End Sub

    <Fact>
    Public Sub FiltersNarrowTheRowsAndStoresSplitThem()
        Using db As New TestDb
            ' BOLT is in both listed categories and still counts once.
            Dim forecast = Prediction(db, "GRArticleCatIDs=5,6", "CountStores=1")
            ' BOLT joins category 6 after the forecast was added but before it runs.
            db.Sql("INSERT INTO GRArticleCatRel (IDGRArticle, IDGRArticleCat) VALUES (2, 6)")
            db.Run("DPSRPrediction", "exec", "MakeReport", "ID=" & forecast)
            ' Only BOLT is in the categories, and CountStores=1 splits the rows by store, giving
            ' SHOP, store 2.
            Assert.Equal("2/2 0+5-0 p0-0 r0 =5", Rows(db, forecast))
            ' No period: everything is movement; without CountOrders no order counts.
            Dim store = db.Add("DPSRPrediction", "DRStoreIDs=1", "CountStores=1")
            db.Run("DPSRPrediction", "exec", "MakeReport", "ID=" & store)
            ' NAIL in MAIN is 10 in - 3 out - 2 pre-reserved - 1 reserved = 4. BOLT lies in SHOP,
            ' so the store filter drops it.
            Assert.Equal("1/1 0+10-3 p0-2 r1 =4", Rows(db, store))
            ' An article category name with a company category name: BOLT is Iron and from a LOCAL company.
            db.Sql("INSERT INTO GRCompanyCat (ID, Category) VALUES (7, 'LOCAL')")
            db.Sql("INSERT INTO GRCompanyCatRel (IDGRCompany, IDGRCompanyCat) VALUES (3, 7)")
            ' Every article now has company 3, so the company category alone keeps both and Iron
            ' alone picks BOLT.
            db.Sql("UPDATE GRArticle SET IDGRCompany=3")
            Dim named = db.Add("DPSRPrediction", "DocBegDate=2026-02-01", "DocEndDate=2026-02-28", "GRArticleCtgr=Iron", "ArtCompanyCtgr=LOCAL")
            db.Run("DPSRPrediction", "exec", "MakeReport", "ID=" & named)
            ' Only BOLT matches both names, and without CountStores its store is '-'.
            Assert.Equal("2/- 0+5-0 p0-0 r0 =5", Rows(db, named))
        End Using
    End Sub

    <Fact>
    Public Sub MakeReportStopsWhenTheUserCancels()
        Using db As New TestDb
            Dim forecast = Prediction(db)
            ' Cancel=1 stops MakeReport, which answers Cancelled=True and writes no rows.
            Assert.Contains("Cancelled=True", db.Run("DPSRPrediction", "exec", "MakeReport", "ID=" & forecast, "Cancel=1"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DPSRPredictionRow"))
        End Using
    End Sub

    <Fact>
    Public Sub AddRefusesATooLongCategoryAndAfterUpdateFillsTheCodes()
        Using db As New TestDb
            Dim forecast = Prediction(db, "GRArticleIDs=1,2", "DRStoreIDs=2")
            ' A 128-character category is too long for GRARTICLECTGR, and the add fails with
            ' Err_ValueTooLong.
            Assert.Contains("error: GRARTICLECTGR: Err_ValueTooLong", db.Run("DPSRPrediction", "add", "GRArticleCtgr=" & New String("x"c, 128)))
            ' AfterUpdate fills the code lists from the ID lists: 1,2 becomes NAIL,BOLT and store
            ' 2 becomes SHOP.
            Assert.Contains("ReturnID=" & forecast, db.Run("DPSRPrediction", "exec", "AfterUpdate", "ID=" & forecast))
            Assert.Equal("NAIL,BOLT|SHOP", db.Text("SELECT ArticleCodes || '|' || StoreCodes FROM DPSRPrediction WHERE ID=@p0", forecast))
        End Using
    End Sub

    <Fact>
    Public Sub RowsListAddAndDelete()
        Using db As New TestDb
            Dim forecast = Prediction(db)
            ' A forecast row can be added directly, without running MakeReport.
            Dim row = db.Add("DPSRPredictionRow", "IDDPSRPrediction=" & forecast, "IDGRArticle=2", "QFBalance=7")
            ' The list can be narrowed by the parent ID, and it prints field names in upper case.
            Assert.Contains("QFBALANCE=7", db.Run("DPSRPredictionRow", "list", "IDDPSRPrediction=" & forecast))
            ' The delete answer names the ID it removed.
            Assert.Contains("deleted: " & row, db.Run("DPSRPredictionRow", "delete", CStr(row)))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DPSRPredictionRow"))
        End Using
    End Sub
End Class

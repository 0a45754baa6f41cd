''' <summary>Lot reserves: DRStockReserve, DRStockReserveRel, DCurDRStockReserve.</summary>
Public Class LotReserveTests

    ''' <summary>A receipt row into SHOP (1), a row taking 3 out of SHOP (2), the lot L1 on the
    ''' receipt row and each row's use of it.</summary>
    Private Shared Function Lot(ByVal db As TestDb) As Long
        ' The two DDStoreDRow rows are added in order to this test's data, and the later Add calls
        ' refer to them as rows 1 and 2 by number.
        db.SeedArticlesAndStores()
        db.Add("DDStoreDRow", "IDGRArticle=1", "IDReceiverStore=2", "BaseQuantity=5")
        db.Add("DDStoreDRow", "IDGRArticle=1", "IDSenderStore=2", "BaseQuantity=3")
        ' The lot belongs to receipt row 1 and store 2, with the full 5 that came in.
        Dim id = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=5", "IDDDStoreDRow=1", "IDDRStore=2", "IDGRArticle=1")
        db.Add("DRStockReserveRel", "IDDRStockReserve=" & id, "IDDDStoreDRow=1", "Quantity=5")
        ' The Rel rows record each row's use of the lot: 5 in on the receipt and 3 out on the
        ' issue.
        db.Add("DRStockReserveRel", "IDDRStockReserve=" & id, "IDDDStoreDRow=2", "Quantity=3")
        Return id
    End Function

    <Fact>
    Public Sub AddSavesALotWithADXCodeAndReportsTheOutcome()
        Using db As New TestDb
            Dim id = Lot(db)
            Assert.NotEqual("", db.Text("SELECT DXCODE FROM DRStockReserve WHERE ID=@p0", id))
            Assert.Equal("L1", db.Text("SELECT SERIALNO FROM DRStockReserve WHERE ID=@p0", id))
        End Using
    End Sub

    <Fact>
    Public Sub LotCheckRefusesAQuantityBelowWhatOtherRowsTook()
        Using db As New TestDb
            Dim id = Lot(db)
            ' Lowering the lot to 2 is refused because row 2 already took 3, and the stored
            ' quantity stays at 5.
            Assert.Contains("error: Err_PassivePartialQuantity", db.Run("DRStockReserve", "edit", CStr(id), "Quantity=2"))
            Assert.Equal(5D, db.Number("SELECT QUANTITY FROM DRStockReserve WHERE ID=@p0", id))
            ' A quantity of 3 equals what was taken, so it passes the check.
            Assert.Contains("QUANTITY=3", db.Run("DRStockReserve", "edit", CStr(id), "Quantity=3"))
            db.SetOption("SDConsignmD", "CheckLotReserve", 0)
            ' With CheckLotReserve at 0 the check is off, and 1 is accepted even though 3 were
            ' taken.
            Assert.Contains("QUANTITY=1", db.Run("DRStockReserve", "edit", CStr(id), "Quantity=1"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedWhileAnotherRowUsesTheLot()
        Using db As New TestDb
            Dim id = Lot(db)
            ' Delete is refused while Rel rows point at the lot; after they are cleared by direct
            ' SQL, the same delete goes through.
            Assert.Contains("error: Err_DeleteSeries", db.Run("DRStockReserve", "delete", CStr(id)))
            db.Sql("DELETE FROM DRStockReserveRel")
            Assert.Contains("deleted", db.Run("DRStockReserve", "delete", CStr(id)))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DRStockReserve"))
        End Using
    End Sub

    <Fact>
    Public Sub ReductSOAmountSumsTheUnsentOrderRowsAfterTheFixDate()
        Using db As New TestDb
            Dim id = Lot(db)
            ' Unit relation is the factor applied to an order row's quantity: unit 1 counts 10 and
            ' unit 2 counts 1.
            db.Sql("INSERT INTO Unit (ID, relation) VALUES (1, 10), (2, 1)")
            ' The Stockres row shares the lot's ID, and its fix_date is the cut-off for which
            ' order rows count.
            db.Sql("INSERT INTO Stockres (ID, fix_date) VALUES (@p0, '2026-01-01')", id)
            ' Counted: 2 in unit 1 (20) and 3 in unit 2 (3), giving 23. Skipped: the sent row, the
            ' row dated before fix_date, and the row for article 2.
            db.Sql("INSERT INTO Goods_SO (IDArticle, IDUnit, TS, quantity, sent) VALUES " &
                   "(1, 1, '2026-02-01', 2, 0), (1, 2, '2026-02-01', 3, 0), (1, 1, '2026-02-01', 5, 1), (1, 1, '2025-12-01', 7, 0), (2, 1, '2026-02-01', 9, 0)")
            db.Run("DRStockReserve", "exec", "reduct_SO_amount", "ID=" & id)
            Assert.Equal(23D, db.Number("SELECT SO_AMOUNT FROM DRStockReserve WHERE ID=@p0", id))
        End Using
    End Sub

    <Fact>
    Public Sub RelIsRefusedWhenTheLotBalanceGoesBelowZero()
        Using db As New TestDb
            Dim id = Lot(db)
            ' 5 came into SHOP and 3 left: 3 more would leave -1, 2 more leave 0.
            Assert.Contains("error: (L1) Err_PassivePartialQuantity", db.Run("DRStockReserveRel", "add", "IDDRStockReserve=" & id, "IDDDStoreDRow=2", "Quantity=3"))
            ' The refused add saved nothing, so the two Rel rows from Lot are still the only ones.
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DRStockReserveRel"))
            db.Add("DRStockReserveRel", "IDDRStockReserve=" & id, "IDDDStoreDRow=2", "Quantity=2")
            ' The SHOP balance works out as 5 in, less 3 out, less 2 more, which is 0; zero is
            ' allowed, only a negative balance is refused.
            Assert.Equal(0D, db.Number("SELECT Quantity FROM DCurDRStockReserve WHERE IDDRStore=2"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRebuildsTheBalanceOnOldStructures()
        Using db As New TestDb
            ' The balance table is dropped so that UpdateTableStruc has to build it again.
            db.Sql("DROP TABLE DCurDRStockReserve")
            db.SeedStock(1, 1, 4)
            db.SetOption("Database", "LastStrucChange", 40000)
            ' With LastStrucChange at 40000, the view is rebuilt but the balance rebuild step does
            ' not appear in the output.
            Assert.DoesNotContain("Update_DCurBalance", db.Run("DCurDRStockReserve", "exec", "UpdateTableStruc", "Action=Update_View"))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name='DCURDRSTOCKRESERVE'"))

            ' The option is changed here by direct SQL on SAFOption, not through SetOption.
            db.Sql("UPDATE SAFOption SET OptValue='38000' WHERE Name='LastStrucChange'")
            ' With the older value 38000 the balance rebuild runs, and the 4 passed to SeedStock
            ' shows up as the Quantity in DCurBalanceStore.
            Assert.Contains("Update_DCurBalance", db.Run("DCurDRStockReserve", "exec", "UpdateTableStruc", "Action=Update_View"))
            Assert.Equal(4D, db.Number("SELECT Quantity FROM DCurBalanceStore"))
        End Using
    End Sub

End Class

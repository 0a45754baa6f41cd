''' <summary>Stock movement documents: DDMovement with its DDStoreDRow rows.</summary>
Public Class StockMovementTests

    ''' <summary>A movement of 5 NAIL and 3 BOLT from MAIN to SHOP; returns the document ID.</summary>
    Private Shared Function Movement(ByVal db As TestDb, Optional ByVal extra As String = "") As Long
        ' Extra fields are separated by spaces and go after the date and number;
        ' RemoveEmptyEntries makes the default empty string add nothing.
        Dim doc = db.Add({"DDMovement", "DocDate=2026-03-01", "DocNo=1"}.Concat(extra.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).ToArray())
        ' An Amount with three decimals, 10.126, lets the rounding to 10.13 be checked.
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDSenderStore=1", "IDReceiverStore=2", "Quantity=5", "BaseQuantity=5", "Amount=10.126", "ArticleType=G")
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=2", "IDSenderStore=1", "IDReceiverStore=2", "Quantity=3", "BaseQuantity=3", "Amount=4.5", "ArticleType=G")
        Return doc
    End Function

    <Fact>
    Public Sub DocumentIsSavedThroughDocUpdateAndRowsTakeItsIDDateAndOrder()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            Dim doc = Movement(db)
            ' Adding a DDMovement writes its header into GDocument with DocName set and a DocGUID
            ' filled in.
            Assert.Equal("DDMovement", db.Text("SELECT DocName FROM GDocument WHERE ID=@p0", doc))
            Assert.NotEqual("", db.Text("SELECT DocGUID FROM GDocument WHERE ID=@p0", doc))
            ' SortNo is handed out as 1, 2 in insert order.
            Assert.Equal("1,2", db.Text("SELECT group_concat(SortNo) FROM (SELECT SortNo FROM DDStoreDRow WHERE IDGDocument=@p0 ORDER BY ID)", doc))
            ' The rows take IDDoc and DocDate from their document, although they were added with
            ' IDGDocument only.
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDDoc=@p0 AND DocDate='2026-03-01'", doc))
            ' Amount is rounded to two decimals, so 10.126 gives 10.13.
            Assert.Equal(10.13D, db.Number("SELECT Amount FROM DDStoreDRow WHERE IDGRArticle=1"))
        End Using
    End Sub

    <Fact>
    Public Sub RowRulesRefuseMissingArticleQuantityOrStore()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            Dim doc = db.Add("DDMovement", "DocDate=2026-03-01")
            ' Each add lacks one required value: first the article, then any quantity or amount,
            ' then the sender store.
            Assert.Contains("error: Err_ArticleIDNeeded", db.Run("DDStoreDRow", "add", "IDGDocument=" & doc, "IDSenderStore=1", "IDReceiverStore=2", "BaseQuantity=1"))
            Assert.Contains("error: Err_AOrQValueNeeded", db.Run("DDStoreDRow", "add", "IDGDocument=" & doc, "IDGRArticle=1", "IDSenderStore=1", "IDReceiverStore=2"))
            Assert.Contains("error: DRStoreErr_MustHaveAValue", db.Run("DDStoreDRow", "add", "IDGDocument=" & doc, "IDGRArticle=1", "IDReceiverStore=2", "BaseQuantity=1"))
            ' None of the three refused rows was written.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow"))
        End Using
    End Sub

    <Fact>
    Public Sub MoveRowSwapsTheRowWithItsNeighbour()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            Dim doc = Movement(db)
            ' OB limits the move to this document's rows, and Up swaps row 2's SortNo with row
            ' 1's.
            db.Run("DDStoreDRow", "exec", "MoveRow", "OB=@DDStoreDRow:IDGDocument=" & doc, "ID=2", "Direction=Up")
            Assert.Equal("2,1", db.Text("SELECT group_concat(ID) FROM (SELECT ID FROM DDStoreDRow ORDER BY SortNo)"))
            ' Down swaps them back.
            db.Run("DDStoreDRow", "exec", "MoveRow", "OB=@DDStoreDRow:IDGDocument=" & doc, "ID=2", "Direction=Down")
            Assert.Equal("1,2", db.Text("SELECT group_concat(ID) FROM (SELECT ID FROM DDStoreDRow ORDER BY SortNo)"))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdatePreReservesOnShortageOnly()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            ' With both options set, a shortage ends in pre-reservation rather than an error, as
            ' the second document shows.
            db.SetOption("DDMovement", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            ' MAIN holds exactly the 5 NAIL and 3 BOLT that one movement takes.
            db.SeedStock(1, 1, 5) : db.SeedStock(2, 1, 3)
            Dim enough = Movement(db)
            Dim output = db.Run("DDMovement", "exec", "AfterUpdate", "ID=" & enough)
            ' The first movement finds enough stock, so there is no shortage message and its
            ' DealState stays empty.
            Assert.DoesNotContain("Mes_PassiveInStockBalance", output)
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", enough))

            ' These options give the document type and series taken when a movement becomes
            ' pre-reserved.
            db.SetOption("DDMovement.DDMovementP", "GRDocType", 7)
            db.SetOption("DDMovement.DDMovementP", "GRDocSeries", 8)
            ' The second, identical movement finds MAIN already emptied by the first.
            Dim doc = Movement(db)
            output = db.Run("DDMovement", "exec", "AfterUpdate", "ID=" & doc)
            Assert.Contains("Mes_PassiveInStockBalance", output)
            Assert.Contains("DRStore: MAIN", output)
            ' The header and both rows become P, and the header takes type 7 from the option.
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(7D, db.Number("SELECT IDGRDocType FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDDoc=@p0 AND DealState='P'", doc))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateRebuildsPackageRowsAndFinishesDeliveredOrders()
        Using db As New TestDb
            ' CRATE is the package article, priced 0.5 per unit.
            db.Sql("INSERT INTO GRArticle (ID, Code, Name, ArticleType, PackagePrice, TareMultiplier) VALUES (1, 'CRATE', 'Crate', 'G', 0.5, 0)")
            ' BEER is packed in article 1 with TareMultiplier 2.
            db.Sql("INSERT INTO GRArticle (ID, Code, Name, ArticleType, PackagePrice, IDPackageArticle, TareMultiplier) VALUES (2, 'BEER', 'Beer', 'G', 0, 1, 2)")
            db.Sql("INSERT INTO DRStore (ID, Code) VALUES (1, 'MAIN'), (2, 'SHOP')")
            Dim doc = db.Add("DDMovement", "DocDate=2026-03-01", "UsePackage=Y")
            ' Twelve BEER go out, and the row points at order row 1.
            db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=2", "IDSenderStore=1", "IDReceiverStore=2", "Quantity=12", "BaseQuantity=12", "ArticleType=G", "OrderRowID=1")
            ' Two DDOrder documents and one SDOrder are linked as previous documents of this
            ' movement.
            db.Sql("INSERT INTO GDocument (ID, DocName, DocState) VALUES (50, 'DDOrder', ''), (51, 'DDOrder', ''), (52, 'SDOrder', '')")
            db.Sql("INSERT INTO GDocRel (IDPrevDoc, IDNextDoc) VALUES (50, @p0), (51, @p0), (52, @p0)", doc)
            ' Order row 1 on document 50 asks for the 12 delivered here; row 2 on document 51 asks
            ' for 4, and no movement row points at it.
            db.Sql("INSERT INTO PDOrderRow (ID, IDDoc, BaseQuantity) VALUES (1, 50, 12), (2, 51, 4)")

            ' AfterUpdate runs twice, so the second run must rebuild the package row instead of
            ' adding another.
            db.Run("DDMovement", "exec", "AfterUpdate", "ID=" & doc)
            db.Run("DDMovement", "exec", "AfterUpdate", "ID=" & doc)

            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDGRArticle=1"))
            ' The package quantity is 12 x 2 = 24 and its amount 24 x 0.5 = 12.
            Assert.Equal(24D, db.Number("SELECT Quantity FROM DDStoreDRow WHERE IDGRArticle=1"))
            Assert.Equal(12D, db.Number("SELECT Amount FROM DDStoreDRow WHERE IDGRArticle=1"))
            ' Order 50 is fully delivered and marked F, while order 51 and the SDOrder keep an
            ' empty state.
            Assert.Equal("F", db.Text("SELECT DocState FROM DDOrder WHERE ID=50"))
            Assert.Equal("", db.Text("SELECT DocState FROM DDOrder WHERE ID=51"))
            Assert.Equal("", db.Text("SELECT DocState FROM GDocument WHERE ID=52"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeDealStateMovesToPAndBackUnlessStockGoesNegative()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            ' Type and series 1 are for ordinary movements, and 2 are for pre-reserved ones.
            db.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'MOV'), (2, 'MOVP')")
            db.Sql("INSERT INTO GRDocSeries (ID, Code) VALUES (1, 'S1'), (2, 'S2')")
            ' Sections ending in P, the move into P, get type and series 2; the way back gets 1.
            For Each section In {"DDMovement.DDMovementP", "DDMovementP.DDMovement"}
                db.SetOption(section, "GRDocType", If(section.EndsWith("P"), 2, 1))
                db.SetOption(section, "GRDocSeries", If(section.EndsWith("P"), 2, 1))
            Next
            db.SetOption("DDMovement", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            ' Audit level 4 for DDMovement makes the state change appear in SAFLog, checked below.
            db.SetOption("Audit", "Document.DDMovement", 4)
            db.SeedStock(1, 1, 5) : db.SeedStock(2, 1, 3)
            ' The document starts with type 1 and series 1 given as extra fields.
            Dim doc = Movement(db, "IDGRDocType=1 IDGRDocSeries=1")

            ' The first call switches the ordinary document to P.
            Dim output = db.Run("DDMovement", "exec", "ChangeDealState", "ID=" & doc)
            Assert.Contains("ReturnID=" & doc, output)
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(2D, db.Number("SELECT IDGRDocType FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDDoc=@p0 AND DealState='P'", doc))
            ' The log entry records the new state.
            Assert.Contains("-> ""P""", db.Text("SELECT Description FROM SAFLog WHERE RecID=@p0", doc))

            ' Another posted document takes the stock away: posting this one again would go negative.
            db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (998, 1, 1, 4, 'G', '')")
            ' This call would switch the document back out of P, but the shortage stops it and it
            ' stays P.
            output = db.Run("DDMovement", "exec", "ChangeDealState", "ID=" & doc)
            Assert.Contains("Mes_PassiveInStockBalance", output)
            Assert.Contains("NAIL", output)
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))

            db.Sql("DELETE FROM DDStoreDRow WHERE IDDoc=998")
            ' With the competing issue gone, the switch back succeeds and no row stays
            ' pre-reserved.
            db.Run("DDMovement", "exec", "ChangeDealState", "ID=" & doc)
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDDoc=@p0 AND DealState='P'", doc))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedWhenCertifiedOrStockWouldGoNegativeElseRemovesAll()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            Dim doc = Movement(db)
            ' Lot L1 hangs on this document's NAIL row in SHOP.
            Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=5", "IDDDStoreDRow=1", "IDDRStore=2", "IDGRArticle=1")

            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            ' A certified document is refused on delete.
            Assert.Contains("error: Err_DeleteCertifiedDoc", db.Run("DDMovement", "delete", CStr(doc)))
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=@p0", doc)

            ' Another document's row uses lot L1: the row refuses, and with it the document.
            db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 777, 1)", lot)
            Assert.Contains("error: Err_DeleteSeries", db.Run("DDMovement", "delete", CStr(doc)))
            db.Sql("DELETE FROM DRStockReserveRel WHERE IDDDStoreDRow=777")

            ' SHOP has already issued 4 of the 5 NAIL this document brought in.
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (998, 1, 2, 4, 'G', '')")
            Dim output = db.Run("DDMovement", "delete", CStr(doc))
            Assert.Contains("Mes_PassiveInStockBalance", output)
            Assert.Contains("NAIL", output)
            ' The refused delete keeps the document.
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM GDocument WHERE ID=@p0", doc))

            db.Sql("DELETE FROM DDStoreDRow WHERE IDDoc=998")
            ' Deleting removes the header, its rows and the lot that started on its row.
            Assert.Contains("deleted", db.Run("DDMovement", "delete", CStr(doc)))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocument"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DRStockReserve"))
        End Using
    End Sub

    <Fact>
    Public Sub RowDeleteRefusedForSharedReserveAndReceiptArticleFlagsCost()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            ' With these receipt options on, changing or deleting a receipt row flags articles, as
            ' checked below.
            db.SetOption("PDReceiptD", "CountCost", 1)
            db.SetOption("PDReceiptD", "FindLastCost", 1)
            Dim doc = db.Add("DDMovement", "DocDate=2026-03-01")
            ' This receipt row brings 5 NAIL into MAIN and belongs to no document.
            Dim receipt = db.Add("DDStoreDRow", "IDGRArticle=1", "IDReceiverStore=1", "BaseQuantity=5")
            ' The movement issues 2 NAIL from MAIN.
            Dim issue = db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDSenderStore=1", "IDReceiverStore=2", "BaseQuantity=2")
            ' Lot L1 starts on the receipt, and its relations record 5 in on the receipt and 2 out
            ' on the issue.
            Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=5", "IDDDStoreDRow=" & receipt, "IDDRStore=1", "IDGRArticle=1")
            db.Add("DRStockReserveRel", "IDDRStockReserve=" & lot, "IDDDStoreDRow=" & receipt, "Quantity=5")
            db.Add("DRStockReserveRel", "IDDRStockReserve=" & lot, "IDDDStoreDRow=" & issue, "Quantity=2")

            ' The receipt is refused while the issue still draws on its lot.
            Assert.Contains("error: Err_DeleteSeries", db.Run("DDStoreDRow", "delete", CStr(receipt)))
            Assert.Contains("deleted", db.Run("DDStoreDRow", "delete", CStr(issue)))
            ' Deleting the issue also removes its lot relation.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DRStockReserveRel WHERE IDDDStoreDRow=@p0", issue))

            ' Switching the receipt to BOLT flags NAIL, the article it left, with CountCost.
            db.Run("DDStoreDRow", "edit", CStr(receipt), "IDGRArticle=2")
            Assert.Equal(1D, db.Number("SELECT CountCost FROM GRArticle WHERE ID=1"))
            ' Deleting the receipt then flags BOLT with FindLastCost and removes the lot that
            ' started on it.
            Assert.Contains("deleted", db.Run("DDStoreDRow", "delete", CStr(receipt)))
            Assert.Equal(1D, db.Number("SELECT FindLastCost FROM GRArticle WHERE ID=2"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DRStockReserve"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucCreatesTheTables()
        Using db As New TestDb
            db.Sql("DROP TABLE DDStoreDRow")
            ' UpdateTableStruc recreates DDStoreDRow with a column named exactly SORTNO.
            db.Run("DDStoreDRow", "exec", "UpdateTableStruc")
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM pragma_table_info('DDStoreDRow') WHERE name='SORTNO'"))
            db.Sql("ALTER TABLE GDocument DROP COLUMN USEPACKAGE")
            ' DDMovement's UpdateTableStruc adds back the USEPACKAGE column of the shared
            ' GDocument table.
            db.Run("DDMovement", "exec", "UpdateTableStruc")
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM pragma_table_info('GDocument') WHERE name='USEPACKAGE'"))
        End Using
    End Sub

End Class

''' <summary>Production documents: DDProduction with its DDStoreDRow rows.</summary>
Public Class ProductionTests

    ''' <summary>Production of 3 BREAD (2) into MAIN from 5 FLOUR (1) taken out of MAIN.</summary>
    Private Shared Function Production(ByVal db As TestDb) As Long
        db.Sql("INSERT INTO GRArticle (ID, Code, ArticleType) VALUES (1, 'FLOUR', 'G'), (2, 'BREAD', 'P')")
        db.Sql("INSERT INTO DRStore (ID, Code) VALUES (1, 'MAIN'), (2, 'SHOP')")
        ' Only the header is created here; the two rows are linked to it by IDGDocument.
        Dim doc = db.Add("DDProduction", "DocDate=2026-03-01", "IDGRDocType=1", "IDGRDocSeries=1")
        ' The FLOUR row leaves MAIN through IDSenderStore and carries CompletionType R, the same
        ' mark UpdateTableStruc looks for when it renames movements.
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDSenderStore=1", "BaseQuantity=5", "ArticleType=G", "CompletionType=R")
        ' The BREAD row comes into MAIN through IDReceiverStore, so it is the row that later gets
        ' the lot and a possible negative balance.
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=2", "IDReceiverStore=1", "BaseQuantity=3", "ArticleType=P")
        Return doc
    End Function

    <Fact>
    Public Sub AddSavesTheHeaderAndRowsFollowTheProductionRules()
        Using db As New TestDb
            Dim doc = Production(db)
            ' The header is stored in GDocument with DocName DDProduction but RefType DDMovement.
            Assert.Equal("DDProduction|DDMovement", db.Text("SELECT DocName || '|' || RefType FROM GDocument WHERE ID=@p0", doc))
            Assert.NotEqual("", db.Text("SELECT DocGUID FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDDoc=@p0", doc))
            ' A BREAD row given only a sender store is refused with a store error.
            Assert.Contains("error: DRStoreErr_MustHaveAValue", db.Run("DDStoreDRow", "add", "IDGDocument=" & doc, "IDGRArticle=2", "IDSenderStore=1", "BaseQuantity=3"))
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            ' Once IsCertified is set, any edit of the header is refused.
            Assert.Contains("error: Err_ChangeCertifiedDoc", db.Run("DDProduction", "edit", CStr(doc), "DocNo=5"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedForCertifiedSharedReservesOrNegativeStockElseRemovesAll()
        Using db As New TestDb
            Dim doc = Production(db)
            ' The lot sits on the BREAD row of this document (row 2) in MAIN.
            Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=3", "IDDDStoreDRow=2", "IDDRStore=1", "IDGRArticle=2")
            ' Row 50 belongs to another document (IDDoc 77) and takes 1 of that lot through the
            ' Rel row below, so deleting the production is refused with Err_DeleteSeries.
            db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (50, 77, 2, 1, 1, 'P', '')")
            db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 50, 1)", lot)
            Assert.Contains("Err_DeleteSeries", db.Run("DDProduction", "delete", CStr(doc)))
            db.Sql("DELETE FROM DRStockReserveRel")

            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            ' A certified document cannot be deleted; the flag is set back afterwards so the next
            ' checks reach the stock test.
            Assert.Contains("error: Err_DeleteCertifiedDoc", db.Run("DDProduction", "delete", CStr(doc)))
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=@p0", doc)

            ' With CheckStockReserve on, deleting would remove the 3 BREAD made while row 50 still
            ' takes 1 out of MAIN, so the output reports the stock message and names BREAD.
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            Dim output = db.Run("DDProduction", "delete", CStr(doc))
            Assert.Contains("Mes_PassiveInStockBalance", output)
            Assert.Contains("BREAD", output)

            db.Sql("DELETE FROM DDStoreDRow WHERE ID=50")
            Assert.Contains("deleted", db.Run("DDProduction", "delete", CStr(doc)))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocument"))
            ' Deleting the document also removes the lot created on its BREAD row.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DRStockReserve"))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdatePreReservesOnShortageAndCountsCost()
        Using db As New TestDb
            Dim doc = Production(db)
            ' These options turn on pre-reservation and the stock check, set the doc type (5) and
            ' series (6) used after the switch, and turn on cost counting.
            db.SetOption("DDProduction", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            db.SetOption("DDProduction.DDProductionP", "GRDocType", 5)
            db.SetOption("DDProduction.DDProductionP", "GRDocSeries", 6)
            db.SetOption("PDReceiptD", "CountCost", 1)
            ' No FLOUR stock exists, so AfterUpdate reports the shortage. It then switches the
            ' header and both rows to DealState P, with type 5 and series 6, and calls CountCost
            ' for both articles.
            Dim output = db.Run("DDProduction", "exec", "AfterUpdate", "ID=" & doc)
            Assert.Contains("Mes_PassiveInStockBalance", output)
            Assert.Contains("FLOUR", output)
            Assert.Contains("[GRArticle] CountCost ID/1=1; ID/2=2", output)
            Assert.Equal("P|5|6", db.Text("SELECT DealState || '|' || IDGRDocType || '|' || IDGRDocSeries FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDDoc=@p0 AND DealState='P'", doc))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeDealStateNeedsItsOptionsAndStock()
        Using db As New TestDb
            Dim doc = Production(db)
            db.SetOption("DDProduction", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            db.SetOption("Audit", "Document.DDProduction", 4)
            db.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'PRD'), (2, 'PRDP')")
            db.Sql("INSERT INTO GRDocSeries (ID, Code) VALUES (1, 'S1'), (2, 'S2')")
            ' ChangeDealState checks the doc type option first and then the series, giving a
            ' separate error for each missing one.
            Assert.Contains("Err_DocTypeMissing", db.Run("DDProduction", "exec", "ChangeDealState", "ID=" & doc))
            db.SetOption("DDProduction.DDProductionP", "GRDocType", 2)
            Assert.Contains("Err_DocSeriesMissing", db.Run("DDProduction", "exec", "ChangeDealState", "ID=" & doc))
            db.SetOption("DDProduction.DDProductionP", "GRDocSeries", 2)

            ' On success the output returns the document ID, and because audit is on, one SAFLog
            ' row is written for the document.
            Assert.Contains("ReturnID=" & doc, db.Run("DDProduction", "exec", "ChangeDealState", "ID=" & doc))
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM SAFLog WHERE RecID=@p0", doc))

            ' Switching back reads the options under the reversed key, DDProductionP.DDProduction.
            db.SetOption("DDProductionP.DDProduction", "GRDocType", 1)
            db.SetOption("DDProductionP.DDProduction", "GRDocSeries", 1)
            ' Without stock the switch back is refused with the shortage message, and DealState
            ' stays P.
            Assert.Contains("Mes_PassiveInStockBalance", db.Run("DDProduction", "exec", "ChangeDealState", "ID=" & doc))
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            db.SeedStock(1, 1, 5)
            db.Run("DDProduction", "exec", "ChangeDealState", "ID=" & doc)
            ' After stock is seeded, the same call clears DealState to an empty string.
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRenamesMovementsWithCompletionRowsOnOldStructures()
        Using db As New TestDb
            Dim mov = db.Add("DDMovement", "DocDate=2026-03-01")
            ' Only this movement gets a row with CompletionType R; the second movement has none.
            db.Sql("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, CompletionType) VALUES (@p0, @p0, 'R')", mov)
            Dim plain = db.Add("DDMovement", "DocDate=2026-03-01")
            ' 37000 marks the database structure as old, so UpdateTableStruc runs its renaming
            ' step.
            db.SetOption("Database", "LastStrucChange", 37000)
            db.Run("DDProduction", "exec", "UpdateTableStruc", "Action=Update_View")
            Assert.Equal("DDProduction", db.Text("SELECT DocName FROM GDocument WHERE ID=@p0", mov))
            ' Only the movement with an R row is renamed to DDProduction; the plain one keeps its
            ' name.
            Assert.Equal("DDMovement", db.Text("SELECT DocName FROM GDocument WHERE ID=@p0", plain))
        End Using
    End Sub

End Class

''' <summary>Consignments: SDConsignmD with its DDStoreDRow rows.</summary>
Public Class ConsignmentTests

    ''' <summary>A consignment to ACME (1) of 4 NAIL out of MAIN.</summary>
    Private Shared Function Consignment(ByVal db As TestDb) As Long
        ' The consignment rows refer to article 1 and store 1 from the shared seed. Partner 1
        ' exists as ACME so that the header's IDPartner resolves.
        db.SeedArticlesAndStores()
        db.Sql("INSERT INTO GRCompany (ID, Code, Name) VALUES (1, 'ACME', 'Acme')")
        Dim doc = db.Add("SDConsignmD", "DocDate=2026-03-01", "IDPartner=1")
        ' IDSenderStore makes this row an issue of 4 out of store 1, not a receipt.
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDSenderStore=1", "Quantity=4", "BaseQuantity=4", "Amount=40", "ArticleType=G")
        Return doc
    End Function

    <Fact>
    Public Sub AddSavesTheHeaderAndRefusesBadInput()
        Using db As New TestDb
            Dim doc = Consignment(db)
            ' Both DocName and RefType are filled from the document kind itself.
            Assert.Equal("SDConsignmD|SDConsignmD", db.Text("SELECT DocName || '|' || RefType FROM GDocument WHERE ID=@p0", doc))
            Assert.NotEqual("", db.Text("SELECT DocGUID FROM GDocument WHERE ID=@p0", doc))
            Assert.Contains("error: Err_PartnerIDNeeded", db.Run("SDConsignmD", "add", "DocDate=2026-03-01"))
            ' A tax amount given without a tax ID is refused at add time.
            Assert.Contains("error: Err_TaxAmountWithoutTaxID", db.Run("SDConsignmD", "add", "DocDate=2026-03-01", "IDPartner=1", "TaxAmount=3"))
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            ' An edit of a certified header is refused whatever field it touches.
            Assert.Contains("error: Err_ChangeCertifiedDoc", db.Run("SDConsignmD", "edit", CStr(doc), "SourceDocNo=X"))
            ' The refused add calls leave nothing behind: only the first header exists.
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRefusesOrRemovesTheNoteItsReservesAndInvoiceAndReopensOrders()
        Using db As New TestDb
            Dim doc = Consignment(db)
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            Assert.Contains("Err_DeleteCertifiedDoc", db.Run("SDConsignmD", "delete", CStr(doc)))
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=@p0", doc)

            ' Lot L1 came in with 4; this note and row 51 took 4 and 6 of it: without this note it stays overdrawn.
            db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDReceiverStore, BaseQuantity, ArticleType, DealState) VALUES (50, 77, 1, 1, 4, 'G', '')")
            ' Lot L1 is received through row 50. Its relations count 4 for this note's row 1, 4
            ' for row 50 and 6 for row 51.
            Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=4", "IDDDStoreDRow=50", "IDDRStore=1", "IDGRArticle=1")
            db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 1, 4), (@p0, 50, 4)", lot)
            db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (51, 78, 1, 1, 6, 'G', '')")
            db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 51, 6)", lot)
            Dim output = db.Run("SDConsignmD", "delete", CStr(doc))
            ' With row 51 still taking 6, the delete is refused, and the message names the lot.
            Assert.Contains("Err_PassivePartialQuantity", output)
            Assert.Contains("L1", output)
            ' Once row 51 and its reserve relation are gone, the lot no longer blocks the delete.
            db.Sql("DELETE FROM DDStoreDRow WHERE ID=51")
            db.Sql("DELETE FROM DRStockReserveRel WHERE IDDDStoreDRow=51")

            ' The note and invoice 90 have equal totals of 40, and order 60 is closed ('F')
            ' together with its row. This sets up the delete to take the invoice along and reopen
            ' the order.
            db.Sql("UPDATE GDocument SET TotalAmount=40 WHERE ID=@p0", doc)
            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, TotalAmount, IsCertified) VALUES (90, 'SDInvoice', 'SDInvoice', 40, 0), (60, 'SDOrder', 'SDOrder', 0, 0)")
            db.Sql("UPDATE GDocument SET DocState='F' WHERE ID=60")
            db.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc, OppDirection) VALUES ('SDConsignmD', 'SDInvoice', @p0, 90, 0), ('SDOrder', 'SDConsignmD', 60, @p0, 0)", doc)
            db.Sql("INSERT INTO SDOrderRow (ID, IDDoc, BaseQuantity, DocState) VALUES (1, 60, 4, 'F')")
            ' With CreateSDInvoice on, the delete is also expected to remove the invoice that
            ' follows the note.
            db.SetOption("SDConsignmD", "CreateSDInvoice", 1)
            Assert.Contains("deleted", db.Run("SDConsignmD", "delete", CStr(doc)))
            ' Both the note and its invoice 90 are gone.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocument WHERE ID IN (@p0, 90)", doc))
            ' The note's own row 1 and the reserve relation pointing at it are removed together;
            ' their counts are summed so either leftover fails.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE ID=1") + db.Number("SELECT COUNT(*) FROM DRStockReserveRel WHERE IDDDStoreDRow=1"))
            ' The result '|' means both DocState values are empty strings. In SQLite a NULL on
            ' either side would make the whole concatenation NULL.
            Assert.Equal("|", db.Text("SELECT DocState || '|' || (SELECT DocState FROM SDOrderRow) FROM GDocument WHERE ID=60"))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateBackFillsAndClosesTheOrderAndHandsOnTheInvoice()
        Using db As New TestDb
            Dim doc = Consignment(db)
            ' Order 60 precedes the note; invoice 91 follows it in GDocRel but has no GDocument
            ' row.
            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, DocState) VALUES (60, 'SDOrder', 'SDOrder', '')")
            db.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('SDOrder', 'SDConsignmD', 60, @p0), ('SDConsignmD', 'SDInvoice', @p0, 91)", doc)
            db.Sql("INSERT INTO SDOrderRow (ID, IDDoc, BaseQuantity) VALUES (1, 60, 4)")
            ' OrderRowID ties the note's row to order row 1, which asks for 4, the same quantity
            ' the note issues.
            db.Sql("UPDATE DDStoreDRow SET OrderRowID=1")
            Dim output = db.Run("SDConsignmD", "exec", "AfterUpdate", "ID=" & doc)
            ' AfterUpdate fills the header's IDSDOrder from the GDocRel link.
            Assert.Equal(60D, db.Number("SELECT IDSDOrder FROM GDocument WHERE ID=@p0", doc))
            ' Order row 1 is fully delivered (4 of 4), so AfterUpdate closes both the row and the
            ' order with 'F'.
            Assert.Equal("F|F", db.Text("SELECT DocState || '|' || (SELECT DocState FROM SDOrderRow) FROM GDocument WHERE ID=60"))
            ' The link to invoice 91 is dropped, since that invoice does not exist.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocRel WHERE NextDocName='SDInvoice'"))
            ' Without the CreateSDInvoice option, AfterUpdate requests no new invoice.
            Assert.DoesNotContain("CreateDocument", output)
            db.SetOption("SDConsignmD", "CreateSDInvoice", 1)
            ' With the option on, the same call hands TargetDoc=SDInvoice to the server.
            Assert.Contains("TargetDoc=SDInvoice", db.Run("SDConsignmD", "exec", "AfterUpdate", "ID=" & doc))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdatePreReservesOnShortage()
        Using db As New TestDb
            Dim doc = Consignment(db)
            ' Pre-reservation acts only when both options are on. There is no receipt of the
            ' article, so issuing 4 leaves a shortage.
            db.SetOption("SDConsignmD", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            Assert.Contains("Mes_PassiveInStockBalance", db.Run("SDConsignmD", "exec", "AfterUpdate", "ID=" & doc))
            ' The shortage marks the header and its single row 'P'.
            Assert.Equal("P|P", db.Text("SELECT DealState || '|' || (SELECT DealState FROM DDStoreDRow) FROM GDocument WHERE ID=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeDealStateMovesBetweenStatesUnlessStockGoesNegative()
        Using db As New TestDb
            Dim doc = Consignment(db)
            db.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'C'), (2, 'CP'), (3, 'CR')")
            db.Sql("INSERT INTO GRDocSeries (ID, Code) VALUES (1, 'S1'), (2, 'S2'), (3, 'S3')")
            ' Each key names a transition as "from.to", and the value becomes both the doc type
            ' and the series the header takes on arriving. For example, SDConsignmD.SDConsignmDR=3
            ' gives type CR and series S3 when moving to Reserved.
            For Each pair In {"SDConsignmD.SDConsignmDP=2", "SDConsignmDP.SDConsignmD=1", "SDConsignmD.SDConsignmDR=3", "SDConsignmDR.SDConsignmD=1"}
                Dim parts = pair.Split("="c)
                db.SetOption(parts(0), "GRDocType", parts(1))
                db.SetOption(parts(0), "GRDocSeries", parts(1))
            Next
            db.SetOption("SDConsignmD", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            ' Audit level 4 for this document kind makes each state change write a SAFLog row.
            db.SetOption("Audit", "Document.SDConsignmD", 4)

            ' A successful change returns the same document ID.
            Assert.Contains("ReturnID=" & doc, db.Run("SDConsignmD", "exec", "ChangeDealState", "ID=" & doc, "DealState=Reserved"))
            ' Reserved sets DealState 'R' and the doc type of the SDConsignmD.SDConsignmDR
            ' transition.
            Assert.Equal("R|3", db.Text("SELECT DealState || '|' || IDGRDocType FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM SAFLog WHERE RecID=@p0", doc))
            db.Run("SDConsignmD", "exec", "ChangeDealState", "ID=" & doc, "DealState=SDConsignmD")
            db.Run("SDConsignmD", "exec", "ChangeDealState", "ID=" & doc, "DealState=PreReserved")
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))

            ' Going back to a plain consignment would put the issue of 4 into the balance with no
            ' stock, so the change is refused. The output lists the offending balance errors.
            Dim output = db.Run("SDConsignmD", "exec", "ChangeDealState", "ID=" & doc, "DealState=SDConsignmD")
            Assert.Contains("Mes_PassiveInStockBalance", output)
            Assert.Contains("BalanceErrors=1_1", output)
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            ' Once 4 are in stock, the return to a plain consignment succeeds and clears
            ' DealState.
            db.SeedStock(1, 1, 4)
            db.Run("SDConsignmD", "exec", "ChangeDealState", "ID=" & doc, "DealState=SDConsignmD")
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub SetShippedQuantityShipsEveryRowInFull()
        Using db As New TestDb
            Dim doc = Consignment(db)
            ' The shipped quantity is taken from each row's base quantity: 4 here.
            db.Run("SDConsignmD", "exec", "SetShippedQuantity", "ID=" & doc)
            Assert.Equal(4D, db.Number("SELECT ShippedQuantity FROM DDStoreDRow WHERE IDGDocument=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentCommandsHandTheirParamsToTheServerAndReceiptsAreNotEnabled()
        Using db As New TestDb
            Dim doc = Consignment(db)
            ' Creating a receipt from a consignment only shows a message box; nothing is created.
            Assert.Contains("[MsgBox] Mes_NotEnabled", db.Run("SDConsignmD", "exec", "CreateReceiptD", "ID=" & doc))
            Assert.Contains("TargetDoc=SDInvoice;", db.Run("SDConsignmD", "exec", "CreateSDInvoice", "ID=" & doc))
            ' An advance-payment invoice is requested with ForAdvancePayment=True.
            Assert.Contains("ForAdvancePayment=True", db.Run("SDConsignmD", "exec", "CreateAPInvoice", "ID=" & doc))
            ' A currency change is passed on to the GDocument handler.
            Assert.Contains("[GDocument] ChangeCurrency", db.Run("SDConsignmD", "exec", "ChangeCurrency", "ID=" & doc))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRenamesDocNameOnOldStructures()
        Using db As New TestDb
            Dim doc = Consignment(db)
            ' Doc type 2 carries SAFIndex 'SAF0LK' and doc type 1 does not; the rename below
            ' depends on that index.
            db.Sql("INSERT INTO GRDocType (ID, Code, SAFIndex) VALUES (1, 'C', 'X'), (2, 'L', 'SAF0LK')")
            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, IDGRDocType) VALUES (70, 'Old', 'SDConsignmD', 1), (71, 'Old', 'SDConsignmD', 2)")
            ' A LastStrucChange of 37000 makes the Update_View action apply its DocName migration.
            db.SetOption("Database", "LastStrucChange", 37000)
            db.Run("SDConsignmD", "exec", "UpdateTableStruc", "Action=Update_View")
            ' Header 70 (type 1) takes the name SDConsignmD, while header 71 (SAF0LK type) keeps
            ' 'Old'. Compare the expense test, where the same setup renames it to SDExpenseD.
            Assert.Equal("SDConsignmD|Old", db.Text("SELECT group_concat(DocName, '|') FROM (SELECT DocName FROM GDocument WHERE ID IN (70, 71) ORDER BY ID)"))
        End Using
    End Sub

End Class

''' <summary>Goods receipts: PDReceiptD with its DDStoreDRow rows.</summary>
Public Class GoodsReceiptTests

    ''' <summary>A receipt from ACME (1) of 10 NAIL (100) and 5 BOLT (50) into MAIN.</summary>
    Private Shared Function Receipt(ByVal db As TestDb) As Long
        ' The rows refer to articles 1 and 2 and store 1 from the shared seed, and partner 1 is
        ' seeded as ACME.
        db.SeedArticlesAndStores()
        db.Sql("INSERT INTO GRCompany (ID, Code, Name) VALUES (1, 'ACME', 'Acme')")
        Dim doc = db.Add("PDReceiptD", "DocDate=2026-03-01", "IDPartner=1")
        ' IDReceiverStore makes both rows receipts into MAIN.
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDReceiverStore=1", "Quantity=10", "BaseQuantity=10", "Amount=100", "AmountBase=100", "ArticleType=G")
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=2", "IDReceiverStore=1", "Quantity=5", "BaseQuantity=5", "Amount=50", "AmountBase=50", "ArticleType=G")
        Return doc
    End Function

    <Fact>
    Public Sub AddSavesTheHeaderAndRefusesBadInput()
        Using db As New TestDb
            Dim doc = Receipt(db)
            Assert.Equal("PDReceiptD|PDReceiptD", db.Text("SELECT DocName || '|' || RefType FROM GDocument WHERE ID=@p0", doc))
            Assert.NotEqual("", db.Text("SELECT DocGUID FROM GDocument WHERE ID=@p0", doc))
            ' CompanyName is saved as a single space, not taken from the partner's name.
            Assert.Equal(" ", db.Text("SELECT CompanyName FROM GDocument WHERE ID=@p0", doc))
            Assert.Contains("error: Err_PartnerIDNeeded", db.Run("PDReceiptD", "add", "DocDate=2026-03-01"))
            ' A tax amount without a tax ID is refused.
            Assert.Contains("error: Err_TaxAmountWithoutTaxID", db.Run("PDReceiptD", "add", "DocDate=2026-03-01", "IDPartner=1", "TaxAmount=5"))
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            Assert.Contains("error: Err_ChangeCertifiedDoc", db.Run("PDReceiptD", "edit", CStr(doc), "SourceDocNo=X"))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM GDocument"))
            ' The refused edit left SourceDocNo unchanged.
            Assert.Equal("", db.Text("SELECT SourceDocNo FROM GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRefusesOrRemovesTheReceiptItsReservesAndInvoiceAndReopensOrders()
        Using db As New TestDb
            Dim doc = Receipt(db)
            ' Lot L1 comes from the receipt's own row 1, for 10 NAIL.
            Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=10", "IDDDStoreDRow=1", "IDDRStore=1", "IDGRArticle=1")
            db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (50, 77, 1, 1, 8, 'G', '')")
            ' Row 50 draws 8 from the lot, so the lot is in use and deleting the receipt is
            ' refused with Err_DeleteSeries.
            db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 50, 8)", lot)
            Assert.Contains("Err_DeleteSeries", db.Run("PDReceiptD", "delete", CStr(doc)))
            db.Sql("DELETE FROM DRStockReserveRel")
            ' The receipt's stock check also reads its option from the SDConsignmD section.
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            ' Row 50 still issues 8 NAIL out of MAIN. Without the receipt's 10, the balance would
            ' go to -8, so the delete is refused.
            Assert.Contains("Mes_PassiveInStockBalance", db.Run("PDReceiptD", "delete", CStr(doc)))
            db.Sql("DELETE FROM DDStoreDRow WHERE ID=50")
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            Assert.Contains("Err_DeleteCertifiedDoc", db.Run("PDReceiptD", "delete", CStr(doc)))
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=@p0", doc)

            ' The receipt and invoice 77 both total 150, order 60 precedes the receipt and is
            ' closed 'F', and CreatePDInvoice is on. Together these make the delete remove the
            ' invoice and reopen the order.
            db.Sql("UPDATE GDocument SET TotalAmount=150 WHERE ID=@p0", doc)
            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, TotalAmount, IsCertified) VALUES (77, 'PDInvoice', 'PDInvoice', 150, 0)")
            db.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('PDReceiptD', 'PDInvoice', @p0, 77), ('PDOrder', 'PDReceiptD', 60, @p0)", doc)
            db.Sql("INSERT INTO GDocument (ID, RefType, DocState) VALUES (60, 'PDOrder', 'F')")
            db.SetOption("PDReceiptD", "CreatePDInvoice", 1)
            ' FindLastCost makes the delete ask the article handler to recompute the last cost.
            db.SetOption("PDReceiptD", "FindLastCost", 1)
            Dim output = db.Run("PDReceiptD", "delete", CStr(doc))
            Assert.Contains("deleted", output)
            ' The last-cost request lists each article of the deleted rows, here 1 and 2.
            Assert.Contains("[GRArticle] FindLastCost ID/1=1; ID/2=2", output)
            ' Only the order header survives; the receipt and invoice 77 are both gone.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocument WHERE RefType<>'PDOrder'"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow"))
            ' The lot created from the receipt row is removed with it.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DRStockReserve"))
            ' The delete reopens the order by clearing its DocState to an empty string.
            Assert.Equal("", db.Text("SELECT DocState FROM PDOrder WHERE ID=60"))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateKeepsLinksBackFillsTheOrderClosesItAndCreatesTheInvoice()
        Using db As New TestDb
            Dim doc = Receipt(db)
            ' Both invoice links point at documents that do not exist yet.
            db.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('PDReceiptD', 'PDInvoice', @p0, 77), ('PDReceiptD', 'PDInvoice', @p0, 78)", doc)
            db.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('PDOrder', 'PDReceiptD', 60, @p0)", doc)
            db.Sql("INSERT INTO GDocument (ID, RefType, DocState) VALUES (60, 'PDOrder', '')")
            db.Sql("INSERT INTO PDOrderRow (ID, IDDoc, BaseQuantity) VALUES (1, 60, 10)")
            ' Only the NAIL row is tied to order row 1, which asks for 10, the NAIL quantity
            ' received.
            db.Sql("UPDATE DDStoreDRow SET OrderRowID=1 WHERE IDGRArticle=1")

            Dim output = db.Run("PDReceiptD", "exec", "AfterUpdate", "ID=" & doc)
            ' AfterUpdate drops links to invoices that have no GDocument row.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocRel WHERE NextDocName='PDInvoice'"))
            Assert.Equal(60D, db.Number("SELECT IDPDOrder FROM GDocument WHERE ID=@p0", doc))
            ' The order row is fully received (10 of 10), so the order is closed 'F'.
            Assert.Equal("F", db.Text("SELECT DocState FROM PDOrder WHERE ID=60"))
            ' Without CreatePDInvoice, no invoice creation is requested.
            Assert.DoesNotContain("CreateDocument", output)

            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, IDPartner, IsCertified) VALUES (77, 'PDInvoice', 'PDInvoice', 1, 0)")
            db.Sql("INSERT INTO GDocRel (PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES ('PDReceiptD', 'PDInvoice', @p0, 77), ('PDReceiptD', 'PDInvoice', @p0, 78)", doc)
            ' IDPDInvoice names 77 as the receipt's invoice. With AskDocRel set to AlwaysNo,
            ' AfterUpdate answers its prompt with No and drops the link to 78 without asking.
            db.Sql("UPDATE GDocument SET IDPDInvoice=77 WHERE ID=@p0", doc)
            db.SetOption("PDReceiptD", "AskDocRel", "AlwaysNo")
            db.Run("PDReceiptD", "exec", "AfterUpdate", "ID=" & doc)
            ' Only the link to the existing invoice 77 remains.
            Assert.Equal("77", db.Text("SELECT group_concat(IDNextDoc) FROM GDocRel WHERE NextDocName='PDInvoice'"))

            db.SetOption("PDReceiptD", "CreatePDInvoice", 1)
            ' With the option on, AfterUpdate asks GDocument to create the invoice.
            Assert.Contains("[GDocument] CreateDocument", db.Run("PDReceiptD", "exec", "AfterUpdate", "ID=" & doc))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdatePreReservesAReturnThatLeavesTooLittleStock()
        Using db As New TestDb
            db.SeedArticlesAndStores()
            db.SetOption("PDReceiptD", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            Dim doc = db.Add("PDReceiptD", "DocDate=2026-03-01", "IDPartner=1")
            ' A negative base quantity on a receiver row makes this a return of 4 with no stock
            ' behind it.
            db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDReceiverStore=1", "BaseQuantity=-4", "ArticleType=G")
            Dim output = db.Run("PDReceiptD", "exec", "AfterUpdate", "ID=" & doc)
            ' The shortage reports Mes_MarkAsReserved and marks both the header and its row 'P'.
            Assert.Contains("Mes_MarkAsReserved", output)
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal("P", db.Text("SELECT DealState FROM DDStoreDRow"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeDealStateMovesToPAndBackWithPromptDateAndAudit()
        Using db As New TestDb
            Dim doc = Receipt(db)
            db.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'REC'), (2, 'RECP')")
            db.Sql("INSERT INTO GRDocSeries (ID, Code) VALUES (1, 'S1'), (2, 'S2')")
            ' Payment term 4 has a prompt time of 30; the PromptDate assertion below shows it
            ' being applied as days.
            db.Sql("INSERT INTO GRTermPaymentRow (IDGRTermPayment, PromptTime) VALUES (4, 30)")
            db.Sql("UPDATE GDocument SET IDGRDocType=1, IDGRDocSeries=1, IDGRTermPayment=4 WHERE ID=@p0", doc)
            db.SetOption("PDReceiptD", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            db.SetOption("Audit", "Document.PDReceiptD", 4)
            For Each section In {"PDReceiptD.PDReceiptDP", "PDReceiptDP.PDReceiptD"}
                ' Sections ending in "P" (towards PDReceiptDP) get type and series 2, and the way
                ' back gets 1.
                db.SetOption(section, "GRDocType", If(section.EndsWith("P"), 2, 1))
                db.SetOption(section, "GRDocSeries", If(section.EndsWith("P"), 2, 1))
            Next
            ' 4 NAIL already went on from MAIN: taking the receipt out of the balance would leave it negative.
            db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (99, 1, 1, 4, 'G', '')")
            Assert.Contains("Mes_PassiveInStockBalance", db.Run("PDReceiptD", "exec", "ChangeDealState", "ID=" & doc))
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            db.Sql("DELETE FROM DDStoreDRow WHERE IDDoc=99")

            ' With no DealState parameter, the call switches the receipt to 'P'. The call at the
            ' end of the test switches it back.
            Assert.Contains("ReturnID=" & doc, db.Run("PDReceiptD", "exec", "ChangeDealState", "ID=" & doc))
            Assert.Equal("P|2", db.Text("SELECT DealState || '|' || IDGRDocType FROM GDocument WHERE ID=@p0", doc))
            ' Both receipt rows follow the header into 'P'.
            Assert.Equal(2D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE DealState='P'"))
            ' PromptDate is DocDate plus the term's 30 days; the comparison yields 1 when they
            ' match.
            Assert.Equal(1D, db.Number("SELECT PromptDate = date(DocDate, '+30 days') FROM GDocument WHERE ID=@p0", doc))
            ' Audit level 4 writes one SAFLog row for the change.
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM SAFLog WHERE RecID=@p0", doc))

            db.Run("PDReceiptD", "exec", "ChangeDealState", "ID=" & doc)
            ' The second call toggles back and clears DealState.
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub CreateTransDocSpreadsTheAmountOverCopiesOfTheRows()
        Using db As New TestDb
            Dim doc = Receipt(db)
            db.Sql("UPDATE DDStoreDRow SET AmountBase=100, Amount=100")
            ' This adds a third row, so three rows of 100 each share the amount.
            db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=2", "IDReceiverStore=1", "Quantity=1", "BaseQuantity=1", "Amount=100", "AmountBase=100", "ArticleType=G")
            db.SetOption("PDReceiptD", "GRDocType", 3)
            db.SetOption("PDReceiptD", "GRDocSeries", 3)

            ' A zero amount is refused with Err_AmountsMissing before any document is created.
            Assert.Contains("Err_AmountsMissing", db.Run("PDReceiptD", "exec", "CreateTransDoc", "ID=" & doc, "Amount=0"))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM GDocument"))

            ' By the Amount proportion each row gets 100 × 100 / 300 = 33.333, rounded to 33.33.
            ' The last row takes the remainder, 33.34, so the copies sum to 100.
            Dim output = db.Run("PDReceiptD", "exec", "CreateTransDoc", "ID=" & doc, "Amount=100", "Proportion=Amount")
            ' The source document is locked while its rows are copied and unlocked afterwards.
            Assert.Contains("[server] Lock ID/1=" & doc, output)
            Assert.Contains("[server] UnLock", output)
            ' The new document has the highest ID.
            Dim target = db.Number("SELECT MAX(ID) FROM GDocument")
            Assert.Equal("33.33,33.33,33.34", db.Text("SELECT group_concat(Amount) FROM (SELECT Amount FROM DDStoreDRow WHERE IDDoc=@p0 ORDER BY ID)", target))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM GDocRel WHERE IDPrevDoc=@p0 AND IDNextDoc=@p1", doc, target))
            ' The new document keeps the receipt's partner and is linked to it in GDocRel.
            Assert.Equal(1D, db.Number("SELECT IDPartner FROM GDocument WHERE ID=@p0", target))

            ' Rows chosen by RowID share the whole amount between them.
            Dim first = db.Number("SELECT MIN(ID) FROM DDStoreDRow WHERE IDDoc=@p0", doc)
            ' RowID.n picks only the first two rows, so the 100 is split over 200 of amount: 50
            ' each.
            db.Run("PDReceiptD", "exec", "CreateTransDoc", "ID=" & doc, "RowID.1=" & first, "RowID.2=" & (first + 1), "Amount=100", "Proportion=Amount")
            Assert.Equal("50.0,50.0", db.Text("SELECT group_concat(Amount) FROM (SELECT Amount FROM DDStoreDRow WHERE IDDoc=(SELECT MAX(ID) FROM GDocument) ORDER BY ID)"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentCommandsHandTheirParamsToTheServer()
        Using db As New TestDb
            Dim doc = Receipt(db)
            db.Sql("UPDATE GDocument SET TotalAmount=150 WHERE ID=@p0", doc)
            Assert.Contains("TargetDoc=PDInvoice;", db.Run("PDReceiptD", "exec", "CreatePDInvoice", "ID=" & doc))
            ' The advance-payment amount comes from the receipt's TotalAmount, 150.
            Assert.Contains("ForAdvancePayment=True; AdvancePAmount=150", db.Run("PDReceiptD", "exec", "CreateAPInvoice", "ID=" & doc))
            ' A purchase draft is created through the GDDraft handler.
            Assert.Contains("[GDDraft] CreateDocument", db.Run("PDReceiptD", "exec", "CreateGDDPurchase", "ID=" & doc))
            Assert.Contains("[GDocument] ChangeCurrency", db.Run("PDReceiptD", "exec", "ChangeCurrency", "ID=" & doc))
            ' Dropping COMPANYNAME shows that UpdateTableStruc adds the column back when it is
            ' missing.
            db.Sql("ALTER TABLE GDocument DROP COLUMN COMPANYNAME")
            db.Run("PDReceiptD", "exec", "UpdateTableStruc")
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM pragma_table_info('GDocument') WHERE name='COMPANYNAME'"))
        End Using
    End Sub

End Class

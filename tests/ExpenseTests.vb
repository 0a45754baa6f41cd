''' <summary>Expense documents: SDExpenseD with its DDStoreDRow rows.</summary>
Public Class ExpenseTests

    ''' <summary>An expense of 6 BEER (3, packed in CRATE 2 at 0.5) out of MAIN.</summary>
    Private Shared Function Expense(ByVal db As TestDb) As Long
        ' CRATE has a package price of 0.5, and BEER names CRATE as its package with a tare
        ' multiplier of 1. The package rows below are derived from these two values.
        db.Sql("INSERT INTO GRArticle (ID, Code, Name, ArticleType, PackagePrice, TareMultiplier) VALUES (1, 'NAIL', 'Nail', 'G', 0, 0), (2, 'CRATE', 'Crate', 'G', 0.5, 0)")
        db.Sql("INSERT INTO GRArticle (ID, Code, Name, ArticleType, PackagePrice, IDPackageArticle, TareMultiplier) VALUES (3, 'BEER', 'Beer', 'G', 0, 2, 1)")
        db.Sql("INSERT INTO DRStore (ID, Code) VALUES (1, 'MAIN'), (2, 'SHOP')")
        ' IDPartner=1 is given without seeding a GRCompany row; add accepts the header as it
        ' stands.
        Dim doc = db.Add("SDExpenseD", "DocDate=2026-03-01", "IDPartner=1")
        ' The row issues 6 BEER out of MAIN through IDSenderStore.
        db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=3", "IDSenderStore=1", "Quantity=6", "BaseQuantity=6", "ArticleType=G")
        Return doc
    End Function

    <Fact>
    Public Sub AddSetsTheDefaultsAndEachRuleRefusesItsInput()
        Using db As New TestDb
            Dim doc = Expense(db)
            ' An expense is saved as DocName SDExpenseD but keeps RefType SDConsignmD.
            Assert.Equal("SDExpenseD|SDConsignmD", db.Text("SELECT DocName || '|' || RefType FROM GDocument WHERE ID=@p0", doc))
            Assert.NotEqual("", db.Text("SELECT DocGUID FROM GDocument WHERE ID=@p0", doc))
            ' A 40-character DocName is refused, and the error names the DOCNAME field.
            Assert.Contains("error: DOCNAME: Err_ValueTooLong", db.Run("SDExpenseD", "add", "DocDate=2026-03-01", "IDPartner=1", "DocName=" & New String("X"c, 40)))
            Assert.Contains("error: Err_PartnerIDNeeded", db.Run("SDExpenseD", "add", "DocDate=2026-03-01"))
            ' A tax amount without a tax ID is refused, as for consignments.
            Assert.Contains("error: Err_TaxAmountWithoutTaxID", db.Run("SDExpenseD", "add", "DocDate=2026-03-01", "IDPartner=1", "TaxAmount=2"))
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            Assert.Contains("error: Err_ChangeCertifiedDoc", db.Run("SDExpenseD", "edit", CStr(doc), "SourceDocNo=X"))
            ' Only the first expense exists; every refused add or edit left the table unchanged.
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRefusesCertifiedUsedReserveOrNegativeBalanceElseDeletes()
        Using db As New TestDb
            Dim doc = Expense(db)
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            ' A certified expense cannot be deleted.
            Assert.Contains("Err_DeleteCertifiedDoc", db.Run("SDExpenseD", "delete", CStr(doc)))
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=@p0", doc)

            ' Lot L1 came in with 6; this expense and row 51 took 6 and 7: without this expense it stays overdrawn.
            db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDReceiverStore, BaseQuantity, ArticleType, DealState) VALUES (50, 77, 3, 1, 6, 'G', '')")
            Dim lot = db.Add("DRStockReserve", "SerialNo=L1", "Quantity=6", "IDDDStoreDRow=50", "IDDRStore=1", "IDGRArticle=3")
            db.Sql("INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, IDSenderStore, BaseQuantity, ArticleType, DealState) VALUES (51, 78, 3, 1, 6, 'G', '')")
            db.Sql("INSERT INTO DRStockReserveRel (IDDRStockReserve, IDDDStoreDRow, Quantity) VALUES (@p0, 1, 6), (@p0, 50, 6), (@p0, 51, 7)", lot)
            ' The relations take 6 and 7 against a lot of 6, so deleting this expense would still
            ' leave the lot overdrawn, and the delete is refused.
            Assert.Contains("Err_PassivePartialQuantity", db.Run("SDExpenseD", "delete", CStr(doc)))
            ' Clearing every reserve relation removes the lot check from the remaining cases.
            db.Sql("DELETE FROM DRStockReserveRel")

            ' The expense is a return of 6 into MAIN, which row 51 has issued again.
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            ' A negative base quantity on a sender row turns the expense into a return of 6.
            db.Sql("UPDATE DDStoreDRow SET BaseQuantity=-6 WHERE IDGDocument=@p0", doc)
            ' Without receipt row 50, only the returned 6 cover row 51's issue of 6. Deleting the
            ' return would leave MAIN at -6.
            db.Sql("DELETE FROM DDStoreDRow WHERE ID=50")
            Dim output = db.Run("SDExpenseD", "delete", CStr(doc))
            Assert.Contains("Mes_PassiveInStockBalance", output)
            ' The shortage message names the article by its code.
            Assert.Contains("BEER", output)

            ' With 6 seeded into stock, removing the return no longer drives the balance negative.
            db.SeedStock(3, 1, 6)
            Assert.Contains("deleted", db.Run("SDExpenseD", "delete", CStr(doc)))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM GDocument"))
            ' The delete takes the expense's rows with it.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDGDocument=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateRebuildsPackageRowsAndPreReservesOnShortage()
        Using db As New TestDb
            Dim doc = Expense(db)
            ' UsePackage makes AfterUpdate add package rows for articles that name a package
            ' article.
            db.SetOption("SDExpenseD", "UsePackage", 1)
            db.Run("SDExpenseD", "exec", "AfterUpdate", "ID=" & doc)
            ' A second AfterUpdate must rebuild the package rows rather than add more, so exactly
            ' one CRATE row remains.
            db.Run("SDExpenseD", "exec", "AfterUpdate", "ID=" & doc)
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDGRArticle=2"))
            ' The CRATE row gets quantity 6 × 1 = 6 (beer quantity times tare multiplier) and
            ' amount 6 × 0.5 = 3 (times the package price).
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDGRArticle=2 AND Quantity=6 AND Amount=3"))
            ' With pre-reservation off, the shortage leaves DealState empty.
            Assert.Equal("", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))

            db.SetOption("SDExpenseD", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            ' Once the option is on, the shortage reports Mes_PassiveInStockBalance.
            Assert.Contains("Mes_PassiveInStockBalance", db.Run("SDExpenseD", "exec", "AfterUpdate", "ID=" & doc))
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            ' Every row is marked 'P', the generated package row included.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE DealState<>'P'"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeDealStateAnswersItsDialogsAndChecksStock()
        Using db As New TestDb
            Dim doc = Expense(db)
            db.Sql("INSERT INTO GRDocType (ID, Code) VALUES (1, 'E'), (2, 'EP')")
            db.Sql("INSERT INTO GRDocSeries (ID, Code) VALUES (1, 'S1'), (2, 'S2')")
            ' The SDExpenseD.SDExpenseDP transition gets type and series 2, and the way back gets
            ' 1.
            For Each pair In {"SDExpenseD.SDExpenseDP=2", "SDExpenseDP.SDExpenseD=1"}
                Dim parts = pair.Split("="c)
                db.SetOption(parts(0), "GRDocType", parts(1))
                db.SetOption(parts(0), "GRDocSeries", parts(1))
            Next
            db.SetOption("SDExpenseD", "CreatePreReservation", 1)
            db.SetOption("SDConsignmD", "CheckStockReserve", 1)
            db.SetOption("Audit", "Document.SDExpenseD", 4)

            ' PreReserved moves the expense to 'P', applies the doc type of its transition and
            ' writes one audit row.
            Dim output = db.Run("SDExpenseD", "exec", "ChangeDealState", "ID=" & doc, "DealState=PreReserved")
            Assert.Contains("ReturnID=" & doc, output)
            Assert.Equal("P|2", db.Text("SELECT DealState || '|' || IDGRDocType FROM GDocument WHERE ID=@p0", doc))
            ' The row's DealState follows the header's.
            Assert.Equal("P", db.Text("SELECT DealState FROM DDStoreDRow WHERE IDGDocument=@p0", doc))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM SAFLog WHERE RecID=@p0", doc))

            ' Returning to a plain expense would issue 6 BEER with no stock, so it is refused and
            ' the header stays 'P'.
            Assert.Contains("Mes_PassiveInStockBalance", db.Run("SDExpenseD", "exec", "ChangeDealState", "ID=" & doc, "DealState=SDExpenseD"))
            Assert.Equal("P", db.Text("SELECT DealState FROM GDocument WHERE ID=@p0", doc))
            db.SeedStock(3, 1, 6)
            ' With stock seeded, the return succeeds: DealState clears and the doc type goes back
            ' to 1.
            db.Run("SDExpenseD", "exec", "ChangeDealState", "ID=" & doc, "DealState=SDExpenseD")
            Assert.Equal("|1", db.Text("SELECT DealState || '|' || IDGRDocType FROM GDocument WHERE ID=@p0", doc))
            Assert.Equal("", db.Text("SELECT DealState FROM DDStoreDRow WHERE IDGDocument=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableStrucRenamesExpenseTypedConsignments()
        Using db As New TestDb
            ' Only doc type 2 carries SAFIndex 'SAF0LK'.
            db.Sql("INSERT INTO GRDocType (ID, Code, SAFIndex) VALUES (1, 'C', 'X'), (2, 'L', 'SAF0LK')")
            db.Sql("INSERT INTO GDocument (ID, DocName, RefType, IDGRDocType) VALUES (70, 'SDConsignmD', 'SDConsignmD', 1), (71, 'SDConsignmD', 'SDConsignmD', 2)")
            db.SetOption("Database", "LastStrucChange", 37000)
            ' With LastStrucChange at 37000, Update_View renames consignments of the SAF0LK type
            ' to SDExpenseD. The other consignment keeps its name.
            db.Run("SDExpenseD", "exec", "UpdateTableStruc", "Action=Update_View")
            Assert.Equal("SDConsignmD|SDExpenseD", db.Text("SELECT group_concat(DocName, '|') FROM (SELECT DocName FROM GDocument WHERE ID IN (70, 71) ORDER BY ID)"))
        End Using
    End Sub

End Class

''' <summary>Cost inventory documents: DDCostInvD and its four ways of making correction rows.</summary>
Public Class CostInventoryTests

    ''' <summary>NAIL into MAIN: 10 for 100 (Jan 5), 10 for 140 (Jan 10); out: 5 for 50 (project 1, Jan 15)
    ''' and 3 for 30 (project 2, Jan 20). Returns the cost inventory document of Jan 31 (period from Jan 12).</summary>
    Private Shared Function Document(ByVal db As TestDb) As Long
        db.SeedArticlesAndStores()
        ' Header 92 is dated Jan 15, but its second row is dated Jan 20; the rows' own dates
        ' decide which issues fall into the period.
        db.Sql("INSERT INTO GDocument (ID, DocName, DocDate) VALUES (90, 'PDReceiptD', '2026-01-05'), (91, 'PDReceiptD', '2026-01-10'), (92, 'SDConsignmD', '2026-01-15')")
        db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDReceiverStore, IDSenderStore, BaseQuantity, Cost, ArticleType, DealState, DocDate, IDGRProject) VALUES " &
               "(90, 1, 1, NULL, 10, 100, 'G', '', '2026-01-05', NULL), (91, 1, 1, NULL, 10, 140, 'G', '', '2026-01-10', NULL), " &
               "(92, 1, NULL, 1, 5, 50, 'G', '', '2026-01-15', 1), (92, 1, NULL, 1, 3, 30, 'G', '', '2026-01-20', 2)")
        ' EndDate marks the start of the period (Jan 12), while DocDate, Jan 31, is its end.
        Return db.Add("DDCostInvD", "DocDate=2026-01-31", "EndDate=2026-01-12")
    End Function

    Private Shared Function Rows(ByVal db As TestDb, ByVal doc As Long) As String
        ' Renders the document's rows in SortNo order as "project:cost", with '-' for no project.
        ' The cost is rounded to a whole number, so -6.25 shows as -6.
        Return db.Text("SELECT group_concat(IFNULL(IDGRProject, '-') || ':' || CAST(ROUND(Cost) AS INTEGER), ' ') FROM (SELECT * FROM DDStoreDRow WHERE IDGDocument=@p0 ORDER BY SortNo)", doc)
    End Function

    <Fact>
    Public Sub AddSavesTheHeaderAndOnlyAnUncertifiedDocumentIsDeletedWithItsRows()
        Using db As New TestDb
            Dim doc = Document(db)
            Assert.NotEqual("", db.Text("SELECT DocGUID FROM GDocument WHERE ID=@p0", doc))
            ' A correction row carries a cost with zero quantity.
            db.Add("DDStoreDRow", "IDGDocument=" & doc, "IDGRArticle=1", "IDReceiverStore=1", "Quantity=0", "BaseQuantity=0", "Cost=5", "ArticleType=G")
            db.Sql("UPDATE GDocument SET IsCertified=1 WHERE ID=@p0", doc)
            Assert.Contains("error: Err_DeleteCertifiedDoc", db.Run("DDCostInvD", "delete", CStr(doc)))
            db.Sql("UPDATE GDocument SET IsCertified=0 WHERE ID=@p0", doc)
            ' Once uncertified, the document is deleted.
            Assert.Contains("deleted", db.Run("DDCostInvD", "delete", CStr(doc)))
            ' Deleting it removes its rows too.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDGDocument=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub AverageCostDifferenceAndItsSpreadOverThePeriodsIssues()
        Using db As New TestDb
            Dim doc = Document(db)
            ' Average 240/20 = 12; left 12 at book 160, so the difference is 160 - 12 * 12 = 16.
            Assert.Contains("ReturnID=" & doc, db.Run("DDCostInvD", "exec", "CreateCostInventoryDoc", "ID=" & doc))
            ' The average method writes one row with no project, carrying the whole difference of
            ' 16.
            Assert.Equal("-:16", Rows(db, doc))
            ' The plain average run leaves DocType empty; each other method sets its own code.
            Assert.Equal("", db.Text("SELECT DocType FROM GDocument WHERE ID=@p0", doc))
            ' Spread over the issues of Jan 12 - Jan 31 by quantity: 16 * 5/8 and 16 * 3/8.
            Assert.Contains("ReturnID=" & doc, db.Run("DDCostInvD", "exec", "CreateDetailCostInventoryDoc", "ID=" & doc))
            ' The detail run replaces the single row, since only the two project rows remain
            ' afterwards.
            Assert.Equal("1:10 2:6", Rows(db, doc))
            Assert.Equal("D", db.Text("SELECT DocType FROM GDocument WHERE ID=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub FifoDifferenceAndItsSpreadOverThePeriodsIssues()
        Using db As New TestDb
            Dim doc = Document(db)
            ' The 12 left are 10 of Jan 10 (140) and 2 of Jan 5 (20): FIFO 160, book 160.
            db.Sql("UPDATE DDStoreDRow SET Cost=60 WHERE IDDoc=92 AND IDGRProject=1")
            ' Book 240 - 90 = 150, so the difference is 150 - 160 = -10; spread -6.25 and -3.75.
            Assert.Contains("ReturnID=" & doc, db.Run("DDCostInvD", "exec", "CreateFIFOCostInventoryDoc", "ID=" & doc))
            ' The FIFO run writes a single row with no project, carrying -10, and sets DocType
            ' 'F'.
            Assert.Equal("-:-10", Rows(db, doc))
            Assert.Equal("F", db.Text("SELECT DocType FROM GDocument WHERE ID=@p0", doc))
            db.Run("DDCostInvD", "exec", "CreateFIFODetailCostInventoryDoc", "ID=" & doc)
            ' The FIFO spread of -6.25 and -3.75 shows as -6 and -4 after rounding.
            Assert.Equal("1:-6 2:-4", Rows(db, doc))
            Assert.Equal("FD", db.Text("SELECT DocType FROM GDocument WHERE ID=@p0", doc))
            ' Jan 10's receipt as two equal rows of 5 for 70 is valued as one of 10 for 140.
            db.Sql("UPDATE DDStoreDRow SET BaseQuantity=5, Cost=70 WHERE IDDoc=91")
            ' This second row of 5 for 70 on Jan 10 joins the updated first one.
            db.Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDReceiverStore, BaseQuantity, Cost, ArticleType, DealState, DocDate) VALUES (91, 1, 1, 5, 70, 'G', '', '2026-01-10')")
            db.Run("DDCostInvD", "exec", "CreateFIFOCostInventoryDoc", "ID=" & doc)
            ' A rerun replaces the previous rows, and the split receipt still gives -10, then -6
            ' and -4 in detail.
            Assert.Equal("-:-10", Rows(db, doc))
            db.Run("DDCostInvD", "exec", "CreateFIFODetailCostInventoryDoc", "ID=" & doc)
            Assert.Equal("1:-6 2:-4", Rows(db, doc))
        End Using
    End Sub

    <Fact>
    Public Sub AStoreFilterWithoutAFixedDateTakesNoBalanceSnapshot()
        Using db As New TestDb
            Dim doc = Document(db)
            ' Without a fixed date the rows give the whole stock; the snapshot would count Jan 5 twice.
            db.Sql("UPDATE GDocument SET IDDRStore=1 WHERE ID=@p0", doc)
            ' The snapshot repeats the Jan 5 receipt of 10 for 100. If it were added to the row
            ' flows, the average and the difference would change from 16.
            db.Sql("INSERT INTO DBalanceStore (IDGRArticle, IDDRStore, DocDate, DebitQFlow, DebitFlowBase) VALUES (1, 1, '2026-01-05', 10, 100)")
            db.Run("DDCostInvD", "exec", "CreateCostInventoryDoc", "ID=" & doc)
            Assert.Equal("-:16", Rows(db, doc))
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentBeforeTheFixedDateGivesErrCreateDoc()
        Using db As New TestDb
            Dim doc = Document(db)
            ' The fixed date for the Store section is stored as a whole-day OLE date (June 1,
            ' 2026). Every document dated before it is refused.
            db.SetOption("DateFixed", "Store", CInt(New Date(2026, 6, 1).ToOADate()))
            Assert.Contains("[MsgBox] Err_CreateDoc", db.Run("DDCostInvD", "exec", "CreateFIFOCostInventoryDoc", "ID=" & doc))
            ' The refusal happens before any correction row is written.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM DDStoreDRow WHERE IDGDocument=@p0", doc))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateSetsTotalsFromTheRowsAndUpdateTableStrucCreatesTheTable()
        Using db As New TestDb
            Dim a = Document(db)
            ' The second document has no EndDate; it only serves to show that a comma-separated ID
            ' list covers both documents in one call.
            Dim b = db.Add("DDCostInvD", "DocDate=2026-02-28")
            ' The rows are tied to their documents through both IDGDocument and IDDoc. Their
            ' amounts should total 5 + 7 = 12 for a and 3 for b.
            db.Sql("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, IDGRArticle, Amount) VALUES (@p0, @p0, 1, 5), (@p0, @p0, 1, 7), (@p1, @p1, 1, 3)", a, b)
            Dim output = db.Run("DDCostInvD", "exec", "AfterUpdate", "ID=" & a & "," & b)
            Assert.Equal(12D, db.Number("SELECT TotalAmount FROM GDocument WHERE ID=@p0", a))
            Assert.Equal(3D, db.Number("SELECT TotalAmount FROM GDocument WHERE ID=@p0", b))
            ' The generic GDocument AfterUpdate is called as well.
            Assert.Contains("[GDOCUMENT] AfterUpdate", output)
            ' No tmpCostInv work table may outlive AfterUpdate.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmpCostInv%'"))
            ' Dropping COSTINVNO shows that UpdateTableStruc adds the column back when it is
            ' missing.
            db.Sql("ALTER TABLE GDocument DROP COLUMN COSTINVNO")
            db.Run("DDCostInvD", "exec", "UpdateTableStruc")
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM pragma_table_info('GDocument') WHERE name='COSTINVNO'"))
        End Using
    End Sub

End Class

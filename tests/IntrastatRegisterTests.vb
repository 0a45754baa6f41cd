''' <summary>The three Intrastat code registers: DRIntrTransport, DRIntrCustomsProc, DRIntrTermDelivery.</summary>
Public Class IntrastatRegisterTests

    ''' <summary>
    ''' Runs once for each register; the name is both the command target and the table spliced into
    ''' every query, so it must match a real table.
    ''' </summary>
    <Theory>
    <InlineData("DRIntrTransport")>
    <InlineData("DRIntrCustomsProc")>
    <InlineData("DRIntrTermDelivery")>
    Public Sub AddSavesWithDXCodeTimestampAndFlagsThenEditAndDelete(ByVal type As String)
        Using db As New TestDb
            ' The row is added with SYS_FLAGS 300, yet the next check expects 44, so the stored
            ' flags are not just the value given. Add returns the new ID, which each later query
            ' and command uses.
            Dim id = db.Add(type, "Code=SEA", "Name=Sea", "SYS_FLAGS=300")
            Assert.Equal(44D, db.Number("SELECT SYS_FLAGS FROM " & type & " WHERE ID=@p0", id))
            ' Neither DXCODE nor TS is passed to Add, so these checks show that saving fills both.
            Assert.NotEqual("", db.Text("SELECT DXCODE FROM " & type & " WHERE ID=@p0", id))
            Assert.NotEqual("", db.Text("SELECT TS FROM " & type & " WHERE ID=@p0", id))
            ' The list output gives field names in upper case, as in CODE=SEA.
            Assert.Contains("CODE=SEA", db.Run(type, "list"))

            Assert.Contains("NAME=Ocean", db.Run(type, "edit", CStr(id), "Name=Ocean"))
            Assert.Equal("Ocean", db.Text("SELECT NAME FROM " & type & " WHERE ID=@p0", id))
            Assert.Contains("deleted", db.Run(type, "delete", CStr(id)))
            ' A count of zero shows that delete removed the one row and left nothing behind.
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM " & type))
        End Using
    End Sub

    <Theory>
    <InlineData("DRIntrTransport")>
    <InlineData("DRIntrCustomsProc")>
    <InlineData("DRIntrTermDelivery")>
    Public Sub UpdateRegisterXMLCopiesCodeIntoAGivenDXCode(ByVal type As String)
        Using db As New TestDb
            ' With UpdateRegisterXML on, the DXCode given as OLD is overwritten by the Code, so
            ' RAIL is read back.
            db.SetOption("GDocument", "UpdateRegisterXML", 1)
            Dim id = db.Add(type, "Code=RAIL", "Name=Rail", "DXCode=OLD")
            Assert.Equal("RAIL", db.Text("SELECT DXCODE FROM " & type & " WHERE ID=@p0", id))
        End Using
    End Sub

    <Theory>
    <InlineData("DRIntrTransport")>
    <InlineData("DRIntrCustomsProc")>
    <InlineData("DRIntrTermDelivery")>
    Public Sub MissingOrDuplicateCodeIsRefusedAndNothingSaved(ByVal type As String)
        Using db As New TestDb
            ' A missing Code is reported as error text in the output, not thrown, and the count of
            ' zero shows no row was written.
            Assert.Contains("error: CodeErr_MustHaveAValue", db.Run(type, "add", "Name=NoCode"))
            Assert.Equal(0D, db.Number("SELECT COUNT(*) FROM " & type))

            db.Add(type, "Code=AIR", "Name=Air")
            ' A second AIR is refused by a uniqueness check on CODE, and the count stays at the
            ' first row only.
            Assert.Contains("error: CODE: Err_NotUniqueValue", db.Run(type, "add", "Code=AIR", "Name=Again"))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM " & type))
        End Using
    End Sub

    <Fact>
    Public Sub AggregateRecordsMergesIntoTargetAndLogsWhenAudited()
        Using db As New TestDb
            Dim a = db.Add("DRIntrTermDelivery", "Code=EXW", "Name=a")
            Dim b = db.Add("DRIntrTermDelivery", "Code=FCA", "Name=b")
            Dim c = db.Add("DRIntrTermDelivery", "Code=DAP", "Name=c")
            ' The test creates SDSupply itself, with a column pointing at the register, so the
            ' merge has references to rewrite.
            db.Conn.Exec("CREATE TABLE SDSupply (ID INTEGER PRIMARY KEY, IDDRINTRTERMDELIVERY INTEGER)")
            db.Conn.Exec("INSERT INTO SDSupply (IDDRINTRTERMDELIVERY) VALUES (@p0), (@p1), (@p2)", a, b, c)
            ' Audit is switched on for this register so that the merge writes a SAFLog entry.
            db.SetOption("Audit", "REGISTER.DRIntrTermDelivery", 4)

            ' The records to merge are given as a comma list of IDs, and TargetID names the record
            ' that survives.
            Dim output = db.Run("DRIntrTermDelivery", "exec", "AggregateRecords", "ID=" & a & "," & b, "TargetID=" & c)

            Assert.Contains("result: True", output)
            ' All three SDSupply rows now point at DAP: the rows for EXW and FCA were rewritten
            ' and the DAP row was left alone.
            Assert.Equal(3D, db.Number("SELECT COUNT(*) FROM SDSupply WHERE IDDRINTRTERMDELIVERY=@p0", c))
            Assert.Equal(1D, db.Number("SELECT COUNT(*) FROM DRIntrTermDelivery"))
            ' The log entry is keyed by the target's ID and carries its code DAP as Name.
            Assert.Equal("DAP", db.Text("SELECT Name FROM SAFLog WHERE SAFType='DRIntrTermDelivery' AND RecID=@p0", c))
        End Using
    End Sub

End Class

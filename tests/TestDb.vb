''' <summary>A fresh database per test, opened as the start opens it, and the start's commands.</summary>
Public Class TestDb
    Implements IDisposable

    Public ReadOnly Conn As SAFConnection
    Private ReadOnly mFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "saf-test-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        Conn = SAFServer.Open(mFile)
    End Sub

    ''' <summary>Runs a command of the start (TYPE COMMAND ARGS…) and returns what it printed.</summary>
    Public Function Run(ByVal ParamArray args() As String) As String
        Dim w As New IO.StringWriter
        SAFStart.Program.Run(Conn, args(0), args(1).ToLowerInvariant(), args.Skip(2).ToList(), w)
        Return w.ToString()
    End Function

    ''' <summary>The ID that an "add" printed.</summary>
    Public Function Add(ByVal ParamArray args() As String) As Long
        Dim output = Run({args(0), "add"}.Concat(args.Skip(1)).ToArray())
        Assert.StartsWith("ID=", output)
        Return CLng(output.Trim().Substring(3))
    End Function

    Public Function Number(ByVal sql As String, ByVal ParamArray args() As Object) As Decimal
        Return CDec(If(Conn.Scalar(sql, args), 0))
    End Function

    Public Function Text(ByVal sql As String, ByVal ParamArray args() As Object) As String
        Dim v = Conn.Scalar(sql, args)
        Return If(TypeOf v Is Date, SAFConnection.FormatDate(CDate(v)), CStr(v))
    End Function

    ''' <summary>Runs SQL (SQLite) to seed data.</summary>
    Public Sub Sql(ByVal sql As String, ByVal ParamArray args() As Object)
        Conn.Exec(sql, args)
    End Sub

    ''' <summary>Articles NAIL (1) and BOLT (2), type G; stores MAIN (1) and SHOP (2).</summary>
    Public Sub SeedArticlesAndStores()
        Sql("INSERT INTO GRArticle (ID, Code, Name, ArticleType) VALUES (1, 'NAIL', 'Nail', 'G'), (2, 'BOLT', 'Bolt', 'G')")
        Sql("INSERT INTO DRStore (ID, Code) VALUES (1, 'MAIN'), (2, 'SHOP')")
    End Sub

    ''' <summary>Stock of an article in a store from an earlier posted receipt.</summary>
    Public Sub SeedStock(ByVal article As Integer, ByVal store As Integer, ByVal quantity As Decimal)
        Sql("INSERT INTO DDStoreDRow (IDDoc, IDGRArticle, IDReceiverStore, Quantity, BaseQuantity, ArticleType, DealState, DocDate) VALUES (999, @p0, @p1, @p2, @p2, 'G', '', '2026-01-01')", article, store, quantity)
    End Sub

    Public Sub SetOption(ByVal section As String, ByVal name As String, ByVal value As Object)
        Conn.Exec("INSERT INTO SAFOption (UserID, Category, Name, OptValue) VALUES (0, @p0, @p1, @p2)", section, name, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Db.Close()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        IO.File.Delete(mFile)
    End Sub
End Class

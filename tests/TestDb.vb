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

    Public Sub SetOption(ByVal section As String, ByVal name As String, ByVal value As Object)
        Conn.Exec("INSERT INTO SAFOption (UserID, Section, Name, Value) VALUES (0, @p0, @p1, @p2)", section, name, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Db.Close()
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        IO.File.Delete(mFile)
    End Sub
End Class

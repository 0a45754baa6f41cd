' The start: a console stand-in for the SAF application server. It opens the database, makes the
' business object named on the command line and calls its ISAFObject members, as the server does.
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Public Module Program

    Private Const Usage As String = "usage: SAFServer [--db FILE] TYPE list [FILTER] | add F=V … | edit ID F=V … | delete ID | exec NAME K=V … | sql ""STATEMENT"""

    Function Main(ByVal args() As String) As Integer
        Dim db = "saf.db"
        Dim a = args.ToList()
        If a.Count >= 2 AndAlso a(0) = "--db" Then db = a(1) : a.RemoveRange(0, 2)
        If a.Count >= 2 AndAlso a(0).Equals("sql", StringComparison.OrdinalIgnoreCase) Then a.Insert(0, "")
        If a.Count < 2 Then Console.Error.WriteLine(Usage) : Return 2
        Dim conn = SAFServer.Open(db)
        Return Run(conn, a(0), a(1).ToLowerInvariant(), a.Skip(2).ToList(), Console.Out)
    End Function

    ''' <summary>Runs one command of the start; the output goes to output. 0 on success, 1 when
    ''' the object refused, 2 on a usage error.</summary>
    Public Function Run(ByVal conn As SAFConnection, ByVal type As String, ByVal command As String, ByVal rest As List(Of String), ByVal output As IO.TextWriter) As Integer
        conn.Log = output
        If command = "sql" Then
            Dim sql = String.Join(" ", rest)
            If sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                For Each r In conn.Rows(SAFConnection.MapSql(sql))
                    output.WriteLine(String.Join(" ", r.Select(Function(kv) kv.Key & "=" & Show(kv.Value))))
                Next
            Else
                output.WriteLine("rows: " & conn.ExecuteSQL(sql))
            End If
            Return 0
        End If
        conn.Attributes(ISAFConnectAttributeEnum.SAFCallBack) = New ConsoleCallback(output)
        Dim obj = conn.Parent.NewObject(type)
        If command = "add" OrElse command = "edit" OrElse command = "delete" Then
            ' A save or delete is one transaction of the server: what a refused call wrote is undone.
            conn.Exec("SAVEPOINT request")
            Dim result = Run(conn, obj, command, rest, output)
            If result <> 0 Then conn.Exec("ROLLBACK TO request")
            conn.Exec("RELEASE request")
            Return result
        End If
        Return Run(conn, obj, command, rest, output)
    End Function

    Private Function Run(ByVal conn As SAFConnection, ByVal obj As ISAFObject, ByVal command As String, ByVal rest As List(Of String), ByVal output As IO.TextWriter) As Integer
        Select Case command
            Case "list"
                obj.Filter = String.Join(" ", rest)
                obj.Init()
                Do While Not obj.EOF
                    output.WriteLine(Describe(obj))
                    obj.NextRec()
                Loop
                Return 0
            Case "add"
                ' A row of a document is added to the document's rows.
                Dim doc = rest.FirstOrDefault(Function(kv) kv.StartsWith("IDGDocument=", StringComparison.OrdinalIgnoreCase))
                If doc IsNot Nothing AndAlso obj.Fields("IDGDocument") IsNot Nothing Then obj.Filter = "IDGDocument=" & CLng(doc.Substring(12))
                obj.Init()
                obj.AddNew()
                SetFields(obj, rest)
                HandOnDocument(conn, obj)
                If Not obj.Update() Then Return Refused(obj, output)
                output.WriteLine("ID=" & Show(obj.Field("ID")))
                Return 0
            Case "edit", "delete"
                If rest.Count = 0 Then output.WriteLine(Usage) : Return 2
                obj.Init()
                If Not obj.Find("ID=" & CLng(rest(0))) Then output.WriteLine("not found: " & rest(0)) : Return 1
                If command = "edit" Then
                    SetFields(obj, rest.Skip(1))
                    HandOnDocument(conn, obj)
                    If Not obj.Update() Then Return Refused(obj, output)
                    output.WriteLine(Describe(obj))
                Else
                    Dim ok As Boolean
                    Try
                        ok = obj.Delete()
                    Catch ex As Exception
                        output.WriteLine("error: " & ex.Message)
                        Return 1
                    End Try
                    If Not ok Then Return Refused(obj, output)
                    output.WriteLine("deleted: " & rest(0))
                End If
                Return 0
            Case "exec"
                If rest.Count = 0 Then output.WriteLine(Usage) : Return 2
                Dim p = New SAFParams
                ' The user answers the job's dialogs with the values given here.
                ParamsValue(p, "CallBack") = New ConsoleCallback(output, p)
                For Each kv In rest.Skip(1)
                    Dim i = kv.IndexOf("="c)
                    Dim key = kv.Substring(0, i), value = kv.Substring(i + 1)
                    If key.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                        Dim n = 1
                        For Each id In value.Split(","c)
                            ParamsValue(p, "ID", CStr(n)) = id.Trim()
                            n += 1
                        Next
                    ElseIf value.StartsWith("@") AndAlso value.Contains(":"c) Then
                        ' @TYPE:FILTER passes that object, read with the filter.
                        Dim c = value.IndexOf(":"c)
                        ParamsValue(p, key.Split("."c)) = conn.Parent.InitObject(value.Substring(1, c - 1), "", value.Substring(c + 1))
                    Else
                        ParamsValue(p, key.Split("."c)) = value
                    End If
                Next
                ' The object is opened on its records, on the first one the ID list names.
                obj.Init()
                If ParamsValue(p, "ID", "1") IsNot Nothing Then obj.Find("ID=" & CLng(Val(ParamsValue(p, "ID", "1"))))
                Dim ip As ISAFParams = p
                Dim result = obj.Execute(rest(0), ip)
                output.WriteLine("result: " & Show(result))
                output.Write(DirectCast(ip, SAFParams).Dump())
                Return 0
        End Select
        output.WriteLine(Usage)
        Return 2
    End Function

    Private Sub SetFields(ByVal obj As ISAFObject, ByVal pairs As IEnumerable(Of String))
        For Each kv In pairs
            Dim i = kv.IndexOf("="c)
            obj.Field(kv.Substring(0, i)) = kv.Substring(i + 1)
        Next
    End Sub

    ''' <summary>A row of a document (a record with IDGDocument) is edited as a child of its
    ''' document, as in a document session of the server: the document, opened by its class
    ''' (GDocument.DocName), becomes the row's Parent.</summary>
    Private Sub HandOnDocument(ByVal conn As SAFConnection, ByVal obj As ISAFObject)
        If obj.Fields("IDGDocument") Is Nothing Then Return
        Dim docID = obj.Field("IDGDocument")
        If docID Is Nothing Then Return
        Dim docName = conn.Scalar("SELECT DocName FROM GDocument WHERE ID = @p0", docID)
        If docName Is Nothing OrElse SAFServer.FindType(CStr(docName)) Is Nothing Then Return
        obj.Parent = conn.Parent.InitObject(CStr(docName), "", "ID=" & CLng(docID))
    End Sub

    ''' <summary>The error text the object reports under its last-error attribute.</summary>
    Private Function Refused(ByVal obj As ISAFObject, ByVal output As IO.TextWriter) As Integer
        output.WriteLine("error: " & Show(obj.Attributes(ISAFObjectAttributeEnum.sfcLastErrorDescription)))
        Return 1
    End Function

    Private Function Describe(ByVal obj As ISAFObject) As String
        Dim parts As New List(Of String)
        For Each f As SAFField In obj.Fields
            If f.IsColumn Then parts.Add(f.Name & "=" & Show(obj.Field(f.Name)))
        Next
        Return String.Join(" ", parts)
    End Function

    Private Function Show(ByVal v As Object) As String
        If v Is Nothing Then Return ""
        If TypeOf v Is Date Then Return SAFConnection.FormatDate(CDate(v))
        If TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return CDec(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is String OrElse v.GetType().IsPrimitive Then Return CStr(v)
        Return "<" & v.GetType().Name & ">"
    End Function

End Module

' Stand-in for the SAF server's connection (ISAFConnect): one SQLite database in place of SQL
' Server, the server's own procedures, options, audit settings and log.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Class SAFConnection
        Implements ISAFConnect

        Public ReadOnly Db As SqliteConnection
        ''' <summary>The server's log: where its procedures and the plain objects' commands are printed.</summary>
        Public Log As IO.TextWriter = Console.Out
        Private ReadOnly mServer As SAFServer

        Public Sub New(ByVal file As String)
            Db = New SqliteConnection("Data Source=" & file)
            Db.Open()
            mServer = New SAFServer(Me)
            ' SQL Server functions that the business objects' SQL calls.
            Db.CreateFunction("isnumeric", Function(v As Object) If(v IsNot Nothing AndAlso Not TypeOf v Is DBNull AndAlso IsNumeric(v), 1, 0))
            Exec("CREATE TABLE IF NOT EXISTS SAFOption (UserID INTEGER NOT NULL DEFAULT 0, Category TEXT NOT NULL, Name TEXT NOT NULL, OptValue TEXT)")
        End Sub

        ''' <summary>Dates are stored as ISO text: the date alone at midnight, else with the time.</summary>
        Public Shared Function FormatDate(ByVal d As Date) As String
            Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        End Function

        Private Shared ReadOnly IsoDate As New Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2})?$")

        ''' <summary>A value read from SQLite as the business objects expect it: NULL as Nothing,
        ''' ISO date text as a Date.</summary>
        Public Shared Function FromDb(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is String AndAlso IsoDate.IsMatch(CStr(v)) Then Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
            Return v
        End Function

        Public Shared Function ToDb(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return FormatDate(CDate(v))
            If TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Guid Then Return v.ToString()
            Return v
        End Function

        ''' <summary>The T-SQL of the business objects in SQLite's dialect, one rule an idiom.</summary>
        Public Shared Function MapSql(ByVal sql As String) As String
            ' A batch with a table variable: a temporary table, each statement mapped on its own.
            Dim batch = Regex.Match(sql, "^\s*declare\s+@(\w+)\s+table\s*(\([^)]*\))", RegexOptions.IgnoreCase)
            If batch.Success Then
                Dim name = "temp.tv_" & batch.Groups(1).Value
                Dim body = sql.Substring(batch.Length).Replace("@" & batch.Groups(1).Value, name)
                Dim statements = Regex.Split(body, "\r?\n\s*\r?\n(?=\s*(?:insert|update|delete|select)\b)", RegexOptions.IgnoreCase).Where(Function(x) x.Trim() <> "").Select(Function(x) MapSql(x))
                Return "DROP TABLE IF EXISTS " & name & "; CREATE TEMP TABLE " & name.Substring(5) & " " & batch.Groups(2).Value & "; " &
                       String.Join("; ", statements) & "; DROP TABLE " & name
            End If
            Dim s = sql
            s = Regex.Replace(s, "\s+WITH\s*\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bdbo\.", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "(?<![\w'])N'", "'")
            s = Regex.Replace(s, "^\s*TRUNCATE\s+TABLE\s+", "DELETE FROM ", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "^\s*IF\s+OBJECT_ID\s*\([^)]*\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+", "DROP TABLE IF EXISTS ", RegexOptions.IgnoreCase)
            ' SQL Server casts a date to int as its day number from 1900-01-01.
            s = Regex.Replace(s, "\bCAST\s*\(\s*([\w.]+)\s+AS\s+INT\s*\)", "CASE WHEN $1 GLOB '[0-9][0-9][0-9][0-9]-[0-9][0-9]-[0-9][0-9]*' THEN CAST(ROUND(JULIANDAY($1) - JULIANDAY('1900-01-01')) AS INTEGER) ELSE CAST($1 AS INTEGER) END", RegexOptions.IgnoreCase)
            ' SQL Server's exact numbers divide as decimals: in SQLite they are REAL.
            If Regex.IsMatch(s, "^\s*CREATE\s+TABLE", RegexOptions.IgnoreCase) Then s = Regex.Replace(s, "\b(money|smallmoney|(decimal|numeric)\s*\(\s*\d+\s*(,\s*\d+\s*)?\))", "REAL", RegexOptions.IgnoreCase)
            ' Index names are per table in SQL Server, per database in SQLite.
            s = Regex.Replace(s, "^\s*CREATE\s+(UNIQUE\s+)?INDEX\s+(\w+)\s+ON\s+(\w+)", "CREATE $1INDEX $3_$2 ON $3", RegexOptions.IgnoreCase)
            ' DELETE a FROM T a … → DELETE FROM T AS a …
            s = Regex.Replace(s, "^\s*DELETE\s+(\w+)\s+FROM\s+(\w+)\s+(?:AS\s+)?\1\b", "DELETE FROM $2 AS $1", RegexOptions.IgnoreCase)
            ' UPDATE a SET … FROM <tables joined by commas or INNER JOIN … ON> [WHERE w]
            ' → UPDATE T AS a SET … [FROM the other tables] WHERE the ON conditions AND w
            Dim m = Regex.Match(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(.*?)(?:\s+WHERE\s+(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' SET a.Col=… → SET Col=… (SQLite names the assigned column bare)
            Dim target = m.Groups(1).Value, assignments = Regex.Replace(m.Groups(2).Value, "(^|,)(\s*)" & target & "\.(\w+\s*=)", "$1$2$3", RegexOptions.IgnoreCase)
            If m.Success AndAlso Not Regex.IsMatch(m.Groups(3).Value, "\b(LEFT|RIGHT|OUTER)\b|\(", RegexOptions.IgnoreCase) Then
                Dim table As String = Nothing
                Dim others As New List(Of String), conds As New List(Of String)
                For Each item In Regex.Split(m.Groups(3).Value, "\s+INNER\s+JOIN\s+|\s*,\s*", RegexOptions.IgnoreCase)
                    Dim joinOn = Regex.Match(item, "^(.*?)\s+ON\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    Dim reference = If(joinOn.Success, joinOn.Groups(1).Value, item).Trim()
                    If joinOn.Success Then conds.Add("(" & joinOn.Groups(2).Value & ")")
                    Dim parts = Regex.Split(reference, "\s+(?:AS\s+)?", RegexOptions.IgnoreCase)
                    If parts(parts.Length - 1).Equals(target, StringComparison.OrdinalIgnoreCase) Then table = parts(0) Else others.Add(reference)
                Next
                If m.Groups(4).Success Then conds.Add("(" & m.Groups(4).Value & ")")
                If table IsNot Nothing Then
                    s = "UPDATE " & table & " AS " & target & " SET " & assignments &
                        If(others.Count > 0, " FROM " & String.Join(", ", others), "") &
                        If(conds.Count > 0, " WHERE " & String.Join(" AND ", conds), "")
                End If
            ElseIf m.Success Then
                ' Outer joins or derived tables: the FROM stays whole and the target joins it on its own row.
                Dim rest = s.Substring(m.Groups(3).Index)
                Dim own = Regex.Match(rest, "(?:^|\bJOIN\s+)(\w+)\s+(?:AS\s+)?" & target & "\b(?!\s*\.)", RegexOptions.IgnoreCase)
                If own.Success Then
                    Dim where = TopLevelWhere(rest), sameRow = "target_.rowid = " & target & ".rowid"
                    s = "UPDATE " & own.Groups(1).Value & " AS target_ SET " & assignments & " FROM " &
                        If(where < 0, rest & " WHERE " & sameRow, rest.Substring(0, where) & "WHERE " & sameRow & " AND (" & rest.Substring(where + 5) & ")")
                End If
            End If
            ' SELECT TOP n … → SELECT … LIMIT n, at the end of the (sub)query that holds it.
            Dim top = New Regex("\bSELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            m = top.Match(s)
            Do While m.Success
                Dim depth = 0, i = m.Index + m.Length
                Do While i < s.Length
                    If s(i) = "("c Then depth += 1
                    If s(i) = ")"c Then
                        If depth = 0 Then Exit Do
                        depth -= 1
                    End If
                    i += 1
                Loop
                Dim body = s.Substring(m.Index + m.Length, i - m.Index - m.Length).TrimEnd()
                Dim semicolon = body.EndsWith(";")
                s = s.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & body.TrimEnd(";"c) & " LIMIT " & m.Groups(2).Value & If(semicolon, ";", "") & s.Substring(i)
                m = top.Match(s)
            Loop
            Return s
        End Function

        ''' <summary>Where the statement's own WHERE stands (outside parentheses and quotes), or -1.</summary>
        Private Shared Function TopLevelWhere(ByVal s As String) As Integer
            For Each w As Match In Regex.Matches(s, "\bWHERE\b", RegexOptions.IgnoreCase)
                Dim before = s.Substring(0, w.Index)
                If before.Count(Function(c) c = "("c) = before.Count(Function(c) c = ")"c) AndAlso before.Count(Function(c) c = "'"c) Mod 2 = 0 Then Return w.Index
            Next
            Return -1
        End Function

        ' The current balance tables, which SQL Server keeps current itself: here each is rebuilt
        ' from the rows before a statement reads it.
        Private Shared ReadOnly CurrentRead As New Regex("\b(?:FROM|JOIN)\s+(?:dbo\.)?(DCurBalanceStore|DCurDRStockReserve)\b", RegexOptions.IgnoreCase)
        Private mKeepingCurrent As Boolean

        Private Sub KeepCurrent(ByVal sql As String)
            If mKeepingCurrent Then Return
            For Each table In CurrentRead.Matches(sql).Select(Function(x) x.Groups(1).Value.ToUpperInvariant()).Distinct().ToList()
                If table = "DCURBALANCESTORE" Then UpdateCurBalance() Else UpdateCurStockReserve()
            Next
        End Sub

        ''' <summary>DCurBalanceStore (also the server procedure Update_DCurBalance), per article and
        ''' store as the stock balance report's dated path gives it for today: the snapshots before
        ''' the fixed date, then the rows from that date to today that are not services, with no
        ''' pre-reserved ones and the reserved ones in RQuantity; BQuantity what open booked sales
        ''' orders have not yet delivered.</summary>
        Private Sub UpdateCurBalance()
            Dim fixedDate = Date.FromOADate(CDbl(GetOption(0, "DateFixed", "Store", 0)))
            mKeepingCurrent = True
            Try
                Exec("DELETE FROM DCurBalanceStore; INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, AltQuantity, RQuantity, RAltQuantity, BQuantity, AmountBase, AmountRef)" & vbLf &
                     "SELECT IDGRArticle, IDDRStore, SUM(Q), SUM(AQ), SUM(RQ), SUM(RAQ), SUM(BQ), SUM(AB), SUM(AR) FROM (" & vbLf &
                     "SELECT IDGRArticle, IDDRStore, SUM(DebitQFlow) - SUM(CreditQFlow) AS Q, SUM(DebitAltQFlow) - SUM(CreditAltQFlow) AS AQ, 0 AS RQ, 0 AS RAQ, 0 AS BQ, SUM(DebitFlowBase) - SUM(CreditFlowBase) AS AB, SUM(DebitFlowRef) - SUM(CreditFlowRef) AS AR" & vbLf &
                     "  FROM DBalanceStore WHERE IDDRStore IS NOT NULL AND DocDate < @p0 GROUP BY IDGRArticle, IDDRStore" & vbLf &
                     "UNION ALL SELECT IDGRArticle, IDReceiverStore, IIF(DealState = '', BaseQuantity, 0), IIF(DealState = '', AltQuantity, 0), IIF(DealState = 'R', BaseQuantity, 0), IIF(DealState = 'R', AltQuantity, 0), 0, IIF(DealState = 'P', 0, Cost), IIF(DealState = 'P', 0, CostRef)" & vbLf &
                     "  FROM DDStoreDRow WHERE IDReceiverStore IS NOT NULL AND ArticleType <> 'S' AND DocDate >= @p0 AND DocDate < @p1" & vbLf &
                     "UNION ALL SELECT IDGRArticle, IDSenderStore, -IIF(DealState = '', BaseQuantity, 0), -IIF(DealState = '', AltQuantity, 0), -IIF(DealState = 'R', BaseQuantity, 0), -IIF(DealState = 'R', AltQuantity, 0), 0, -IIF(DealState = 'P', 0, Cost), -IIF(DealState = 'P', 0, CostRef)" & vbLf &
                     "  FROM DDStoreDRow WHERE IDSenderStore IS NOT NULL AND ArticleType <> 'S' AND DocDate >= @p0 AND DocDate < @p1" & vbLf &
                     "UNION ALL SELECT R.IDGRArticle, R.IDDRStore, 0, 0, 0, 0, R.BaseQuantity - IFNULL((SELECT SUM(X.BaseQuantity) FROM DDStoreDRow X WHERE X.IDSDOrderRow = R.ID), 0), 0, 0" & vbLf &
                     "  FROM GDocument D INNER JOIN SDOrderRow R ON D.ID = R.IDDoc WHERE D.RefType = 'SDOrder' AND R.BookedOrder = 1 AND D.DocState <> 'F' AND R.ArticleType <> 'S' AND D.DocDate < @p1" & vbLf &
                     ") GROUP BY IDGRArticle, IDDRStore", If(fixedDate < #1/1/1900#, #12/30/1899#, fixedDate), Today.AddDays(1))
            Finally
                mKeepingCurrent = False
            End Try
        End Sub

        ''' <summary>DCurDRStockReserve, per lot, store and article: the lot's DRStockReserveRel
        ''' quantities through their DDStoreDRow row, a receiver row adding and a sender row taking
        ''' away; rows with no DealState in Quantity, R in RQuantity, P in PQuantity.</summary>
        Private Sub UpdateCurStockReserve()
            mKeepingCurrent = True
            Try
                Exec("DELETE FROM DCurDRStockReserve; INSERT INTO DCurDRStockReserve (SYS_FLAGS, IDDRStockReserve, IDDRStore, IDGRArticle, Quantity, AltQuantity, RQuantity, RAltQuantity, PQuantity, PAltQuantity)" & vbLf &
                     "SELECT 0, IDDRStockReserve, IDDRStore, IDGRArticle, SUM(IIF(DealState = '', Q, 0)), SUM(IIF(DealState = '', AQ, 0)), SUM(IIF(DealState = 'R', Q, 0)), SUM(IIF(DealState = 'R', AQ, 0)), SUM(IIF(DealState = 'P', Q, 0)), SUM(IIF(DealState = 'P', AQ, 0)) FROM (" & vbLf &
                     "SELECT REL.IDDRStockReserve, R.IDReceiverStore AS IDDRStore, R.IDGRArticle, IFNULL(R.DealState, '') AS DealState, REL.Quantity AS Q, IFNULL(REL.AltQuantity, 0) AS AQ" & vbLf &
                     "  FROM DRStockReserveRel REL INNER JOIN DDStoreDRow R ON R.ID = REL.IDDDStoreDRow WHERE R.IDReceiverStore IS NOT NULL" & vbLf &
                     "UNION ALL SELECT REL.IDDRStockReserve, R.IDSenderStore, R.IDGRArticle, IFNULL(R.DealState, ''), -REL.Quantity, -IFNULL(REL.AltQuantity, 0)" & vbLf &
                     "  FROM DRStockReserveRel REL INNER JOIN DDStoreDRow R ON R.ID = REL.IDDDStoreDRow WHERE R.IDSenderStore IS NOT NULL" & vbLf &
                     ") GROUP BY IDDRStockReserve, IDDRStore, IDGRArticle")
            Finally
                mKeepingCurrent = False
            End Try
        End Sub

        Private Function Command(ByVal sql As String, ByVal args() As Object) As SqliteCommand
            KeepCurrent(sql)
            If Environment.GetEnvironmentVariable("SAF_TRACE") = "1" Then Log.WriteLine("[sql] " & sql)
            Dim cmd = Db.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(args(i)))
            Next
            Return cmd
        End Function

        ''' <summary>Runs SQL (given in SQLite's dialect) with @p0, @p1 … taken from args.</summary>
        Public Function Exec(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using cmd = Command(sql, args)
                Try
                    Return cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    If Environment.GetEnvironmentVariable("SAF_TRACE") = "1" Then Log.WriteLine("[sql error] " & ex.Message)
                    Throw
                End Try
            End Using
        End Function

        Public Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
            Using cmd = Command(sql, args)
                Return FromDb(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>The rows of a query, each a case-insensitive map of column to value.</summary>
        Public Function Rows(ByVal sql As String, ByVal ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Using cmd = Command(sql, args), r = cmd.ExecuteReader()
                Do
                    While r.Read()
                        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To r.FieldCount - 1
                            If Not row.ContainsKey(r.GetName(i)) Then row(r.GetName(i)) = FromDb(r.GetValue(i))
                        Next
                        result.Add(row)
                    End While
                Loop While r.NextResult()
            End Using
            Return result
        End Function

        ''' <summary>For a view over one table, that table; else the name given.</summary>
        Public Function BaseTable(ByVal name As String) As String
            Dim sql = Scalar("SELECT sql FROM sqlite_master WHERE type = 'view' AND name = @p0 COLLATE NOCASE", name)
            If sql Is Nothing Then Return name
            Dim m = Regex.Match(CStr(sql), "\bFROM\s+(\w+)", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, name)
        End Function

        ''' <summary>The columns of a table with their declared types; empty when there is no table.</summary>
        Public Function TableColumns(ByVal table As String) As Dictionary(Of String, String)
            Dim cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each r In Rows("SELECT name, type FROM pragma_table_info(@p0)", table)
                cols(CStr(r("name"))) = CStr(If(r("type"), ""))
            Next
            Return cols
        End Function

        Public ReadOnly Property Server() As SAFServer
            Get
                Return mServer
            End Get
        End Property

        Private ReadOnly mAttributes As New Dictionary(Of ISAFConnectAttributeEnum, Object)

        ''' <summary>The session's attributes (SAFCallBack: the session's callback).</summary>
        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim v As Object = Nothing
                mAttributes.TryGetValue(index, v)
                Return v
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property Parent() As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFData(Me)
        End Function

        Public Function ExecuteSQL(ByVal sql As String, Optional ByVal options As Object = Nothing) As Object Implements ISAFConnect.ExecuteSQL
            Dim s = MapSql(sql)
            ' A write to a view over one table (L_PDReceiptD, …) goes to that table…
            Dim m = Regex.Match(s, "^(\s*(?:UPDATE|DELETE\s+FROM|INSERT\s+INTO)\s+)(\w+)", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim view = m.Groups(2).Value, table = BaseTable(view)
                If table <> view Then
                    s = m.Groups(1).Value & table & s.Substring(m.Length)
                    If Not m.Groups(1).Value.Trim().StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) Then
                        ' An update or delete touches only the rows that the view shows.
                        Dim [alias] = Regex.Match(s.Substring(m.Groups(1).Length + table.Length), "^\s+AS\s+(\w+)", RegexOptions.IgnoreCase)
                        Dim where = TopLevelWhere(s), shown = If([alias].Success, [alias].Groups(1).Value, table) & ".ID IN (SELECT ID FROM " & view & ")"
                        s = If(where < 0, s & " WHERE " & shown, s.Substring(0, where) & "WHERE " & shown & " AND (" & s.Substring(where + 5) & ")")
                    End If
                End If
            End If
            Return Exec(s)
        End Function

        ''' <summary>The server's own procedures: each is logged on the console and answers success;
        ''' BalanceMode answers the mode that SetBalanceMode last stored (option Database/BalanceMode).</summary>
        Public Function Execute(ByVal name As String, Optional ByVal params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            If String.Equals(name, "BalanceMode", StringComparison.OrdinalIgnoreCase) Then Return GetOption(0, "Database", "BalanceMode", 0)
            If String.Equals(name, "Update_DCurBalance", StringComparison.OrdinalIgnoreCase) Then UpdateCurBalance()
            If String.Equals(name, "SetBalanceMode", StringComparison.OrdinalIgnoreCase) Then
                Exec("DELETE FROM SAFOption WHERE UserID = 0 AND Category = 'Database' AND Name = 'BalanceMode'")
                Exec("INSERT INTO SAFOption (UserID, Category, Name, OptValue) VALUES (0, 'Database', 'BalanceMode', @p0)", ServFunctions.SAFServFunctions.ParamsValue(params, "Mode"))
            End If
            Log.WriteLine("[server] " & name & If(params Is Nothing, "", " " & DirectCast(params, SAFParams).Dump().Replace(vbCrLf, "; ").Replace(vbLf, "; ")))
            Return True
        End Function

        ''' <summary>The option stored for the user (else for user 0), or the default.</summary>
        Public Function GetUserOption(ByVal userID As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object Implements ISAFConnect.GetUserOption
            Dim r = Rows("SELECT OptValue FROM SAFOption WHERE Category = @p0 AND Name = @p1 AND UserID IN (@p2, 0) ORDER BY UserID DESC LIMIT 1", section, key, CLng(If(userID, 0)))
            If r.Count = 0 Then Return defaultValue
            Dim v = CStr(If(r(0)("OptValue"), ""))
            Dim l As Long, d As Double
            If Long.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then Return l
            If Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return v
        End Function

        Public Function GetOption(ByVal userID As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object Implements ISAFConnect.GetOption
            Return GetUserOption(0, section, key, defaultValue)
        End Function

        ''' <summary>The audit level set for the object type: option section "Audit", name
        ''' "SECTION.TYPE" (e.g. REGISTER.DRIntrTermDelivery = 4).</summary>
        Public Function GetAudit(ByVal userID As Object, ByVal section As String, ByVal objType As String, Optional ByVal defaultValue As Object = 0, Optional ByVal level As Object = Nothing) As Object Implements ISAFConnect.GetAudit
            Return GetUserOption(userID, "Audit", section & "." & objType, defaultValue)
        End Function

        Public Function WriteLog(ByVal action As LogActionEnum, ByVal objType As String, ByVal recID As Object, ByVal description As String, ByVal name As Object, Optional ByVal docDate As Object = Nothing) As Boolean Implements ISAFConnect.WriteLog
            Exec("INSERT INTO SAFLog (TS, Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                 Now, CInt(action), description, objType, recID, name, docDate, UserID)
            Return True
        End Function

        Public Sub BeginTrans(Optional ByVal type As SAFTransactionType = SAFTransactionType.SAFTransactionReadCommitted) Implements ISAFConnect.BeginTrans
            Exec("BEGIN")
        End Sub

        Public Sub CommitTrans() Implements ISAFConnect.CommitTrans
            Exec("COMMIT")
        End Sub

        Public Sub Rollback() Implements ISAFConnect.Rollback
            Try
                Exec("ROLLBACK")
            Catch ex As SqliteException
                ' No transaction was open.
            End Try
        End Sub

        Public ReadOnly Property UserID() As Integer Implements ISAFConnect.UserID
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property DBType() As DBTypeEnum Implements ISAFConnect.DBType
            Get
                Return DBTypeEnum.DBType_SQLServer
            End Get
        End Property
    End Class

End Namespace

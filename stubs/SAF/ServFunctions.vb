' Stand-in for the SAF framework's helper library (Mellaria.SAF.ServFunctions): the members that the
' business objects call, doing their work on the stand-in's SQLite database.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ' The let_ forms that the business objects call on ISAFObject.
        <Runtime.CompilerServices.Extension()> Public Sub let_Field(ByVal obj As ISAFObject, ByVal name As String, ByVal value As Object)
            obj.Field(name) = value
        End Sub

        <Runtime.CompilerServices.Extension()> Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal value As Object)
            obj.Attributes(index) = value
        End Sub

        ''' <summary>The property form obj.LetField(name) = value.</summary>
        <Runtime.CompilerServices.Extension()> Public Function LetField(ByVal obj As ISAFObject) As FieldLetter
            Return New FieldLetter(obj)
        End Function

        ''' <summary>The property form obj.LetAttributes(index) = value.</summary>
        <Runtime.CompilerServices.Extension()> Public Function LetAttributes(ByVal obj As ISAFObject) As AttributeLetter
            Return New AttributeLetter(obj)
        End Function

        ''' <summary>The value at the path of keys under p ("" is p's own value). A key may be a
        ''' string, a number or an array of keys.</summary>
        Public Property ParamsValue(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As Object
            Get
                Dim node = Navigate(p, keys, False)
                Return If(node Is Nothing, Nothing, node.Value)
            End Get
            Set(ByVal value As Object)
                Navigate(p, keys, True).Value = value
            End Set
        End Property

        ''' <summary>The children of the node at key, each a params of its own.</summary>
        Public Function ParamsObject(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As IEnumerable
            Dim node = Navigate(p, keys, False)
            If node Is Nothing Then Return New List(Of ISAFParams)
            Return node
        End Function

        Public Function ParamsCount(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As Integer
            Dim node = Navigate(p, keys, False)
            Return If(node Is Nothing, 0, node.Names.Count)
        End Function

        Private Function Navigate(ByVal p As ISAFParams, ByVal keys() As Object, ByVal create As Boolean) As SAFParams
            Dim node = DirectCast(p, SAFParams)
            Dim path = Flatten(keys).Where(Function(k) k <> "").ToList()
            ' A last key "Value" names the node's own value.
            If path.Count > 1 AndAlso String.Equals(path(path.Count - 1), "Value", StringComparison.OrdinalIgnoreCase) Then path.RemoveAt(path.Count - 1)
            For Each k In path
                node = node.Child(k, create)
                If node Is Nothing Then Return Nothing
            Next
            Return node
        End Function

        Private Iterator Function Flatten(ByVal keys As IEnumerable) As IEnumerable(Of String)
            For Each k In keys
                If TypeOf k Is Array Then
                    For Each s In Flatten(DirectCast(k, Array)) : Yield s : Next
                Else
                    Yield CStr(k)
                End If
            Next
        End Function

        ''' <summary>A new exchange code: the seed when one is given, else a new GUID.</summary>
        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal seed As String = "") As String
            If seed <> "" Then Return seed
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>Checks the unique indexes that the object's owner declares (index definitions
        ''' attribute, entries with Unique=True) against the table; "" when none clashes, else the
        ''' message.</summary>
        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Dim data = DirectCast(obj, SAFData)
            Dim owner As ISAFObject = If(obj.Parent, obj)
            Dim defs = TryCast(owner.Attributes(ISAFObjectAttributeEnum.sfcTableUserDefinedINFO), SAFParams)
            If defs Is Nothing Then Return ""
            Dim errs As String = ""
            For Each idx As SAFParams In defs
                If Not CBool(If(ParamsValue(idx, "Unique"), False)) Then Continue For
                Dim conds As New List(Of String), args As New List(Of Object), names As New List(Of String)
                Dim i = 1
                Do While idx.Exists("Field_" & i)
                    Dim f = CStr(ParamsValue(idx, "Field_" & i))
                    Dim v = obj.Field(f)
                    If v Is Nothing OrElse CStr(v) = "" Then Exit Do
                    conds.Add(f & " = @p" & args.Count) : args.Add(v) : names.Add(f)
                    i += 1
                Loop
                If conds.Count = 0 OrElse conds.Count < i - 1 Then Continue For
                Dim sql = "SELECT COUNT(*) FROM " & data.TableName & " WHERE " & String.Join(" AND ", conds)
                Dim id = obj.Field("ID")
                If id IsNot Nothing Then sql &= " AND ID <> @p" & args.Count : args.Add(id)
                If CLng(data.Connection.Scalar(sql, args.ToArray())) > 0 Then
                    errs &= String.Join(", ", names) & ": " & data.Connection.Parent.Translate("Err_NotUniqueValue") & vbCrLf
                End If
            Next
            Return errs.TrimEnd()
        End Function

        ''' <summary>Merges record id into the record ParamsValue(params, "TargetID"): the
        ''' referring columns that the owner's referring-tables attribute lists are pointed at the
        ''' target, then the record is deleted.</summary>
        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByVal params As ISAFParams) As Boolean
            Dim data = DirectCast(obj, SAFData)
            Dim target = CLng(Val(CStr(ParamsValue(params, "TargetID"))))
            If target = 0 OrElse target = id Then Return False
            Dim conn = data.Connection
            If CLng(conn.Scalar("SELECT COUNT(*) FROM " & data.TableName & " WHERE ID = @p0", target)) = 0 Then Return False
            Dim owner As ISAFObject = If(obj.Parent, obj)
            Dim refs = TryCast(owner.Attributes(ISAFObjectAttributeEnum.sfcTableUserDefinedGROUP_ACCESS_RIGHT), Object(,))
            If refs IsNot Nothing Then
                For i = 0 To refs.GetUpperBound(0)
                    Dim tbl = conn.BaseTable(CStr(refs(i, 0))), col = CStr(refs(i, 1))
                    If conn.TableColumns(tbl).ContainsKey(col) Then
                        conn.Exec("UPDATE " & tbl & " SET " & col & " = @p0 WHERE " & col & " = @p1", target, id)
                    End If
                Next
            End If
            conn.Exec("DELETE FROM " & data.TableName & " WHERE ID = @p0", id)
            Return True
        End Function

        ''' <summary>A date as a SQL literal.</summary>
        Public Function SQLDate(ByVal value As Object, Optional ByVal withTime As Boolean = False, Optional ByVal flag As Boolean = False) As String
            ' A number is an OLE date (0 is 1899-12-30).
            Dim d = If(TypeOf value Is Date OrElse TypeOf value Is String, CDate(value), Date.FromOADate(CDbl(If(value, 0))))
            Return "'" & SAFConnection.FormatDate(d) & "'"
        End Function

        ''' <summary>A number as a SQL literal.</summary>
        Public Function SQLDouble(ByVal value As Object) As String
            Return CDbl(If(value, 0)).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The stock of an article in a store from DDStoreDRow: receiver rows add their
        ''' BaseQuantity, sender rows subtract it; rows with a DealState (pre-reserved, reserved)
        ''' do not count. A date other than 0 counts the rows up to that date. Every caller passes
        ''' False for the three flags, and the stand-in has no other rows to count for them.</summary>
        Public Function CountStockBalance(ByVal conn As ISAFConnect, ByVal articleID As Object, ByVal storeID As Object, Optional ByVal toDate As Object = 0, Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) As Decimal
            Dim sql = "SELECT SUM(CASE WHEN IDReceiverStore = @p1 THEN BaseQuantity ELSE 0 END) - SUM(CASE WHEN IDSenderStore = @p1 THEN BaseQuantity ELSE 0 END) FROM DDStoreDRow " &
                      "WHERE IDGRArticle = @p0 AND (IDReceiverStore = @p1 OR IDSenderStore = @p1) AND IFNULL(DealState, '') = ''"
            Dim args As New List(Of Object) From {articleID, storeID}
            If TypeOf toDate Is Date Then sql &= " AND DocDate <= @p2" : args.Add(toDate)
            Return CDec(If(DirectCast(conn, SAFConnection).Scalar(sql, args.ToArray()), 0))
        End Function

        ''' <summary>Moves a row one place in its record set: "OB" is the record set (positioned on
        ''' the row, or the row is the one whose ID is ID/1), "Direction" is oaMovePrevious (or
        ''' Up/Previous) for up, anything else for down. The row swaps SortNo with its neighbour.</summary>
        Public Function MoveRecord(ByVal params As ISAFParams) As Boolean
            Dim ob = TryCast(ParamsValue(params, "OB"), ISAFObject)
            If ob Is Nothing Then Return False
            Dim id = ParamsValue(params, "ID", "1")
            If id IsNot Nothing AndAlso Not ob.Find("ID=" & CLng(id)) Then Return False
            If ob.EOF OrElse ob.BOF Then Return False
            Dim dir = CStr(If(ParamsValue(params, "Direction"), ""))
            Dim up = dir = CStr(CInt(ISAFObjectAttributeEnum.oaMovePrevious)) OrElse
                     {"up", "previous", "oamoveprevious"}.Contains(dir.ToLowerInvariant())
            Dim rowID = ob.Field("ID"), rowSort = ob.Field("SortNo")
            If Not (If(up, ob.PrevRec(), ob.NextRec())) Then Return False
            Dim otherSort = ob.Field("SortNo")
            ob.Field("SortNo") = rowSort
            If Not ob.Update() Then Return False
            ob.Find("ID=" & CLng(rowID))
            ob.Field("SortNo") = otherSort
            Return ob.Update()
        End Function

        ''' <summary>Clears the ID fields (IDxxx, integer) of the edited record that hold 0, so that
        ''' an unset reference is saved as no reference (NULL).</summary>
        Public Sub CheckIDFields(ByVal obj As ISAFObject)
            If obj.EOF Then Return
            For Each f As SAFField In obj.Fields
                If f.IsColumn AndAlso f.Kind = 1 AndAlso f.Name.Length > 2 AndAlso f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) Then
                    Dim v = obj.Field(f.Name)
                    If v IsNot Nothing AndAlso IsNumeric(v) AndAlso CDec(v) = 0 Then obj.Field(f.Name) = Nothing
                End If
            Next
        End Sub

        ''' <summary>The employee of the connection's user: the user option SAFUser/IDEREmployee, else Nothing.</summary>
        Public Function GetEmployeeID(ByVal conn As ISAFConnect) As Object
            Return conn.GetUserOption(conn.UserID, "SAFUser", "IDEREmployee", Nothing)
        End Function

        ''' <summary>The unit cost of an article in a store: the cost of the posted rows received
        ''' into the store (other than the document's own) over their quantity, else the article's
        ''' Cost.</summary>
        Public Function CountCost(ByVal conn As ISAFConnect, ByVal articleID As Object, ByVal storeID As Object, ByVal docID As Object, Optional ByVal flag As Boolean = False, Optional ByVal articleType As Object = Nothing, Optional ByVal flag2 As Object = Nothing) As Decimal
            Dim c = DirectCast(conn, SAFConnection)
            Dim cost = c.Scalar("SELECT SUM(Cost) / SUM(BaseQuantity) FROM DDStoreDRow WHERE IDGRArticle = @p0 AND IDReceiverStore = @p1 AND IFNULL(IDDoc, 0) <> @p2 AND IFNULL(DealState, '') = '' AND BaseQuantity <> 0", articleID, storeID, If(docID, 0))
            If cost Is Nothing Then cost = c.Scalar("SELECT Cost FROM GRArticle WHERE ID = @p0", articleID)
            Return CDec(If(cost, 0))
        End Function

        ''' <summary>Runs a query; False when the database refuses it.</summary>
        Public Function RunQuery(ByVal conn As ISAFConnect, ByVal sql As String) As Boolean
            Try
                DirectCast(conn, SAFConnection).Rows(SAFConnection.MapSql(sql))
                Return True
            Catch ex As Microsoft.Data.Sqlite.SqliteException
                Return False
            End Try
        End Function

        Public Function ExistsTable(ByVal conn As ISAFConnect, ByVal name As String) As Boolean
            Return DirectCast(conn, SAFConnection).TableColumns(name).Count > 0
        End Function

        ''' <summary>The user's table filter: the comma list of the table's IDs the user may see (user
        ''' option TableFilter/TABLE), "" when the user sees all.</summary>
        Public Function GetTableFilter(ByVal conn As ISAFConnect, ByVal table As String, Optional ByVal flag1 As Boolean = False, Optional ByVal prefix As String = "", Optional ByVal flag2 As Boolean = False, Optional ByRef withEmpty As Boolean = False) As String
            Return CStr(If(conn.GetUserOption(conn.UserID, "TableFilter", table, ""), ""))
        End Function

        ''' <summary>The date of the latest balance snapshot in the table on or before the date, else
        ''' the zero date (#12/30/1899#).</summary>
        Public Function GetBalanceDate(ByVal conn As ISAFConnect, ByVal toDate As Object, ByVal table As String) As Date
            Dim d = DirectCast(conn, SAFConnection).Scalar("SELECT MAX(DocDate) FROM " & table & " WHERE DocDate <= @p0", CDate(toDate))
            Return If(d Is Nothing, #12/30/1899#, CDate(d))
        End Function

        ''' <summary>Sets the current-currency columns of the table's rows that meet the filter: each
        ''' column X that has XRef beside it takes XRef when params' CurrencyMode starts with R, else
        ''' XBase where there is one (without XBase, X holds the base value as computed).</summary>
        Public Function SwitchCurFields(ByVal conn As ISAFConnect, ByVal table As String, ByVal params As ISAFParams, ByVal filter As String) As Boolean
            Dim c = DirectCast(conn, SAFConnection)
            Dim toRef = CStr(If(If(params Is Nothing, Nothing, ParamsValue(params, "CurrencyMode")), "")).StartsWith("R", StringComparison.OrdinalIgnoreCase)
            Dim cols = c.TableColumns(table)
            Dim sets = cols.Keys.Where(Function(x) cols.ContainsKey(x & "Ref") AndAlso (toRef OrElse cols.ContainsKey(x & "Base"))).Select(Function(x) x & " = " & x & If(toRef, "Ref", "Base")).ToList()
            If sets.Count > 0 Then c.Exec("UPDATE " & table & " SET " & String.Join(", ", sets) & " WHERE " & SAFConnection.MapSql(filter))
            Return True
        End Function

        ''' <summary>Fills the object's code fields (XCODES) with the codes of the records whose IDs its
        ''' ID fields (…XIDS) list, then saves it. The table is the ID field's name (GRARTICLEIDS →
        ''' GRArticle), else GRCompanyCat for a …CAT list, DRStore for a …STORE list and GRCompany for
        ''' the others; a category's code is its Category.</summary>
        Public Function FillCodes(ByVal obj As ISAFObject) As Boolean
            If obj Is Nothing OrElse obj.EOF Then Return False
            Dim conn = DirectCast(obj.SAFConnect, SAFConnection)
            Dim columns = obj.Fields.Cast(Of SAFField)().Where(Function(f) f.IsColumn).Select(Function(f) f.Name.ToUpperInvariant()).ToList()
            For Each codes In columns.Where(Function(n) n.EndsWith("CODES"))
                Dim stem = codes.Substring(0, codes.Length - 5)
                Dim ids = columns.Where(Function(n) n.EndsWith(stem & "IDS")).OrderBy(Function(n) If(n = stem & "IDS", 0, n.Length)).FirstOrDefault()
                If ids Is Nothing Then Continue For
                Dim table = ids.Substring(0, ids.Length - 3)
                If conn.TableColumns(table).Count = 0 Then table = If(table.EndsWith("CAT"), "GRCompanyCat", If(table.Contains("STORE"), "DRStore", "GRCompany"))
                Dim codeColumn = If(conn.TableColumns(table).ContainsKey("Code"), "Code", "Category")
                Dim list As New List(Of String)
                For Each part In CStr(If(obj.Field(ids), "")).Split(","c)
                    Dim id As Long
                    If Not Long.TryParse(part.Trim(), id) Then Continue For
                    Dim code = If(conn.TableColumns(table).Count = 0, Nothing, conn.Scalar("SELECT " & codeColumn & " FROM " & table & " WHERE ID = @p0", id))
                    If code IsNot Nothing Then list.Add(CStr(code))
                Next
                obj.Field(codes) = String.Join(",", list)
            Next
            Return obj.Update()
        End Function

        Public Function Round(ByVal value As Object, Optional ByVal digits As Integer = 0) As Decimal
            Return Math.Round(CDec(If(value, 0)), digits, MidpointRounding.AwayFromZero)
        End Function

    End Module

End Namespace

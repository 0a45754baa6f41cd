' Stand-in for the SAF server's generic data object (ISAFConnect.GetISAFObjectImpl): a record set
' over one table or query of the SQLite database, with its fields, filter, order, edit buffer and
' attributes. A business object wraps one and is its Parent.
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField
        Private ReadOnly mAttributes As New HashSet(Of ISAFFieldAttributeEnum)
        Private ReadOnly mLinkProperty As New SAFProperty
        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue

        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
            Get
                Return mAttributes.Contains(index)
            End Get
            Set(ByVal value As Boolean)
                If value Then mAttributes.Add(index) Else mAttributes.Remove(index)
            End Set
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        ''' <summary>The kind of value (SAFDataType's hundreds): 1 integer, 2 number, 3 text, 4 date,
        ''' 5 yes/no, 6 GUID, 7 linked object, 8 memo.</summary>
        Public ReadOnly Property Kind As Integer
            Get
                ' Some classes give the type as a DAO number: 1 yes/no, 2-4 and 16 integer, 5-7 and 20
                ' number, 8 date, 10 text, 11-12 memo, 15 GUID, 1000 linked object.
                Select Case CInt(FType)
                    Case 1 : Return 5
                    Case 2, 3, 4, 16 : Return 1
                    Case 5, 6, 7, 20 : Return 2
                    Case 8 : Return 4
                    Case 9, 10 : Return 3
                    Case 11, 12 : Return 8
                    Case 15 : Return 6
                    Case 1000 : Return 7
                End Select
                Return CInt(FType) \ 100
            End Get
        End Property

        ''' <summary>A column of the table (not an object field); a column may link too.</summary>
        Public ReadOnly Property IsColumn As Boolean
            Get
                Return Kind <> 7
            End Get
        End Property
    End Class

    Public Class SAFFields
        Implements ISAFFields
        Private ReadOnly mList As New List(Of ISAFField)

        Public Sub Clear() Implements ISAFFields.Clear
            mList.Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
            mList.Add(field)
        End Sub

        Public ReadOnly Property Count As Integer Implements ISAFFields.Count
            Get
                Return mList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As ISAFField Implements ISAFFields.Item
            Get
                If TypeOf index Is String Then Return mList.FirstOrDefault(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return mList(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Public Class SAFData
        Implements ISAFObject

        Private mConn As SAFConnection
        Private mParent As ISAFObject
        Private ReadOnly mFields As New SAFFields
        Private mQuery As String = ""
        Private mFilter As String = ""
        Private mOrder As String = ""
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mEdit As Dictionary(Of String, Object)
        Private ReadOnly mChanged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mIsNew As Boolean
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private mTag As Object
        Private mColumns As Dictionary(Of String, String)
        Private Shared mSavepoints As Integer
        Private ReadOnly mLinkProperty As New SAFProperty
        ''' <summary>The type a plain object was made for (NewObject of a type with no class).</summary>
        Public TypeName As String = ""

        Public Sub New(ByVal conn As SAFConnection)
            mConn = conn
        End Sub

        Public ReadOnly Property Connection As SAFConnection
            Get
                Return mConn
            End Get
        End Property

        ''' <summary>The table that the query reads ("SELECT * FROM T"), else the type name.</summary>
        Public ReadOnly Property TableName As String
            Get
                Dim m = Regex.Match(mQuery, "^\s*SELECT\s+\*\s+FROM\s+\[?(\w+)\]?\s*$", RegexOptions.IgnoreCase)
                If m.Success Then Return m.Groups(1).Value
                ' A query of columns from one table (no join) saves to that table.
                m = Regex.Match(mQuery, "^\s*SELECT\s+(?:(?!\bFROM\b).)+\s+FROM\s+(\w+)(?:\s+(?!WHERE\b)\w+)?\s*(?:WHERE\s+(?:(?!\b(?:FROM|JOIN)\b).)*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If TypeName = "" AndAlso m.Success Then Return m.Groups(1).Value
                Return TypeName
            End Get
        End Property

        ''' <summary>The table that saves go to: the table read, or for a view over one table
        ''' (a document type over GDocument) that table.</summary>
        Public ReadOnly Property WriteTable As String
            Get
                Return mConn.BaseTable(TableName)
            End Get
        End Property

        Private ReadOnly Property ReadSql As String
            Get
                Dim sql = mQuery
                If mFilter <> "" Then sql = "SELECT * FROM (" & mQuery & ") WHERE " & mFilter
                If mOrder <> "" Then sql &= " ORDER BY " & mOrder
                Return sql
            End Get
        End Property

        Private ReadOnly Property Current As Dictionary(Of String, Object)
            Get
                If mPos < 0 OrElse mPos >= mRows.Count Then Return Nothing
                Return mRows(mPos)
            End Get
        End Property

        ''' <summary>The kind of value a column holds (as SAFField.Kind), from Fields or else from
        ''' the table's declared type.</summary>
        Private Function KindOf(ByVal name As String, ByVal columns As Dictionary(Of String, String)) As Integer
            Dim f = TryCast(mFields(name), SAFField)
            If f IsNot Nothing Then Return f.Kind
            Dim t As String = ""
            If Not columns.TryGetValue(name, t) Then Return 0
            t = t.ToUpperInvariant()
            If t.Contains("INT") Then Return 1
            If t.Contains("DATE") OrElse t.Contains("TIME") Then Return 4
            If t.Contains("BIT") OrElse t.Contains("BOOL") Then Return 5
            If t.Contains("REAL") OrElse t.Contains("NUM") OrElse t.Contains("DEC") OrElse t.Contains("MONEY") OrElse t.Contains("FLOA") OrElse t.Contains("DOUB") Then Return 2
            Return 3
        End Function

        ''' <summary>A value as the column's kind stores it ("" for a non-text kind is NULL).</summary>
        Private Shared Function Convert(ByVal v As Object, ByVal kind As Integer) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is String AndAlso CStr(v) = "" AndAlso {1, 2, 4, 5}.Contains(kind) Then Return Nothing
            Select Case kind
                Case 1 : Return CLng(v)
                Case 2 : Return CDec(v)
                Case 4 : Return CDate(v)
                Case 5 : Return CBool(v)
                Case 3, 6, 8 : Return CStr(v)
            End Select
            Return v
        End Function

        Private Function LinkedObject(ByVal f As SAFField) As ISAFObject
            Dim key = If(f.LinkProperty.Value Is Nothing, "", CStr(f.LinkProperty.Value))
            Dim v = If(key = "", Nothing, Field(key))
            Dim q = If(f.LinkQuery = "", If(f.LinkProperty.Name = "", "ID", f.LinkProperty.Name) & "=<?>", f.LinkQuery)
            Dim o = mConn.Parent.InitObject(f.LinkObject, "", q.Replace("<?>", If(v Is Nothing, "NULL", CStr(SAFConnection.ToDb(v)))))
            o.Parent = If(mParent, Me)
            Return o
        End Function

        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            If String.Equals(name, "UpdateTableStruc", StringComparison.OrdinalIgnoreCase) Then Return UpdateTableStruc()
            If String.Equals(name, "DocUpdate", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(TypeName, "GDocument", StringComparison.OrdinalIgnoreCase) Then Return DocUpdate(params)
            mConn.Log.WriteLine("[" & If(SAFType = "", "object", SAFType) & "] " & name & If(params Is Nothing, "", " " & DirectCast(params, SAFParams).Dump().Replace(vbCrLf, "; ").Replace(vbLf, "; ")))
            Return True
        End Function

        ''' <summary>GDocument's DocUpdate: writes the header row of the document DocObj into
        ''' GDocument (the columns that DocObj has), inserting it under a new ID (given back to DocObj's
        ''' ID and IDREF) or updating it; an empty DocName is the document's type, an empty DocGUID is
        ''' given one.</summary>
        Private Function DocUpdate(ByVal params As ISAFParams) As Boolean
            Dim doc = TryCast(ServFunctions.SAFServFunctions.ParamsValue(params, "DocObj"), ISAFObject)
            If doc Is Nothing Then Return False
            Dim hasFields = doc.Fields.Count > 0
            Dim names As New List(Of String), args As New List(Of Object)
            For Each c In mConn.TableColumns("GDocument").Keys
                If c.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim f = If(hasFields, TryCast(doc.Fields(c), SAFField), Nothing)
                Dim v = doc.Field(c)
                If (hasFields AndAlso (f Is Nothing OrElse Not f.IsColumn)) Then Continue For
                If c.Equals("DocName", StringComparison.OrdinalIgnoreCase) AndAlso CStr(If(v, "")) = "" Then v = doc.SAFType
                If c.Equals("DocGUID", StringComparison.OrdinalIgnoreCase) AndAlso CStr(If(v, "")) = "" Then
                    v = Guid.NewGuid().ToString()
                    doc.Field(c) = v
                End If
                If v IsNot Nothing Then names.Add(c) : args.Add(v)
            Next
            Dim id = doc.Field("ID")
            If id IsNot Nothing AndAlso CLng(mConn.Scalar("SELECT COUNT(*) FROM GDocument WHERE ID = @p0", id)) > 0 Then
                args.Add(id)
                mConn.Exec("UPDATE GDocument SET " & String.Join(", ", names.Select(Function(n, i) n & " = @p" & i)) & " WHERE ID = @p" & names.Count, args.ToArray())
            Else
                If id IsNot Nothing Then names.Add("ID") : args.Add(id)
                mConn.Exec("INSERT INTO GDocument (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", args.ToArray())
                If id Is Nothing Then
                    id = mConn.Scalar("SELECT last_insert_rowid()")
                    doc.Field("ID") = id
                End If
            End If
            If Not hasFields OrElse doc.Fields("IDREF") IsNot Nothing Then doc.Field("IDREF") = id
            Return True
        End Function

        ''' <summary>Creates the table from Fields, or adds the columns it lacks.</summary>
        Private Function UpdateTableStruc() As Boolean
            Dim table = WriteTable
            If table = "" Then Return False
            Dim existing = mConn.TableColumns(table)
            Dim defs As New List(Of String)
            For Each f As SAFField In mFields
                If Not f.IsColumn OrElse existing.ContainsKey(f.Name) OrElse defs.Any(Function(d) d.StartsWith(f.Name & " ", StringComparison.OrdinalIgnoreCase)) Then Continue For
                Dim type = {"TEXT", "INTEGER", "REAL", "TEXT DEFAULT ''", "DATETIME", "BOOLEAN", "TEXT", "TEXT", "TEXT"}(Math.Min(Math.Max(f.Kind, 0), 8))
                If String.Equals(f.Name, "ID", StringComparison.OrdinalIgnoreCase) AndAlso existing.Count = 0 Then type = "INTEGER PRIMARY KEY AUTOINCREMENT"
                defs.Add(f.Name & " " & type)
            Next
            If existing.Count = 0 Then
                mConn.Exec("CREATE TABLE " & table & " (" & String.Join(", ", defs) & ")")
            Else
                For Each d In defs
                    mConn.Exec("ALTER TABLE " & table & " ADD COLUMN " & d)
                Next
            End If
            Return True
        End Function

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                If TypeName = "" AndAlso mParent IsNot Nothing Then Return mParent.SAFType
                Return TypeName
            End Get
        End Property

        Public Function Init() As Boolean Implements ISAFObject.Init
            Return Requery()
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            mEdit = Nothing
            mIsNew = False
            ' An object over a table this database lacks has no records.
            Dim missing = mQuery = "" OrElse (TableName <> "" AndAlso mConn.TableColumns(TableName).Count = 0)
            mRows = If(missing, New List(Of Dictionary(Of String, Object)), mConn.Rows(SAFConnection.MapSql(ReadSql)))
            mPos = 0
            Return True
        End Function

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            mChanged.Clear()
            For Each f As SAFField In mFields
                If f.DefaultValue IsNot Nothing Then mEdit(f.Name) = f.DefaultValue
            Next
            ' The new record's ID is given out now, so the owner's rules can use it before the save;
            ' as with an identity column, the ID of a deleted record is not given out again.
            Dim table = WriteTable
            If mConn.TableColumns(table).ContainsKey("ID") Then
                Dim used = If(mConn.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name = 'sqlite_sequence'") = 0, 0,
                              mConn.Scalar("SELECT IFNULL(MAX(seq), 0) FROM sqlite_sequence WHERE name = @p0 COLLATE NOCASE", table))
                mEdit("ID") = Math.Max(CLng(used), CLng(mConn.Scalar("SELECT IFNULL(MAX(ID), 0) FROM " & table))) + 1
            End If
            mIsNew = True
            Return True
        End Function

        Private Sub BeginEdit()
            If mEdit IsNot Nothing Then Return
            Dim row = Current
            If row Is Nothing Then Throw New InvalidOperationException("No current record")
            mEdit = New Dictionary(Of String, Object)(row, StringComparer.OrdinalIgnoreCase)
            mChanged.Clear()
            mIsNew = False
        End Sub

        ''' <summary>Saves the edit buffer: the record is written
        ''' (INSERT for a new record, else UPDATE) inside a savepoint, and the owner's rules
        ''' (Parent.IsValid) are asked, as a database server validates a written record; when they
        ''' refuse, the write is rolled back and the edit is kept.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            If mEdit Is Nothing Then Return True
            ' An owner's rules ask the fields' own check themselves (mData.IsValid).
            If mParent Is Nothing AndAlso Not IsValid Then Return False
            Dim table = WriteTable
            Dim columns = mConn.TableColumns(table)
            mColumns = columns
            Dim id As Object = If(mEdit.ContainsKey("ID"), mEdit("ID"), Nothing)
            ' A new record whose ID is already there (a document header written by DocUpdate) is updated.
            Dim insert = mIsNew AndAlso Not (id IsNot Nothing AndAlso CLng(mConn.Scalar("SELECT COUNT(*) FROM " & table & " WHERE ID = @p0", id)) > 0)
            Dim names As New List(Of String), args As New List(Of Object)
            For Each kv In mEdit
                If Not columns.ContainsKey(kv.Key) Then Continue For
                Dim f = TryCast(mFields(kv.Key), SAFField)
                If f IsNot Nothing AndAlso Not f.IsColumn Then Continue For
                If insert AndAlso kv.Value Is Nothing Then Continue For
                If Not mIsNew AndAlso Not mChanged.Contains(kv.Key) Then Continue For
                names.Add(kv.Key) : args.Add(kv.Value)
            Next
            Dim savepoint = "sp" & Threading.Interlocked.Increment(mSavepoints)
            mConn.Exec("SAVEPOINT " & savepoint)
            Try
                If insert Then
                    mConn.Exec("INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", args.ToArray())
                    If id Is Nothing Then id = mConn.Scalar("SELECT last_insert_rowid()")
                ElseIf names.Count > 0 Then
                    args.Add(id)
                    mConn.Exec("UPDATE " & table & " SET " & String.Join(", ", names.Select(Function(n, i) n & " = @p" & i)) & " WHERE ID = @p" & names.Count, args.ToArray())
                End If
                If mParent IsNot Nothing AndAlso Not mParent.IsValid Then
                    mConn.Exec("ROLLBACK TO " & savepoint)
                    mConn.Exec("RELEASE " & savepoint)
                    Return False
                End If
                mConn.Exec("RELEASE " & savepoint)
            Catch
                mConn.Exec("ROLLBACK TO " & savepoint)
                mConn.Exec("RELEASE " & savepoint)
                Throw
            End Try
            Dim saved = mConn.Rows("SELECT * FROM " & table & " WHERE ID = @p0", id)
            If saved.Count > 0 Then
                If Current Is Nothing OrElse Not Equals(CStr(Current("ID")), CStr(id)) Then
                    mRows.Add(saved(0))
                    mPos = mRows.Count - 1
                Else
                    mRows(mPos) = saved(0)
                End If
            End If
            mEdit = Nothing
            mIsNew = False
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            mEdit = Nothing
            mIsNew = False
            Return True
        End Function

        ''' <summary>Deletes the current record; first the records of its links that cascade
        ''' deletes, each through its own object's Delete.</summary>
        Public Function Delete() As Boolean Implements ISAFObject.Delete
            Dim row = Current
            If row Is Nothing Then Return False
            For Each f As SAFField In mFields
                If f.LinkObject = "" OrElse f.IsColumn OrElse (f.LinkAttributes And LinkAttributeEnum.cascadeDelete) = 0 Then Continue For
                Dim children = LinkedObject(f)
                Do While Not children.EOF
                    If Not children.Delete() Then
                        ' The refusing child's text is the owner's: kept in its error attribute and
                        ' raised as the classes raise a refused delete.
                        Dim text = CStr(If(children.Attributes(ISAFObjectAttributeEnum.saErrorDescription), ""))
                        mAttributes(ISAFObjectAttributeEnum.saErrorDescription) = text
                        If text <> "" Then Err.Raise(SAFErrorEnum.saDeleteFailure, "SAFServer", text)
                        Return False
                    End If
                Loop
            Next
            mConn.Exec("DELETE FROM " & WriteTable & " WHERE ID = @p0", row("ID"))
            mRows.RemoveAt(mPos)
            mEdit = Nothing
            Return True
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            mEdit = Nothing
            mPos = Math.Max(-1, Math.Min(mRows.Count, If(start Is Nothing, mPos, CInt(start)) + off))
            Return Current IsNot Nothing
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return Move(0, 0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return Move(0, mRows.Count - 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return Move(-1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return Move(1)
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        ''' <summary>Moves to the first record that meets the criteria (SQL), from the start.</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FIND_NEXT) As Boolean Implements ISAFObject.Find
            Dim ids = New HashSet(Of String)(mConn.Rows(SAFConnection.MapSql("SELECT ID FROM (" & ReadSql & ") WHERE " & vFind)).Select(Function(r) CStr(r("ID"))))
            mEdit = Nothing
            For i = 0 To mRows.Count - 1
                If mRows(i).ContainsKey("ID") AndAlso mRows(i)("ID") IsNot Nothing AndAlso ids.Contains(CStr(mRows(i)("ID"))) Then
                    mPos = i
                    Return True
                End If
            Next
            mPos = mRows.Count
            Return False
        End Function

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            Return True
        End Function

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        ''' <summary>The rows as an array (field, row), like a record set's GetRows.</summary>
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim first = If(start Is Nothing, Math.Max(mPos, 0), CInt(start))
            Dim n = If(rows < 0, mRows.Count - first, Math.Min(rows, mRows.Count - first))
            If n <= 0 Then Return Nothing
            Dim names = mRows(first).Keys.ToList()
            Dim result(names.Count - 1, n - 1) As Object
            For r = 0 To n - 1
                For c = 0 To names.Count - 1
                    result(c, r) = mRows(first + r)(names(c))
                Next
            Next
            Return result
        End Function

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        ''' <summary>A column's value (Nothing for NULL), or for a link field the linked object
        ''' positioned on the linked row. Setting a value starts an edit of the current record.</summary>
        Default Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim f = TryCast(mFields(pIndex), SAFField)
                If f IsNot Nothing AndAlso f.LinkObject <> "" AndAlso Not f.IsColumn Then Return LinkedObject(f)
                ' A column that links reads as its object under the object's name (IDREF → GDOCUMENT).
                If f Is Nothing Then f = mFields.Cast(Of SAFField).FirstOrDefault(Function(x) x.IsColumn AndAlso String.Equals(x.LinkObject, pIndex, StringComparison.OrdinalIgnoreCase))
                If f IsNot Nothing AndAlso f.IsColumn AndAlso f.LinkObject <> "" AndAlso Not String.Equals(f.Name, pIndex, StringComparison.OrdinalIgnoreCase) Then Return LinkedObject(f)
                Dim v As Object = Nothing
                If mEdit IsNot Nothing Then
                    mEdit.TryGetValue(pIndex, v)
                    Return v
                End If
                Dim row = Current
                If row IsNot Nothing AndAlso row.TryGetValue(pIndex, v) Then Return v
                Return Nothing
            End Get
            Set(ByVal value As Object)
                BeginEdit()
                If mColumns Is Nothing Then mColumns = mConn.TableColumns(WriteTable)
                mEdit(pIndex) = If(IsReference(value) AndAlso Not TypeOf value Is String, value, Convert(value, KindOf(pIndex, mColumns)))
                mChanged.Add(pIndex)
            End Set
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal value As String)
                mOrder = If(value, "")
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mFilter = If(value, "")
            End Set
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(ByVal value As String)
                mQuery = If(value, "")
            End Set
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mEdit Is Nothing AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mEdit Is Nothing AndAlso mPos >= mRows.Count
            End Get
        End Property

        ''' <summary>The fields' own check: a text no longer than its size.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                If mEdit Is Nothing Then Return True
                For Each f As SAFField In mFields
                    Dim v As Object = Nothing
                    If f.Size > 0 AndAlso (f.Kind = 3) AndAlso mEdit.TryGetValue(f.Name, v) AndAlso v IsNot Nothing AndAlso CStr(v).Length > f.Size Then
                        mAttributes(ISAFObjectAttributeEnum.sfcLastErrorDescription) = f.Name & ": " & mConn.Parent.Translate("Err_ValueTooLong")
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                mEdit = Nothing
                mPos = CInt(value)
            End Set
        End Property

        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                If index = ISAFObjectAttributeEnum.saIsNew Then Return mIsNew
                Dim v As Object = Nothing
                mAttributes.TryGetValue(index, v)
                Return v
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag
            Get
                Return mTag
            End Get
            Set(ByVal value As Object)
                mTag = value
            End Set
        End Property

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConn
            End Get
            Set(ByVal value As ISAFConnect)
                mConn = DirectCast(value, SAFConnection)
            End Set
        End Property

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(ByVal value As ISAFObject)
                mParent = value
            End Set
        End Property
    End Class

End Namespace

' Stand-in for the SAF application server: the server object that hands out business objects and
' params, the connection to its database (SQLite here, in place of SQL Server), the console
' callback and the let_ helpers. It does the server's part and no more.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Module SAFObjectExtensions
        <Extension()> Public Sub let_Field(ByVal obj As ISAFObject, ByVal name As String, ByVal value As Object)
            obj.Field(name) = value
        End Sub

        <Extension()> Public Sub let_Attributes(ByVal obj As ISAFObject, ByVal index As ISAFObjectAttributeEnum, ByVal value As Object)
            obj.Attributes(index) = value
        End Sub

        ''' <summary>The property form obj.LetField(name) = value.</summary>
        <Extension()> Public Function LetField(ByVal obj As ISAFObject) As FieldLetter
            Return New FieldLetter(obj)
        End Function

        ''' <summary>The property form obj.LetAttributes(index) = value.</summary>
        <Extension()> Public Function LetAttributes(ByVal obj As ISAFObject) As AttributeLetter
            Return New AttributeLetter(obj)
        End Function
    End Module

    Public Class FieldLetter
        Private ReadOnly mObj As ISAFObject
        Public Sub New(ByVal obj As ISAFObject)
            mObj = obj
        End Sub
        Default Public WriteOnly Property Item(ByVal name As String) As Object
            Set(ByVal value As Object)
                mObj.Field(name) = value
            End Set
        End Property
    End Class

    Public Class AttributeLetter
        Private ReadOnly mObj As ISAFObject
        Public Sub New(ByVal obj As ISAFObject)
            mObj = obj
        End Sub
        Default Public WriteOnly Property Item(ByVal index As ISAFObjectAttributeEnum) As Object
            Set(ByVal value As Object)
                mObj.Attributes(index) = value
            End Set
        End Property
    End Class

    ''' <summary>The server object (ISAFConnect.Parent).</summary>
    Public Class SAFServer
        Public ReadOnly Connection As SAFConnection
        Private Shared mTypes As List(Of Type)

        Public Sub New(ByVal connection As SAFConnection)
            Me.Connection = connection
        End Sub

        ''' <summary>Opens the database file; a new file gets Schema.sql and each business
        ''' object's UpdateTableStruc.</summary>
        Public Shared Function Open(ByVal file As String) As SAFConnection
            Dim isNew = Not System.IO.File.Exists(file)
            Dim conn As New SAFConnection(file)
            If isNew Then
                Dim schema = Path.Combine(AppContext.BaseDirectory, "Schema.sql")
                If System.IO.File.Exists(schema) Then conn.Exec(System.IO.File.ReadAllText(schema))
                For Each t In ObjectTypes()
                    Try
                        Dim o = DirectCast(Activator.CreateInstance(t), ISAFObject)
                        o.SAFConnect = conn
                        o.Execute("UpdateTableStruc")
                    Catch ex As Exception
                        Console.Error.WriteLine("UpdateTableStruc " & t.Name & ": " & ex.Message)
                    End Try
                Next
            End If
            Return conn
        End Function

        ''' <summary>The business object classes of the loaded library (those with a ProgId).</summary>
        Public Shared Function ObjectTypes() As List(Of Type)
            If mTypes Is Nothing Then
                Try
                    Assembly.Load("MellariaSAFSAFStore")
                Catch ex As Exception
                End Try
                mTypes = AppDomain.CurrentDomain.GetAssemblies().
                    SelectMany(Function(a) a.GetTypes()).
                    Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(ISAFObject).IsAssignableFrom(t) AndAlso t.GetCustomAttribute(Of ProgIdAttribute)() IsNot Nothing).
                    OrderBy(Function(t) t.Name).ToList()
            End If
            Return mTypes
        End Function

        ''' <summary>The class whose SAFType, name or ProgId is type, or Nothing.</summary>
        Public Shared Function FindType(ByVal type As String) As Type
            For Each t In ObjectTypes()
                If String.Equals(t.Name, type, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(t.GetCustomAttribute(Of ProgIdAttribute)().Value, type, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>A business object by SAFType or ProgId, its SAFConnect set; otherwise a plain
        ''' data object over the table of that name.</summary>
        Public Function NewObject(ByVal type As String) As ISAFObject
            Dim t = FindType(type)
            If t IsNot Nothing Then
                Dim o = DirectCast(Activator.CreateInstance(t), ISAFObject)
                o.SAFConnect = Connection
                Return o
            End If
            Dim d As New SAFData(Connection)
            d.TypeName = type
            d.Query = "SELECT * FROM " & type
            Return d
        End Function

        ''' <summary>A SELECT runs as given; a type name makes that object with the filter applied.</summary>
        Public Function InitObject(Optional ByVal query As Object = "", Optional ByVal p2 As Object = "", Optional ByVal filter As Object = "", Optional ByVal p4 As Object = "", Optional ByVal recordsetType As Object = Nothing) As ISAFObject
            Dim q = CStr(query).Trim()
            Dim o As ISAFObject
            If q.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) OrElse q.StartsWith("WITH", StringComparison.OrdinalIgnoreCase) OrElse q.StartsWith("(", StringComparison.Ordinal) Then
                o = New SAFData(Connection)
                o.Query = q
            Else
                o = NewObject(q)
            End If
            o.Filter = CStr(If(filter, ""))
            o.Init()
            Return o
        End Function

        Public Function newISAFParams() As ISAFParams
            Return New SAFParams
        End Function

        ''' <summary>There is no dictionary: the key is the text.</summary>
        Public Function Translate(ByVal key As String, Optional ByVal language As Object = Nothing, Optional ByVal language2 As Object = Nothing) As String
            Return key
        End Function
    End Class

    ''' <summary>The callback of a console session: messages are printed, dialogs answer OK with
    ''' each entry's default as its value. Log keeps what was printed.</summary>
    Public Class ConsoleCallback
        Implements ISAFCallback
        Public ReadOnly Log As New List(Of String)
        Private ReadOnly mOutput As IO.TextWriter

        Public Sub New(Optional ByVal output As IO.TextWriter = Nothing)
            mOutput = If(output, Console.Out)
        End Sub

        Private Sub Print(ByVal text As String)
            Log.Add(text)
            mOutput.WriteLine(text)
        End Sub

        Public Function MsgBox(ByVal userID As Object, ByVal text As String, Optional ByVal style As SAFMsgBoxStyle = SAFMsgBoxStyle.saflInformation) As Object Implements ISAFCallback.MsgBox
            Print("[MsgBox] " & text)
            Return 1
        End Function

        Public Function Notify(ByVal userID As Object, ByVal kind As enuSAFNotifies, Optional ByVal text As String = "", Optional ByVal value As Object = Nothing) As Object Implements ISAFCallback.Notify
            Print("[Notify " & kind.ToString() & "] " & text & If(value Is Nothing, "", " " & CStr(value)))
            Return True
        End Function

        Public Function InputBox(ByVal userID As Object, ByRef params As ISAFParams, Optional ByVal style As SAFMsgBoxStyle = SAFMsgBoxStyle.saflOkCancel) As Boolean Implements ISAFCallback.InputBox
            Dim p = DirectCast(params, SAFParams)
            For Each c As SAFParams In p
                If c.Exists("DefaultValue") Then c.Value = c.Child("DefaultValue", False).Value
            Next
            Print("[InputBox] " & p.Dump().Replace(vbCrLf, "; ").Replace(vbLf, "; "))
            Return True
        End Function
    End Class

End Namespace

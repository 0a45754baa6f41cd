' Stand-in for the SAF application server: the server object that hands out business objects and
' params, the connection to its database (SQLite here, in place of SQL Server), the console
' callback and the let_ helpers. It does the server's part and no more.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET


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
    Public Interface ISAFServer
        Function InitObject(Optional ByVal query As Object = "", Optional ByVal p2 As Object = "", Optional ByVal filter As Object = "", Optional ByVal p4 As Object = "", Optional ByVal recordsetType As Object = Nothing) As ISAFObject
        Function NewObject(ByVal type As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal key As String, Optional ByVal language As Object = Nothing, Optional ByVal language2 As Object = Nothing) As String
        ReadOnly Property Attributes(ByVal index As Object) As Object
    End Interface

    Public Class SAFServer
        Implements ISAFServer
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
        Public Function NewObject(ByVal type As String) As ISAFObject Implements ISAFServer.NewObject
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
        Public Function InitObject(Optional ByVal query As Object = "", Optional ByVal p2 As Object = "", Optional ByVal filter As Object = "", Optional ByVal p4 As Object = "", Optional ByVal recordsetType As Object = Nothing) As ISAFObject Implements ISAFServer.InitObject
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

        ''' <summary>The server's attributes: which licensed modules are enabled. The stand-in
        ''' enables none.</summary>
        Public ReadOnly Property Attributes(ByVal index As Object) As Object Implements ISAFServer.Attributes
            Get
                Return False
            End Get
        End Property

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        ''' <summary>There is no dictionary: the key is the text.</summary>
        Public Function Translate(ByVal key As String, Optional ByVal language As Object = Nothing, Optional ByVal language2 As Object = Nothing) As String Implements ISAFServer.Translate
            Return key
        End Function
    End Class

    ''' <summary>The callback of a console session: messages are printed, dialogs answer OK with
    ''' each entry's answer (given when the callback is made), else its default, else the first of its
    ''' choices; a progress is cancelled when the answers hold Cancel. Log keeps what was printed.</summary>
    Public Class ConsoleCallback
        Implements ISAFCallback
        Public ReadOnly Log As New List(Of String)
        Private ReadOnly mOutput As IO.TextWriter
        Private ReadOnly mAnswers As SAFParams

        ''' <param name="answers">What the user answers to a dialog's entries (by name), if anything.</param>
        Public Sub New(Optional ByVal output As IO.TextWriter = Nothing, Optional ByVal answers As ISAFParams = Nothing)
            mOutput = If(output, Console.Out)
            mAnswers = TryCast(answers, SAFParams)
        End Sub

        Private Sub Print(ByVal text As String)
            Log.Add(text)
            mOutput.WriteLine(text)
        End Sub

        Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
            Print("[CallBack] " & sCommand & " " & sMessage)
            Return Nothing
        End Function

        Public Function MsgBox(Optional ByVal callerID As Integer = 0, Optional ByVal Prompt As String = "", Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Print("[MsgBox] " & Prompt)
            Return SAFMsgBoxResult.OK
        End Function

        Public Function Notify(Optional ByVal callerID As Integer = 0, Optional ByVal eNotify As enuSAFNotifies = 0, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            Print("[Notify " & eNotify.ToString() & "] " & sMessage & If(vParam Is Nothing, "", " " & CStr(vParam)))
            ' The user presses Cancel on the progress when the answers hold Cancel.
            Return mAnswers Is Nothing OrElse Not mAnswers.Exists("Cancel")
        End Function

        Public Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
            Dim p = DirectCast(Params, SAFParams)
            For Each name In p.Names
                Dim c = p.Child(name, False)
                Dim answer = If(mAnswers Is Nothing, Nothing, mAnswers.Child(name, False))
                If answer IsNot Nothing AndAlso answer.Value IsNot Nothing Then
                    c.Value = answer.Value
                ElseIf c.Exists("DefaultValue") Then
                    c.Value = c.Child("DefaultValue", False).Value
                ElseIf TypeOf c.Value Is Array AndAlso DirectCast(c.Value, Array).Length > 0 Then
                    c.Value = DirectCast(c.Value, Array).GetValue(0)
                End If
            Next
            Print("[InputBox] " & p.Dump().Replace(vbCrLf, "; ").Replace(vbLf, "; "))
            Return True
        End Function

        Public Function AfterUpdate(ByRef Params As ISAFParams) As Object Implements ISAFCallback.AfterUpdate
            Return Nothing
        End Function
    End Class

End Namespace

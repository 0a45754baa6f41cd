' Stand-in for the SAF framework's params library: a tree of named values, each node holding a
' value of its own and ordered children.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable
        Function Exists(ByVal key As String) As Boolean
        Property ParamsValue(ByVal key As Object, Optional ByVal subKey As Object = Nothing) As Object
        Function ParamsCount(ByVal key As Object) As Integer
    End Interface

    ''' <summary>The params accessors in function form (get_ParamsValue, set_ParamsValue).</summary>
    Public Module SAFParamsAccessors
        Public Function get_ParamsValue(ByVal p As ISAFParams, ByVal key As Object, Optional ByVal subKey As Object = Nothing) As Object
            Return p.ParamsValue(key, subKey)
        End Function

        Public Sub set_ParamsValue(ByVal p As ISAFParams, ByVal key As Object, ByVal value As Object)
            p.ParamsValue(key) = value
        End Sub
    End Module

    Public Class SAFParams
        Implements ISAFParams

        Public Value As Object
        Public ReadOnly Names As New List(Of String)
        Private ReadOnly mChildren As New Dictionary(Of String, SAFParams)(StringComparer.OrdinalIgnoreCase)

        Public Function Exists(ByVal key As String) As Boolean Implements ISAFParams.Exists
            Return mChildren.ContainsKey(key)
        End Function

        Public Property ParamsValue(ByVal key As Object, Optional ByVal subKey As Object = Nothing) As Object Implements ISAFParams.ParamsValue
            Get
                Return Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(Me, key, If(subKey, ""))
            End Get
            Set(ByVal value As Object)
                Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(Me, key, If(subKey, "")) = value
            End Set
        End Property

        Public Function ParamsCount(ByVal key As Object) As Integer Implements ISAFParams.ParamsCount
            Return Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsCount(Me, key)
        End Function

        ''' <summary>The child named key; with create, it is added when missing.</summary>
        Public Function Child(ByVal key As String, ByVal create As Boolean) As SAFParams
            Dim c As SAFParams = Nothing
            If mChildren.TryGetValue(key, c) Then Return c
            If Not create Then Return Nothing
            c = New SAFParams
            mChildren(key) = c
            Names.Add(key)
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Names.Select(Function(n) mChildren(n)).GetEnumerator()
        End Function

        ''' <summary>The tree as text, one "path=value" a line (for the console).</summary>
        Public Function Dump(Optional ByVal prefix As String = "") As String
            Dim sb As New System.Text.StringBuilder
            For Each n In Names
                Dim c = mChildren(n)
                Dim path = If(prefix = "", n, prefix & "/" & n)
                If c.Value IsNot Nothing Then sb.AppendLine(path & "=" & DescribeValue(c.Value))
                sb.Append(c.Dump(path))
            Next
            Return sb.ToString()
        End Function

        Private Shared Function DescribeValue(ByVal v As Object) As String
            If TypeOf v Is Date Then Return Mellaria.SAF.SAFTypeLibNET.SAFConnection.FormatDate(CDate(v))
            If TypeOf v Is String OrElse v.GetType().IsPrimitive OrElse TypeOf v Is Decimal Then Return CStr(v)
            Return "<" & v.GetType().Name & ">"
        End Function
    End Class

End Namespace

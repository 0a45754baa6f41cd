Partial Public Class SDConsignmD

    ''' <summary>
    ''' Zero becomes the unquoted word Null; 42 becomes "42".
    ''' </summary>
    Private Function IDNull(ByVal pID As Integer) As String

        IDNull = If(pID = 0, "Null", CStr(pID))

    End Function
    Public Function SetShippedQuantity(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object

    End Function

End Class

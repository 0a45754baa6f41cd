Partial Public Class SDConsignmD

    ''' <summary>
    ''' Zero becomes the unquoted word Null; 42 becomes "42".
    ''' </summary>
    Private Function IDNull(ByVal pID As Integer) As String

        IDNull = If(pID = 0, "Null", CStr(pID))

    End Function
    ''' <summary>
    ''' The rows of each consignment that Params ID names are shipped in full: their ShippedQuantity
    ''' takes their Quantity. Returns Nothing.
    ''' </summary>
    Public Function SetShippedQuantity(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        Dim DocParam As SAFParamsTypeLib.ISAFParams
        Dim Doc As SAFTypeLibNET.ISAFObject, Rows As SAFTypeLibNET.ISAFObject
        SetShippedQuantity = Nothing
        For Each DocParam In ServFunctions.SAFServFunctions.ParamsObject(Params, "ID")
            Doc = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & CLng(ServFunctions.SAFServFunctions.ParamsValue(DocParam, "")), "", SAFTypeLibNET.SAFRecordSetType.AsReadWrite)
            If Not Doc.EOF Then
                Rows = Doc.Field("DDSTOREDROW")
                Do While Not Rows.EOF
                    Rows.Field("ShippedQuantity") = Rows.Field("Quantity")
                    Rows.Update()
                    Rows.NextRec()
                Loop
            End If
        Next
    End Function

End Class

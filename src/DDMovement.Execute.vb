' Dispatches named commands from ISAFObject.Execute: three names run local handlers, "Update" goes
' to mData as "after.Update", and any other name goes to mData unchanged. Option Compare Text
' makes the Select Case matching case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DDMovement
    Implements ISAFObject

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When params is omitted, a new set is built and returned to the caller through ByRef. It
        ' carries pID under ID only when pID is nonzero.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
        End If

        Select Case name
            Case "Update"
                Return mData.Execute("after.Update", params, 0)

            Case "AfterUpdate"
                Return AfterUpdate(params)

            Case "ChangeDealState"
                Return ChangeDealState(params)

            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)

            Case Else
                Return mData.Execute(name, params, 0)
        End Select
    End Function
End Class

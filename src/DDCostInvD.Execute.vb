' Dispatches named commands on this object to its own handlers, creating a parameter set when none
' is passed and forwarding unknown names to mData.Execute.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class DDCostInvD
    Implements ISAFObject

    Private Function ISAFObj_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A new parameter set is built only when params is Nothing; pID is then stored under "ID"
        ' if nonzero, and pID is ignored whenever params was supplied.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes these name matches case-insensitive, so "afterupdate" also
        ' reaches AfterUpdate.
        Select Case name
            Case "AfterUpdate"
                ISAFObj_Execute = AfterUpdate(params)
            Case "CreateCostInventoryDoc"
                ISAFObj_Execute = CreateCostInventoryDoc(params)
            Case "CreateDetailCostInventoryDoc"
                ISAFObj_Execute = CreateDetailCostInventoryDoc(params)
            Case "CreateFIFOCostInventoryDoc"
                ISAFObj_Execute = CreateFIFOCostInventoryDoc(params)
            Case "CreateFIFODetailCostInventoryDoc"
                ISAFObj_Execute = CreateFIFODetailCostInventoryDoc(params)
            Case "UpdateTableStruc"
                ISAFObj_Execute = UpdateTableStruc(params)
            Case Else
                ISAFObj_Execute = mData.Execute(name, params)
        End Select
    End Function
End Class

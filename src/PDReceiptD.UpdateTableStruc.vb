' Passes a table-structure update request and its parameters on to the data layer, and returns
' nothing to the caller.
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFServFunctions
Imports System.Math
Imports Microsoft.VisualBasic.Interaction

Partial Public Class PDReceiptD
    Implements SAFTypeLibNET.ISAFObject
    Implements SAFTypeLibNET.ISAFCallback


    Public Function UpdateTableStruc(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        Dim LastStrucChange As Integer
        Dim ReturnValue As Object = Nothing
        ' CInt raises an error if the stored option value can't be converted to an Integer.
        LastStrucChange = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False))
        mData.Execute("UpdateTableStruc", Params, 0)
        ' ReturnValue is never assigned, so callers always receive Nothing.
        Return ReturnValue
    End Function

End Class

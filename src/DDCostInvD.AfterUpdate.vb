' Recalculates cost invoice totals after an update and passes the update on to each linked general
' document. AfterUpdate walks the passed IDs, sums stored row amounts into a scratch table, copies
' each sum into GDocument.TotalAmount, then runs AfterUpdate on the record's GDocument field. The
' scratch table is dropped when the loop ends or fails. UpdateTableStruc reads a structure-change
' option and hands the call to the data object.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

Partial Public Class DDCostInvD
    Implements SAFTypeLibNET.ISAFObject

#Region "SAFObject"

    Public Function AfterUpdate(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        AfterUpdate = Nothing

        Dim objD As ISAFObject
        Dim prm As ISAFParams

        Randomize()
        Dim sId As Integer
        ' Rnd returns values in [0,1), so the suffix runs from 1 to 100000; Rnd()=0.5 gives
        ' tmpCostInvTotal_50001.
        Dim totalTable As String = "tmpCostInvTotal_" & Int(100000 * Rnd() + 1)

        mSAFConnect.ExecuteSQL("CREATE TABLE " & totalTable & "(ID int, Amount money)")
        Try
            objD = mSAFConnect.Parent.InitObject(SAFType, , , , 4)
            prm = mSAFConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(prm, "DocObj") = objD
            With objD
                For Each p As ISAFParams In SAFServFunctions.ParamsObject(Params, "ID")
                    sId = SAFServFunctions.ParamsValue(p, "")
                    ' A zero ID is skipped.
                    If sId Then
                        If .Find("ID=" & sId) Then
                            ' A document with no DDStoreDRow rows inserts nothing here, so the
                            ' update below matches no row and its TotalAmount stays as it was.
                            mSAFConnect.ExecuteSQL("INSERT INTO " & totalTable & " (ID, Amount)" & vbCrLf &
                                        "SELECT D.ID, SUM(R.Amount)" & vbCrLf &
                                        "FROM DDCostInvD D, DDStoreDRow R" & vbCrLf &
                                        "WHERE R.IDGDocument=D.ID AND D.ID=" & sId & " GROUP BY D.ID")
                            mSAFConnect.ExecuteSQL("update D" & vbCrLf &
                                "SET TotalAmount=T.Amount" & vbCrLf &
                                "from GDocument D, " & totalTable & " T" & vbCrLf &
                                "WHERE T.ID=D.ID AND D.ID=" & sId)

                            ' prm carries objD as DocObj, so the linked handler receives this
                            ' object after Find has located the record.
                            CType(.Field("GDocument"), ISAFObject).Execute("AfterUpdate", prm)
                        End If
                    End If
                Next p

            End With
            objD = Nothing

        Finally
            If Trim(totalTable) <> "" Then
                ' Runs in Finally, so the scratch table is removed even when the loop throws; the
                ' OBJECT_ID check skips the drop when no such table exists.
                mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & totalTable & "', N'U') IS NOT NULL DROP TABLE " & totalTable, 4)
            End If
        End Try

        prm = Nothing
    End Function

    Public Function UpdateTableStruc(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Dim Dblastupd As Integer
        UpdateTableStruc = Nothing

        Dblastupd = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0))

        mData.Execute("UpdateTableStruc", pParams)
    End Function

#End Region

End Class

' Dispatches named commands for DPAMovement records. Execute supplies a params object when none is
' given and routes known names to local handlers, passing all others to mData. AfterUpdate reloads
' the record by its ID parameter and writes the ID back as ReturnID. SwitchBaseRefFields applies
' SwitchCurFields to the DPAMovementRow and DPAMovementAmount rows linked through IDDPAMovement.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET


Partial Public Class DPAMovement
	Implements ISAFObject
	
	Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
		'reception part - master field is not used
		Dim tmp As ISAFObject
		
		tmp = mSAFConnect.Parent.InitObject(Me.SAFType, , "ID=" & SAFServFunctions.ParamsValue(pParams, "ID","1"), , SAFRecordSetType.Table)
		
		' If FillCodes fails, the function exits before ReturnID is set.
		If Not SAFServFunctions.FillCodes(tmp) Then
			Exit Function
		End If
		
		SAFServFunctions.ParamsValue(pParams, "ReturnID") = tmp.Field("ID")
		tmp = Nothing
	End Function
	
	
	Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object
		' Errors are ignored, so a failure in one SwitchCurFields call does not stop the next.
		On Error Resume Next
		
        Dim mdid As Integer

1:
        mdid = SAFServFunctions.ParamsValue(pParams, "ID", "1")

2:
		SAFServFunctions.SwitchCurFields(mSAFConnect, "DPAMovementRow", pParams, "IDDPAMovement=" & CStr(mdid))
		
3:
		SAFServFunctions.SwitchCurFields(mSAFConnect, "DPAMovementAmount", pParams, "IDDPAMovement=" & CStr(mdid))
	End Function

    Private Function ISAFObject_Execute(ByVal name As String,
                                        Optional ByRef params As ISAFParams = Nothing,
                                        Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A nonzero pID counts as True, so pID 0 leaves ID unset; because params is ByRef, the
            ' caller receives the new object.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Option Compare Text makes these name matches case-insensitive.
        Select Case name

            Case "AfterUpdate"
                Return AfterUpdate(params)

            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)

            Case "MakeReport"
                Return MakeReport(params)

            Case Else
                Return mData.Execute(name, params, 0)

        End Select

    End Function
End Class

' Dispatches named commands on this object: three names go to local methods and every other name
' passes to mData.Execute. UpdateTableStruc may first rename certain consignment documents, then
' always hands off to mData. Option Compare Text makes the Select Case name matching
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.ServFunctions

Partial Public Class SDExpenseD
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
	'--------------------------------------------------------------------
	'--------------------------------------------------------------------
	Public Function UpdateTableStruc(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
		Dim LastStrucChange As Integer
		UpdateTableStruc = Nothing
		' A default of 0 means an unset option, which skips the rename.
		LastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
		If Not LastStrucChange = 0 And LastStrucChange < 37028 Then
			If CStr(ParamsValue(Params, "Action")) = "Update_View" Then
				' Doubling single quotes keeps SAFType from breaking the SQL string literal.
				Call mSAFConnect.ExecuteSQL("UPDATE D  SET DocName=N'" & Replace(SAFType, "'", "''") & "' from GDocument D, GRDocType T WHERE D.RefType=N'SDConsignmD' AND T.ID=D.IDGRDocType AND T.SAFIndex=N'SAF0LK'", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLEXECUTE_RUN_EXEC_SQL)
			End If
		End If
		' This runs whether or not the rename ran.
		Call mData.Execute("UpdateTableStruc", Params, 0)
	End Function
	'----------------------------------------------------------------------------------------------------------------------------
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
		' When params is omitted, a new set is built, and ID is filled from pID only if pID is
		' nonzero.
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If
		
		Select Case name
			Case "AfterUpdate"
				  ISAFObject_Execute = AfterUpdate(params)
			Case "ChangeDealState"
				  ISAFObject_Execute = ChangeDealState(params)
			Case "UpdateTableStruc"
				  ISAFObject_Execute = UpdateTableStruc(params)
				Case Else
				 ' Unmatched names reach mData with the same params.
				 ISAFObject_Execute = mData.Execute(name, params, 0)
		End Select
		
	End Function
	
End Class

' Database-upgrade steps and document-creation commands for SDConsignmD, reached through
' ISAFObject_Execute, which routes named commands to these methods and passes unknown ones to
' mData. UpdateTableStruc runs a migration in two calls that share the temporary table
' tmpL_SDConsignmD. The "Update_Table" call fills it from L_SDConsignmD, and the "Update_View"
' call applies it to GDocument and L_SDConsignmD, then drops it. CreateReceiptD and ChangeCurrency
' hand the work to a new GDocument object.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

Partial Public Class SDConsignmD
	Implements ISAFObject
	
	
	Public Function UpdateTableStruc(ByRef Params As ISAFParams) As Object
		
		Dim i As Integer
		
		UpdateTableStruc = Nothing
		' A missing LastStrucChange option reads as 0, which skips both version blocks. For
		' example, 37000 skips the first block (not below 36998) but runs the second (below
		' 37028).
		i = CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0))
		
		If (i <> 0) And (i < 36998) Then
			If CStr(ParamsValue(Params, "Action")) = "Update_Table" Then
				' The copy runs only if this SELECT of PayerName and PayerAddr succeeds.
				If RunQuery(mSAFConnect, "SELECT PayerName, PayerAddr FROM L_SDConsignmD") Then
					If ExistsTable(mSAFConnect, "tmpL_SDConsignmD") Then
						mSAFConnect.ExecuteSQL("DELETE FROM tmpL_SDConsignmD")
					Else
						mSAFConnect.ExecuteSQL("CREATE TABLE tmpL_SDConsignmD (ID int, PayerName nvarchar(255), PayerAddr nvarchar(255), IDReceiver int)")
					End If
					mSAFConnect.ExecuteSQL("INSERT INTO tmpL_SDConsignmD (ID, PayerName, PayerAddr, IDReceiver) SELECT IDRef, PayerName, PayerAddr, IDReceiver FROM L_SDConsignmD")
				End If
			ElseIf CStr(ParamsValue(Params, "Action")) = "Update_View" Then
				If ExistsTable(mSAFConnect, "tmpL_SDConsignmD") Then
					' IDGRCompany must be set first, because the next UPDATE joins company C on
					' it. A null IDReceiver falls back to IDPartner.
					mSAFConnect.ExecuteSQL("UPDATE D SET IDGRCompany=ISNULL(T.IDReceiver,D.IDPartner) " & "FROM L_SDConsignmD L, tmpL_SDConsignmD T, GDocument D " & "WHERE T.ID=L.IDRef AND D.ID=L.IDRef")
					' A non-empty payer name or address overrides the company's own values.
					mSAFConnect.ExecuteSQL("UPDATE L SET PartnerName=P.Name, PartnerAddr=P.LocationAddr, " & "CompanyName=(case when T.PayerName=N'' then C.Name else T.PayerName end), " & "CompanyAddr=(case when T.PayerAddr=N'' then C.LocationAddr else T.PayerAddr end) " & "FROM L_SDConsignmD L, tmpL_SDConsignmD T, GDocument D, GRCompany P, GRCompany C " & "WHERE T.ID=L.IDRef AND D.ID=L.IDRef AND P.ID=D.IDPartner AND C.ID=D.IDGRCompany")
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpL_SDConsignmD', N'U') IS NOT NULL DROP TABLE tmpL_SDConsignmD")
				End If
			End If
		End If
		If (i <> 0) And (i < 37028) Then
			If CStr(ParamsValue(Params, "Action")) = "Update_View" Then
				' Documents whose type has SAFIndex 'SAF0LK' keep their DocName.
				mSAFConnect.ExecuteSQL("UPDATE D SET DocName=N'" & SAFType & "' FROM GDocument D, GRDocType T WHERE D.RefType=N'SDConsignmD' AND T.ID=D.IDGRDocType AND T.SAFIndex<>'SAF0LK'")
			End If
		End If
		' Runs on every call, whatever the version or Action.
		mData.Execute("UpdateTableStruc", Params)
		
	End Function
	
	Public Function CreateReceiptD(ByRef pParams As ISAFParams) As Object
		
		Dim mDoc As ISAFObject
		Dim mCB As ISAFCallback
		
		CreateReceiptD = Nothing
		If CBool((mSAFConnect).Parent.Attributes(saSAFDoc)) Or CBool((mSAFConnect).Parent.Attributes(saSAFDocBl)) Then
			mDoc = (mSAFConnect).Parent.NewObject("GDocument")
			' These keys are written into the caller's pParams, which it still holds after the
			' call.
			ParamsValue(pParams, "SourceDoc") = "SDConsignmD"
			ParamsValue(pParams, "TargetDoc") = "PDReceiptD"
			mDoc.Execute("CreateDocument", pParams)
			mDoc = Nothing
			Exit Function
		End If
		' When neither document attribute is set, the "not enabled" message is shown only if a
		' callback was supplied.
		If pParams.Exists("CallBack") Then
			mCB = ParamsValue(pParams, "CallBack")
			mCB.MsgBox(1001, (mSAFConnect).Parent.Translate("Mes_NotEnabled", SAF_CTX_TEXT, SAF_LNG_DEFAULT), MsgBoxStyle.Exclamation)
			mCB = Nothing
		End If
		
	End Function
	
	Public Function ChangeCurrency(ByRef pParams As ISAFParams) As Object
		
		Dim mDoc As ISAFObject
		
		ChangeCurrency = Nothing
		mDoc = (mSAFConnect).Parent.NewObject("GDocument")
		mDoc.Execute("ChangeCurrency", pParams)
		mDoc = Nothing
		
	End Function
	
	
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		
		If params Is Nothing Then
			params = (mSAFConnect).Parent.newISAFParams
			' pID becomes "ID" only when no params were given. Because params is ByRef, the caller
			' receives the new object.
			If pID <> 0 Then ParamsValue(params, "ID", 1) = pID
		End If
		
		Select Case name
			Case "AfterUpdate"
				ISAFObject_Execute = AfterUpdate(params)
			Case "ChangeDealState"
				ISAFObject_Execute = ChangeDealState(params)
			Case "CreateReceiptD"
				ISAFObject_Execute = CreateReceiptD(params)
			Case "ChangeCurrency"
				ISAFObject_Execute = ChangeCurrency(params)
			Case "CreateAPInvoice"
				ISAFObject_Execute = CreateAPInvoice(params)
			Case "SetShippedQuantity"
				ISAFObject_Execute = SetShippedQuantity(params)
			Case "UpdateTableStruc"
				ISAFObject_Execute = UpdateTableStruc(params)
			Case "CreateSDInvoice"
				ISAFObject_Execute = CreateSDInvoice(params)
			Case Else
				ISAFObject_Execute = mData.Execute(name, params)
		End Select
	End Function
	
End Class

' Dispatches named commands received through ISAFObject.Execute: a fixed set of names goes to this
' class's own handlers, and any other name is passed to mData. ChangeCurrency and
' CreateGDDPurchase each create an object from the connection's parent and run a command on it
' with the same params.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Partial Public Class PDReceiptD
	Implements ISAFObject
	Implements ISAFCallback
	
	
	
	Public Function ChangeCurrency(ByRef pParams As ISAFParams) As Object
		Dim obj As Object = Nothing
		' The result of the GDocument call is discarded, so this always returns Nothing.
		With mSAFConnect.Parent
			Dim target As String = "GDocument"
			With .NewObject(target)
				Call .Execute("ChangeCurrency", pParams)
			End With
		End With
		
		
		Return obj
	End Function
	
	Private Function CreateGDDPurchase(ByRef params As ISAFParams) As Object
		Dim obj As Object = Nothing
		With mSAFConnect.Parent
			Dim target As String = "GDDraft"
			With .NewObject(target)
				' Source and target document types are written into params before CreateDocument
				' runs with them.
				ParamsValue(params, {"SourceDoc"}) = "PDReceiptD"
				ParamsValue(params, {"TargetDoc"}) = "GDDPurchase"
				.Execute("CreateDocument", params)
			End With
		End With
		
		Return obj
	End Function
	
	
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		' A missing params is replaced with a new one, and the ID is set only when pID is nonzero.
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then
				ParamsValue(params, {"ID", "1"}) = pID
			End If
		End If
		
		' Under Option Compare Text these names match regardless of case, so "changecurrency"
		' still reaches ChangeCurrency.
		Select Case name
			Case "AfterUpdate"
				ISAFObject_Execute = AfterUpdate(params)
			Case "ChangeCurrency"
				ISAFObject_Execute = ChangeCurrency(params)
			Case "ChangeDealState"
				ISAFObject_Execute = ChangeDealState(params)
			Case "CreateAPInvoice"
				ISAFObject_Execute = CreateAPInvoice(params)
			Case "CreatePDInvoice"
				ISAFObject_Execute = CreatePDInvoice(params)
			Case "CreateTransDoc"
				ISAFObject_Execute = CreateTransDoc(params)
			Case "UpdateTableStruc"
				ISAFObject_Execute = UpdateTableStruc(params)
			Case "CreateGDDPurchase"
				ISAFObject_Execute = CreateGDDPurchase(params)
			Case Else
				' Any name not listed, such as "Save", is handled by mData with the same params.
				ISAFObject_Execute = mData.Execute(name, params)
		End Select
	End Function
End Class

Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("DDCostInvD_NET.DDCostInvD"), System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> Partial Public Class DDCostInvD
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
	' *********************************                                                       ***********************************
	' ********************************* BE EXTREMELY CAREFUL BEFORE ANY CHANGE IN THIS FILE ***********************************
	' *********************************                                                       ***********************************
	'
	' **** Read this file SAFStoreInterfaces.vb before any change in this or any DD*** file !!!
	
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect ' This variable must be defined !!!
	Private mData As SAFTypeLibNET.ISAFObject ' This variable must be defined !!!
	Private mParent As SAFTypeLibNET.ISAFObject ' This variable must be defined !!!
	Private mErrorDescription As String = ""

	' *********************************************************************************
	' * Events on data
	' *********************************************************************************

	' *********************************************************************************
	' * Delete
	' ********************************************************************************* 
	Private Sub OnDelete()
		' !!! CAUTION !!! Called also in OnCancel() !!!
		
		' May be the following condition is too heavy !?!
		' This tests if the document is the current certified document in the parent document. In this case deleting or cancel is forbidden.
		If CBool(mData.Field("ISCertified")) Then
			' Clearing first keeps values from an earlier error out of the raised one.
			Err.Clear()
			Err.Source = "SAFServer"
			Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFTypeLibNET.SAFLanguageEnum.enuTranslate, SAFTypeLibNET.SAFLanguageEnum.SAFDatabase)
			Err.Raise(-2147220892)
		End If
	End Sub

	' *********************************************************************************
	' * AddNew
	' *********************************************************************************
	Private Sub OnAddNew()
		' Every new record is tagged with this class name as its reference type.
		mData.Field("REFTYPE") = "DDCostInvD"
	End Sub

	' *********************************************************************************
	' * Update
	' *********************************************************************************
	Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		' SECOND TIME
		
		Dim Doc As SAFTypeLibNET.ISAFObject
		Dim DocParams As SAFParamsTypeLib.ISAFParams
		
		' Update GDocument
		With mData
			' Only changed records get a missing CostInvNo filled with a single space, so the
			' index never holds a null invoice number.
			If CBool(.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFHasChanged)) Then
				' To avoid problem with index
				If IsDBNull(.Field("CostInvNo")) Then .let_Field("CostInvNo", " ")
			End If
		End With
		
		' Update GDocument's info !!!
		Doc = mSAFConnect.Parent.NewObject("GDocument")
		DocParams = mSAFConnect.Parent.newISAFParams
		' The record itself is passed as DocObj, so the GDocument update reads this record's
		' current field values.
		SAFServFunctions.ParamsValue(DocParams, "DocObj") = mData
		' If the GDocument update fails, the record's own update is cancelled and False is
		' returned without saving.
		If Not CBool(Doc.Execute("DocUpdate", DocParams, 0)) Then
			' SECOND TIME
			ISAFObject_CancelUpdate()
			' Clearing SAFIsDirty after the cancel stops the record from still counting as having
			' unsaved changes.
			mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFIsDirty, False)
			ISAFObject_Update = False
			Exit Function
		End If
		
		DocParams = Nothing
		Doc = Nothing
		
		' Generate GUID
		If IsDBNull(mData.Field("DocGUID")) OrElse CStr(mData.Field("DocGUID")) = "" Then
			' A GUID is only assigned when DocGUID is empty, so an existing identifier is kept on
			' later saves.
			mData.let_Field("DocGUID", System.Guid.NewGuid.ToString)
		End If
		
		' Update
		ISAFObject_Update = mData.Update
	End Function

End Class

' Builds the stock movement report for one DPAMovement record. Its filter fields are validated
' with IsIDList, turned into SQL WHERE fragments, and reused across several INSERTs that load
' document rows and balance snapshots into a per-user work table. MakeReport then sums that table
' into DPAMovementRow (opening, in, out and closing figures per article and store) and
' DPAMovementAmount (detail per document row), optionally fills DPAMovementSeries, and prunes
' empty rows. Every fragment must be complete before the first INSERT, and each stage checks the
' optional callback for cancellation. Option Compare Text makes the string comparisons here
' case-insensitive, including the Select Case on type codes.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class DPAMovement
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
	
	''' <summary>
	''' Returns True only when the whole report is written, or when the record asks for no document
	''' kinds at all. Every other exit returns False: a missing ID, an unknown record, an invalid ID
	''' list, a runtime error or a cancellation. Params supplies ID and an optional CallBack, and
	''' receives ReturnID on success or Cancelled on cancel. The Boolean result is returned boxed as
	''' Object.
	''' </summary>
	Public Function MakeReport(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
		' Set True in exactly two places: the early exit when all three document flags are zero,
		' and the last step of a full run. The handler copies it into the result.
		Dim Success As Boolean
		' Store restriction for queries that join DRStore as S; only the balance snapshot insert
		' reads it.
		Dim strManifestDocFilter As String = ""
		Dim sManifestFilter As String
		' Article restrictions on R.IDGRArticle plus the article type test, shared by every row
		' load. In the series path it also carries S.ID, where S is the DRStockReserve alias.
		Dim sSOrderDateFilter As String = ""
		' Restriction on R.IDReceiverStore, used by the receipt side of each row load.
		Dim sTransDateFilter As String = ""
		' Upper date bound for rows loaded as pre-period aggregates; while it stays empty, no such
		' rows are loaded.
		Dim sDocDateFilter As String = ""
		' Restriction on R.IDSenderStore, used by the issue side of each row load.
		Dim ichRefDocDateFilter As String = ""
		' Restriction for transfer rows with both stores set; only movement type M reads it.
		Dim ichBaseDocDateFilter As String = ""
		' Closing cut on the work table alias T; empty means the closing balance takes every
		' loaded row.
		Dim ichEndDocDateFilter As String = ""
		' Opening cut on T; every date branch below assigns it before the summary query reads it.
		Dim ichDocDateFilter As String
		' Period cut on T, used for in and out totals, for the detail rows and for the series
		' totals.
		Dim fmDateFilter As String = ""
		' Filled only from SeriesIDs. When non-empty it selects the series-based loading path and
		' the final quantity overwrite from DPAMovementSeries.
		Dim strRSeriesFilter As String
		Dim strSeriesWareFilter As String
		Dim strSeriesStoreFilter As String
		Dim strChangeWareFilter As String
		Dim strRWorkerFilter As String
		' Filters on project, department, worker, employee and the ten register columns of the
		' document row.
		Dim strRJobFilter As String = ""
		' Company and partner filters that test the row's GDocument header through R.IDDoc.
		Dim strRDocFilter As String = ""
		Dim sHideDRStoreCrit As String
		Dim sHideGRWarehouseCrit As String
		Dim sOrderBy As String
		' Restriction for period detail rows: document type and lower date bounds, with no upper
		' date bound.
		Dim sDocsDateFilter As String = ""
		Dim lBalanceYear As Integer
		' The DPAMovement record whose fields drive every filter; it is read throughout and
		' released in the handler.
		Dim rstMove As SAFTypeLibNET.ISAFObject
		Dim cSAFCallBack As SAFTypeLibNET.ISAFCallback
		Dim bUseBookedOrder As Boolean
		' Taken from a global option; when False, the alternative quantity columns of
		' DPAMovementRow are written as zero.
		Dim bCountAlternativeQuantity As Boolean
		' Starts as the configured fixed store date and may move earlier when the begin date falls
		' before it. Rows of DBalanceStore dated before it form the opening snapshot.
		Dim dBalanceDate As Date
		' Reset to False before each GetTableFilter call and read after it. When the call leaves
		' it True, the appended condition also admits rows with no category link or a null key.
		Dim bUseTableFilter As Boolean
		Dim strTableFilter As String
		Dim rstTags As SAFTypeLibNET.ISAFObject
		' y1 walks the ten register slots in both register loops.
		Dim y1, y2 As Short
		Dim strRegisterName As String
		' Name of the per-user work table, reused for two different layouts within one run.
		Dim strTempTable As String
		Dim sSQL As String
		' From the record's WithoutStore flag; when set, rows are summed per article with a null
		' store instead of per article and store.
		Dim bWithoutStore As Boolean
		' DealState condition derived further down from the three document flags.
		Dim sReservedFilter As String = ""
		Dim sIDField As String
		
		cSAFCallBack = Nothing
		
		' Default result, so that every early jump to the handler reports failure unless Success
		' was set first.
		MakeReport = False
		' Any runtime error from here on, including one raised by a SQL call, lands in
		' LErrorHandler with Success still False.
		On Error GoTo LErrorHandler
		
		' The callback is optional; every notification below is guarded by a Nothing check.
		If Params.Exists("CallBack") Then
			cSAFCallBack = get_ParamsValue(Params, "CallBack")
		End If
		
		If Not (cSAFCallBack Is Nothing) Then
			' Opens the progress sequence. The Processed notifications after each stage return
			' False when the user cancels, which jumps to LCancelled.
			cSAFCallBack.Notify(1001, SAFNotifyEnum_StartObject, "", 12)
		End If
		
		' The only branch needs at least one ID parameter; without one, control falls straight to
		' the handler and the method returns False.
		Select Case ParamsCount(Params, "ID") >= 1
			Case True
				' CLng forces the ID to a number before it is placed in the SQL, so a non-numeric
				' ID raises and ends in the error path.
				rstMove = mSAFConnect.Parent.InitObject("SELECT * FROM DPAMovement WHERE ID=" & CLng(get_ParamsValue(Params, "ID", "1")), "", "", "", CType(4, SAFRecordSetType))
				strRSeriesFilter = ""
				' If no DPAMovement row has that ID, the run fails.
				If rstMove.EOF Then GoTo LErrorHandler
				
				' Every ID list field is checked with IsIDList before any of them is concatenated
				' into an IN (...) clause. One bad item, such as a word or an empty entry between
				' commas, stops the report with the error message.
				For Each sIDField In New String() {"GRArticleIDs", "GRArticleCatIDs", "ArtCompanyIDs", "ArtCompanyCatIDs", "DRStoreIDs", "SenderStoreIDs", "DRStoreCatIDs", "SenderStoreCatIDs", "GRProjectIDs", "GRProjectCatIDs", "GRDepartmentIDs", "GRDepartmentCatIDs", "WorkerIDs", "WorkerCatIDs", "EREmployeeIDs", "EREmployeeCatIDs", "GRCompanyIDs", "GRCompanyCatIDs", "PartnerIDs", "PartnerCatIDs", "GRDocTypeIDs", "SeriesIDs"}
					If Not IsIDList(rstMove.Field(sIDField)) Then GoTo LErrorHandler
				Next
				' Maps y1 to the ten register names: 1 to 5 give GARegister1 to GARegister5, and 6
				' to 10 give GBRegister1 to GBRegister5. For example, y1 = 7 yields GBRegister2.
				' The filter loop further down repeats the same mapping.
				For y1 = 1 To 10
					If y1 > 5 Then
						strRegisterName = "GBRegister" & y1 - 5
					Else
						strRegisterName = "GARegister" & y1
					End If
					' Both the IDs and the CatIDs list of each register are validated here; the
					' Ctgr text is escaped later instead.
					If Not IsIDList(rstMove.Field(strRegisterName & "IDs")) Then GoTo LErrorHandler
					If Not IsIDList(rstMove.Field(strRegisterName & "CatIDs")) Then GoTo LErrorHandler
				Next
				
				If Not (cSAFCallBack Is Nothing) Then
					' Cancelling here leaves the previous results of this report untouched,
					' because nothing has been deleted yet.
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				
				' Clears earlier results of this report, and any rows whose IDDPAMovement is null,
				' so the later INSERTs start from an empty set for this ID. Amounts are deleted
				' before rows.
				mSAFConnect.ExecuteSQL("DELETE FROM DPAMovementAmount WHERE (IDDPAMovement=" & rstMove.Field("ID") & " OR IDDPAMovement IS NULL)")
				mSAFConnect.ExecuteSQL("DELETE FROM DPAMovementRow WHERE (IDDPAMovement=" & rstMove.Field("ID") & " OR IDDPAMovement IS NULL)")
				
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				
				bWithoutStore = CBool(rstMove.Field("WithoutStore"))
				' Each non-blank field adds one ANDed condition, so the article, its categories
				' and its company must all match at once. Blank fields add nothing.
				If Trim(rstMove.Field("GRArticleIDs")) <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND R.IDGRArticle IN (" & Trim(rstMove.Field("GRArticleIDs")) & ")"
				End If
				If Trim(rstMove.Field("GRArticleCatIDs")) <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & Trim(rstMove.Field("GRArticleCatIDs")) & "))"
				End If
				' Category names are matched as text. Apostrophes are doubled to keep the SQL
				' string literal intact, and the N prefix makes it a Unicode literal; for example,
				' Men's wear becomes N'Men''s wear'.
				If Trim(rstMove.Field("GRArticleCtgr")) <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND EXISTS (SELECT * FROM GRArticleCatRel X INNER JOIN GRArticleCat Y ON Y.ID=X.IDGRArticleCat WHERE R.IDGRArticle=X.IDGRArticle AND Y.Category=N'" & Replace(Trim(rstMove.Field("GRArticleCtgr")), "'", "''") & "')"
				End If
				
				' Article company filters reach the company through the article record, not
				' through the document.
				If Trim(rstMove.Field("ArtCompanyIDs")) <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=R.IDGRArticle AND X.IDGRCompany IN (" & Trim(rstMove.Field("ArtCompanyIDs")) & "))"
				End If
				If Trim(rstMove.Field("ArtCompanyCatIDs")) <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND EXISTS (SELECT * FROM GRCompanyCatRel X INNER JOIN GRArticle Y ON X.IDGRCompany=Y.IDGRCompany WHERE Y.ID=R.IDGRArticle AND X.IDGRCompanyCat IN (" & Trim(rstMove.Field("ArtCompanyCatIDs")) & "))"
				End If
				If Trim(rstMove.Field("ArtCompanyCtgr")) <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND EXISTS (SELECT * FROM (GRCompanyCatRel X INNER JOIN GRCompanyCat Y ON Y.ID=X.IDGRCompanyCat) INNER JOIN GRArticle Z ON Z.IDGRCompany=X.IDGRCompany WHERE Z.ID=R.IDGRArticle AND Y.Category=N'" & Replace(Trim(rstMove.Field("ArtCompanyCtgr")), "'", "''") & "')"
				End If
				
				' Because of Option Compare Text, m and M both take the transfer branch.
				Select Case CStr(rstMove.Field("MovementType"))
					Case "M"
						' Transfer type with both store lists: the single-side filters accept a
						' store from either list, while ichBaseDocDateFilter requires the receiver
						' to be in DRStoreIDs and the sender in SenderStoreIDs. For example,
						' DRStoreIDs 3 and SenderStoreIDs 5 let the transfer load take only rows
						' moving from store 5 to store 3.
						If Not (Trim(rstMove.Field("DRStoreIDs")) = vbNullString) And Not (Trim(rstMove.Field("SenderStoreIDs")) = vbNullString) Then
							strManifestDocFilter = " AND (S.ID IN (" & Trim(rstMove.Field("DRStoreIDs")) & ") OR S.ID IN (" & Trim(rstMove.Field("SenderStoreIDs")) & "))"
							sTransDateFilter = " AND (R.IDReceiverStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ") OR R.IDReceiverStore IN (" & Trim(rstMove.Field("SenderStoreIDs")) & "))"
							ichRefDocDateFilter = " AND (R.IDSenderStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ") OR R.IDSenderStore IN (" & Trim(rstMove.Field("SenderStoreIDs")) & "))"
							ichBaseDocDateFilter = " AND R.IDReceiverStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ") AND R.IDSenderStore IN (" & Trim(rstMove.Field("SenderStoreIDs")) & ")"
						ElseIf Trim(rstMove.Field("DRStoreIDs")) <> vbNullString Then
							strManifestDocFilter = " AND S.ID IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
							sTransDateFilter = " AND R.IDReceiverStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
							ichRefDocDateFilter = " AND R.IDSenderStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
							ichBaseDocDateFilter = " AND R.IDReceiverStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
						ElseIf Trim(rstMove.Field("SenderStoreIDs")) <> vbNullString Then
							strManifestDocFilter = " AND S.ID IN (" & Trim(rstMove.Field("SenderStoreIDs")) & ")"
							sTransDateFilter = " AND R.IDReceiverStore IN (" & Trim(rstMove.Field("SenderStoreIDs")) & ")"
							ichRefDocDateFilter = " AND R.IDSenderStore IN (" & Trim(rstMove.Field("SenderStoreIDs")) & ")"
							ichBaseDocDateFilter = " AND R.IDSenderStore IN (" & Trim(rstMove.Field("SenderStoreIDs")) & ")"
						End If
						' Store category IDs follow the same three-way pattern and are appended to
						' whatever the store ID step produced. In the base filter, each list tests
						' its own side.
						If Not (Trim(rstMove.Field("DRStoreCatIDs")) = vbNullString) And Not (Trim(rstMove.Field("SenderStoreCatIDs")) = vbNullString) Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND (X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & ") OR X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & ")))"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND (X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & ") OR X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & ")))"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND (X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & ") OR X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & ")))"
							ichBaseDocDateFilter = ichBaseDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & ")) AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & "))"
						ElseIf Trim(rstMove.Field("DRStoreCatIDs")) <> vbNullString Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
							ichBaseDocDateFilter = ichBaseDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
						ElseIf Trim(rstMove.Field("SenderStoreCatIDs")) <> vbNullString Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & "))"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & "))"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & "))"
							ichBaseDocDateFilter = ichBaseDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("SenderStoreCatIDs")) & "))"
						End If
						' Store category names follow the pattern again, with apostrophes doubled
						' in both names.
						If Not (Trim(rstMove.Field("DRStoreCtgr")) = vbNullString) And Not (Trim(rstMove.Field("SenderStoreCtgr")) = vbNullString) Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=S.ID AND (Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "' OR Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "'))"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDReceiverStore AND (Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "' OR Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "'))"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDSenderStore AND (Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "' OR Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "'))"
							ichBaseDocDateFilter = ichBaseDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDReceiverStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "') AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDSenderStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "')"
						ElseIf Trim(rstMove.Field("DRStoreCtgr")) <> vbNullString Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=S.ID AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDReceiverStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDSenderStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
							ichBaseDocDateFilter = ichBaseDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDReceiverStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
						ElseIf Trim(rstMove.Field("SenderStoreCtgr")) <> vbNullString Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=S.ID AND Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "')"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDReceiverStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "')"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDSenderStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "')"
							ichBaseDocDateFilter = ichBaseDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDSenderStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("SenderStoreCtgr")), "'", "''") & "')"
						End If
					' Every other movement type uses only the DRStore fields, applied to the store
					' of each side. ichBaseDocDateFilter stays empty because only type M reads it.
					Case Else
						If Trim(rstMove.Field("DRStoreIDs")) <> vbNullString Then
							strManifestDocFilter = " AND S.ID IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
							sTransDateFilter = " AND R.IDReceiverStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
							ichRefDocDateFilter = " AND R.IDSenderStore IN (" & Trim(rstMove.Field("DRStoreIDs")) & ")"
						End If
						If Trim(rstMove.Field("DRStoreCatIDs")) <> vbNullString Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & Trim(rstMove.Field("DRStoreCatIDs")) & "))"
						End If
						If Trim(rstMove.Field("DRStoreCtgr")) <> vbNullString Then
							strManifestDocFilter = strManifestDocFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=S.ID AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
							sTransDateFilter = sTransDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDReceiverStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
							ichRefDocDateFilter = ichRefDocDateFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X INNER JOIN DRStoreCat Y ON Y.ID=X.IDDRStoreCat WHERE X.IDDRStore=R.IDSenderStore AND Y.Category=N'" & Replace(Trim(rstMove.Field("DRStoreCtgr")), "'", "''") & "')"
						End If
				End Select
				
				' strRJobFilter starts here with a plain assignment; every later step appends to
				' it.
				If Trim(rstMove.Field("GRProjectIDs")) <> vbNullString Then
					strRJobFilter = " AND R.IDGRProject IN (" & Trim(rstMove.Field("GRProjectIDs")) & ")"
				End If
				If Trim(rstMove.Field("GRProjectCatIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM GRProjectCatRel REL WHERE R.IDGRProject=REL.IDGRProject AND REL.IDGRProjectCat IN (" & Trim(rstMove.Field("GRProjectCatIDs")) & "))"
				End If
				If Trim(rstMove.Field("GRProjectCtgr")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM GRProjectCatRel X INNER JOIN GRProjectCat Y ON Y.ID=X.IDGRProjectCat WHERE R.IDGRProject=X.IDGRProject AND Y.Category=N'" & Replace(Trim(rstMove.Field("GRProjectCtgr")), "'", "''") & "')"
				End If
				
				If Trim(rstMove.Field("GRDepartmentIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND R.IDGRDepartment IN (" & Trim(rstMove.Field("GRDepartmentIDs")) & ")"
				End If
				If Trim(rstMove.Field("GRDepartmentCatIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM GRDepartmentCatRel REL WHERE R.IDGRDepartment=REL.IDGRDepartment AND REL.IDGRDepartmentCat IN (" & Trim(rstMove.Field("GRDepartmentCatIDs")) & "))"
				End If
				If Trim(rstMove.Field("GRDepartmentCtgr")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM GRDepartmentCatRel X INNER JOIN GRDepartmentCat Y ON Y.ID=X.IDGRDepartmentCat WHERE R.IDGRDepartment=X.IDGRDepartment AND Y.Category=N'" & Replace(Trim(rstMove.Field("GRDepartmentCtgr")), "'", "''") & "')"
				End If
				
				' Worker IDs test the row's IDWorker, while worker categories are looked up in the
				' employee category tables.
				If Trim(rstMove.Field("WorkerIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND R.IDWorker IN (" & Trim(rstMove.Field("WorkerIDs")) & ")"
				End If
				If Trim(rstMove.Field("WorkerCatIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE R.IDWorker=REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & Trim(rstMove.Field("WorkerCatIDs")) & "))"
				End If
				If Trim(rstMove.Field("WorkerCtgr")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN EREmployeeCat Y ON Y.ID=X.IDEREmployeeCat WHERE R.IDWorker=X.IDEREmployee AND Y.Category=N'" & Replace(Trim(rstMove.Field("WorkerCtgr")), "'", "''") & "')"
				End If
				
				' Employee IDs are matched on the document header through GDocument. The employee
				' category and name checks below test R.IDEREmployee on the row.
				If Trim(rstMove.Field("EREmployeeIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS(SELECT * FROM GDocument X WHERE X.ID=R.IDDoc AND X.IDEREmployee IN (" & Trim(rstMove.Field("EREmployeeIDs")) & "))"
				End If
				If Trim(rstMove.Field("EREmployeeCatIDs")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM EREmployeeCatRel REL WHERE R.IDEREmployee=REL.IDEREmployee AND REL.IDEREmployeeCat IN (" & Trim(rstMove.Field("EREmployeeCatIDs")) & "))"
				End If
				If Trim(rstMove.Field("EREmployeeCtgr")) <> vbNullString Then
					strRJobFilter = strRJobFilter & " AND EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN EREmployeeCat Y ON Y.ID=X.IDEREmployeeCat WHERE R.IDEREmployee=X.IDEREmployee AND Y.Category=N'" & Replace(Trim(rstMove.Field("EREmployeeCtgr")), "'", "''") & "')"
				End If
				
				' Company IDs and company category IDs are tested on the document header; the
				' company category name test uses R.IDGRCompany on the row.
				If Trim(rstMove.Field("GRCompanyIDs")) <> vbNullString Then
					strRDocFilter = " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND CD.IDGRCompany IN (" & Trim(rstMove.Field("GRCompanyIDs")) & "))"
				End If
				If Trim(rstMove.Field("GRCompanyCatIDs")) <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDGRCompany=CR.IDGRCompany AND CR.IDGRCompanyCat IN (" & Trim(rstMove.Field("GRCompanyCatIDs")) & ")))"
				End If
				If Trim(rstMove.Field("GRCompanyCtgr")) <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS (SELECT * FROM GRCompanyCatRel X INNER JOIN GRCompanyCat Y ON Y.ID=X.IDGRCompanyCat WHERE R.IDGRCompany=X.IDGRCompany AND Y.Category=N'" & Replace(Trim(rstMove.Field("GRCompanyCtgr")), "'", "''") & "')"
				End If
				
				' Partners are matched as companies: partner categories come from GRCompanyCatRel
				' joined on the header's IDPartner.
				If Trim(rstMove.Field("PartnerIDs")) <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND CD.IDPartner IN (" & Trim(rstMove.Field("PartnerIDs")) & "))"
				End If
				If Trim(rstMove.Field("PartnerCatIDs")) <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDPartner=CR.IDGRCompany AND CR.IDGRCompanyCat IN (" & Trim(rstMove.Field("PartnerCatIDs")) & ")))"
				End If
				If Trim(rstMove.Field("PartnerCtgr")) <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS (SELECT * FROM (GRCompanyCatRel X INNER JOIN GRCompanyCat Y ON Y.ID=X.IDGRCompanyCat) INNER JOIN GDocument Z ON Z.IDPartner=X.IDGRCompany WHERE Z.ID=R.IDDoc AND Y.Category=N'" & Replace(Trim(rstMove.Field("PartnerCtgr")), "'", "''") & "')"
				End If
				
				' Document types go into sDocsDateFilter, which only the period detail loads use.
				' Opening figures built from pre-period aggregates therefore include every
				' document type.
				If Trim(rstMove.Field("GRDocTypeIDs")) <> vbNullString Then
					sDocsDateFilter = sDocsDateFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND CD.IDGRDocType IN (" & Trim(rstMove.Field("GRDocTypeIDs")) & "))"
				End If
				
				' Selected series fill two filters: one on the DRStockReserveRel alias SRREL for
				' the series totals, and one on S.ID, which in the series-path loads is the
				' DRStockReserve alias. A non-empty value also switches the loading path below.
				If Trim(rstMove.Field("SeriesIDs")) <> vbNullString Then
					strRSeriesFilter = " AND SRREL.IDDRStockReserve IN (" & Trim(rstMove.Field("SeriesIDs")) & ")"
					sSOrderDateFilter = sSOrderDateFilter & " AND S.ID IN (" & Trim(rstMove.Field("SeriesIDs")) & ")"
				End If
				
				' Table filters from GetTableFilter are applied after the record's own filters.
				' Each adds an IN list and is skipped when the returned text is blank.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRArticle", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & " AND R.IDGRArticle IN (" & strTableFilter & ")"
				End If
				bUseTableFilter = False
				' When bUseTableFilter comes back True, articles without any category link also
				' pass; otherwise an article must belong to a listed category.
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRArticleCat", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					sSOrderDateFilter = sSOrderDateFilter & If(bUseTableFilter, " AND (NOT EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle) OR EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & strTableFilter & "))")
				End If
				
				' The store table filter restricts every store-aware fragment; for transfers,
				' either side may be a listed store.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "DRStore", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strManifestDocFilter = strManifestDocFilter & " AND S.ID IN (" & strTableFilter & ")"
					sTransDateFilter = sTransDateFilter & " AND R.IDReceiverStore IN (" & strTableFilter & ")"
					ichRefDocDateFilter = ichRefDocDateFilter & " AND R.IDSenderStore IN (" & strTableFilter & ")"
					ichBaseDocDateFilter = ichBaseDocDateFilter & " AND (R.IDReceiverStore IN (" & strTableFilter & ") OR R.IDSenderStore IN (" & strTableFilter & "))"
				End If
				
				' For transfers, the store category filter must hold on both the receiver side and
				' the sender side.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "DRStoreCat", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strManifestDocFilter = strManifestDocFilter & If(bUseTableFilter, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=S.ID AND X.IDDRStoreCat IN (" & strTableFilter & "))")
					sTransDateFilter = sTransDateFilter & If(bUseTableFilter, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & strTableFilter & "))")
					ichRefDocDateFilter = ichRefDocDateFilter & If(bUseTableFilter, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & strTableFilter & "))")
					ichBaseDocDateFilter = ichBaseDocDateFilter & If(bUseTableFilter, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & strTableFilter & "))) AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & strTableFilter & ")) AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & strTableFilter & "))")
				End If
				
				' When bUseTableFilter is True, rows with no project also pass; the department
				' filter below works the same way.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRProject", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strRJobFilter = strRJobFilter & If(bUseTableFilter, " AND (R.IDGRProject IS NULL OR R.IDGRProject IN (" & strTableFilter & "))", " AND R.IDGRProject IN (" & strTableFilter & ")")
				End If
				
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRDepartment", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strRJobFilter = strRJobFilter & If(bUseTableFilter, " AND (R.IDGRDepartment IS NULL OR R.IDGRDepartment IN (" & strTableFilter & "))", " AND R.IDGRDepartment IN (" & strTableFilter & ")")
				End If
				
				' The employee table filter applies both to the row's worker and to the employee
				' on the document header, admitting nulls when bUseTableFilter is True.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "EREmployee", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strRJobFilter = strRJobFilter & If(bUseTableFilter, " AND (R.IDWorker IS NULL OR R.IDWorker IN (" & strTableFilter & ")) AND EXISTS(SELECT * FROM GDocument X WHERE X.ID=R.IDDoc AND (X.IDEREmployee IS NULL OR X.IDEREmployee IN (" & strTableFilter & ")))", " AND R.IDWorker IN (" & strTableFilter & ") AND EXISTS(SELECT * FROM GDocument X WHERE X.ID=R.IDDoc AND X.IDEREmployee IN (" & strTableFilter & "))")
				End If
				
				' The company table filter is required on both the document's company and its
				' partner.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRCompany", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND CD.IDGRCompany IN (" & strTableFilter & "))"
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND CD.IDPartner IN (" & strTableFilter & "))"
				End If
				
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRCompanyCat", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc" & If(bUseTableFilter, " AND (NOT EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDGRCompany=CR.IDGRCompany) OR EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDGRCompany=CR.IDGRCompany AND CR.IDGRCompanyCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDGRCompany=CR.IDGRCompany AND CR.IDGRCompanyCat IN (" & strTableFilter & "))") & ")"
					strRDocFilter = strRDocFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc" & If(bUseTableFilter, " AND (NOT EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDPartner=CR.IDGRCompany) OR EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDPartner=CR.IDGRCompany AND CR.IDGRCompanyCat IN (" & strTableFilter & ")))", " AND EXISTS (SELECT ID FROM GRCompanyCatRel CR WHERE CD.IDPartner=CR.IDGRCompany AND CR.IDGRCompanyCat IN (" & strTableFilter & "))") & ")"
				End If
				
				' Like the record's own document type list, this restricts only period detail
				' rows.
				bUseTableFilter = False
				strTableFilter = Trim(GetTableFilter(mSAFConnect, "GRDocType", True, "", True, bUseTableFilter))
				If strTableFilter <> vbNullString Then
					sDocsDateFilter = sDocsDateFilter & " AND EXISTS(SELECT CD.ID FROM GDocument CD WHERE CD.ID=R.IDDoc AND CD.IDGRDocType IN (" & strTableFilter & "))"
				End If
				
				' A second pass over the same ten register names adds their ID, category ID,
				' category name and table filters to strRJobFilter. For example, a GARegister3 IDs
				' list of 4,9 adds R.IDGARegister3 in (4,9).
				For y1 = 1 To 10
					If y1 > 5 Then
						strRegisterName = "GBRegister" & y1 - 5
					Else
						strRegisterName = "GARegister" & y1
					End If
					
					If Trim(rstMove.Field(strRegisterName & "IDs")) <> vbNullString Then
						strRJobFilter = strRJobFilter & " and R.ID" & strRegisterName & " in (" & Trim(rstMove.Field(strRegisterName & "IDs")) & ")"
					End If
					If Trim(rstMove.Field(strRegisterName & "CatIDs")) <> vbNullString Then
						' Category tables are named after the register, for example
						' GBRegister1CatRel joined on IDGBRegister1.
						strRJobFilter = strRJobFilter & " and exists (select * from " & strRegisterName & "CatRel REL where R.ID" & strRegisterName & "=REL.ID" & strRegisterName & " and REL.ID" & strRegisterName & "Cat in (" & Trim(rstMove.Field(strRegisterName & "CatIDs")) & "))"
					End If
					If Trim(rstMove.Field(strRegisterName & "Ctgr")) <> vbNullString Then
						strRJobFilter = strRJobFilter & " and exists (select * from " & strRegisterName & "CatRel X inner join " & strRegisterName & "Cat Y on Y.ID=X.ID" & strRegisterName & "Cat where R.ID" & strRegisterName & "=X.ID" & strRegisterName & " and Y.Category=N'" & Replace(Trim(rstMove.Field(strRegisterName & "Ctgr")), "'", "''") & "')"
					End If
					
					' Register table filters admit null register keys when bUseTableFilter is
					' True, as for projects and departments.
					bUseTableFilter = False
					strTableFilter = Trim(GetTableFilter(mSAFConnect, strRegisterName, True, "", True, bUseTableFilter))
					If strTableFilter <> vbNullString Then
						strRJobFilter = strRJobFilter & If(bUseTableFilter, " and (R.ID" & strRegisterName & " is null or R.ID" & strRegisterName & " in (" & strTableFilter & "))", " and R.ID" & strRegisterName & " in (" & strTableFilter & ")")
					End If
				Next
				
				bUseBookedOrder = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, False)
				bCountAlternativeQuantity = mSAFConnect.GetOption(0, "DRStore", "CountAlternativeQuantity", 0, False)
				
				' Type code Q admits both G and P articles. Any other code, blank included, adds
				' no type condition.
				Select Case CStr(rstMove.Field("ArticleType"))
					Case "G"
						sSOrderDateFilter = sSOrderDateFilter & " and R.ArticleType='G'"
					Case "S"
						sSOrderDateFilter = sSOrderDateFilter & " and R.ArticleType='S'"
					Case "P"
						sSOrderDateFilter = sSOrderDateFilter & " and R.ArticleType='P'"
					Case "Q"
						sSOrderDateFilter = sSOrderDateFilter & " and (R.ArticleType='G' or R.ArticleType='P')"
				End Select
				
				' The three flags choose which DealState values are loaded: Documents admits the
				' empty state, PreReservedD admits P and ReservedD admits R. Two set flags are
				' written as excluding the third, and all three set add no condition. With all
				' three zero there is nothing to load, so the method reports success after
				' clearing the old results.
				If CInt(rstMove.Field("Documents")) = 0 And CInt(rstMove.Field("PreReservedD")) = 0 And CInt(rstMove.Field("ReservedD")) = 0 Then
					Success = True
					GoTo LErrorHandler
				ElseIf Not (CInt(rstMove.Field("Documents")) = 0) And Not (CInt(rstMove.Field("PreReservedD")) = 0) And Not (CInt(rstMove.Field("ReservedD")) = 0) Then
					sReservedFilter = ""
				ElseIf Not (CInt(rstMove.Field("Documents")) = 0) And Not (CInt(rstMove.Field("PreReservedD")) = 0) And CInt(rstMove.Field("ReservedD")) = 0 Then
					sReservedFilter = " AND R.DealState<>N'R'"
				ElseIf Not (CInt(rstMove.Field("Documents")) = 0) And CInt(rstMove.Field("PreReservedD")) = 0 And Not (CInt(rstMove.Field("ReservedD")) = 0) Then
					sReservedFilter = " AND R.DealState<>N'P'"
				ElseIf CInt(rstMove.Field("Documents")) = 0 And Not (CInt(rstMove.Field("PreReservedD")) = 0) And Not (CInt(rstMove.Field("ReservedD")) = 0) Then
					sReservedFilter = " AND R.DealState<>N''"
				ElseIf Not (CInt(rstMove.Field("Documents")) = 0) And CInt(rstMove.Field("PreReservedD")) = 0 And CInt(rstMove.Field("ReservedD")) = 0 Then
					sReservedFilter = " AND R.DealState=N''"
				ElseIf CInt(rstMove.Field("Documents")) = 0 And Not (CInt(rstMove.Field("PreReservedD")) = 0) And CInt(rstMove.Field("ReservedD")) = 0 Then
					sReservedFilter = " AND R.DealState=N'P'"
				ElseIf CInt(rstMove.Field("Documents")) = 0 And CInt(rstMove.Field("PreReservedD")) = 0 And Not (CInt(rstMove.Field("ReservedD")) = 0) Then
					sReservedFilter = " AND R.DealState=N'R'"
				End If
				
				' The fixed store date option is read as an OLE Automation day number. A value of
				' 0 converts to a day in late 1899, which fails every 1900 test below, so 0 means
				' no fixed date.
				dBalanceDate = Date.FromOADate(CDbl(mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False)))
				' Document dates before the 1900 cutoff count as unset. Four cases follow: no
				' dates, only an end date, only a begin date, or both. Each sets the T filters for
				' opening, period and closing, and the R filters for loading.
				If (CDate(rstMove.Field("DocBegDate")) < #1/1/1900#) And (CDate(rstMove.Field("DocEndDate")) < #1/1/1900#) Then
					' No dates but a fixed date: the period starts at the fixed date, and the
					' opening balance is everything before it.
					If dBalanceDate > #1/1/1900# Then
						sDocsDateFilter = sDocsDateFilter & " AND R.DocDate>=" & SQLDate(dBalanceDate, False, False)
						fmDateFilter = " AND T.DocDate>=" & SQLDate(dBalanceDate, False, False)
						ichDocDateFilter = " AND T.DocDate<" & SQLDate(dBalanceDate, False, False)
					Else
						' No dates and no fixed date: 1=0 keeps the opening balance at zero, and
						' with empty period and closing filters every loaded row counts as
						' movement.
						ichDocDateFilter = " AND 1=0"
					End If
				ElseIf CDate(rstMove.Field("DocBegDate")) < #1/1/1900# Then
					fmDateFilter = " AND T.DocDate<=" & SQLDate(rstMove.Field("DocEndDate"), False, False)
					ichDocDateFilter = " AND 1=0"
					ichEndDocDateFilter = " AND T.DocDate<=" & SQLDate(rstMove.Field("DocEndDate"), False, False)
					sDocsDateFilter = sDocsDateFilter & " AND R.DocDate<=" & SQLDate(rstMove.Field("DocEndDate"), False, False)
				ElseIf CDate(rstMove.Field("DocEndDate")) < #1/1/1900# Then
					fmDateFilter = " AND T.DocDate>=" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					ichDocDateFilter = " AND T.DocDate<" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					sDocDateFilter = " AND R.DocDate<" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					sDocsDateFilter = sDocsDateFilter & " AND R.DocDate>=" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					' A begin date before the fixed date is re-anchored: the balance date is
					' looked up again for the begin date and moved one day later. If the lookup
					' gives nothing past the 1900 cutoff, no snapshot is used and earlier
					' documents load without a lower bound. For example, if GetBalanceDate returns
					' day D, snapshot rows before D+1 plus documents from D+1 onward form the
					' opening stock.
					If CDate(rstMove.Field("DocBegDate")) < dBalanceDate Then
						dBalanceDate = CDate(GetBalanceDate(mSAFConnect, CDate(rstMove.Field("DocBegDate")), "DBalanceStore"))
						dBalanceDate = If(dBalanceDate > #1/1/1900#, dBalanceDate.AddDays(1), dBalanceDate)
					End If
					' Adds the balance date as the lower bound of both the pre-period load and the
					' period load.
					If dBalanceDate > #1/1/1900# Then
						sDocDateFilter = sDocDateFilter & " AND R.DocDate>=" & SQLDate(dBalanceDate, False, False)
						sDocsDateFilter = sDocsDateFilter & " AND R.DocDate>=" & SQLDate(dBalanceDate, False, False)
					End If
				Else
					' Both dates: the period is inclusive at both ends. The period load has no
					' upper bound, so rows after the end date also reach the work table; the T
					' filters keep them out of the period totals, the closing balance and the
					' opening balance.
					fmDateFilter = " AND T.DocDate BETWEEN " & SQLDate(rstMove.Field("DocBegDate"), False, False) & " AND " & SQLDate(rstMove.Field("DocEndDate"), False, False)
					ichDocDateFilter = " AND T.DocDate<" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					ichEndDocDateFilter = " AND T.DocDate<=" & SQLDate(rstMove.Field("DocEndDate"), False, False)
					sDocDateFilter = " AND R.DocDate<" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					sDocsDateFilter = sDocsDateFilter & " AND R.DocDate>=" & SQLDate(rstMove.Field("DocBegDate"), False, False)
					' Same balance date adjustment as in the begin-only case.
					If CDate(rstMove.Field("DocBegDate")) < dBalanceDate Then
						dBalanceDate = CDate(GetBalanceDate(mSAFConnect, CDate(rstMove.Field("DocBegDate")), "DBalanceStore"))
						dBalanceDate = If(dBalanceDate > #1/1/1900#, dBalanceDate.AddDays(1), dBalanceDate)
					End If
					If dBalanceDate > #1/1/1900# Then
						sDocDateFilter = sDocDateFilter & " AND R.DocDate>=" & SQLDate(dBalanceDate, False, False)
						sDocsDateFilter = sDocsDateFilter & " AND R.DocDate>=" & SQLDate(dBalanceDate, False, False)
					End If
				End If
				Randomize()
				
				' One work table per user ID, for example tmpAMovement_42 for user 42; two
				' simultaneous runs by the same user would share this table.
				strTempTable = "tmpAMovement_" & CStr(mSAFConnect.UserID)
				' Dropping a leftover table may fail without stopping the run; error handling is
				' restored right after. OBJECT_ID with type U checks for a user table in SQL
				' Server.
				On Error Resume Next
				mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & strTempTable & "', N'U') IS NOT NULL DROP TABLE " & strTempTable, SAFSQLExecuteEnum_Flush)
				On Error GoTo LErrorHandler
				' Layout of the first stage. Aggregate rows leave RowID, SeriesID and IDGRCompany
				' null and carry SQLDate(0) with an empty document number. Detail rows carry the
				' document row ID, date, source number and company. IsOutgo is 0 for receipts and
				' 1 for issues; CBase and CRef hold cost, while ABase and ARef hold amounts.
				mSAFConnect.ExecuteSQL("CREATE TABLE " & strTempTable & " (IDGRArticle int, IDDRStore int, RowID int, SeriesID int, DocDate datetime, SDocNo nvarchar(255), IsOutgo tinyint, IDGRCompany int, Quantity decimal(19,5), AltQuantity decimal(19,5), CBase money, CRef money, ABase money, ARef money)", SAFSQLExecuteEnum_Flush)
				
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				' With no series filter, rows are read straight from DDStoreDRow. With one, they
				' go through DRStockReserveRel, so only quantities linked to the selected series
				' count.
				If strRSeriesFilter = vbNullString Then
					' Opening stock from the DBalanceStore snapshot, summed per article and store
					' for dates before dBalanceDate. The pre-period documents loaded next start at
					' dBalanceDate, so together they give the stock at the begin date and no
					' movement is counted twice. This only runs when a balance date is set and
					' either a begin date is set or neither date is set.
					If dBalanceDate > #1/1/1900# And (CDate(rstMove.Field("DocBegDate")) > #1/1/1900# Or (CDate(rstMove.Field("DocBegDate")) < #1/1/1900# And CDate(rstMove.Field("DocEndDate")) < #1/1/1900#)) Then
						' Net flows are debit minus credit and stored as a receipt row, so a
						' negative net still lowers the opening balance. Sales amounts are zero
						' here. The article type test is rewritten to use the joined GRArticle A.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, S.ID, " & SQLDate(0, False, False) & ", '', 0" & vbNewLine & vbTab & ", SUM(isnull(DebitQFlow,0))-SUM(isnull(CreditQFlow,0)), SUM(isnull(DebitAltQFlow,0))-SUM(isnull(CreditAltQFlow,0)), SUM(isnull(DebitFlowBase,0))-SUM(isnull(CreditFlowBase,0)), SUM(isnull(DebitFlowRef,0))-SUM(isnull(CreditFlowRef,0)), 0, 0" & vbNewLine & "FROM DBalanceStore R, DRStore S, GRArticle A" & vbNewLine & "WHERE S.ID=R.IDDRStore and A.ID=R.IDGRArticle AND R.DocDate<" & SQLDate(dBalanceDate, False, False) & Replace(sSOrderDateFilter, "R.ArticleType", "A.ArticleType") & strManifestDocFilter & vbNewLine & "GROUP BY R.IDGRArticle, S.ID")
					End If
					If Not (cSAFCallBack Is Nothing) Then
						If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
					End If
					
					If sDocDateFilter <> vbNullString Then
						' Pre-period documents are summed per article and receiving store as
						' receipts, and in the next statement per article and sending store as
						' issues, so a transfer row counts once on each side. These loads use
						' sDocDateFilter, not sDocsDateFilter, so document type filters do not
						' apply to them.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, " & SQLDate(0, False, False) & ", '', 0" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R" & vbNewLine & "WHERE R.IDReceiverStore IS NOT NULL" & sReservedFilter & sDocDateFilter & sSOrderDateFilter & sTransDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore")
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDSenderStore, " & SQLDate(0, False, False) & ", '', 1" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R" & vbNewLine & "WHERE R.IDSenderStore IS NOT NULL" & sReservedFilter & sDocDateFilter & sSOrderDateFilter & ichRefDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDSenderStore", SAFSQLExecuteEnum_Flush)
					End If
					
					If Not (cSAFCallBack Is Nothing) Then
						If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
					End If
					If CStr(rstMove.Field("MovementType")) = "I" Then
						' Grouping includes R.ID, so each document row yields its own work row;
						' the SUMs hold that row's own values, and the header fields are carried
						' along.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, 0, R.ID, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D" & vbNewLine & "WHERE R.IDReceiverStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & sTransDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
					ElseIf CStr(rstMove.Field("MovementType")) = "O" Then
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, 1, R.ID, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D" & vbNewLine & "WHERE R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & ichRefDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID")
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
					ElseIf CStr(rstMove.Field("MovementType")) = "M" Then
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, 0, R.ID, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D" & vbNewLine & "WHERE R.IDReceiverStore IS NOT NULL AND R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & ichBaseDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
					Else
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, 0, R.ID, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D" & vbNewLine & "WHERE R.IDReceiverStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & sTransDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, 1, R.ID, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D" & vbNewLine & "WHERE R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & ichRefDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID")
					End If
				Else
					' Series-path pre-period aggregates include only document rows with a
					' DRStockReserveRel link.
					If sDocDateFilter <> vbNullString Then
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, " & SQLDate(0, False, False) & ", '', 0" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL, GRArticle A" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow and A.ID=R.IDGRArticle" & vbNewLine & vbTab & "AND R.IDReceiverStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocDateFilter & Replace(sSOrderDateFilter, " R.ArticleType", " A.ArticleType") & sTransDateFilter & strRDocFilter & strRJobFilter & vbNewLine & " GROUP BY R.IDGRArticle, R.IDReceiverStore", SAFSQLExecuteEnum_Flush)
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDSenderStore, " & SQLDate(0, False, False) & ", '', 1" & vbNewLine & vbTab & ", SUM(R.BaseQuantity), SUM(R.AltQuantity), SUM(R.Cost), SUM(R.CostRef), SUM(R.AmountBase), SUM(R.AmountRef)" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL, GRArticle A" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow and A.ID=R.IDGRArticle" & vbNewLine & vbTab & "AND R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocDateFilter & Replace(sSOrderDateFilter, " R.ArticleType", " A.ArticleType") & ichRefDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDSenderStore", SAFSQLExecuteEnum_Flush)
					End If
					
					If Not (cSAFCallBack Is Nothing) Then
						If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
					End If
					If CStr(rstMove.Field("MovementType")) = "I" Then
						' Quantities come from the series links. Cost and amount are scaled by the
						' linked share of the row's base quantity, or set to 0 when that quantity
						' is 0. For example, a 10-unit row with cost 50 and a 4-unit link gives
						' cost 20. With two matching links of 4 and 6, the row's columns repeat
						' once per link, so 100 times 10/20 still gives 50.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, SeriesID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, 0, R.ID, NULL, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(REL.Quantity), SUM(REL.AltQuantity), SUM(R.Cost)*isnull((SUM(REL.Quantity)/nullif(SUM(R.BaseQuantity),0)),0), SUM(R.CostRef)*isnull((SUM(REL.Quantity)/nullif(SUM(R.BaseQuantity),0)),0), case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountBase)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow AND R.IDReceiverStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & sTransDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
					ElseIf CStr(rstMove.Field("MovementType")) = "O" Then
						' Issue side of the series path, using the same proration written as CASE
						' expressions.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, SeriesID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, 1, R.ID, NULL, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(REL.Quantity), SUM(REL.AltQuantity), case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.Cost)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.CostRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountBase)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow AND R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & ichRefDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
					ElseIf CStr(rstMove.Field("MovementType")) = "M" Then
						' Transfers in the series path, recorded as receipts at the receiving
						' store and filtered by ichBaseDocDateFilter.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, SeriesID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, 0, R.ID, NULL, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(REL.Quantity), SUM(REL.AltQuantity), case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.Cost)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.CostRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountBase)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow AND R.IDReceiverStore IS NOT NULL AND R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & ichBaseDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
					Else
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, SeriesID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, 0, R.ID, NULL, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(REL.Quantity), SUM(REL.AltQuantity), case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.Cost)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.CostRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountBase)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow AND R.IDReceiverStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & sTransDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDReceiverStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
						If Not (cSAFCallBack Is Nothing) Then
							If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
						End If
						' Issues at the sending store for the default type, completing both sides.
						mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDGRArticle, IDDRStore, DocDate, SDocNo, IsOutgo, RowID, SeriesID, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, CBase, CRef, ABase, ARef)" & vbNewLine & "SELECT R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, 1, R.ID, NULL, D.IDGRCompany" & vbNewLine & vbTab & ", SUM(REL.Quantity), SUM(REL.AltQuantity), case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.Cost)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.CostRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountBase)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end, case when SUM(R.BaseQuantity)=0 then 0 else (SUM(R.AmountRef)*(SUM(REL.Quantity)/SUM(R.BaseQuantity))) end" & vbNewLine & "FROM DDStoreDRow R, GDocument D, DRStockReserve S, DRStockReserveRel REL" & vbNewLine & "WHERE S.ID=REL.IDDRStockReserve AND R.ID=REL.IDDDStoreDRow AND R.IDSenderStore IS NOT NULL AND D.ID=R.IDDoc" & sReservedFilter & sDocsDateFilter & sSOrderDateFilter & ichRefDocDateFilter & strRDocFilter & strRJobFilter & vbNewLine & "GROUP BY R.IDGRArticle, R.IDSenderStore, D.DocDate, D.SourceDocNo, D.IDGRCompany, R.ID", SAFSQLExecuteEnum_Flush)
					End If
				End If
				
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				' Indexes the work table on article for the joins in the summary query; the extra
				' date index is created only for the ANSI database type.
				mSAFConnect.ExecuteSQL("CREATE INDEX IDGRArticle ON " & strTempTable & " (IDGRArticle)")
				If mSAFConnect.DBType = SAFDBTypeEnum_ANSI Then
					mSAFConnect.ExecuteSQL("CREATE INDEX DocDate ON " & strTempTable & " (DocDate)", SAFSQLExecuteEnum_Flush)
				End If
				
				' Builds one summary row per distinct article and store in the work table, or per
				' article when WithoutStore is set. B1 nets receipts minus issues before the
				' period, B2 nets them up to the end, and B3 splits period receipts from issues,
				' taking sales amounts from issues only. For example, receipt 10 before, receipt 5
				' and issue 3 inside, and issue 2 after give opening 10, in 5, out 3, closing 12.
				sSQL = "INSERT INTO DPAMovementRow (IDDPAMovement, IDGRArticle, IDDRStore" & vbNewLine & vbTab & ", IBalance, IBalanceBase, IBalanceRef, FBalance, FBalanceBase, FBalanceRef" & vbNewLine & vbTab & ", InAmount, InAmountBase, InAmountRef, OutAmount, OutAmountBase, OutAmountRef" & vbNewLine & vbTab & ", QIBalance, QFBalance, InQuantity, OutQuantity" & vbNewLine & vbTab & ", AltQIBalance, AltQFBalance, InAltQuantity, OutAltQuantity" & vbNewLine & vbTab & ", SalesAmount, SalesAmountBase, SalesAmountRef)" & vbNewLine & "SELECT " & rstMove.Field("ID") & ", A.IDGRArticle, A.IDDRStore" & vbNewLine & vbTab & ", isnull(B1.CBase,0), isnull(B1.CBase,0), isnull(B1.CRef,0), isnull(B2.CBase,0), isnull(B2.CBase,0), isnull(B2.CRef,0)" & vbNewLine & vbTab & ", isnull(B3.InBase,0), isnull(B3.InBase,0), isnull(B3.InRef,0), isnull(B3.OutBase,0), isnull(B3.OutBase,0), isnull(B3.OutRef,0)" & vbNewLine & vbTab & ", round(isnull(B1.Q,0),5), round(isnull(B2.Q,0),5), round(isnull(B3.InQ,0),5), round(isnull(B3.OutQ,0),5)" & vbNewLine & vbTab & If(bCountAlternativeQuantity, ", round(isnull(B1.AltQ,0),5), round(isnull(B2.AltQ,0),5), round(isnull(B3.InAltQ,0),5), round(isnull(B3.OutAltQ,0),5)", ", 0, 0, 0, 0") & vbNewLine & vbTab & ", isnull(B3.ABase,0), isnull(B3.ABase,0), isnull(B3.ARef,0)" & vbNewLine & "from (select distinct IDGRArticle" & If(bWithoutStore, ", NULL as IDDRStore", ", IDDRStore") & " from " & strTempTable & ") A" & vbNewLine & vbTab & "left join (select T.IDGRArticle" & If(bWithoutStore, ", NULL as IDDRStore", ", T.IDDRStore") & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then -T.CBase else T.CBase end) as CBase, sum(case when T.IsOutgo=1 then -T.CRef else T.CRef end) as CRef" & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then -T.Quantity else T.Quantity end) as Q, sum(case when T.IsOutgo=1 then -T.AltQuantity else T.AltQuantity end) as AltQ" & vbNewLine & vbTab & vbTab & vbTab & "from " & strTempTable & " T" & vbNewLine & vbTab & vbTab & vbTab & "where 1=1 " & ichDocDateFilter & vbNewLine & vbTab & vbTab & vbTab & "group by T.IDGRArticle" & If(bWithoutStore, "", ", T.IDDRStore") & ") B1 on A.IDGRArticle=B1.IDGRArticle" & If(bWithoutStore, "", " and A.IDDRStore=B1.IDDRStore") & vbNewLine & vbTab & "left join (select T.IDGRArticle" & If(bWithoutStore, ", NULL as IDDRStore", ", T.IDDRStore") & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then -T.CBase else T.CBase end) as CBase, sum(case when T.IsOutgo=1 then -T.CRef else T.CRef end) as CRef" & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then -T.Quantity else T.Quantity end) as Q, sum(case when T.IsOutgo=1 then -T.AltQuantity else T.AltQuantity end) as AltQ" & vbNewLine & vbTab & vbTab & vbTab & "from " & strTempTable & " T" & vbNewLine & vbTab & vbTab & vbTab & "where 1=1 " & ichEndDocDateFilter & vbNewLine & vbTab & vbTab & vbTab & "group by T.IDGRArticle" & If(bWithoutStore, "", ", T.IDDRStore") & ") B2 on A.IDGRArticle=B2.IDGRArticle" & If(bWithoutStore, "", " and A.IDDRStore=B2.IDDRStore") & vbNewLine & vbTab & "left join (select T.IDGRArticle" & If(bWithoutStore, ", NULL as IDDRStore", ", T.IDDRStore") & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then 0 else T.CBase end) as InBase, sum(case when T.IsOutgo=1 then 0 else T.CRef end) as InRef" & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=0 then 0 else T.CBase end) as OutBase, sum(case when T.IsOutgo=0 then 0 else T.CRef end) as OutRef" & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then 0 else T.Quantity end) as InQ, sum(case when T.IsOutgo=0 then 0 else T.Quantity end) as OutQ" & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=1 then 0 else T.AltQuantity end) as InAltQ, sum(case when T.IsOutgo=0 then 0 else T.AltQuantity end) as OutAltQ" & vbNewLine & vbTab & vbTab & vbTab & vbTab & ", sum(case when T.IsOutgo=0 then 0 else T.ABase end) as ABase, sum(case when T.IsOutgo=0 then 0 else T.ARef end) as ARef" & vbNewLine & vbTab & vbTab & vbTab & "from " & strTempTable & " T" & vbNewLine & vbTab & vbTab & vbTab & "where 1=1 " & fmDateFilter & vbNewLine & vbTab & vbTab & vbTab & "group by T.IDGRArticle" & If(bWithoutStore, "", ", T.IDDRStore") & ") B3 on A.IDGRArticle=B3.IDGRArticle" & If(bWithoutStore, "", " and A.IDDRStore=B3.IDDRStore")
				
				' Missing groups become 0, and quantities are rounded to five decimal places. The
				' unsuffixed money columns receive the same base value as their Base columns.
				mSAFConnect.ExecuteSQL(sSQL, SAFSQLExecuteEnum_Flush)
				
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				' Each work row inside the period is attached to its summary row by article, and
				' by store unless WithoutStore is set. Amount and AmountBase both take ABase.
				' Aggregate rows pass only if their fixed date passes fmDateFilter.
				mSAFConnect.ExecuteSQL("INSERT INTO DPAMovementAmount (IDGRArticle, IDDRStore, IDDDStoreDRow, DocDate, SourceDocNo, IsOutgo, IDGRCompany" & vbNewLine & vbTab & ", Quantity, AltQuantity, Amount, AmountBase, AmountRef, Cost, CostRef, IDDPAMovementRow, IDDPAMovement)" & vbNewLine & "SELECT T.IDGRArticle, T.IDDRStore, T.RowID, T.DocDate, T.SDocNo, T.IsOutgo, T.IDGRCompany" & vbNewLine & vbTab & ", T.Quantity, T.AltQuantity, T.ABase, T.ABase, T.ARef, T.CBase, T.CRef, R.ID, " & rstMove.Field("ID") & vbNewLine & "FROM " & strTempTable & " T, DPAMovementRow R" & vbNewLine & "WHERE R.IDDPAMovement=" & rstMove.Field("ID") & " AND R.IDGRArticle=T.IDGRArticle" & If(bWithoutStore, "", " AND R.IDDRStore=T.IDDRStore") & fmDateFilter)
				
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				' Prunes empty summary rows. With HideRefDifference set, reference-currency
				' columns are ignored when judging emptiness. When ShowNullFlows is 0, rows
				' without in or out movement are deleted even if they hold a balance; otherwise
				' balances must be zero too. All four deletes keep rows that own DPAMovementAmount
				' detail. For example, opening 12 with no movement is dropped only when
				' ShowNullFlows is 0.
				If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "HideRefDifference", 0, False)) Then
					If CInt(rstMove.Field("ShowNullFlows")) = 0 Then
						mSAFConnect.ExecuteSQL("DELETE R FROM DPAMovementRow R" & vbNewLine & "WHERE R.IDDPAMovement=" & rstMove.Field("ID") & vbNewLine & vbTab & "AND R.InQuantity=0 AND R.InAltQuantity=0 AND R.OutQuantity=0 AND R.OutAltQuantity=0 AND R.InAmountBase=0 AND R.OutAmountBase=0" & vbNewLine & vbTab & "AND NOT EXISTS (SELECT * FROM DPAMovementAmount A WHERE R.ID=A.IDDPAMovementRow)", SAFSQLExecuteEnum_Flush)
					Else
						mSAFConnect.ExecuteSQL("DELETE R FROM DPAMovementRow R" & vbNewLine & "WHERE R.IDDPAMovement=" & rstMove.Field("ID") & vbNewLine & vbTab & "AND R.QIBalance=0 AND R.InQuantity=0 AND R.OutQuantity=0 AND R.QFBalance=0 AND R.AltQIBalance=0 AND R.InAltQuantity=0 AND R.OutAltQuantity=0 AND R.AltQFBalance=0" & vbNewLine & vbTab & "AND R.IBalanceBase=0 AND R.InAmountBase=0 AND R.OutAmountBase=0 AND R.FBalanceBase=0" & vbNewLine & vbTab & "AND NOT EXISTS (SELECT * FROM DPAMovementAmount A WHERE R.ID=A.IDDPAMovementRow)", SAFSQLExecuteEnum_Flush)
					End If
				Else
					If CInt(rstMove.Field("ShowNullFlows")) = 0 Then
						mSAFConnect.ExecuteSQL("DELETE R FROM DPAMovementRow R" & vbNewLine & "WHERE R.IDDPAMovement=" & rstMove.Field("ID") & vbNewLine & vbTab & "AND R.InQuantity=0 AND R.InAltQuantity=0 AND R.OutQuantity=0 AND R.OutAltQuantity=0 AND R.InAmountBase=0 AND R.InAmountRef=0 AND R.OutAmountBase=0 AND R.OutAmountRef=0" & vbNewLine & vbTab & "AND NOT EXISTS (SELECT * FROM DPAMovementAmount A WHERE R.ID=A.IDDPAMovementRow)", SAFSQLExecuteEnum_Flush)
					Else
						mSAFConnect.ExecuteSQL("DELETE R FROM DPAMovementRow R" & vbNewLine & "WHERE R.IDDPAMovement=" & rstMove.Field("ID") & vbNewLine & vbTab & "AND R.QIBalance=0 AND R.InQuantity=0 AND R.OutQuantity=0 AND R.QFBalance=0 AND R.AltQIBalance=0 AND R.InAltQuantity=0 AND R.OutAltQuantity=0 AND R.AltQFBalance=0" & vbNewLine & vbTab & "AND R.IBalanceBase=0 AND R.InAmountBase=0 AND R.OutAmountBase=0 AND R.FBalanceBase=0 AND R.IBalanceRef=0 AND R.InAmountRef=0 AND R.OutAmountRef=0 AND R.FBalanceRef=0" & vbNewLine & vbTab & "AND NOT EXISTS (SELECT * FROM DPAMovementAmount A WHERE R.ID=A.IDDPAMovementRow)", SAFSQLExecuteEnum_Flush)
					End If
				End If
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				
				' Per-series totals: the work table is dropped and recreated with a new layout. It
				' is then filled with series-linked quantities of each document row matching a
				' surviving summary row: receipts by receiving store and issues by sending store,
				' per document date. No date filter is applied while loading; dates are applied
				' per column below.
				If CInt(rstMove.Field("IsSeriesRequired")) <> 0 Then
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & strTempTable & "', N'U') IS NOT NULL DROP TABLE " & strTempTable, SAFSQLExecuteEnum_Flush)
					mSAFConnect.ExecuteSQL("CREATE TABLE " & strTempTable & "(IDDPAMovementRow int, DocDate datetime, ArticleID int, StoreID int, StockResID int, QI decimal(19,5), QO decimal(19,5), AltQI decimal(19,5), AltQO decimal(19,5))", SAFSQLExecuteEnum_Flush)
					mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDDPAMovementRow, DocDate, ArticleID, StoreID, StockResID, QI, QO, AltQI, AltQO)" & vbNewLine & "SELECT A.ID, R.DocDate, R.IDGRArticle, R.IDReceiverStore, SRRel.IDDRStockReserve" & vbNewLine & vbTab & ", isnull(SUM(SRRel.Quantity),0), 0, isnull(SUM(SRRel.AltQuantity),0), 0" & vbNewLine & "FROM DDStoreDRow R, DRStockReserveRel SRRel, DPAMovementRow A" & vbNewLine & "WHERE A.IDGRArticle=R.IDGRArticle" & If(bWithoutStore, "", " AND A.IDDRStore=R.IDReceiverStore") & " AND R.ID=SRRel.IDDDStoreDRow AND A.IDDPAMovement=" & rstMove.Field("ID") & sReservedFilter & strRDocFilter & strRJobFilter & strRSeriesFilter & vbNewLine & "GROUP BY A.ID, R.DocDate, R.IDGRArticle, R.IDReceiverStore, SRRel.IDDRStockReserve")
					mSAFConnect.ExecuteSQL("INSERT INTO " & strTempTable & " (IDDPAMovementRow, DocDate, ArticleID, StoreID, StockResID, QI, QO, AltQI, AltQO)" & vbNewLine & "SELECT A.ID, R.DocDate, R.IDGRArticle, R.IDSenderStore, SRRel.IDDRStockReserve" & vbNewLine & vbTab & ", 0, isnull(SUM(SRRel.Quantity),0), 0, isnull(SUM(SRRel.AltQuantity),0)" & vbNewLine & "FROM DDStoreDRow R, DRStockReserveRel SRRel, DPAMovementRow A" & vbNewLine & "WHERE A.IDGRArticle=R.IDGRArticle" & If(bWithoutStore, "", " AND A.IDDRStore=R.IDSenderStore") & " AND R.ID=SRRel.IDDDStoreDRow AND A.IDDPAMovement=" & rstMove.Field("ID") & sReservedFilter & strRDocFilter & strRJobFilter & strRSeriesFilter & vbNewLine & "GROUP BY A.ID, R.DocDate, R.IDGRArticle, R.IDSenderStore, SRRel.IDDRStockReserve")
					
					' Writes one DPAMovementSeries row per summary row and reserve. Opening is
					' receipts minus issues under ichDocDateFilter, in and out use fmDateFilter,
					' and closing uses ichEndDocDateFilter; each is rounded to five places, or 0
					' when nothing matches. For example, 8 in before the begin date, then 3 in and
					' 2 out inside the period, give 8, 3, 2 and 9.
					mSAFConnect.ExecuteSQL("INSERT INTO DPAMovementSeries (IDDPAMovementRow, IDDRStockReserve" & vbNewLine & vbTab & ", QIBalance, InQuantity, OutQuantity, QFBalance, AltQIBalance, InAltQuantity, OutAltQuantity, AltQFBalance)" & vbNewLine & "SELECT A.IDDPAMovementRow, A.StockResID" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.QI)-SUM(T.QO) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & ichDocDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.QI) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & fmDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.QO) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & fmDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.QI)-SUM(T.QO) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & ichEndDocDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.AltQI)-SUM(T.AltQO) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & ichDocDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.AltQI) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & fmDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.AltQO) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & fmDateFilter & "),0),5)" & vbNewLine & vbTab & ", round(isnull((SELECT SUM(T.AltQI)-SUM(T.AltQO) FROM " & strTempTable & " T WHERE A.StockResID=T.StockResID AND A.IDDPAMovementRow=T.IDDPAMovementRow" & ichEndDocDateFilter & "),0),5)" & vbNewLine & "FROM " & strTempTable & " A" & vbNewLine & "GROUP BY A.IDDPAMovementRow, A.StockResID", SAFSQLExecuteEnum_Flush)
				End If
				
				' The work table is dropped on a normal finish; early exits and cancellation do
				' not pass this line.
				If Trim(strTempTable) <> vbNullString Then
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & strTempTable & "', N'U') IS NOT NULL DROP TABLE " & strTempTable, SAFSQLExecuteEnum_Flush)
				End If
				' With a series filter, summary rows are reduced to quantities: every money column
				' is zeroed, and each quantity column is replaced by the sum over that row's
				' DPAMovementSeries entries, or 0 when it has none. The nolock hint reads the
				' series table without waiting for shared locks.
				If strRSeriesFilter <> vbNullString Then
					mSAFConnect.ExecuteSQL("update R" & vbNewLine & "set IBalance=0, IBalanceBase=0, IBalanceRef=0, FBalance=0, FBalanceBase=0, FBalanceRef=0, InAmount=0, InAmountBase=0, InAmountRef=0, OutAmount=0, OutAmountBase=0, OutAmountRef=0" & vbNewLine & "   , QIBalance=isnull(S.IB,0), QFBalance=isnull(S.FB,0), InQuantity=isnull(S.I,0), OutQuantity=isnull(S.O,0)" & vbNewLine & "   , AltQIBalance=isnull(S.AltIB,0), AltQFBalance=isnull(S.AltFB,0), InAltQuantity=isnull(S.AltI,0), OutAltQuantity=isnull(S.AltO,0)" & vbNewLine & "from DPAMovementRow R" & vbNewLine & "   left join (select IDDPAMovementRow, sum(QIBalance) as IB, sum(InQuantity) as I, sum(OutQuantity) as O, sum(QFBalance) as FB" & vbNewLine & "               , sum(AltQIBalance) as AltIB, sum(InAltQuantity) as AltI, sum(OutAltQuantity) as AltO, sum(AltQFBalance) as AltFB" & vbNewLine & "           from DPAMovementSeries with (nolock)" & vbNewLine & "           group by IDDPAMovementRow) S on R.ID=S.IDDPAMovementRow" & vbNewLine & "where R.IDDPAMovement=" & rstMove.Field("ID"), CType(5, SQLExecuteEnum))
				End If
				
				If Not (cSAFCallBack Is Nothing) Then
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
					If Not cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing) Then GoTo LCancelled
				End If
				
				' SwitchCurFields runs over this report's rows and amounts with the caller's
				' Params. If either call returns False the method fails, though the rows written
				' so far stay in place.
				If Not SwitchCurFields(mSAFConnect, "DPAMovementRow", Params, "IDDPAMovement=" & rstMove.Field("ID")) Then GoTo LErrorHandler
				If Not SwitchCurFields(mSAFConnect, "DPAMovementAmount", Params, "IDDPAMovement=" & rstMove.Field("ID")) Then GoTo LErrorHandler
				
				' The caller finds the report ID in ReturnID.
				set_ParamsValue(Params, "ReturnID", rstMove.Field("ID"))
				
				mSAFConnect.Attributes(SAFConnectAttributeEnum_DeleteMode) = "DPAMovementRow"
				mSAFConnect.Attributes(SAFConnectAttributeEnum_DeleteMode) = "DPAMovementAmount"
				
				Success = True
		End Select
		
' Shared exit for success, failure and early jumps; Resume Next keeps the cleanup from raising
' again. Without a callback the method only returns Success. With one, it sends a last progress
' step, an error message when Success is False, and then the end notice.
LErrorHandler:
		On Error Resume Next
		MakeReport = Success
		rstMove = Nothing
		If Not (cSAFCallBack Is Nothing) Then
			cSAFCallBack.Notify(1001, SAFNotifyEnum_Processed, "", Nothing)
			
			If Not Success Then
				cSAFCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum_USA, SAFLanguageEnum_current), SAFMsgBoxStyleEnum_Error, "", "", 0)
			End If
			
			cSAFCallBack.Notify(1001, SAFNotifyEnum_Ended, "", Nothing)
		End If
		
		' Stops here so the normal exit does not fall into the cancellation block.
		Exit Function
' Reached from any cancelled progress step: Cancelled is set in Params, and the result stays False
' from the start. No end notice or error message is sent from here.
LCancelled:
		set_ParamsValue(Params, "Cancelled", True)
		Exit Function
	End Function
	
	''' <summary>
	''' Checks that a field holds a comma-separated list of whole numbers, so it can be placed
	''' inside IN (...) unchanged. Nothing, DBNull and blank text count as valid, since blank fields
	''' add no filter. Each trimmed item must parse as a Long with invariant culture, and
	''' NumberStyles.Integer also admits a leading sign. For example, 12, 7,-3 passes and 12,abc
	''' fails; 1,,2 and a trailing comma fail because an empty item does not parse.
	''' </summary>
	Private Shared Function IsIDList(ByVal Value As Object) As Boolean
		Dim sItem As String
		Dim lItem As Long
		If Value Is Nothing OrElse IsDBNull(Value) Then Return True
		If Trim(CStr(Value)) = vbNullString Then Return True
		For Each sItem In Split(Trim(CStr(Value)), ",")
			If Not Long.TryParse(Trim(sItem), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lItem) Then Return False
		Next
		Return True
	End Function
End Class

' After a PDReceiptD is saved, AfterUpdate brings its PDInvoice link in GDocRel into line with the
' header, fills a missing order link, and can check stock against pre-reservations and mark the
' document 'P'. It then runs the generic GDocument AfterUpdate and can refresh article costs. Next
' it may create or recreate the invoice, and it can finish fully received orders. The flags
' bIsCert and bNText, set while the invoice link is checked, decide later whether an invoice is
' created, so that block must run before OK and bCntR are computed. With Option Compare Text,
' string tests such as "AlwaysNo" and "P" ignore case.
Option Compare Text

Imports Mellaria.SAF.ServFunctions

Partial Class PDReceiptD
	Implements SAFTypeLibNET.ISAFCallback

	''' <summary>
	''' Takes the receipt's ID from the first "ID" parameter and reads header fields through mData;
	''' user prompts appear only when the caller passes a "CallBack" object.
	''' </summary>
	Function AfterUpdate(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object Implements SAFTypeLibNET.ISAFCallback.AfterUpdate
		Dim i As Integer
		Dim ID As Integer, LR1ID As Integer, ID_PDInvoice As Integer, IDGRCompany As Integer, CountIR As Integer
		Dim IDBRAccount As Integer
		Dim RR As SAFTypeLibNET.ISAFObject, RInvoice As SAFTypeLibNET.ISAFObject, RP As SAFTypeLibNET.ISAFObject
		Dim RB As SAFTypeLibNET.ISAFObject, RStock As SAFTypeLibNET.ISAFObject
		Dim Par As SAFParamsTypeLib.ISAFParams
		Dim CallBack As SAFTypeLibNET.ISAFCallback
		Dim bCntR As Boolean
		Dim bIsCert As Boolean, bSameBRAccount As Boolean
		Dim bOK As Boolean, bNText As Boolean, bRecreate As Boolean
		Dim OK As Boolean
		Dim CountCost As Integer, FindLastCost As Integer
		Dim sMes As String

		' Read with user 0 from the SDOrder "UseBookedOrder" option; it only decides whether the
		' stock query below computes BQ from DCurBalanceStore or uses a constant 0.
		Dim bIDBRAccountIsUndefined As Boolean = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0)

		Dim IDUserSettings As Integer = mSAFConnect.UserID

		Dim FilterRow As String

		Dim DCheckStockReserve As Boolean
		Dim DCheckProductionBalance As Boolean


		' A missing "DocObj" parameter is tolerated here; RInvoice then stays Nothing, which makes
		' the method load the document itself before the GDocument AfterUpdate call.
		On Error Resume Next
		RInvoice = Params.ParamsValue("DocObj")
		On Error GoTo 0

		ID = Params.ParamsValue("ID", 1)
		If Params.Exists("CallBack") Then
			CallBack = Params.ParamsValue("CallBack")
		End If

		' The invoice-link check runs only for an ordinary edit, not when the receipt was just
		' created, was created by an invoice, or was saved to create one.
		If Not (CBool(Params.ParamsValue("IsCreated")) Or CBool(Params.ParamsValue("CreatedByPDInvoice")) Or CBool(Params.ParamsValue("CreatePDInvoice"))) Then

			ID_PDInvoice = mData.Field("IDPDInvoice")
			' The header names no invoice, so any leftover receipt-to-invoice relations are
			' removed.
			If ID_PDInvoice = 0 Then
				mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'PDReceiptD' AND NextDocName = 'PDInvoice' AND IDPrevDoc = " & ID)
			Else
				RR = mSAFConnect.Parent.InitObject("SELECT TOP 1 IDGRCompany, IDPartner, IsCertified " & vbCrLf & _
				 "FROM GDocument WHERE ID = " & ID_PDInvoice, "", "", "", CType(3, SAFTypeLibNET.SAFRecordSetType))

				' Prompts only run with a callback present, the invoice found and the user's
				' CreatePDInvoice option at 0. Otherwise bIsCert and bNText stay False.
				If Not CallBack Is Nothing And Not RR.EOF And CInt(mSAFConnect.GetUserOption(IDUserSettings, Me.SAFType, "CreatePDInvoice", 0)) = 0 Then
					' A certified invoice is never recreated: bIsCert later forces OK to False.
					' The warning is skipped when AskDocRel is "AlwaysNo".
					If RR.Field("ISCertified") Then
						bIsCert = True
						If CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "AskDocRel", "")) <> "AlwaysNo" Then
							If Not CallBack Is Nothing Then
								CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_IsCertified", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safExclamation, "", "", 0)
							End If
						End If
					Else
						bRecreate = True
					End If
					' When the receipt's partner no longer matches the invoice, an invoice already
					' referenced by a VDVoucherRow on a VDBalanceDoc is treated like a certified
					' one and is not recreated.
					If bRecreate And Not (CInt(mData.Field("IDPartner")) = CInt(RR.Field("IDPartner"))) Then
						RB = mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID " & vbCrLf & _
						 "FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID " & vbCrLf & _
						 "WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " & ID_PDInvoice, "", "", "", SAFTypeLibNET.SAFRecordSetType.safrsForward)
						If Not RB.EOF Then
							bRecreate = False
							bIsCert = True
							If Not CallBack Is Nothing Then
								CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_UsedOnVDBalanceDoc", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safExclamation, "", "", 0)
							End If
						End If
					End If
					' With AskDocRel empty the user is asked, and No sets bIsCert while Yes sets
					' bNText. "AlwaysNo" declines silently and any other value accepts silently.
					' CallBack is known to exist here because the enclosing condition required it.
					If bRecreate Then
						If CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "AskDocRel", "")) = "" Then
							If CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_RecreateInvoice", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safYesNo + SAFTypeLibNET.SAFMsgBoxStyle.safQuestion + SAFTypeLibNET.SAFMsgBoxStyle.safDefaultButton2, "", "", 0) = SAFTypeLibNET.SAFMsgBoxResult.safNo Then
								bIsCert = True
							Else
								bNText = True
							End If
						ElseIf CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "AskDocRel", "")) = "AlwaysNo" Then
							bIsCert = True
						Else
							bNText = True
						End If
					End If
				End If

				If Not RR.EOF AndAlso CInt(mData.Field("IDPartner")) = CInt(RR.Field("IDPartner")) Then
					bSameBRAccount = True
				End If
				' bOK means the link must be dropped: the invoice row was not found, or it is
				' certified with a different partner. A certified invoice with the same partner
				' keeps its link.
				If RR.EOF Then
					bOK = True
				Else
					If bIsCert Then
						If CInt(mData.Field("IDPartner")) = CInt(RR.Field("IDPartner")) Then
						Else
							bOK = True
							If Not CallBack Is Nothing Then
								CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_GRCompanyMismatch", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safExclamation, "", "", 0)
							End If
						End If
					End If
				End If

				' Example: receipt 120 with invoice 57 and relations to 55 and 57 keeps only the
				' relation to 57. With no relation at all, one is inserted with SessionID 0. If
				' bOK is set, the header field is cleared and all such relations go.
				If bOK Then
					mSAFConnect.ExecuteSQL("UPDATE L_PDReceiptD SET IDPDInvoice = Null WHERE IDREF = " & ID)
					mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'PDReceiptD' AND NextDocName = 'PDInvoice' AND IDPrevDoc = " & ID)
				Else
					mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'PDReceiptD' AND NextDocName = 'PDInvoice' AND IDPrevDoc = " & ID & " AND IDNextDoc <> " & ID_PDInvoice)
					RR = mSAFConnect.Parent.InitObject("SELECT TOP 1 ID FROM GDocRel WHERE IDPrevDoc = " & ID & " AND IDNextDoc = " & ID_PDInvoice, "", "", "", CType(3, SAFTypeLibNET.SAFRecordSetType))
					If RR.EOF Then
						mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) " & vbCrLf & _
							 "VALUES (0, 'PDReceiptD', 'PDInvoice', " & ID & ", " & ID_PDInvoice & ")")
					End If
				End If
				RR = Nothing
			End If
		End If

		' Errors are suppressed for this block. IDPDOrder is filled only when the header has none
		' and at least one PDOrder relation exists, and it takes the highest related order ID.
		On Error Resume Next
		RR = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C, MAX(IDPrevDoc) AS ID_PrevDoc FROM GDocRel " & vbCrLf & _
			"WHERE PrevDocName = 'PDOrder' AND NextDocName = 'PDReceiptD' AND IDNextDoc = " & ID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safrsForward)
		If CInt(mData.Field("IDPDOrder")) = 0 Then
			If CInt(RR.Field("C")) > 0 Then
				mSAFConnect.ExecuteSQL("UPDATE L_PDReceiptD SET IDPDOrder = " & CStr(RR.Field("ID_PrevDoc")) & " WHERE IDREF = " & ID)
			End If
		End If
		RR = Nothing
		On Error GoTo 0


		sMes = ""
		FilterRow = ""
		' The two user options pick which article types are checked. Both set checks every type
		' except 'S', only the reserve option checks 'G', and only the production option checks
		' 'P'. Neither leaves FilterRow empty, which turns the check off.
		DCheckStockReserve = mSAFConnect.GetUserOption(IDUserSettings, "SDConsignmD", "CheckStockReserve", 0)
		DCheckProductionBalance = mSAFConnect.GetUserOption(IDUserSettings, "SDConsignmD", "CheckProductionBalance", 0)

		If DCheckStockReserve And DCheckProductionBalance Then
			FilterRow = " AND R.ArticleType<>N'S'"
		ElseIf DCheckStockReserve Then
			FilterRow = " AND R.ArticleType=N'G'"
		ElseIf DCheckProductionBalance Then
			FilterRow = " AND R.ArticleType=N'P'"
		End If

		' Documents already in DealState 'P' skip the stock check.
		If CStr(mData.Field("DealState")) <> "P" Then

			If Not FilterRow = "" And Not CInt(mSAFConnect.GetUserOption(IDUserSettings, "PDReceiptD", "CreatePreReservation", 0)) = 0 Then
				'assings DDStoreDRow.IDDoc with the selected document when creating pre-reservation - bug SST-311
				mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET IDDoc=" & ID & ", DocDate=" & SAFServFunctions.SQLDate(mData.Field("DocDate")) & " WHERE IDGDocument=" & ID)
				mSAFConnect.ExecuteSQL("UPDATE R SET IDDoc=" & ID & ", DocDate=" & SAFServFunctions.SQLDate(mData.Field("DocDate")) & " FROM DDStoreDRow R INNER JOIN DDStoreDRow X ON X.ID=R.IDFirst WHERE R.IDDoc IS NULL AND X.IDGDocument=" & ID)
				' Rows are grouped by article and receiver store, with Q as the summed
				' BaseQuantity and BQ as the booked balance when bIDBRAccountIsUndefined is set,
				' otherwise 0.
				RStock = mSAFConnect.Parent.InitObject("select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf & _
							 "   , " & If(bIDBRAccountIsUndefined, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf & _
							 "from DDStoreDRow R with (nolock)" & vbCrLf & _
							 "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf & _
							 "   inner join DRStore S with (nolock) on S.ID=R.IDReceiverStore" & vbCrLf & _
							 "where R.IDDoc=" & ID & FilterRow & vbCrLf & _
							 "group by A.ID, A.Code, S.ID, S.Code", "", "", "", CType(9, SAFTypeLibNET.SAFRecordSetType))

				With RStock
					While Not .EOF
						' The loop stops at the first article and store whose balance, rounded to
						' 10 places, minus BQ is negative. For example, 3 - 5 = -2 stops it. The
						' recordset stays on that group, so the Q test below reads that group's
						' quantity.
						If CDec(SAFServFunctions.Round(SAFServFunctions.CountStockBalance(mSAFConnect, .Field("ArticleID"), .Field("StoreID")), 10)) - CDec(.Field("BQ")) < 0 Then
							sMes = mSAFConnect.Parent.Translate("GRArticle", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang) & ": " & CStr(.Field("ArticleCode")) & vbCrLf & _
								mSAFConnect.Parent.Translate("DRStore", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang) & ": " & CStr(.Field("StoreCode"))
							Exit While
						End If
						.NextRec()
					End While
				End With

				If Not sMes = "" Then
					' A negative Q for the failing group sets the document and its store rows to
					' DealState 'P'. Type and series come from options under SAFType & "." &
					' SAFType & "P" and are written only when both are nonzero, so type 4 with
					' series 0 changes only DealState.
					If CDec(RStock.Field("Q")) < 0 Then
						If Not CallBack Is Nothing Then
							CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang) & vbCrLf & vbCrLf & _
								 sMes & vbCrLf & vbCrLf & _
								 mSAFConnect.Parent.Translate("Mes_MarkAsReserved", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safInformation, "", "", 0)
						End If
						i = mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType & "." & Me.SAFType & "P", "GRDocType", 0) 'document type
						LR1ID = mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType & "." & Me.SAFType & "P", "GRDocSeries", 0) 'document series
						mSAFConnect.ExecuteSQL("UPDATE GDocument" & vbCrLf & _
								"SET DealState = 'P'" & If(Not i = 0 And Not LR1ID = 0, ", IDGRDocType = " & i & ", IDGRDocSeries = " & LR1ID, "") & vbCrLf & _
								"WHERE ID = " & ID)
						mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState = 'P' WHERE IDDoc = " & ID)
					Else
						If Not CallBack Is Nothing Then
							CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang) & vbCrLf & vbCrLf & _
									sMes, SAFTypeLibNET.SAFMsgBoxStyle.safInformation, "", "", 0)
						End If
					End If
				End If
				RStock = Nothing
			End If
		End If

		' The generic GDocument AfterUpdate receives the same Params, so "DocObj" is supplied here
		' by loading this document by ID when the caller gave none.
		If RInvoice Is Nothing Then
			Params.ParamsValue("DocObj") = mSAFConnect.Parent.InitObject(Me.SAFType, "", "ID = " & ID, "", SAFTypeLibNET.SAFRecordSetType.safrsDynamic)
		End If
		RR = mSAFConnect.Parent.NewObject("GDocument")
		RR.Execute("AfterUpdate", Params)
		CountCost = 0
		FindLastCost = mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType, "FindLastCost", 0)
		' The distinct non-'S' articles of the document are passed as ID(1)..ID(n); articles 10
		' and 12 give ID(1)=10 and ID(2)=12 before the GRArticle methods run.
		If Not CountCost = 0 Or Not FindLastCost = 0 Then
			RInvoice = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRArticle FROM DDStoreDRow WHERE IDDoc = " & ID & " AND ArticleType<>'S'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safrsForward)
			Par = mSAFConnect.Parent.newISAFParams()
			CountIR = 1
			With RInvoice
				While Not .EOF
					Par.ParamsValue("ID", CountIR) = .Field("IDGRArticle")
					CountIR = CountIR + 1
					.NextRec()
				End While
			End With
			RInvoice = Nothing
			RInvoice = mSAFConnect.Parent.NewObject("GRArticle")
			If Not CountCost = 0 Then RInvoice.Execute("CountCost", Par)
			If Not FindLastCost = 0 Then RInvoice.Execute("FindLastCost", Par)
			RInvoice = Nothing
			Par = Nothing
		End If
		' A certified or declined invoice, or an "OnUpdateDoc" call, blocks any invoice creation
		' below.
		OK = Not bIsCert And Not CBool(Params.ParamsValue("OnUpdateDoc"))
		' bCntR needs the CreatePDInvoice option or the user's Yes (bNText). It is False when
		' DealState is set while the header has no invoice, for example 'P' with IDPDInvoice 0. It
		' is also False when the receipt was both just created and created by an invoice. An
		' explicit "CreatePDInvoice" parameter still allows creation when bCntR is False.
		bCntR = ((Not CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType, "CreatePDInvoice", 0)) = 0) Or bNText) And Not ((Not CStr(mData.Field("DealState")) = "" And CInt(mData.Field("IDPDInvoice")) = 0)) And Not (CBool(Params.ParamsValue("IsCreated")) And CBool(Params.ParamsValue("CreatedByPDInvoice")))
		If OK And (bCntR Or CBool(Params.ParamsValue("CreatePDInvoice"))) Then
			RP = mSAFConnect.Parent.InitObject("SELECT NotCreateInvoice FROM GRCompany WHERE ID = " & CStr(mData.Field("IDPartner")), "", "", "", SAFTypeLibNET.SAFRecordSetType.safrsForward)
			If Not RP.EOF Then
				' A partner flagged NotCreateInvoice still allows processing when ID_PDInvoice is
				' nonzero, and that variable is only set by the link check above. A partner row
				' that is not found skips everything.
				If CInt(RP.Field("NotCreateInvoice")) = 0 Or ((Not CInt(RP.Field("NotCreateInvoice")) = 0) And (Not ID_PDInvoice = 0)) Then
					' Finds an uncertified invoice linked from this receipt, only when the receipt
					' is the previous document of exactly one GDocRel row. BalanceDoc counts
					' VDBalanceDoc voucher rows that use the invoice.
					RInvoice = mSAFConnect.Parent.InitObject("select I.ID AS InvoiceID, I.IDBRAccount, I.IDPartner" & vbCrLf & _
								  vbTab & ", (select count(*) from VDVoucherRow X with (nolock) inner join GDocument Y with (nolock) on X.IDVDVoucher=Y.ID where I.ID=X.IDSourceDoc and Y.DocName=N'VDBalanceDoc') as BalanceDoc" & vbCrLf & _
								  "from GDocument D with (nolock)" & vbCrLf & _
								  vbTab & "inner join GDocRel REL with (nolock) on REL.IDPrevDoc=D.ID" & vbCrLf & _
								  vbTab & "inner join GDocument I with (nolock) on REL.IDNextDoc=I.ID" & vbCrLf & _
								  "where D.ID=" & CStr(mData.Field("ID")) & " and REL.PrevDocName=N'PDReceiptD' and REL.NextDocName=N'PDInvoice' and I.IsCertified=0" & vbCrLf & _
								  vbTab & "and (select count(*) from GDocRel X where X.IDPrevDoc=" & CStr(mData.Field("ID")) & ")=1", "", "", "", SAFTypeLibNET.SAFRecordSetType.safrsForward)

					If Not RInvoice.EOF Then
						IDBRAccount = RInvoice.Field("IDBRAccount")
						IDGRCompany = RInvoice.Field("IDPartner")
						' bIsCert is reused here: any nonzero BalanceDoc count becomes True.
						bIsCert = RInvoice.Field("BalanceDoc")
						' If the partner changed and the invoice is on a balance document, the
						' link is removed and nothing is recreated.
						If Not IDGRCompany = CInt(mData.Field("IDPartner")) Then
							If bIsCert Then
								mSAFConnect.ExecuteSQL("UPDATE L_PDReceiptD SET IDPDInvoice=NULL WHERE IDREF=" & ID)
								mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName=N'PDReceiptD' AND NextDocName=N'PDInvoice' AND IDPrevDoc=" & ID, SAFConst.SAFConst.SQLExecSync)
								If Not CallBack Is Nothing Then
									CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_UsedOnVDBalanceDoc", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safExclamation, "", "", 0)
								End If
							Else
								' Otherwise vouchers that reference the invoice are reopened
								' (empty DocState, IsChanged 1). Their rows are pointed at the
								' voucher itself with payment and difference amounts zeroed and
								' DocAmount set to Amount before the user is told they were saved
								' as prepayment.
								RR = mSAFConnect.Parent.InitObject("VDVoucher", "", "VDVoucherRow.IDSourceDoc=" & CStr(RInvoice.Field("InvoiceID")), "", SAFTypeLibNET.SAFRecordSetType.safrsDynamic)
								If Not RR.EOF Then
									mSAFConnect.ExecuteSQL("UPDATE D" & vbCrLf & _
											 "SET DocState=N'', IsChanged=1" & vbCrLf & _
											 "from GDocument D, VDVoucherRow R" & vbCrLf & _
											 "WHERE D.ID=R.IDVDVoucher AND R.IDSourceDoc=" & CStr(RInvoice.Field("InvoiceID")))
									mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & _
										 "SET IDSourceDoc=D.ID" & vbCrLf & _
										 vbTab & ", PAmount=0, RateDiffProfit=0, RateDiffLoss=0, ApproxDifference=0, DocPenalty=0, DocAmount=R.Amount, PAmountBase=0, ApproxDifferenceBase=0, PAmountRef=0, RateDiffProfitRef=0, RateDiffLossRef=0, ApproxDifferenceRef=0" & vbCrLf & _
										 "from GDocument D, VDVoucherRow R" & vbCrLf & _
										 "WHERE D.ID=R.IDVDVoucher AND R.IDSourceDoc=" & CStr(RInvoice.Field("InvoiceID")), SAFConst.SAFConst.SQLExecSync)
									If Not CallBack Is Nothing Then
										CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_SavedAsPrepayment", SAFTypeLibNET.SAFLanguageEnum.safNatLang, SAFTypeLibNET.SAFLanguageEnum.safInterfaceLang), SAFTypeLibNET.SAFMsgBoxStyle.safExclamation, "", "", 0)
									End If
								End If
								RR = Nothing
							End If
						End If
						' Recreation goes through CreatePDInvoice with AutoPDInvoice and NoUI set,
						' passing on the callback when present.
						If Not IDGRCompany = CInt(mData.Field("IDPartner")) And bIsCert Then
							' the invoice is already used on a balance doc - do not create invoices
						Else
							' create, or recalc and recreate PDInvoice
							Par = mSAFConnect.Parent.newISAFParams()
							Par.ParamsValue("ID", 1) = ID
							Par.ParamsValue("AutoPDInvoice") = True
							Par.ParamsValue("NoUI") = True
							If Not CallBack Is Nothing Then
								Par.ParamsValue("CallBack") = CallBack
							End If
							CreatePDInvoice(Par)
							Par = Nothing
						End If
						' Runs only after a partner change. For uncertified vouchers whose row
						' account matches the invoice's current account, and that account differs
						' from the one read before recreation, each row's account is rewritten (0
						' as NULL), the voucher's BookState is set to 'N' and its BBooking rows
						' are deleted.
						If Not IDGRCompany = CInt(mData.Field("IDPartner")) And Not bIsCert Then
							RB = mSAFConnect.Parent.InitObject("select D.IDBRAccount, R.IDVDVoucher, R.ID" & vbCrLf & _
												"from GDocument D with (nolock) inner join VDVoucherRow R with (nolock) on D.ID=R.IDSourceDoc" & vbCrLf & _
												vbTab & "inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf & _
												"where D.ID=" & CStr(RInvoice.Field("InvoiceID")) & vbCrLf & _
												vbTab & "and V.IsCertified=0" & vbCrLf & _
												vbTab & "and (D.IDBRAccount=R.IDBRAccount or (D.IDBRAccount is null and R.IDBRAccount is null))" & vbCrLf & _
												vbTab & "and isnull(D.IDBRAccount,0)<>" & IDBRAccount, "", "", "", SAFTypeLibNET.SAFRecordSetType.safrsForward)
							While Not RB.EOF
								mSAFConnect.ExecuteSQL(String.Concat("update VDVoucherRow set IDBRAccount=", If(CInt(RB.Field("IDBRAccount")) = 0, "NULL", CStr(RB.Field("IDBRAccount"))), " where ID=", CStr(RB.Field("ID"))))
								mSAFConnect.ExecuteSQL(String.Concat("update GDocument set BookState=N'N' where ID=", CStr(RB.Field("IDVDVoucher"))))
								mSAFConnect.ExecuteSQL(String.Concat("delete from BBooking where IDDoc=", CStr(RB.Field("IDVDVoucher"))), SAFConst.SAFConst.SQLExecSync)
								RB.NextRec()
							End While
							RB.Attributes(-93) = True
							RB = Nothing
						End If
					Else
						' create new PDInvoice
						Par = mSAFConnect.Parent.newISAFParams()
						Par.ParamsValue("ID", 1) = ID
						Par.ParamsValue("AutoPDInvoice") = True
						Par.ParamsValue("NoUI") = True
						If Not CallBack Is Nothing Then
							Par.ParamsValue("CallBack") = CallBack
						End If
						CreatePDInvoice(Par)
						Par = Nothing
					End If
					RInvoice = Nothing
				End If
			End If
			RP = Nothing
		End If
		RInvoice = Nothing
		RR = Nothing

		' Errors are suppressed. Unless NotFinishOrder is set, each related PDOrder gets DocState
		' 'F' when no order row has a BaseQuantity above its received quantity from store rows
		' with no sender store. Ordering 10 and receiving 6 and 4 finishes the order, while
		' receiving only 6 leaves it open.
		On Error Resume Next
		If Not CBool(mSAFConnect.GetUserOption(IDUserSettings, "PDOrder.PDReceiptD", "NotFinishOrder", 0)) Then
			mSAFConnect.ExecuteSQL("UPDATE O SET DocState=N'F' FROM PDOrder O, GDocRel REL WHERE REL.IDNextDoc=" & CStr(mData.Field("ID")) & " AND O.ID=REL.IDPrevDoc AND NOT EXISTS(SELECT R.ID, R.BaseQuantity, SUM(isnull(DR.BaseQuantity, 0)) FROM (PDOrderRow R left JOIN gdocrel gr on r.iddoc=gr.idprevdoc) left join (select * from ddstoredrow where idsenderstore is null) dr on dr.orderrowid=r.id WHERE O.ID=R.IDDoc and (dr.iddoc=gr.idnextdoc or dr.iddoc is null) GROUP BY R.ID, R.BaseQuantity HAVING R.BaseQuantity>SUM(isnull(DR.BaseQuantity, 0)))", SAFConst.SAFConst.SQLExecSync)
		End If

	End Function

End Class

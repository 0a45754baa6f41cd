' Runs after a consignment document is saved and keeps its related data consistent. First it syncs
' the GDocRel link to the sales invoice named in IDSDInvoice, and fills IDSDOrder from any order
' relation. It then rebuilds package-article rows and checks stock, which may demote the document
' to pre-reservation state 'P'. Next it runs the generic GDocument AfterUpdate and may create or
' regenerate the invoice through CreateSDInvoice. Last, it marks fully delivered source orders as
' finished. The flags DifInCertified, ShowDeactMsg and DealStateChanged link these stages, so
' their order matters.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class SDConsignmD
       Implements ISAFObject

       ''' <summary>
       ''' Params is shared with the generic GDocument AfterUpdate and with the invoice decision, so
       ''' flags written here, such as DocObj and DealStateChanged, are read further down.
       ''' </summary>
       Function AfterUpdate(ByRef Params As ISAFParams)

           Dim CallBack As ISAFCallback
           Dim IDSDInvoice As Integer
           Dim IDBRAccount As Integer
           Dim IDPartner As Integer
           Dim Notes As String, InStr As String
           Dim DoCreate, SameGRCompany, DeleteRel As Boolean
           Dim CheckStockReserve, CheckProductionBalance As Boolean
           Dim PrevDoc, Doc, Arts, Buf, Voucher As ISAFObject
           Dim InvParams As ISAFParams
           Dim SQL As String
           ' Set when the user agreed to recreate the invoice, or when the AskDocRel option makes
           ' that choice without asking. Later it is overwritten with the invoice's
           ' balance-document usage.
           Dim ShowDeactMsg As Boolean
           Dim ID As Integer
           ' Once True, the invoice is left alone: automatic invoice creation is skipped, and a
           ' partner mismatch unlinks the invoice.
           Dim DifInCertified As Boolean
		Dim intPrice As Decimal
           Dim BookedQuantity As Boolean

           ' True only when the global option (user 0) turns booked orders on and the current user
           ' may not sell booked quantity. It decides whether booked quantity (BQ) is subtracted
           ' in the stock check.
           BookedQuantity = (CBool(mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, False)) And Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "AllowBookedQuantitySale", 0, False)))

           Dim UserID As Integer = mSAFConnect.UserID

           ' Any error while reading DocObj is ignored, so PrevDoc stays Nothing. That later
           ' causes a fresh DocObj to be loaded before the generic AfterUpdate runs.
           On Error Resume Next

           PrevDoc = ParamsValue(Params, "DocObj")

           On Error GoTo 0

           If Params.Exists("CallBack") Then CallBack = ParamsValue(Params, "CallBack")

           ' ID is the saved consignment's key and is concatenated into every SQL statement below.
           ID = ParamsValue(Params, "ID", "1")
           ' The invoice link is synced only on an ordinary edit. New documents, documents
           ' produced by an invoice, and explicit invoice-creation requests skip this block, and
           ' IDSDInvoice then stays 0.
           If Not (CBool(ParamsValue(Params, "IsCreated")) Or CBool(ParamsValue(Params, "CreatedBySDInvoice")) Or CBool(ParamsValue(Params, "CreateSDInvoice"))) Then

               IDSDInvoice = mData.Field("IDSDInvoice")
               If IDSDInvoice = 0 Then

                   ' With no invoice on the header, every consignment-to-invoice relation row for
                   ' this document is dropped.
                   mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'SDConsignmD' AND NextDocName = 'SDInvoice' AND IDPrevDoc = " & ID)

               Else

                   ' Reads the linked invoice's company, partner and certified flag. EOF here
                   ' means the invoice no longer exists, which leads to DeleteRel below.
                   With mSAFConnect.Parent.InitObject("SELECT TOP 1 IDGRCompany, IDPartner, IsCertified FROM GDocument WHERE ID = " & IDSDInvoice, , , , SAFRecordSetType.AsForwardOnly)

                       ' The certified and partner checks run only when a callback exists, the
                       ' invoice is found and automatic invoice creation is off.
                       If CallBack IsNot Nothing And Not .EOF And CInt(mSAFConnect.GetUserOption(UserID, SAFType, "CreateSDInvoice", 0, False)) = 0 Then

                           ' A certified invoice cannot be regenerated. The error is shown unless
                           ' AskDocRel is "AlwaysNo", and DifInCertified blocks automatic creation
                           ' later.
                           If .Field("ISCertified") Then

                               DifInCertified = True

                               If mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "AskDocRel", "", False) <> "AlwaysNo" Then

                                   If CallBack IsNot Nothing Then CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_IsCertified", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstError, , , 0)

                               End If

                           Else 'Not IsCertified
                               DoCreate = True
                           End If 'IsCertified

                           ' If the partner changed, an invoice already referenced by a voucher
                           ' row of a VDBalanceDoc must not be recreated either.
                           If DoCreate And (mData.Field("IDPartner") <> .Field("IDPartner")) Then

                               With mSAFConnect.Parent.InitObject("SELECT TOP 1 A.ID FROM VDVoucherRow A INNER JOIN GDocument B ON A.IDVDVoucher = B.ID WHERE B.DocName = 'VDBalanceDoc' AND A.IDSourceDoc = " & IDSDInvoice, , , , SAFRecordSetType.AsReadOnly)
                                   If Not .EOF Then
                                       DoCreate = False : DifInCertified = True
                                       If CallBack IsNot Nothing Then CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_UsedOnVDBalanceDoc", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstError, , , 0)
                                   End If
                               End With

                           End If '(mData.Field("IDPartner") <> .Field("IDPartner"))

                           If DoCreate Then

                               ' AskDocRel "" asks the user, "AlwaysNo" keeps the invoice, and any
                               ' other value recreates it without asking. CallBack cannot be
                               ' Nothing here, because the enclosing condition requires it.
                               If mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "AskDocRel", "", False) = "" Then

                                   If CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_RecreateInvoice", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstNoYes, , , 0) = SAFMsgBoxResult.mbbrNo Then
                                       DifInCertified = True
                                   Else
                                       ShowDeactMsg = True
                                   End If

                               ElseIf mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "AskDocRel", "", False) = "AlwaysNo" Then
                                   DifInCertified = True
                               Else
                                   ShowDeactMsg = True
                               End If

                           End If 'DoCreate

                       End If

                       If Not .EOF AndAlso mData.Field("IDPartner") = .Field("IDPartner") Then SameGRCompany = True

                       ' The link is broken when the invoice is gone, or when it is kept
                       ' (DifInCertified) but its partner differs from the consignment's.
                       If .EOF Then

                           DeleteRel = True

                       ElseIf DifInCertified Then

                           If mData.Field("IDPartner") <> .Field("IDPartner") Then

                               DeleteRel = True
                               If CallBack IsNot Nothing Then CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_GRCompanyMismatch", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstError, , , 0)

                           End If

                       End If

                       If DeleteRel Then

                           ' Clears the header reference in the type-specific table and removes
                           ' the relation rows, so the consignment no longer points to any
                           ' invoice.
                           mSAFConnect.ExecuteSQL("UPDATE L_SDConsignmD  SET IDSDInvoice = Null WHERE IDREF = " & ID)
                           mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName = 'SDConsignmD' AND NextDocName = 'SDInvoice' AND IDPrevDoc = " & ID)

                       Else

                           ' Drops relations to other invoices but keeps those whose L_SDInvoice
                           ' row has APInvoice set. The current invoice's relation is then added
                           ' at the next step if it is missing.
                           mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName=N'SDConsignmD' AND NextDocName=N'SDInvoice' AND IDPrevDoc=" & ID & " AND IDNextDoc<>" & IDSDInvoice & " AND NOT EXISTS(SELECT * FROM L_SDInvoice X WHERE GDocRel.IDNextDoc=X.IDRef AND X.APInvoice<>0)")

                           ' The existence check matches only the two IDs and not the document
                           ' names, so any existing row between these IDs prevents the insert.
                           With mSAFConnect.Parent.InitObject("SELECT TOP 1 ID FROM GDocRel WHERE IDPrevDoc = " & ID & " AND IDNextDoc = " & IDSDInvoice, , , , SAFRecordSetType.AsForwardOnly)

                               If .EOF Then mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, PrevDocName, NextDocName, IDPrevDoc, IDNextDoc) VALUES (0, 'SDConsignmD', 'SDInvoice', " & ID & ", " & IDSDInvoice & ")")

                           End With

                       End If

                   End With

               End If

           End If

           ' Errors are ignored for this backfill, so a failed lookup or update leaves IDSDOrder
           ' unchanged and does not stop the save.
           On Error Resume Next

           'If IDSDOrder = 0 the object is not created from SDOrder
           With mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C, MAX(IDPrevDoc) AS ID_PrevDoc FROM GDocRel WHERE PrevDocName = 'SDOrder' AND NextDocName = 'SDConsignmD' AND IDNextDoc = " & ID, , , , SAFRecordSetType.AsReadOnly)

               ' Only an empty IDSDOrder is filled. With several related orders, MAX picks the
               ' highest ID: orders 12 and 15 give IDSDOrder = 15.
               If mData.Field("IDSDOrder") = 0 Then

                   If .Field("C") > 0 Then mSAFConnect.ExecuteSQL("UPDATE L_SDConsignmD SET IDSDOrder = " & .Field("ID_PrevDoc") & " WHERE IDREF = " & ID)

               End If

           End With
           On Error GoTo 0

           ' And binds tighter than Or, so this runs when the UsePackage option is on and the
           ' field is blank, or whenever the field is "Y" regardless of the option.
           If mSAFConnect.GetUserOption(UserID, "SDConsignmD", "UsePackage", 0, False) <> 0 And Trim(mData.Field("UsePackage")) = "" Or Trim(mData.Field("UsePackage")) = "Y" Then

               ' Removes the package rows from the previous save before they are regenerated.
               ' Otherwise each save would add another copy.
               mSAFConnect.ExecuteSQL("DELETE A FROM DDStoreDRow A WHERE Exists (SELECT * FROM GRArticle X WHERE X.ID = A.IDGRArticle And X.PackagePrice <> 0) And A.IDGDocument = " & ID)

               ' Groups the document's rows per package article, sender store and TareMultiplier,
               ' and totals BaseQuantity times the multiplier, with 0 treated as 1. For example,
               ' 10 units with multiplier 2 give Q = 20, and with 0 give Q = 10. Zero totals are
               ' dropped.
               With mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, D.IDSenderStore, Sum(D.BaseQuantity)*(case when B.TareMultiplier=0 then 1 else B.TareMultiplier end) AS Q " & vbCrLf &
                            "FROM (GRArticle A INNER JOIN GRArticle B ON A.ID = B.IDPackageArticle) " & vbCrLf &
                            vbTab & "INNER JOIN DDStoreDRow D ON D.IDGRArticle = B.ID " & vbCrLf &
                            "WHERE A.PackagePrice <> 0 And D.IDGDocument = " & ID & vbCrLf & _
                            "GROUP BY A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, B.TareMultiplier, D.IDSenderStore " & vbCrLf & _
                            "HAVING Sum(D.BaseQuantity) <> 0", , , , SAFRecordSetType.AsReadOnly)

                   ' The header fields copied into each package row are read once, and only when
                   ' at least one package row is needed.
                   If Not .EOF() Then Doc = mSAFConnect.Parent.InitObject("SELECT IDDRStore, IDPartner, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount, IDRealIncomeAccount, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 " & vbCrLf &
                                                                                                     "FROM SDConsignmD " & vbCrLf &
                                                                                                     "WHERE ID = " & ID, , , , SAFRecordSetType.AsReadOnly)

                   Do Until .EOF

                       ' Cost is CountCost's value times Q, rounded to 2 decimals. For example,
                       ' 1.235 × 4 = 4.94.
                       intPrice = Round(CDec(CountCost(mSAFConnect, .Field("ID"), .Field("IDSenderStore"), ID, False, .Field("ArticleType"))) * CDec(.Field("Q")), 2)

                       Buf = Doc

                       ' IDGDocument and IDDoc both get ID, and the header partner goes into
                       ' IDGRCompany. Quantity and BaseQuantity both get Q, and Amount is
                       ' PackagePrice × Q rounded to 2. Text values have their quotes doubled.
                       mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, IDGRArticle, IDSenderStore, IDGRUnit, IDRealExpenseAccount, IDRealIncomeAccount, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDGRTax, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5, ArticleType, Name, Quantity, BaseQuantity, UnitPrice, Amount, Cost) " & vbCrLf & _
                                  "VALUES (" & ID & ", " & ID & ", " & IDNull(.Field("ID")) & ", " & IDNull(.Field("IDSenderStore")) & ", " & IDNull(.Field("IDGRUnit")) & ", " & _
                                  IDNull(Buf.Field("IDBRAccount")) & ", " & IDNull(Buf.Field("IDRealIncomeAccount")) & ", " & _
                                  IDNull(Buf.Field("IDPartner")) & ", " & IDNull(Buf.Field("IDGRDepartment")) & ", " & IDNull(Buf.Field("IDGRProject")) & ", " & IDNull(Buf.Field("IDWorker")) & ", " & _
                                  IDNull(.Field("IDGRTax")) & ", " & _
                                  IDNull(Buf.Field("IDGARegister1")) & ", " & IDNull(Buf.Field("IDGARegister2")) & ", " & IDNull(Buf.Field("IDGARegister3")) & ", " & IDNull(Buf.Field("IDGARegister4")) & ", " & IDNull(Buf.Field("IDGARegister5")) & ", " & _
                                  IDNull(Buf.Field("IDGBRegister1")) & ", " & IDNull(Buf.Field("IDGBRegister2")) & ", " & IDNull(Buf.Field("IDGBRegister3")) & ", " & IDNull(Buf.Field("IDGBRegister4")) & ", " & IDNull(Buf.Field("IDGBRegister5")) & ", '" & _
                                  Replace(.Field("ArticleType") & "", "'", "''") & "', '" & Replace(.Field("Name") & "", "'", "''") & "', " & SQLDouble(.Field("Q")) & ", " & SQLDouble(.Field("Q")) & ", " & SQLDouble(.Field("PackagePrice")) & ", " & SQLDouble(Round(CDec(.Field("PackagePrice")) * CDec(.Field("Q")), 2)) & ", " & SQLDouble(intPrice) & ")")

                       Buf = Nothing

                       .NextRec()

                   Loop

                   Doc = Nothing

               End With

               ' The header tax is cleared when any row carries a different non-null tax, because
               ' one header tax no longer describes the rows.
               mSAFConnect.ExecuteSQL("update D" & vbCrLf _
                        + "set IDGRTax=NULL" & vbCrLf _
                        + "from GDocument D" + vbCrLf _
                        + "where D.ID=" & ID & " and D.IDGRTax is not null" + vbCrLf _
                        + "	and exists (select * from DDStoreDRow X where D.ID=X.IDGDocument and D.IDGRTax<>X.IDGRTax and X.IDGRTax is not null)", SQLExecuteEnum.DoNotLog)

           End If

           Notes = ""
           InStr = ""

           ' These two options choose which article types the stock check covers.
           CheckStockReserve = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve", 0, False)
           CheckProductionBalance = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckProductionBalance", 0, False)

           If CheckStockReserve And CheckProductionBalance Then
               ' Both options on checks every type except 'S', stock reserve alone checks 'G', and
               ' production balance alone checks 'P'. With neither on, InStr stays empty and the
               ' check is skipped. InStr is a local variable that hides the VB function of the
               ' same name.
               InStr = " AND R.ArticleType<>N'S'"
           ElseIf CheckStockReserve Then
               InStr = " AND R.ArticleType=N'G'"
           ElseIf CheckProductionBalance Then
               InStr = " AND R.ArticleType=N'P'"
           End If

           ' The check runs only when the document is not already in pre-reservation state 'P'.
           If mData.Field("DealState") <> "P" Then

               If InStr <> "" And CInt(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CreatePreReservation", 0, False)) <> 0 Then

                   ' IDDoc and DocDate are stamped on the document's own rows and on rows whose
                   ' IDFirst points to them. The balance query filters on R.IDDoc, so rows without
                   ' the stamp would be left out.
                   mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET IDDoc=" & ID & ", DocDate=" & SQLDate(mData.Field("DocDate")) & " WHERE IDGDocument=" & ID)
                   mSAFConnect.ExecuteSQL("UPDATE R SET IDDoc=" & ID & ", DocDate=" & SQLDate(mData.Field("DocDate")) & " FROM DDStoreDRow R INNER JOIN DDStoreDRow X ON X.ID=R.IDFirst WHERE X.IDGDocument=" & ID)

                   ' Totals quantity per article and store. BQ is the booked balance from
                   ' DCurBalanceStore only when BookedQuantity is set, and 0 otherwise.
                   With mSAFConnect.Parent.InitObject("select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf +
                                                      "   , " & If(BookedQuantity, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf +
                                                      "from DDStoreDRow R with (nolock)" & vbCrLf +
                                                      "   inner join GRArticle A with (nolock) on A.Id=R.IDGRArticle" & vbCrLf +
                                                      "   inner join DRStore S with (nolock) on S.ID=R.IDSenderStore" & vbCrLf +
                                                      "where R.IDDoc=" & ID & InStr & vbCrLf +
                                                      "group by A.ID, A.Code, S.ID, S.Code", , , , SAFRecordSetType.AsReadOnly Or SAFRecordSetType.AsClientCursor)

                       Do While Not .EOF

                           ' A shortage is flagged when the balance, rounded to 10 decimals, minus
                           ' BQ is negative. For example, balance 5 and BQ 7 give -2. Only the
                           ' first shortage found goes into Notes, because the loop then exits.
                           If CDec(Round(CDec(CountStockBalance(mSAFConnect, .Field("ArticleID"), .Field("StoreID"))), 10)) - CDec(.Field("BQ")) < 0 Then

                               Notes = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign) & ": " & .Field("ArticleCode") & vbCrLF _
                                     + mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign) & ": " & .Field("StoreCode")

                               Exit Do

                           End If

                           .NextRec()

                       Loop

                   End With

                   ' A shortage turns the document into a pre-reservation. The user is told, and
                   ' then the header and rows get DealState 'P'.
                   If Notes <> "" Then

                       If CallBack IsNot Nothing Then CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign) & _
                                                                              vbCrLf & vbCrLf & _
                                                                              Notes & vbCrLf & vbCrLf & _
                                                                              mSAFConnect.Parent.Translate("Mes_MarkAsReserved", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstInfo, , , 0)

                       ' Type and series come from options stored under "<SAFType>.<SAFType>P".
                       ' The header is switched only when both are nonzero.
                       Dim GRDocType As Integer = mSAFConnect.GetUserOption(UserID, SAFType & "." & SAFType & "P", "GRDocType", 0, False)
                       Dim GRDocSeries As Integer = mSAFConnect.GetUserOption(UserID, SAFType & "." & SAFType & "P", "GRDocSeries", 0, False)

					mSAFConnect.ExecuteSQL("UPDATE GDocument SET DealState = 'P'" & If(GRDocType <> 0 And GRDocSeries <> 0, ", IDGRDocType = " & GRDocType & ", IDGRDocSeries = " & GRDocSeries, "") & " WHERE ID = " & ID)
					mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState = 'P' WHERE IDDoc = " & ID)
                       ' Tells the invoice decision below that the deal state has just changed.
                       ParamsValue(Params, "DealStateChanged") = True

                   End If

               End If

           End If

           ' The generic AfterUpdate needs DocObj, so a read-write copy of the saved record is
           ' loaded when none was passed in.
           If PrevDoc Is Nothing Then ParamsValue(Params, "DocObj") = mSAFConnect.Parent.InitObject(SAFType, , "ID = " & ID, , SAFRecordSetType.AsReadWrite)

           ' The generic GDocument AfterUpdate runs after the consignment-specific steps and
           ' before invoicing, sharing the same Params.
           Doc = mSAFConnect.Parent.NewObject("GDocument")
           Doc.Execute("AfterUpdate", Params)


           'get sd invoice if needed

           If Not DifInCertified And Not CBool(ParamsValue(Params, "OnUpdateDoc")) And _
              ((CBool(mSAFConnect.GetUserOption(UserID, SAFType, "CreateSDInvoice", 0, False)) Or ShowDeactMsg) And Not ((CStr(mData.Field("DealState")) <> "" Or CBool(ParamsValue(Params, "DealStateChanged"))) And CInt(mData.Field("IDSDInvoice")) = 0) And Not (CBool(ParamsValue(Params, "IsCreated")) And CBool(ParamsValue(Params, "CreatedBySDInvoice"))) Or _
               (CStr(mData.Field("DealState")) = "P" And CBool(mSAFConnect.GetUserOption(UserID, SAFType, "CreateSDInvoiceFromPreReservation", 0, False))) And Not (CBool(ParamsValue(Params, "IsCreated")) And CBool(ParamsValue(Params, "CreatedBySDInvoice"))) Or _
               CBool(ParamsValue(Params, "CreateSDInvoice"))) Then

               ' Reached only when DifInCertified and OnUpdateDoc are both false and one of three
               ' cases holds. The first is that the CreateSDInvoice option or ShowDeactMsg is set,
               ' no deal state is pending without an invoice, and the document was not created by
               ' an invoice. The second is a 'P' state with CreateSDInvoiceFromPreReservation. The
               ' third is the CreateSDInvoice parameter.
               With mSAFConnect.Parent.InitObject("SELECT NotCreateInvoice FROM GRCompany WHERE ID = " & mData.Field("IDPartner"), , , , SAFRecordSetType.AsReadOnly)
                   If Not .EOF Then

                       ' A partner with NotCreateInvoice gets an invoice only when one was already
                       ' linked. IDSDInvoice is nonzero only if the link-sync block ran. A missing
                       ' partner row skips invoicing.
                       If .Field("NotCreateInvoice") = 0 Or (.Field("NotCreateInvoice") <> 0 And IDSDInvoice <> 0) Then

                           ' Finds the uncertified invoice linked to this consignment, but only
                           ' when the consignment has exactly one GDocRel row as previous
                           ' document. BalanceDoc counts the invoice's VDBalanceDoc voucher rows.
                           With mSAFConnect.Parent.InitObject("select I.ID AS InvoiceID, I.IDBRAccount, I.IDPartner" & vbCrLf +
                                                              "	, (select count(*) from VDVoucherRow X with (nolock) inner join GDocument Y with (nolock) on X.IDVDVoucher=Y.ID where I.ID=X.IDSourceDoc and Y.DocName=N'VDBalanceDoc') as BalanceDoc" & vbCrLf +
                                                              "from GDocument D with (nolock)" & vbCrLf +
                                                              "	inner join GDocRel REL with (nolock) on REL.IDPrevDoc=D.ID" & vbCrLf +
                                                              "	inner join GDocument I with (nolock) on REL.IDNextDoc=I.ID" & vbCrLf +
                                                              "where D.ID=" & mData.Field("ID") & " and REL.PrevDocName=N'SDConsignmD' and REL.NextDocName=N'SDInvoice' and I.IsCertified=0" & vbCrLf +
                                                              "	and (select count(*) from GDocRel X where X.IDPrevDoc=" & mData.Field("ID") & ")=1", , , , SAFRecordSetType.AsReadOnly)

                               If Not .EOF Then

                                   IDBRAccount = .Field("IDBRAccount")

                                   IDPartner = .Field("IDPartner")

                                   ' ShowDeactMsg is reused here: a nonzero BalanceDoc count makes
                                   ' it True, meaning the invoice is used on a balance document.
                                   ShowDeactMsg = .Field("BalanceDoc")

                                   ' For a partner change, an invoice used on a balance document
                                   ' is unlinked. Otherwise its vouchers are detached from it and
                                   ' kept as prepayments.
                                   If IDPartner <> mData.Field("IDPartner") Then

                                       If ShowDeactMsg Then

                                           mSAFConnect.ExecuteSQL("UPDATE L_SDConsignmD SET IDSDInvoice=NULL WHERE IDREF=" & ID)
                                           mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE PrevDocName=N'SDConsignmD' AND NextDocName=N'SDInvoice' AND IDPrevDoc=" & ID, SQLExecuteEnum.DoNotLog)
                                           If CallBack IsNot Nothing Then CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_NoRecreate_UsedOnVDBalanceDoc", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstError, , , 0)

                                       Else

                                           ' The voucher is loaded only to test whether any
                                           ' voucher row references the invoice.
                                           Voucher = mSAFConnect.Parent.InitObject("VDVoucher", , "VDVoucherRow.IDSourceDoc=" & .Field("InvoiceID"), , SAFRecordSetType.AsReadWrite)
                                           If Not Voucher.EOF Then

                                               ' The header reset must run before the row update.
                                               ' Once IDSourceDoc is re-pointed, the join on the
                                               ' invoice ID no longer finds these vouchers.
                                               mSAFConnect.ExecuteSQL("UPDATE D" & vbCrLf +
                                                          "SET DocState=N'', IsChanged=1" & vbCrLf +
                                                          "from GDocument D, VDVoucherRow R" & vbCrLf +
                                                          "WHERE D.ID=R.IDVDVoucher AND R.IDSourceDoc=" & .Field("InvoiceID"))

                                               ' Each row is pointed at its own voucher. Payment,
                                               ' rate and rounding differences are zeroed, and
                                               ' DocAmount is set to the row amount.
                                               mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf +
                                                          "SET IDSourceDoc=D.ID" & vbCrLf +
                                                          "	, PAmount=0, RateDiffProfit=0, RateDiffLoss=0, ApproxDifference=0, DocPenalty=0, DocAmount=R.Amount, PAmountBase=0, ApproxDifferenceBase=0, PAmountRef=0, RateDiffProfitRef=0, RateDiffLossRef=0, ApproxDifferenceRef=0" & vbCrLf +
                                                          "from GDocument D, VDVoucherRow R" & vbCrLf +
                                                          "WHERE D.ID=R.IDVDVoucher AND R.IDSourceDoc=" & .Field("InvoiceID"), SQLExecuteEnum.DoNotLog)

                                               If CallBack IsNot Nothing Then CallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_SavedAsPrepayment", SAFLanguageEnum.laNative, SAFLanguageEnum.laForeign), SAFMsgBoxStyle.mbbstError, , , 0)
                                           End If

                                           Voucher = Nothing

                                       End If

                                   End If

                                   ' The invoice is regenerated unless the partner changed and the
                                   ' invoice is used on a balance document.
                                   If (IDPartner = mData.Field("IDPartner")) Or Not ShowDeactMsg Then

                                       'CreateSDInvoice start

                                       InvParams = mSAFConnect.Parent.newISAFParams()

                                       ' CreateSDInvoice runs without UI in automatic mode for
                                       ' this consignment, and the callback is passed on only when
                                       ' one exists.
                                       ParamsValue(InvParams, "ID", "1") = ID
                                       ParamsValue(InvParams, "AutoSDInvoice") = True
                                       ParamsValue(InvParams, "NoUI") = True
                                       If CallBack IsNot Nothing Then ParamsValue(InvParams, "CallBack") = CallBack

                                       CreateSDInvoice(InvParams)

                                       InvParams = Nothing

                                       ' After creation, an invoice whose consignment has no order
                                       ' inherits the order from the invoice's own SDOrder
                                       ' relation, but only where L_SDInvoice.IDSDOrder is still
                                       ' null.
                                       If (mData.Field("IDSDOrder") = 0 And (mData.Field("IDSDInvoice") <> 0)) Then

												mSAFConnect.ExecuteSQL("update L" & vbCrLf +
														   "set IDSDOrder=R.IDPrevDoc" & vbCrLf +
														   "from L_SDInvoice L inner join GDocRel R on L.IDRef=R.IDNextDoc" & vbCrLf +
														   "where L.IDRef=" & mData.Field("IDSDInvoice") & " and L.IDSDOrder is null and R.PrevDocName=N'SDOrder'", SQLExecuteEnum.DoNotLog + SQLExecuteEnum.CheckInstead)

                                       End If

                                       'CreateSDInvoice end

                                   End If

                                   ' After a partner change, this finds uncertified voucher rows
                                   ' whose account equals the invoice's current account, when that
                                   ' account differs from the one read before regeneration. With 5
                                   ' before and 8 now, rows with 8 are selected.
                                   If (IDPartner <> mData.Field("IDPartner")) And Not ShowDeactMsg Then

                                       Arts = mSAFConnect.Parent.InitObject("select D.IDBRAccount, R.IDVDVoucher, R.ID" & vbCrLf +
                                                "from GDocument D with (nolock) inner join VDVoucherRow R with (nolock) on D.ID=R.IDSourceDoc" & vbCrLf +
                                                vbTab & "inner join GDocument V with (nolock) on V.ID=R.IDVDVoucher" & vbCrLf +
                                                          "where D.ID=" & .Field("InvoiceID") & vbCrLf +
                                                vbTab & "and V.IsCertified=0" & vbCrLf +
                                                vbTab & "and (D.IDBRAccount=R.IDBRAccount or (D.IDBRAccount is null and R.IDBRAccount is null))" & vbCrLf +
                                                vbTab & "and isnull(D.IDBRAccount,0)<>" & IDBRAccount, , , , SAFRecordSetType.AsReadOnly)

                                       Do Until Arts.EOF

                                           ' Each matched row gets the invoice's account, with 0
                                           ' written as NULL. Its voucher is set back to BookState
                                           ' 'N' and its BBooking entries are deleted, so the
                                           ' voucher must be booked again.
                                           mSAFConnect.ExecuteSQL("update VDVoucherRow set IDBRAccount=" & If(CInt(Arts.Field("IDBRAccount")) = 0, "NULL", CStr(Arts.Field("IDBRAccount"))) & " where ID=" & Arts.Field("ID"))
                                           mSAFConnect.ExecuteSQL("update GDocument set BookState=N'N' where ID=" & Arts.Field("IDVDVoucher"))
                                           mSAFConnect.ExecuteSQL("delete from BBooking where IDDoc=" & Arts.Field("IDVDVoucher"), SQLExecuteEnum.DoNotLog)

                                           Arts.NextRec()

                                       Loop

                                       ' The recordset object is released explicitly before the
                                       ' reference is dropped.
                                       Arts.Attributes(ISAFObjectAttributeEnum.oaReleaseObject) = True : Arts = Nothing

                                   End If

                               Else 'Not EOF S1

                                   ' No single uncertified invoice matched, so a new one is
                                   ' created with the same parameters.
                                   InvParams = mSAFConnect.Parent.newISAFParams()

                                   ParamsValue(InvParams, "ID", "1") = ID
                                   ParamsValue(InvParams, "AutoSDInvoice") = True
                                   ParamsValue(InvParams, "NoUI") = True
                                   If CallBack IsNot Nothing Then ParamsValue(InvParams, "CallBack") = CallBack

                                   CreateSDInvoice(InvParams)

                                   InvParams = Nothing

                                   If (mData.Field("IDSDOrder") = 0 And (mData.Field("IDSDInvoice") <> 0)) Then

											mSAFConnect.ExecuteSQL("update L" & vbCrLf +
													   "set IDSDOrder=R.IDPrevDoc" & vbCrLf +
													   "from L_SDInvoice L inner join GDocRel R on L.IDRef=R.IDNextDoc" & vbCrLf +
													   "where L.IDRef=" & mData.Field("IDSDInvoice") & " and L.IDSDOrder is null and R.PrevDocName=N'SDOrder'", SQLExecuteEnum.DoNotLog + SQLExecuteEnum.CheckInstead)

                                   End If

                               End If 'Not EOF S1

                           End With

                       End If

                   End If

               End With

           End If

           Doc = Nothing

           ' Unless NotFinishOrder is set, the source orders of this consignment are marked
           ' finished once they are fully delivered.
           If Not CBool(mSAFConnect.GetUserOption(UserID, "SDOrder.SDConsignmD", "NotFinishOrder", 0, False)) Then

               ' The table variable collects the order IDs so that both updates below run against
               ' the same set in one batch.
               SQL = "declare @tmp table (ID int)"

               If mSAFConnect.GetUserOption(UserID, "SDOrder.SDConsignmD", "Completion", 0, False) Then

                   ' An order qualifies when none of its rows has BaseQuantity greater than the
                   ' delivered total of rows without a receiver store. For example, ordered 10
                   ' with deliveries of 6 and 4 is finished, while 6 alone stays open. The
                   ' Completion branch matches rows by R.IDSDOrder.
                   SQL = SQL + vbCrLf + vbCrLf + "insert into @tmp (ID)" + vbCrLf _
                             + "select REL.IDPrevDoc" + vbCrLf _
                             + "from GDocRel REL with (nolock)" + vbCrLf _
                             + "where REL.PrevDocName=N'SDOrder'" + vbCrLf _
                             + "    and REL.IDNextDoc=" & mData.Field("ID") & vbCrLf _
                             + "    and not exists (select R.ID, R.BaseQuantity, sum(isnull(DR.BaseQuantity,0))" + vbCrLf _
                             + "            from (SDOrderRow R left join GDocRel GR on R.IDDoc=GR.IDPrevDoc)" + vbCrLf _
                             + "                left join (select * from DDStoreDRow where IDReceiverStore is null) DR on DR.OrderRowID=R.ID" + vbCrLf _
                             + "            where REL.IDPrevDoc=R.IDSDOrder and (DR.IDDoc=GR.IDNextDoc or DR.IDDoc is null)" + vbCrLf _
                             + "            group by  R.ID, R.BaseQuantity" + vbCrLf _
                             + "            having R.BaseQuantity>sum(isnull(DR.BaseQuantity,0)))"

               Else

                   ' Same test as above, but order rows are matched to the order through R.IDDoc.
                   SQL = SQL + vbCrLf + vbCrLf + "insert into @tmp (ID)" + vbCrLf _
                             + "select REL.IDPrevDoc" + vbCrLf _
                             + "from GDocRel REL with (nolock)" + vbCrLf _
                             + "where REL.PrevDocName=N'SDOrder'" + vbCrLf _
                             + "    and REL.IDNextDoc=" & mData.Field("ID") & vbCrLf _
                             + "    and not exists (select R.ID, R.BaseQuantity, sum(isnull(DR.BaseQuantity,0))" + vbCrLf _
                             + "            from (SDOrderRow R left join GDocRel GR on R.IDDoc=GR.IDPrevDoc)" + vbCrLf _
                             + "                left join (select * from DDStoreDRow where IDReceiverStore is null) DR on DR.OrderRowID=R.ID" + vbCrLf _
                             + "            where REL.IDPrevDoc=R.IDDoc and (DR.IDDoc=GR.IDNextDoc or DR.IDDoc is null)" + vbCrLf _
                             + "            group by  R.ID, R.BaseQuantity" + vbCrLf _
                             + "            having R.BaseQuantity>sum(isnull(DR.BaseQuantity,0)))"

               End If

               ' Sets DocState 'F' on the order headers and then on all of their rows.
               SQL = SQL + vbCrLf + vbCrLf + "update D set DocState=N'F' from @tmp T inner join GDocument D on D.ID=T.ID"

               SQL = SQL + vbCrLf + vbCrLf + "update R set DocState=N'F' from @tmp T inner join SDOrderRow R on R.IDDoc=T.ID"

               ' The whole batch runs as one statement and is not logged.
               mSAFConnect.ExecuteSQL(SQL, SQLExecuteEnum.DoNotLog)

           End If

       End Function

   End Class

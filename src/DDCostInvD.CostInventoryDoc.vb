' Rebuilds the detail rows of a cost-inventory document. It reads the document header by ID and
' turns its dates, store, article and category settings into SQL filter fragments. It then clears
' the document's existing rows in DDStoreDRow and copies stock movements into a randomly named
' scratch table, adding the opening balance when a fixed date applies. The scratch table is
' grouped per article and store, and one cost-difference row per group is written back into
' DDStoreDRow. The CostCounting/CostByStore option, read several times, decides whether rows
' carrying both stores are kept apart and whether the average unit cost is taken over all stores
' or per store. Any error jumps to one cleanup block that drops the scratch table and reports
' failure through the callback.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class DDCostInvD
	Implements ISAFObject

	''' <summary>
	''' Params must hold "ID" and may hold "CallBack", which receives progress notifies. The
	''' function value stays Nothing. The outcome is the rewritten rows, plus "ReturnID" set to the
	''' document ID on success.
	''' </summary>
	Public Function CreateCostInventoryDoc(ByRef Params As ISAFParams) As Object
		Dim MemTable As String = "", FilterDocQ As String = "", FilterDoc As String = ""
		Dim ExtFilterDRow As String = "", ExtFilterDRowSender As String = ""
		' Success stays False unless every step completes, and the cleanup block at L3 uses it to
		' decide whether to show the error message.
		Dim Success As Boolean

		Dim CallBack As ISAFCallback = Nothing 'Callback
		Dim Doc As ISAFObject, DRow As ISAFObject
		Dim DocDate As Date
		Dim UserExchangeRate As Double
		Dim nextSortNo As Integer

		CreateCostInventoryDoc = Nothing
		' Every run-time error from here on jumps to L3 with Success still False. This includes
		' error 5 raised inside SQLIDList, which propagates to this handler.
		On Error GoTo L3

		If Params.Exists("CallBack") Then CallBack = SAFServFunctions.ParamsValue(Params, "CallBack")
		If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartOperation, "", 10)

		'Prend 'l'id du document
		If SAFServFunctions.ParamsCount(Params, "ID") < 1 Then Exit Function
		' Only the first "ID" value is used, even when several are passed.
		Doc = mSAFConnect.Parent.InitObject("DDCostInvD", "", "ID=" & CStr(SAFServFunctions.ParamsValue(Params, "ID", 1)), "", SAFRecordSetType.SAFServerCursor)
		' A missing or empty header record goes straight to cleanup, which then shows the failure
		' message.
		If Doc Is Nothing Or Doc.EOF Then GoTo L3

		If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)

		With Doc
			UserExchangeRate = CDbl(CDec(.Field("ExchangeRateRef")))

			'Calcul le DateFixed
			DocDate = DateTime.FromOADate(CDbl(mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False)))
			' FilterDocQ limits the opening balance read from DBalanceStore (alias B), and
			' FilterDoc limits the movements. Example: with fixed date 1 Jan and document date 31
			' Mar, the final branch takes the balance before 1 Jan plus the movements from 1 Jan
			' to 31 Mar. With neither date set, this branch takes every movement and no balance.
			If CDate(.Field("DocDate")) < #1/1/1900# And DocDate < #1/1/1900# Then
				FilterDocQ = ""
				FilterDoc = ""
			ElseIf CDate(.Field("DocDate")) < #1/1/1900# Then
				FilterDocQ = " AND B.DocDate<" & SAFServFunctions.SQLDate(DocDate, False, False)
				FilterDoc = " AND DocDate>=" & SAFServFunctions.SQLDate(DocDate, False, False)
			ElseIf DocDate < #1/1/1900# Then
				FilterDoc = " AND DocDate<=" & SAFServFunctions.SQLDate(.Field("DocDate"), False, False)
			ElseIf CDate(.Field("DocDate")) < DocDate Then
				FilterDoc = " AND DocDate<=" & SAFServFunctions.SQLDate(.Field("DocDate"), False, False)
			Else
				FilterDocQ = " AND B.DocDate<" & SAFServFunctions.SQLDate(DocDate, False, False)
				FilterDoc = " AND DocDate BETWEEN" & SAFServFunctions.SQLDate(DocDate, False, False) & " AND " & SAFServFunctions.SQLDate(.Field("DocDate"), False, False)
			End If

			'aCCes sur la quantité initiale
			If CInt(.Field("IDDRStore")) <> 0 Then
				' An IDDRStore of 0 means all stores. Otherwise incoming rows are filtered on
				' receiver store, outgoing rows on sender store, and the balance on its own store.
				ExtFilterDRow = " AND R.IDReceiverStore=" & CStr(.Field("IDDRStore"))
				ExtFilterDRowSender = " AND R.IDSenderStore=" & CStr(.Field("IDDRStore"))
				FilterDocQ = FilterDocQ & " AND  B.IDDRStore=" & CStr(.Field("IDDRStore"))
			End If

			'Filtre les articles
			If Trim(CStr(.Field("GRArticleIDs"))) <> "" Then
				' SQLIDList reduces each list to plain whole numbers before it reaches the SQL. An
				' invalid entry raises an error here, before any existing row is deleted.
				ExtFilterDRow = ExtFilterDRow & " AND R.IDGRArticle IN (" & SQLIDList(CStr(.Field("GRArticleIDs"))) & ")"
				ExtFilterDRowSender = ExtFilterDRowSender & " AND R.IDGRArticle IN (" & SQLIDList(CStr(.Field("GRArticleIDs"))) & ")"
				FilterDocQ = FilterDocQ & " AND B.IDGRArticle IN (" & SQLIDList(CStr(.Field("GRArticleIDs"))) & ")"
			End If
			If Trim(CStr(.Field("GRArticleCatIDs"))) <> "" Then
				ExtFilterDRow = ExtFilterDRow & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & SQLIDList(CStr(.Field("GRArticleCatIDs"))) & "))"
				ExtFilterDRowSender = ExtFilterDRowSender & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE R.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & SQLIDList(CStr(.Field("GRArticleCatIDs"))) & "))"
				FilterDocQ = FilterDocQ & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE B.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & SQLIDList(CStr(.Field("GRArticleCatIDs"))) & "))"
			End If
			If Trim(CStr(.Field("GRArticleCtgr"))) <> "" Then
				' The category text is trimmed and its single quotes are doubled so it stays
				' inside the N'...' literal.
				ExtFilterDRow = ExtFilterDRow & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(CStr(.Field("GRArticleCtgr"))), "'", "''") & "')"
				ExtFilterDRowSender = ExtFilterDRowSender & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE R.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(CStr(.Field("GRArticleCtgr"))), "'", "''") & "')"
				FilterDocQ = FilterDocQ & " AND EXISTS (SELECT * FROM GRArticleCatRel REL INNER JOIN GRArticleCat AC ON AC.ID=REL.IDGRArticleCat WHERE B.IDGRArticle=REL.IDGRArticle AND AC.Category=N'" & Replace(Trim(CStr(.Field("GRArticleCtgr"))), "'", "''") & "')"
			End If

			'Efface le document courant
			mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & CStr(.Field("ID")), SQLExecuteEnum.SQLExecuteNoRecords)

			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)

			'Lire les mouvement consignés
			Randomize
			' The random suffix, from 1 to 100000, gives each run its own scratch table. From here
			' on, a non-empty MemTable tells the cleanup block there may be a table to drop.
			MemTable = "tmpCostInv_" & Int(100000 * Rnd + 1)
			' Columns: A holds base amounts, ARef reference amounts and Q base quantities, each
			' split into In and Out. The M-prefixed columns hold rows that carry both a sender and
			' a receiver store. Each insert fills one group and writes zeros in the rest, so the
			' final query can sum across all rows.
			mSAFConnect.ExecuteSQL("CREATE TABLE " & MemTable & " (ArticleID int, StoreID int, ArticleType nvarchar(1), QIn decimal(19,5), QOut decimal(19,5), AIn decimal(19,5), AOut decimal(19,5), AInRef decimal(19,5), AOutRef decimal(19,5), MQIn decimal(19,5), MQOut decimal(19,5), MAIn decimal(19,5), MAOut decimal(19,5), MAInRef decimal(19,5), MAOutRef decimal(19,5))", SQLExecuteEnum.SQLExecuteNoRecords)
			' The next two inserts work as follows. The opening balance is loaded as net debit
			' minus credit into the In columns, but only when FilterDocQ begins with the
			' fixed-date condition. Then rows with an empty DealState go into the In columns under
			' their receiver store. When costing is not by store, rows that also have a sender
			' store are skipped, because the M columns take them.
			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)

			'Initialise avec le solde initial
			If InStr(FilterDocQ, " AND B.DocDate<") = 1 Then mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & " (ArticleID, ArticleType, StoreID" & vbCrLf & vbTab & ", AIn, AInRef" & vbCrLf & vbTab & ", QIn" & vbCrLf & vbTab & ", AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
					"SELECT A.ID, A.ArticleType, B.IDDRStore" & vbCrLf & vbTab & ", isnull(B.DebitFlowBase,0)-isnull(B.CreditFlowBase,0), isnull(B.DebitFlowRef,0)-isnull(B.CreditFlowRef,0)" & vbCrLf & vbTab & ", isnull(B.DebitQFlow,0)-isnull(B.CreditQFlow,0)" & vbCrLf & vbTab & ", 0, 0, 0, 0, 0, 0, 0, 0, 0" & vbCrLf & _
					"FROM DBalanceStore B, GRArticle A" & vbCrLf & _
					"WHERE A.ID=B.IDGRArticle" & FilterDocQ, SQLExecuteEnum.SQLExecuteNoRecords)

			'Recupère les mouvemens
			mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & "(ArticleID, ArticleType, StoreID" & vbCrLf & vbTab & ", AIn, AInRef, QIn, AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
				"SELECT R.IDGRArticle, R.ArticleType, R.IDReceiverStore" & vbCrLf & vbTab & ", R.Cost, R.CostRef, R.BaseQuantity, 0, 0, 0, 0, 0, 0, 0, 0, 0" & vbCrLf & _
				"FROM DDStoreDRow R" & vbCrLf & _
				"WHERE R.ArticleType<>'S' AND R.DealState=N'' AND R.IDReceiverStore IS NOT NULL" & FilterDoc & ExtFilterDRow & vbCrLf & _
				If(CInt(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)) = 0, " AND R.IDSenderStore IS NULL", ""), SQLExecuteEnum.SQLExecuteNoRecords)
			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)

			'Documents ventes
			If CInt(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)) = 0 Then
				' These three inserts run only when costing is not by store, and cover rows with
				' both stores. The receiver side goes into the M-In columns regardless of sign.
				' The third insert adds negative-quantity rows again, negated. Example: a row of
				' quantity -2 adds -2 here and +2 in the third insert, netting 0 in MQIn.
				mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & "(ArticleID, ArticleType, StoreID, AIn, AInRef, QIn, AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
					"SELECT R.IDGRArticle, R.ArticleType, R.IDReceiverStore, 0, 0, 0, 0, 0, 0, R.Cost, R.CostRef, R.BaseQuantity, 0, 0, 0" & vbCrLf & _
					"FROM DDStoreDRow R" & vbCrLf & _
					"WHERE R.ArticleType<>'S' AND R.DealState=N'' AND R.IDSenderStore IS NOT NULL AND R.IDReceiverStore IS NOT NULL" & FilterDoc & ExtFilterDRow, SQLExecuteEnum.SQLExecuteNoRecords)
				' The sender side accepts any DealState other than 'P', while the receiver-side
				' inserts accept only an empty DealState.
				mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & "(ArticleID, ArticleType, StoreID, AIn, AInRef, QIn, AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
					"SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore, 0, 0, 0, 0, 0, 0, 0, 0, 0, R.Cost, R.CostRef, R.BaseQuantity" & vbCrLf & _
					"FROM DDStoreDRow R" & vbCrLf & _
					"WHERE R.ArticleType<>'S' AND R.DealState<>'P' AND R.IDReceiverStore IS NOT NULL AND R.BaseQuantity>=0 AND R.IDSenderStore IS NOT NULL" & FilterDoc & ExtFilterDRowSender, SQLExecuteEnum.SQLExecuteNoRecords)
				mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & "(ArticleID, ArticleType, StoreID, AIn, AInRef, QIn, AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
					"SELECT R.IDGRArticle, R.ArticleType, R.IDReceiverStore, 0, 0, 0, 0, 0, 0, -R.Cost, -R.CostRef, -R.BaseQuantity, 0, 0, 0" & vbCrLf & _
					"FROM DDStoreDRow R" & vbCrLf & _
					"WHERE R.ArticleType<>'S' AND R.DealState=N'' AND R.IDSenderStore IS NOT NULL AND R.BaseQuantity<0 AND R.IDReceiverStore IS NOT NULL" & FilterDoc & ExtFilterDRow, SQLExecuteEnum.SQLExecuteNoRecords)
			End If
			' Outgoing rows are counted under their sender store. Rows referenced with Type R in
			' L_SDConsignmD are excluded. When costing is not by store, rows that also have a
			' receiver store are excluded as well.
			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)

			'Documents achats
			mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & "(ArticleID, ArticleType, StoreID, AIn, AInRef, QIn, AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
				"SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore, 0, 0, 0, R.Cost, R.CostRef, R.BaseQuantity, 0, 0, 0, 0, 0, 0" & vbCrLf & _
				"FROM DDStoreDRow R" & vbCrLf & _
				"WHERE R.ArticleType<>'S' AND R.DealState<>'P' AND R.BaseQuantity>=0 AND R.IDSenderStore IS NOT NULL" & FilterDoc & ExtFilterDRowSender & vbCrLf & vbTab & _
				"AND NOT EXISTS(SELECT * FROM L_SDConsignmD X WHERE X.IDRef=R.ID AND X.Type=N'R')" & _
				If(CInt(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)) = 0, " AND R.IDReceiverStore IS NULL", ""), SQLExecuteEnum.SQLExecuteNoRecords)
			' Negative outgoing quantities are negated into the In columns. For example, a row of
			' -3 units costing -45 counts as 3 units in at 45.
			mSAFConnect.ExecuteSQL("INSERT INTO " & MemTable & "(ArticleID, ArticleType, StoreID, AIn, AInRef, QIn, AOut, AOutRef, QOut, MAIn, MAInRef, MQIn, MAOut, MAOutRef, MQOut)" & vbCrLf & _
				"SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore, -R.Cost, -R.CostRef, -R.BaseQuantity, 0, 0, 0, 0, 0, 0, 0, 0, 0" & vbCrLf & _
				"FROM DDStoreDRow R" & vbCrLf & _
				"WHERE R.ArticleType<>'S' AND R.DealState<>'P' AND R.BaseQuantity<0 AND R.IDSenderStore IS NOT NULL" & FilterDoc & ExtFilterDRowSender & vbCrLf & vbTab & _
				"AND NOT EXISTS(SELECT * FROM L_SDConsignmD X WHERE X.IDRef=R.ID AND X.Type=N'R')" & _
				If(CInt(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)) = 0, " AND R.IDReceiverStore IS NULL", ""), SQLExecuteEnum.SQLExecuteNoRecords)

			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)
			' The index on ArticleID serves the per-article correlated subquery in the final
			' insert.
			mSAFConnect.ExecuteSQL("CREATE INDEX ArticleID ON " & MemTable & " (ArticleID)", SQLExecuteEnum.SQLExecuteDefault)

			'Calcule le coût homogène
			If CInt(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False)) = 0 Then
				' Each article/store group gets Cost = round(net amount − net quantity × average
				' unit cost, 2), where the net figures include the M columns. The average is
				' SUM(AIn)/SUM(QIn) over all stores of the article, and is 0 when that quantity
				' rounds to zero. CostRef is computed the same way. Zero dimension IDs are written
				' as NULL. When ShowNullQuantities is set, only groups whose net quantity rounds
				' to zero are kept.
				mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGRArticle, ArticleType, IDSenderStore, IDGDocument, IDDoc, DocDate" & vbCrLf & _
					vbTab & ", IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount" & vbCrLf & _
					vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf & _
					vbTab & ", Cost, CostRef)" & vbCrLf & _
					"SELECT T.ArticleID, MIN(T.ArticleType), T.StoreID, " & CStr(.Field("ID")) & ", " & CStr(.Field("ID")) & ", " & SAFServFunctions.SQLDate(.Field("DocDate"), False, False) & vbCrLf & _
					vbTab & ", " & If(CInt(.Field("IDGRCompany")) = 0, "NULL", CStr(.Field("IDGRCompany"))) & ", " & If(CInt(.Field("IDGRDepartment")) = 0, "NULL", CStr(.Field("IDGRDepartment"))) & ", " & If(CInt(.Field("IDGRProject")) = 0, "NULL", CStr(.Field("IDGRProject"))) & ", " & If(CInt(.Field("IDWorker")) = 0, "NULL", CStr(.Field("IDWorker"))) & ", NULL" & vbCrLf & _
					vbTab & ", " & If(CInt(.Field("IDGARegister1")) = 0, "NULL", CStr(.Field("IDGARegister1"))) & ", " & If(CInt(.Field("IDGARegister2")) = 0, "NULL", CStr(.Field("IDGARegister2"))) & ", " & If(CInt(.Field("IDGARegister3")) = 0, "NULL", CStr(.Field("IDGARegister3"))) & ", " & If(CInt(.Field("IDGARegister4")) = 0, "NULL", CStr(.Field("IDGARegister4"))) & ", " & If(CInt(.Field("IDGARegister5")) = 0, "NULL", CStr(.Field("IDGARegister5"))) & ", " & If(CInt(.Field("IDGBRegister1")) = 0, "NULL", CStr(.Field("IDGBRegister1"))) & ", " & If(CInt(.Field("IDGBRegister2")) = 0, "NULL", CStr(.Field("IDGBRegister2"))) & ", " & If(CInt(.Field("IDGBRegister3")) = 0, "NULL", CStr(.Field("IDGBRegister3"))) & ", " & If(CInt(.Field("IDGBRegister4")) = 0, "NULL", CStr(.Field("IDGBRegister4"))) & ", " & If(CInt(.Field("IDGBRegister5")) = 0, "NULL", CStr(.Field("IDGBRegister5"))) & vbCrLf & _
					vbTab & ", round((SUM(T.AIn)+SUM(T.MAIn)-SUM(T.AOut)-SUM(T.MAOut))-((SUM(T.QIn)+SUM(T.MQIn)-SUM(T.QOut)-SUM(T.MQOut))" & vbCrLf & _
					vbTab & vbTab & vbTab & "*(SELECT case when round(SUM(X.QIn),10)=0 then 0 else SUM(X.AIn)/SUM(X.QIn) end FROM " & MemTable & " X WHERE X.ArticleID=T.ArticleID GROUP BY X.ArticleID)),2)" & vbCrLf & _
					vbTab & ", round((SUM(T.AInRef)+SUM(T.MAInRef)-SUM(T.AOutRef)-SUM(T.MAOutRef))-((SUM(T.QIn)+SUM(T.MQIn)-SUM(T.QOut)-SUM(T.MQOut))" & vbCrLf & _
					vbTab & vbTab & vbTab & "*(SELECT case when round(SUM(X.QIn),10)=0 then 0 else SUM(X.AInRef)/SUM(X.QIn) end FROM " & MemTable & " X WHERE X.ArticleID=T.ArticleID GROUP BY X.ArticleID)),2)" & vbCrLf & _
					"FROM " & MemTable & " T" & vbCrLf & _
					"GROUP BY T.ArticleID, T.StoreID" & vbCrLf & _
					If(CBool(.Field("ShowNullQuantities")), " HAVING round((SUM(T.QIn)+SUM(T.MQIn)-SUM(T.QOut)-SUM(T.MQOut)),10)=0", ""), SQLExecuteEnum.SQLExecuteNoRecords)
			Else
				' Per-store variant, where the average comes from the group itself. Example: 10
				' units in for 100 and 4 out for 30 give an average of 10 and a net quantity of 6.
				' The result is Cost = 70 − 60 = 10.
				mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGRArticle, ArticleType, IDSenderStore, IDGDocument, IDDoc, DocDate" & vbCrLf & _
					vbTab & ", IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount" & vbCrLf & _
					vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf & _
					vbTab & ", Cost, CostRef)" & vbCrLf & _
					"SELECT T.ArticleID, MIN(T.ArticleType), T.StoreID, " & CStr(.Field("ID")) & ", " & CStr(.Field("ID")) & ", " & SAFServFunctions.SQLDate(.Field("DocDate"), False, False) & vbCrLf & _
					vbTab & ", " & If(CInt(.Field("IDGRCompany")) = 0, "NULL", CStr(.Field("IDGRCompany"))) & ", " & If(CInt(.Field("IDGRDepartment")) = 0, "NULL", CStr(.Field("IDGRDepartment"))) & ", " & If(CInt(.Field("IDGRProject")) = 0, "NULL", CStr(.Field("IDGRProject"))) & ", " & If(CInt(.Field("IDWorker")) = 0, "NULL", CStr(.Field("IDWorker"))) & ", NULL" & vbCrLf & _
					vbTab & ", " & If(CInt(.Field("IDGARegister1")) = 0, "NULL", CStr(.Field("IDGARegister1"))) & ", " & If(CInt(.Field("IDGARegister2")) = 0, "NULL", CStr(.Field("IDGARegister2"))) & ", " & If(CInt(.Field("IDGARegister3")) = 0, "NULL", CStr(.Field("IDGARegister3"))) & ", " & If(CInt(.Field("IDGARegister4")) = 0, "NULL", CStr(.Field("IDGARegister4"))) & ", " & If(CInt(.Field("IDGARegister5")) = 0, "NULL", CStr(.Field("IDGARegister5"))) & ", " & If(CInt(.Field("IDGBRegister1")) = 0, "NULL", CStr(.Field("IDGBRegister1"))) & ", " & If(CInt(.Field("IDGBRegister2")) = 0, "NULL", CStr(.Field("IDGBRegister2"))) & ", " & If(CInt(.Field("IDGBRegister3")) = 0, "NULL", CStr(.Field("IDGBRegister3"))) & ", " & If(CInt(.Field("IDGBRegister4")) = 0, "NULL", CStr(.Field("IDGBRegister4"))) & ", " & If(CInt(.Field("IDGBRegister5")) = 0, "NULL", CStr(.Field("IDGBRegister5"))) & vbCrLf & _
					vbTab & ", round((SUM(T.AIn)-SUM(T.AOut))-((SUM(T.QIn)-SUM(T.QOut))*(case when round(SUM(T.QIn),10)=0 then 0 else SUM(T.AIn)/SUM(T.QIn) end)),2)" & vbCrLf & _
					vbTab & ", round((SUM(T.AInRef)-SUM(T.AOutRef))-((SUM(T.QIn)-SUM(T.QOut))*(case when round(SUM(T.QIn),10)=0 then 0 else SUM(T.AInRef)/SUM(T.QIn) end)),2)" & vbCrLf & _
					"FROM " & MemTable & " T" & vbCrLf & _
					"GROUP BY T.ArticleID, T.StoreID" & vbCrLf & _
					If(CBool(.Field("ShowNullQuantities")), " HAVING  round((SUM(T.QIn)-SUM(T.QOut)),10)=0", ""), SQLExecuteEnum.SQLExecuteNoRecords)
			End If
			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)

			' The insert set both IDDoc and IDGDocument to the document ID, so this rowset sees
			' exactly the new rows.
			DRow = mSAFConnect.Parent.InitObject("SELECT ID, Cost, CostRef, 0 AS SYS_FLAGS, SortNo FROM DDStoreDRow WHERE IDDoc=" & CStr(.Field("ID")), "", "", "", SAFRecordSetType.SAFServerCursor)
			With DRow
				While Not .EOF
					' Rows with a non-zero Cost or CostRef get SortNo 1, 2, 3… in rowset order.
					' Update runs on every row, and zero rows are removed just below.
					If Not CDec(.Field("Cost")) = 0 Or Not CDec(.Field("CostRef")) = 0 Then
						nextSortNo = nextSortNo + 1
						.Field("SortNo") = nextSortNo
					End If
					.Update()
					.NextRec()
				End While
			End With
			DRow = Nothing

			' When the user option HideRefDifference is set, rows with a zero base cost are
			' dropped even if their reference cost differs. Otherwise only rows zero in both are
			' dropped.
			If CBool(mSAFConnect.GetUserOption(0, "Reports", "HideRefDifference", 0, False)) Then
				mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & CStr(.Field("ID")) & " AND Cost=0", SQLExecuteEnum.SQLExecuteNoRecords)
			Else
				mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & CStr(.Field("ID")) & " AND Cost=0 and CostRef=0", SQLExecuteEnum.SQLExecuteNoRecords)
			End If

			If Not CallBack Is Nothing Then CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)
			' DocType is cleared on the L_DDCostInvD entries that refer to this document.
			mSAFConnect.ExecuteSQL("UPDATE L_DDCostInvD SET DocType=N'' WHERE IDRef=" & CStr(.Field("ID")), SQLExecuteEnum.SQLExecuteNoRecords)

			' AfterUpdate receives the caller's Params once all rows are in place.
			.Execute("AfterUpdate", Params, 0)

			SAFServFunctions.ParamsValue(Params, "ReturnID") = .Field("ID")

		End With

		'Termine avec succès
		Success = True

L3:
		' The success path also reaches this block. Resume Next lets each cleanup step run even if
		' an earlier one fails.
		On Error Resume Next
		' The OBJECT_ID test makes the drop a no-op when CREATE TABLE never succeeded.
		If Trim(MemTable) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & MemTable & "', N'U') IS NOT NULL DROP TABLE " & MemTable, SQLExecuteEnum.SQLExecuteNoRecords)
		Doc = Nothing

		If Not CallBack Is Nothing Then
			CallBack.Notify(1001, enuSAFNotifies.SAFStartInit, "", Nothing)
			' The translated Err_CreateDoc message is shown only when the run did not reach
			' Success = True.
			If Not Success Then CallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFLanguageFrench, SAFLanguageEnum.SAFLanguageDutch), SAFMsgBoxStyle.SAFMsgBoxOkOnly, "", "", 0)

			CallBack.Notify(1001, enuSAFNotifies.SAFEndOperation, "", Nothing)
		End If

	End Function

	''' <summary>
	''' Splits a comma-separated list, skips blank entries, and re-emits each entry as an
	''' invariant-culture Long. Example: " 12, ,-3" becomes "12,-3", and an empty input gives "".
	''' </summary>
	Private Shared Function SQLIDList(ByVal Value As String) As String
		Dim Parts As New System.Collections.Generic.List(Of String)
		Dim ID As Long
		For Each Part As String In Split(Value, ",")
			If Trim(Part) <> "" Then
				' A non-numeric entry, or a value beyond the Long range, raises error 5, which the
				' caller's handler turns into a failed run.
				If Not Long.TryParse(Trim(Part), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, ID) Then Err.Raise(5)
				Parts.Add(ID.ToString(System.Globalization.CultureInfo.InvariantCulture))
			End If
		Next
		Return String.Join(",", Parts)
	End Function


End Class

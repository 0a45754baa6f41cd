' Defines a stock balance report object. A definition record stores filters and flags, and
' MakeReport turns one definition into DPInventoryBRow rows, one per article (and per store unless
' WithoutStore is set), plus optional DPInventoryBSeries rows per stock reserve. Most ISAFObject
' members forward to the inner object mData. The SAFConnect setter creates mData and InitFields
' shapes it, so SAFConnect must be assigned before anything else is used. Execute routes named
' commands to the public functions and passes any other name to mData. Option Compare Text makes
' string comparisons with = and Select Case case-insensitive, including command names and the
' ShowOnlyCriticalQ letters.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
<System.Runtime.InteropServices.ProgId("DPInventoryB_NET.DPInventoryB"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
Public Class DPInventoryB
	Implements SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Connection supplied through the SAFConnect property. Options, SQL execution, object creation
	''' and translations all go through it.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner generic object that holds the record data and does the real work for nearly every
	''' ISAFObject member. It stays Nothing until SAFConnect is first assigned.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Stored and returned by the Parent property only; nothing else in this class reads it.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Returned for the SAFObjectLastError attribute; it starts as an empty string.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' Runs before every save from ISAFObject_Update. If Documents, PreReservedD and ReservedD are
	''' all zero, it switches Documents on. MakeReport builds no rows when all three are off, so a
	''' saved definition always selects at least one kind of stock movement.
	''' </summary>
	Private Sub OnUpdate()
		With mData
            If CInt(.Field("Documents")) = 0 And CInt(.Field("PreReservedD")) = 0 And CInt(.Field("ReservedD")) = 0 Then
                .Field("Documents") = True
            End If
        End With
	End Sub

	''' <summary>
	''' Normalises a comma-separated ID list before it is pasted into an SQL IN clause. Each piece
	''' is trimmed and passed through CLng, so " 5, 07 ,12" becomes "5,7,12". An empty or
	''' non-numeric piece, as in "5,,6", raises a conversion error. Inside MakeReport the caller's
	''' On Error handler catches that error and the report fails.
	''' </summary>
	Private Function IDList(ByVal Value As Object) As String
		Dim Parts() As String = Split(Trim(CStr(Value)), ",")
		Dim i As Integer
		For i = 0 To UBound(Parts)
			Parts(i) = CStr(CLng(Trim(Parts(i))))
		Next
		Return Join(Parts, ",")
	End Function
	
	''' <summary>
	''' Performs no checks: the local flag starts True and is returned unchanged, so every
	''' definition reports as valid.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim IsValid As Boolean = True
			
            Return IsValid
        End Get
	End Property
	
	''' <summary>
	''' Rebuilds the report output for the definition whose ID is the first "ID" value in Params. An
	''' optional "CallBack" entry receives progress and message notifications. On success it sets
	''' "ReturnID" to the definition ID. On user cancellation it sets "Cancelled". The function
	''' result is always Nothing. Existing output rows for the definition are deleted before
	''' anything new is built.
	''' </summary>
	Public Function MakeReport(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
		Dim CancelProgress As Boolean
		' Set True only after every step has succeeded. At PostProgress a False value selects the
		' failure path, which shows an error message box.
		Dim CancelTransaction As Boolean
        ' BeginDate first holds the stock fixing date from the options; it may later be moved for
        ' an earlier EndDate. ItemDate is the date used for the price-list lookup.
        Dim BeginDate, ItemDate As Date
		Dim Filter As String = ""
		Dim DateFilter As String = ""
		Dim DateFilterField As String = ""
		Dim SQL As String
		Dim AddFilterToFirstDate As String = ""
		Dim AddFilterToSOrder As String = ""
		Dim TmpTable As String = ""
		Dim WithRev As String = ""
		Dim CurFilter As String
		Dim GStoreFilter As String = ""
		Dim DRRStoreFilter As String = ""
		Dim DRSStoreFilter As String = ""
		' These hold SQL column expressions or the literal "0". Summing "0" lets the same INSERT
		' text switch a quantity off without changing its column list.
		Dim RealQuantityField As String
        Dim RealAltQuantityField As String
		Dim BookedQuantityField As String
		Dim BookedAltQuantityField As String
        Dim AddBQuantityField As String
        Dim RefDoc As Boolean
		Dim CancelProgressBar As String
		Dim DPInventoryB As SAFTypeLibNET.ISAFObject
		Dim CallBack As SAFTypeLibNET.ISAFCallback = Nothing
		Dim CountAlternativeQuantity As Boolean
		Dim UseBookedOrder As Boolean
		Dim WithoutStore As Boolean
        Dim PreReservedAmount As Boolean

		' Any runtime error from here on jumps to PostProgress, which drops the temporary table
		' and reports the error text through the callback.
		MakeReport = Nothing
		On Error GoTo PostProgress
		' Without an ID parameter the function returns Nothing at once and sends no callback
		' notifications.
		If Params.ParamsCount("ID") < 1 Then Exit Function
		If Params.Exists("CallBack") Then
			CallBack = Params.ParamsValue("CallBack")
		End If
		' CLng forces the ID to a whole number before it is pasted into the query. A non-numeric
		' ID raises an error and goes to PostProgress.
		DPInventoryB = mSAFConnect.Parent.InitObject("SELECT * FROM DPInventoryB WHERE ID=" & CStr(CLng(Params.ParamsValue("ID", 1))), "", "", "", SAFRecordSetType.dbOpenForwardOnly)
		' An unknown ID ends the call with no rows deleted and no progress shown.
		If DPInventoryB.EOF = True Then
			DPInventoryB = Nothing
			Exit Function
		End If
		' Series rows are removed before report rows because DPInventoryBSeries rows point at
		' DPInventoryBRow rows through IDDPInventoryBRow. Both deletes are limited to this
		' definition, so other definitions keep their output.
		mSAFConnect.ExecuteSQL("DELETE FROM DPInventoryBSeries WHERE IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")))
		mSAFConnect.ExecuteSQL("DELETE FROM DPInventoryBRow WHERE IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")))
		If Not CallBack Is Nothing Then
			' Sets the progress bar to 10 steps. Each later SAFPBIncrement advances it by one.
			Call CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBSetCount, "", 10)
		End If
		If Not CallBack Is Nothing Then
			' Notify returns False when the user cancels. CancelTrans then only marks Params as
			' "Cancelled" and leaves. Rows deleted above stay deleted.
			If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
		End If
		
        ' CountAlternativeQuantity decides whether the temp-table path fills the
        ' alternative-quantity columns of the final rows. UseBookedOrder adds booked sales orders
        ' as BQuantity and subtracts them from the totals.
        CountAlternativeQuantity = mSAFConnect.GetOption(0, "DRStore", "CountAlternativeQuantity", 0, False)
		' The option is read as an OLE date number. A zero value gives a date before 1900, which
		' the date logic below treats as "no fixed date".
		BeginDate = Date.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Store", 0, False))
        UseBookedOrder = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, False)

		With DPInventoryB
            ' When set, rows are grouped by article only and IDDRStore is written as NULL.
            WithoutStore = .Field("WithoutStore")
            ' Every fragment starts with " AND" and refers to alias R, so it can be appended to
            ' any WHERE clause that begins with a true condition and whose source table exposes
            ' IDGRArticle under that alias.
            If Trim(.Field("GRArticleCatIDs")) <> "" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & IDList(.Field("GRArticleCatIDs")) & "))"
            End If
            If Trim(.Field("ArtCompanyIDs")) <> "" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=R.IDGRArticle AND X.IDGRCompany IN (" & IDList(.Field("ArtCompanyIDs")) & "))"
            End If
            If Trim(.Field("GRArticleIDs")) <> "" Then
                Filter = Filter & " AND R.IDGRArticle IN (" & IDList(.Field("GRArticleIDs")) & ")"
            End If
            ' The category text is compared as a Unicode literal, with single quotes doubled so
            ' the value stays inside the string.
            If Trim(.Field("GRArticleCtgr")) <> "" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticleCatRel X INNER JOIN GRArticleCat Y ON Y.ID=X.IDGRArticleCat WHERE X.IDGRArticle=R.IDGRArticle AND Y.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
            End If
            ' "N" keeps only articles whose MNQuantity is 0. Any other non-empty value except "0"
            ' (the letters "B" and "O" are pruned later) keeps only articles with a non-zero
            ' MNQuantity. With Option Compare Text, "n" also matches "N".
            If CStr(.Field("ShowOnlyCriticalQ")) = "N" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=R.IDGRArticle AND X.MNQuantity=0)"
            ElseIf CStr(.Field("ShowOnlyCriticalQ")) <> "" And CStr(.Field("ShowOnlyCriticalQ")) <> "0" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=R.IDGRArticle AND X.MNQuantity<>0)"
            End If
            ' Three store filters are needed because balance and order rows carry the store in
            ' IDDRStore, while document rows carry it in IDReceiverStore or IDSenderStore. Each
            ' query gets the variant matching the column it groups by.
            If Trim(.Field("DRStoreIDs")) <> "" Then
                GStoreFilter = " AND R.IDDRStore IN (" & IDList(.Field("DRStoreIDs")) & ")"
                DRRStoreFilter = " AND R.IDReceiverStore IN (" & IDList(.Field("DRStoreIDs")) & ")"
                DRSStoreFilter = " AND R.IDSenderStore IN (" & IDList(.Field("DRStoreIDs")) & ")"
            End If
            ' Store-category conditions follow the same three-way split, each testing
            ' DRStoreCatRel against the store column of its own query.
            If Trim(.Field("DRStoreCatIDs")) <> "" Then
                GStoreFilter = GStoreFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDDRStore AND X.IDDRStoreCat IN (" & IDList(.Field("DRStoreCatIDs")) & "))"
                DRRStoreFilter = DRRStoreFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & IDList(.Field("DRStoreCatIDs")) & "))"
                DRSStoreFilter = DRSStoreFilter & " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & IDList(.Field("DRStoreCatIDs")) & "))"
            End If

            '== Format begin and end dates to fit in clauses
            If CDate(.Field("EndDate")) > #1/1/1900# And CDate(.Field("EndDate")) < DateAdd(DateInterval.Day, -1, BeginDate) Then
                ' This runs only when an EndDate after 1900 lies more than a day before the fixing
                ' date. The start is then moved to the last DBalanceStore balance date on or
                ' before the EndDate, as found by GetBalanceDate, plus one day. An invalid result
                ' (before 1900) is kept unchanged and counts as no start date below.
                BeginDate = GetBalanceDate(mSAFConnect, .Field("EndDate"), "DBalanceStore")
                BeginDate = If(BeginDate > #1/1/1900#, BeginDate.AddDays(1), BeginDate)
            End If

            ' Four cases based on which of EndDate and BeginDate are real dates. With neither, no
            ' date conditions apply. With only BeginDate, document flows run from BeginDate and
            ' the opening balance takes DBalanceStore rows before it. With only EndDate, flows and
            ' orders stop at EndDate. With both, flows lie between the two dates and the opening
            ' balance covers everything before BeginDate.
            If CDate(.Field("EndDate")) < #1/1/1900# And BeginDate < #1/1/1900# Then
                '== do nothing
            ElseIf CDate(.Field("EndDate")) < #1/1/1900# Then '== Fill only first sql statement
                DateFilter = " AND R.DocDate >= " & SQLDate(BeginDate, False, True)
                AddFilterToFirstDate = " AND R.DocDate<" & SQLDate(BeginDate, False, True)
            ElseIf BeginDate < #1/1/1900# Then '== Fill only third sql statement
                ' DateFilterField has only an upper bound and is used only by the series query, so
                ' serial-number quantities are cumulative up to EndDate rather than split at
                ' BeginDate.
                DateFilterField = " AND R.DocDate<= " & SQLDate(.Field("EndDate"), False, False)
                DateFilter = " AND R.DocDate<= " & SQLDate(.Field("EndDate"), False, True)
                AddFilterToSOrder = AddFilterToSOrder & " AND D.DocDate<=" & SQLDate(.Field("EndDate"), False, True)
                ' With no start date, the opening balance is limited to dates before SQLDate(0).
                AddFilterToFirstDate = " AND R.DocDate<" & SQLDate(0, False, True)
            Else  '== Fill all sql statements
                DateFilterField = " AND R.DocDate<= " & SQLDate(.Field("EndDate"), False, False)
                DateFilter = " AND R.DocDate BETWEEN " _
               & SQLDate(BeginDate, False, True) _
               & " AND " & SQLDate(.Field("EndDate"), False, True)

                AddFilterToSOrder = AddFilterToSOrder & " AND D.DocDate<=" & SQLDate(.Field("EndDate"), False, True)
                AddFilterToFirstDate = " AND R.DocDate<" & SQLDate(BeginDate, False, True)
            End If

			' The three flags map to DealState values: Documents to '', PreReservedD to 'P' and
			' ReservedD to 'R'. Each branch excludes the states whose flag is off, and ArticleType
			' 'S' rows are always excluded. For example, Documents and ReservedD on with
			' PreReservedD off gives DealState<>'P'. With all three on, DealState is not
			' restricted. With all three off, no rows are built and control goes straight to
			' PostProgress.
			If CInt(.Field("Documents")) = 0 And CInt(.Field("PreReservedD")) = 0 And CInt(.Field("ReservedD")) = 0 Then
				GoTo PostProgress
			ElseIf CInt(.Field("Documents")) <> 0 And CInt(.Field("PreReservedD")) <> 0 And CInt(.Field("ReservedD")) <> 0 Then 
				WithRev = " AND R.ArticleType<>'S'"
			ElseIf CInt(.Field("Documents")) <> 0 And CInt(.Field("PreReservedD")) <> 0 And CInt(.Field("ReservedD")) = 0 Then 
				WithRev = " AND R.ArticleType<>'S' AND R.DealState<>'R'"
			ElseIf CInt(.Field("Documents")) <> 0 And CInt(.Field("PreReservedD")) = 0 And CInt(.Field("ReservedD")) <> 0 Then 
				WithRev = " AND R.ArticleType<>'S' AND R.DealState<>'P'"
			ElseIf CInt(.Field("Documents")) = 0 And CInt(.Field("PreReservedD")) <> 0 And CInt(.Field("ReservedD")) <> 0 Then 
				WithRev = " AND R.ArticleType<>'S' AND R.DealState<>''"
			ElseIf CInt(.Field("Documents")) <> 0 And CInt(.Field("PreReservedD")) = 0 And CInt(.Field("ReservedD")) = 0 Then 
				WithRev = " AND R.ArticleType<>'S' AND R.DealState=N''"
			ElseIf CInt(.Field("Documents")) = 0 And CInt(.Field("PreReservedD")) <> 0 And CInt(.Field("ReservedD")) = 0 Then 
				WithRev = " AND R.ArticleType<>'S' AND R.DealState=N'P'"
			ElseIf CInt(.Field("Documents")) = 0 And CInt(.Field("PreReservedD")) = 0 And CInt(.Field("ReservedD")) <> 0 Then 
				WithRev = " AND R.ArticleType<>'S' AND R.DealState=N'R'"
			End If
            ' Decides whether the cost of 'P'-state document rows counts in the amount columns of
            ' the temp-table inserts.
            PreReservedAmount = .Field("PreReservedAmount")
		End With
		RefDoc = False
		' GetTableFilter returns an ID list restricting which categories the current user may see,
		' and can set RefDoc through its ByRef argument. When RefDoc is True, articles with no
		' category at all also pass. RefDoc is reset before each call so a value from the previous
		' call is not reused.
		CurFilter = Trim(GetTableFilter(mSAFConnect, "GRArticleCat", True, "", True, RefDoc))
		If CurFilter <> "" Then
			Filter = Filter & If(RefDoc, " AND (NOT EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle) OR EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & CurFilter & ")))", " AND EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & CurFilter & "))")
		End If
		
		RefDoc = False
		
		' The user's article restriction is a plain IN list; RefDoc is not consulted for it.
		CurFilter = Trim(GetTableFilter(mSAFConnect, "GRArticle", True, "", True, RefDoc))
		If CurFilter <> "" Then
			Filter = Filter & " AND R.IDGRArticle IN (" & CurFilter & ")"
		End If
		
		RefDoc = False
		' The user's store restriction is appended to all three store filters. RefDoc is not
		' consulted for stores, only for store categories below.
		CurFilter = Trim(GetTableFilter(mSAFConnect, "DRStore", True, "", True, RefDoc))
		If CurFilter <> "" Then
			GStoreFilter = GStoreFilter & " AND R.IDDRStore IN (" & CurFilter & ")"
            DRRStoreFilter = DRRStoreFilter & " AND R.IDReceiverStore IN (" & CurFilter & ")"
            DRSStoreFilter = DRSStoreFilter & " AND R.IDSenderStore IN (" & CurFilter & ")"
        End If

		RefDoc = False
		CurFilter = Trim(GetTableFilter(mSAFConnect, "DRStoreCat", True, "", True, RefDoc))
		If CurFilter <> "" Then
            GStoreFilter = GStoreFilter & If(RefDoc, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDDRStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDDRStore AND X.IDDRStoreCat IN (" & CurFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDDRStore AND X.IDDRStoreCat IN (" & CurFilter & "))")
            DRRStoreFilter = DRRStoreFilter & If(RefDoc, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & CurFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDReceiverStore AND X.IDDRStoreCat IN (" & CurFilter & "))")
            DRSStoreFilter = DRSStoreFilter & If(RefDoc, " AND (NOT EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore) OR EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & CurFilter & ")))", " AND EXISTS (SELECT * FROM DRStoreCatRel X WHERE X.IDDRStore=R.IDSenderStore AND X.IDDRStoreCat IN (" & CurFilter & "))")
        End If

		' One scratch table name per user ID, so different users running the report do not share a
		' table.
		TmpTable = "tmpInvB_" & mSAFConnect.UserID
		
		' Dropping a leftover table must not abort the report, so errors are ignored only around
		' this statement.
		On Error Resume Next

		mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL DROP TABLE " & TmpTable, SQLExecuteEnum.sqlExecuteStandard)
		On Error GoTo PostProgress

        ' Fast path. With no EndDate, PreReservedD off and no critical-quantity filter, current
        ' totals can be read from DCurBalanceStore in one INSERT instead of rebuilding them from
        ' flows.
        If CDate(DPInventoryB.Field("EndDate")) < #1/1/1900# AndAlso CInt(DPInventoryB.Field("PreReservedD")) = 0 AndAlso CStr(DPInventoryB.Field("ShowOnlyCriticalQ")) = "" Then
            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            End If
            ' The article filter is rebuilt here from the definition and user restrictions,
            ' without the ShowOnlyCriticalQ clause, which this path never needs. A single article
            ' ID uses "=" instead of IN. GStoreFilter keeps the store conditions built earlier.
            Filter = ""

            If Trim(DPInventoryB.Field("GRArticleCatIDs")) <> "" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & IDList(DPInventoryB.Field("GRArticleCatIDs")) & "))"
            End If
            If Trim(DPInventoryB.Field("ArtCompanyIDs")) <> "" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=R.IDGRArticle AND X.IDGRCompany IN (" & IDList(DPInventoryB.Field("ArtCompanyIDs")) & "))"
            End If
            If Trim(DPInventoryB.Field("GRArticleIDs")) <> "" Then
                If InStr(1, DPInventoryB.Field("GRArticleIDs"), ",", CompareMethod.Binary) > 0 Then
                    Filter = Filter & " AND R.IDGRArticle IN (" & IDList(DPInventoryB.Field("GRArticleIDs")) & ")"
                Else
                    Filter = Filter & " AND R.IDGRArticle=" & IDList(DPInventoryB.Field("GRArticleIDs"))
                End If
            End If
            If Trim(DPInventoryB.Field("GRArticleCtgr")) <> "" Then
                Filter = Filter & " AND EXISTS (SELECT * FROM GRArticleCatRel X INNER JOIN GRArticleCat Y ON Y.ID=X.IDGRArticleCat WHERE X.IDGRArticle=R.IDGRArticle AND Y.Category='" & Replace(Trim(DPInventoryB.Field("GRArticleCtgr")), "'", "''") & "')"
            End If

            RefDoc = False
            CurFilter = Trim(GetTableFilter(mSAFConnect, "GRArticleCat", True, "", True, RefDoc))
            If CurFilter <> "" Then
                Filter = Filter & If(RefDoc, " AND (NOT EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle) OR EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & CurFilter & ")))", " AND EXISTS (SELECT * FROM GRArticleCatRel X WHERE X.IDGRArticle=R.IDGRArticle AND X.IDGRArticleCat IN (" & CurFilter & "))")
            End If

            RefDoc = False
            CurFilter = Trim(GetTableFilter(mSAFConnect, "GRArticle", True, "", True, RefDoc))
            If CurFilter <> "" Then
                Filter = Filter & " AND R.IDGRArticle IN (" & CurFilter & ")"
            End If

            ' A switched-off flag replaces its columns with the literal 0, so the INSERT keeps one
            ' fixed shape. TotalQuantity is real plus reserved minus booked. For example, Quantity
            ' 10, RQuantity 3 and BQuantity 2 give a TotalQuantity of 11. TotalAltQuantity does
            ' not subtract a booked amount.
            If CInt(DPInventoryB.Field("Documents")) <> 0 Then
                RealQuantityField = "R.Quantity"
                RealAltQuantityField = "R.AltQuantity"
            Else
                RealQuantityField = "0"
                RealAltQuantityField = "0"
            End If

            If CInt(DPInventoryB.Field("ReservedD")) <> 0 Then
                BookedQuantityField = "R.RQuantity"
                BookedAltQuantityField = "R.RAltQuantity"
            Else
                BookedQuantityField = "0"
                BookedAltQuantityField = "0"
            End If
            If UseBookedOrder Then
                AddBQuantityField = "R.BQuantity"
            Else
                AddBQuantityField = "0"
            End If

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            End If

            ' Amount and AmountBase both receive the summed AmountBase. The definition ID and user
            ' ID are written as literals into every row. Grouping follows WithoutStore, matching
            ' the NULL or real store column in the select list.
            Call mSAFConnect.ExecuteSQL(
                            "INSERT INTO DPInventoryBRow (IDGRArticle, IDDRStore, IDDPInventoryB, IDSAFUser" & vbNewLine &
                            vbTab & ", Amount, AmountBase, AmountRef, Quantity, ReservedQuantity, BQuantity, TotalQuantity, AltQuantity, RAltQuantity, TotalAltQuantity)" & vbNewLine &
                            "SELECT R.IDGRArticle" & If(WithoutStore, ", NULL", ", R.IDDRStore") & ", " & CStr(DPInventoryB.Field("ID")) & "," & mSAFConnect.UserID & vbNewLine &
                            vbTab & ", Sum(R.AmountBase), Sum(R.AmountBase), Sum(R.AmountRef), Sum(" & RealQuantityField & "), Sum(" & BookedQuantityField & "), Sum(" & AddBQuantityField & "), Sum(" & RealQuantityField & "+" & BookedQuantityField & "-" & AddBQuantityField & "), Sum(" & RealAltQuantityField & "), Sum(" & BookedAltQuantityField & "), Sum(" & RealAltQuantityField & "+" & BookedAltQuantityField & ")" & vbNewLine & _
                            "FROM DCurBalanceStore R" & vbNewLine & _
                            "WHERE 1=1" & Filter & GStoreFilter & vbNewLine & _
                            "GROUP BY R.IDGRArticle" & If(WithoutStore, "", ", R.IDDRStore"), SQLExecuteEnum.sqlExecuteStandard)

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            End If
        Else
            ' Full path. Each source is summed into the per-user temp table with a shared column
            ' layout, and the temp table is then aggregated once into DPInventoryBRow.
            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            End If

            On Error Resume Next

            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL DROP TABLE " & TmpTable, SQLExecuteEnum.sqlExecuteIgnoreErrors)

            On Error GoTo PostProgress

            ' Column roles in the temp table: Quantity is the signed stock, OIn/OOut are open
            ' purchase and sales order remainders, PIn/POut are pre-reserved receipts and issues,
            ' RQuantity is reserved stock and BQuantity is booked orders. Every insert fills all
            ' of them, using 0 for the columns it does not supply.
            mSAFConnect.ExecuteSQL("create table " & TmpTable & " (ArticleID int, StoreID int, StockResID int" _
                & ", AmountBase money, AmountRef money" & vbNewLine & _
                vbTab & ", Quantity decimal(19,5), OInQuantity decimal(19,5), OOutQuantity decimal(19,5), PInQuantity decimal(19,5), POutQuantity decimal(19,5), RQuantity decimal(19,5), BQuantity decimal(19,5)" & vbNewLine & _
                vbTab & ", AltQuantity decimal(19,5), OInAltQuantity decimal(19,5), OOutAltQuantity decimal(19,5), PInAltQuantity decimal(19,5), POutAltQuantity decimal(19,5), RAltQuantity decimal(19,5))", SQLExecuteEnum.sqlExecuteIgnoreErrors)

            ' Opening balance: debit minus credit for amounts, quantities and alternative
            ' quantities per article and store. It takes DBalanceStore rows before BeginDate when
            ' AddFilterToFirstDate is set. The DealState filter does not apply here.
            SQL = "insert into " & TmpTable & " (ArticleID, StoreID" & vbNewLine & _
                "   , AmountBase, AmountRef" & vbNewLine & _
                "   , Quantity, OInQuantity, OOutQuantity, PInQuantity, POutQuantity, RQuantity, BQuantity" & vbNewLine & _
                "   , AltQuantity, OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity, RAltQuantity)" & vbNewLine & _
                "select R.IDGRArticle, R.IDDRStore" & vbNewLine & _
                "   , sum(R.DebitFlowBase)-sum(R.CreditFlowBase), sum(R.DebitFlowRef)-sum(R.CreditFlowRef)" & vbNewLine & _
                "   , sum(R.DebitQFlow)-sum(R.CreditQFlow), 0, 0, 0, 0, 0, 0" & vbNewLine & _
                "   , sum(R.DebitAltQFlow)-sum(R.CreditAltQFlow), 0, 0, 0, 0, 0" & vbNewLine & _
                "from DBalanceStore R with (nolock)" & vbNewLine & _
                "where R.IDDRStore is not null" & Filter & GStoreFilter & AddFilterToFirstDate & vbNewLine & _
                "group by R.IDGRArticle, R.IDDRStore"

            mSAFConnect.ExecuteSQL(SQL, SQLExecuteEnum.sqlExecuteLongQuery)

            ' Receipts into the receiver store within DateFilter and WithRev. DealState '' adds to
            ' Quantity, 'P' to PInQuantity and 'R' to RQuantity. Cost of 'P' rows is included only
            ' when PreReservedAmount is set.
            mSAFConnect.ExecuteSQL("insert into " & TmpTable & " (ArticleID, StoreID" & vbNewLine & _
                "   , AmountBase, AmountRef" & vbNewLine & _
                "   , Quantity, OInQuantity, OOutQuantity, PInQuantity, POutQuantity, RQuantity, BQuantity" & vbNewLine & _
                "   , AltQuantity, OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity, RAltQuantity)" & vbNewLine & _
                "select R.IDGRArticle, R.IDReceiverStore" & vbNewLine & _
                "   " & If(PreReservedAmount, ", sum(R.Cost), sum(R.CostRef)", ", sum(case R.DealState when N'P' then 0 else R.Cost end), sum(case R.DealState when N'P' then 0 else R.CostRef end)") & vbNewLine & _
                "   , sum(case R.DealState when N'' then R.BaseQuantity else 0 end), 0, 0, sum(case R.DealState when N'P' then R.BaseQuantity else 0 end), 0, sum(case R.DealState when N'R' then R.BaseQuantity else 0 end), 0" & vbNewLine & _
                "   , sum(case R.DealState when N'' then R.AltQuantity else 0 end), 0, 0, sum(case R.DealState when N'P' then R.AltQuantity else 0 end), 0, sum(case R.DealState when N'R' then R.AltQuantity else 0 end)" & vbNewLine & _
                "from DDStoreDRow R with (nolock)" & vbNewLine & _
                "where R.IDReceiverStore is not null" & Filter & DateFilter & DRRStoreFilter & WithRev & vbNewLine & _
                "group by R.IDGRArticle, R.IDReceiverStore", SQLExecuteEnum.sqlExecuteLongQuery)

            ' Issues from the sender store mirror the receipt query with negated values, except
            ' POutQuantity, which stays positive. The final step subtracts it, so a pre-reserved
            ' issue of 4 ends as -4 in PreReservedQuantity.
            mSAFConnect.ExecuteSQL("insert into " & TmpTable & " (ArticleID, StoreID" & vbNewLine & _
                "   , AmountBase, AmountRef" & vbNewLine & _
                "   , Quantity, OInQuantity, OOutQuantity, PInQuantity, POutQuantity, RQuantity, BQuantity" & vbNewLine & _
                "   , AltQuantity, OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity, RAltQuantity)" & vbNewLine & _
                "select R.IDGRArticle, R.IDSenderStore" & vbNewLine & _
                "   " & If(PreReservedAmount, ", -sum(R.Cost), -sum(R.CostRef)", ", -sum(case R.DealState when N'P' then 0 else R.Cost end), -sum(case R.DealState when N'P' then 0 else R.CostRef end)") & vbNewLine & _
                "   , -sum(case R.DealState when N'' then R.BaseQuantity else 0 end), 0, 0, 0, sum(case R.DealState when N'P' then R.BaseQuantity else 0 end), -sum(case R.DealState when N'R' then R.BaseQuantity else 0 end), 0" & vbNewLine & _
                "   , -sum(case R.DealState when N'' then R.AltQuantity else 0 end), 0, 0, 0, sum(case R.DealState when N'P' then R.AltQuantity else 0 end), -sum(case R.DealState when N'R' then R.AltQuantity else 0 end)" & vbNewLine & _
                "from DDStoreDRow R with (nolock)" & vbNewLine & _
                "where R.IDSenderStore is not null" & Filter & DateFilter & DRSStoreFilter & WithRev & vbNewLine & _
                "group by R.IDGRArticle, R.IDSenderStore", SQLExecuteEnum.sqlExecuteIgnoreErrors)

            ' Booked sales order rows add their undelivered remainder as BQuantity. The remainder
            ' is the ordered BaseQuantity minus deliveries linked through IDSDOrderRow. It is
            ' valued at the current average cost AmountBase/(Quantity+RQuantity), with nullif
            ' turning a zero divisor into a 0 price. Example: 10 ordered and 4 delivered leave 6;
            ' at 300 over 30 units that gives an AmountBase of -60. Grouping by R.ID keeps the
            ' delivery subquery per order row.
            If UseBookedOrder And CBool(DPInventoryB.Field("ReservedD")) Then
                mSAFConnect.ExecuteSQL("insert into " & TmpTable & " (ArticleID, StoreID" & vbNewLine & _
                    "   , AmountBase, AmountRef" & vbNewLine & _
                    "   , Quantity, OInQuantity, OOutQuantity, PInQuantity, POutQuantity, RQuantity" & vbNewLine & _
                    "   , BQuantity" & vbNewLine & _
                    "   , AltQuantity, OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity, RAltQuantity)" & vbNewLine & _
                    "select R.IDGRArticle, R.IDDRStore" & vbNewLine & _
                    "   , -round((sum(R.BaseQuantity)-isnull((select sum(X.BaseQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDSDOrderRow),0))*isnull(sum(B.AmountBase)/nullif(sum(B.Quantity)+sum(B.RQuantity),0),0),2)" & vbNewLine & _
                    "       , -round((sum(R.BaseQuantity)-isnull((select sum(X.BaseQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDSDOrderRow),0))*isnull(sum(B.AmountRef)/nullif(sum(B.Quantity)+sum(B.RQuantity),0),0),2)" & vbNewLine & _
                    "   , 0, 0, 0, 0, 0, 0" & vbNewLine & _
                    "   , sum(R.BaseQuantity)-isnull((select sum(X.BaseQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDSDOrderRow),0)" & vbNewLine & _
                    "   , 0, 0, 0, 0, 0, 0" & vbNewLine & _
                    "from GDocument D with (nolock) inner join SDOrderRow R with (nolock) on D.ID=R.IDDoc" & vbNewLine & _
                    "   left join DCurBalanceStore B on R.IDGRArticle=B.IDGRArticle and R.IDDRStore=B.IDDRStore" & vbNewLine & _
                    "where D.RefType=N'SDOrder' and R.BookedOrder=1 and D.DocState<>N'F' and R.ArticleType<>N'S'" & Filter & GStoreFilter & AddFilterToSOrder & vbNewLine & _
                    "group by R.ID, R.IDGRArticle, R.IDDRStore", SQLExecuteEnum.sqlExecuteIgnoreErrors)
            End If

            ' Open order remainders: purchase order rows fill OInQuantity, and sales order rows
            ' fill OOutQuantity, counting only deliveries without a receiver store. Documents with
            ' DocState 'F' are left out. When UseBookedOrder is on, booked sales rows are excluded
            ' here because they were already added as BQuantity.
            If CBool(DPInventoryB.Field("CountOrders")) Then
                mSAFConnect.ExecuteSQL("insert into " & TmpTable & " (ArticleID, StoreID, AmountBase, AmountRef" & vbNewLine & _
                    "   , Quantity, OInQuantity, OOutQuantity, PInQuantity, POutQuantity, RQuantity, BQuantity" & vbNewLine & _
                    "   , AltQuantity, OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity, RAltQuantity)" & vbNewLine & _
                    "select R.IDGRArticle, R.IDDRStore, 0, 0" & vbNewLine & _
                    "   , 0, R.BaseQuantity-isnull((select sum(X.BaseQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDPDOrderRow),0), 0, 0, 0, 0, 0" & vbNewLine & _
                    "   , 0, R.AltQuantity-isnull((select sum(X.AltQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDPDOrderRow),0), 0, 0, 0, 0" & vbNewLine & _
                    "from GDocument D with (nolock) inner join PDOrderRow R with (nolock) on D.ID=R.IDDoc" & vbNewLine & _
                    "where D.RefType=N'PDOrder' and D.DocState<>N'F' and R.ArticleType<>N'S'" & Filter & GStoreFilter & AddFilterToSOrder, SQLExecuteEnum.sqlExecuteIgnoreErrors)

                mSAFConnect.ExecuteSQL("insert into " & TmpTable & " (ArticleID, StoreID, AmountBase, AmountRef" & vbNewLine & _
                    "   , Quantity, OInQuantity, OOutQuantity, PInQuantity, POutQuantity, RQuantity, BQuantity" & vbNewLine & _
                    "   , AltQuantity, OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity, RAltQuantity)" & vbNewLine & _
                    "select R.IDGRArticle, R.IDDRStore, 0, 0" & vbNewLine & _
                    "   , 0, 0, R.BaseQuantity-isnull((select sum(X.BaseQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDSDOrderRow and X.IDReceiverStore is null),0)" & vbNewLine & _
                    "   , 0, 0, 0, 0" & vbNewLine & _
                    "   , 0, 0, R.AltQuantity-isnull((select sum(X.AltQuantity) from DDStoreDRow X with (nolock) where R.ID=X.IDSDOrderRow and X.IDReceiverStore is null),0)" & vbNewLine & _
                    "   , 0, 0, 0" & vbNewLine & _
                    "from GDocument D with (nolock) inner join SDOrderRow R with (nolock) on D.ID=R.IDDoc" & vbNewLine & _
                    "where D.RefType=N'SDOrder' and D.DocState<>N'F' and R.ArticleType<>N'S'" & Filter & GStoreFilter & AddFilterToSOrder & If(UseBookedOrder, " and R.BookedOrder=0", ""), SQLExecuteEnum.sqlExecuteIgnoreErrors)
            End If

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
                If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            End If

            ' Final aggregation joined to GRArticle for MnQuantity. ReservedQuantity and
            ' OOutQuantity have BQuantity subtracted. PreReservedQuantity is OIn-OOut+PIn-POut
            ' from the raw sums, so OIn 5, OOut 2, PIn 1 and POut 4 give 0. Alternative columns
            ' are written as zeros unless CountAlternativeQuantity is set. Grouping includes the
            ' article columns so MnQuantity can be selected.
            mSAFConnect.ExecuteSQL("insert into DPInventoryBRow (IDGRArticle, IDDRStore, IDDPInventoryB, IDSAFUser, MnQuantity" & vbNewLine & _
                "   , Amount, AmountBase, AmountRef" & vbNewLine & _
                "   , Quantity, ReservedQuantity, BQuantity" & vbNewLine & _
                "   , OInQuantity, OOutQuantity, PInQuantity, POutQuantity" & vbNewLine & _
                "   , PreReservedQuantity, TotalQuantity" & vbNewLine & _
                "   , AltQuantity, RAltQuantity" & vbNewLine & _
                "   , OInAltQuantity, OOutAltQuantity, PInAltQuantity, POutAltQuantity" & vbNewLine & _
                "   , PAltQuantity, TotalAltQuantity)" & vbNewLine & _
               "select " & "T.ArticleID" & If(WithoutStore, ", null", ", T.StoreID") & ", " & CStr(DPInventoryB.Field("ID")) & ", " & mSAFConnect.UserID & ", A.MnQuantity" & vbNewLine & _
                "   , sum(T.AmountBase), sum(T.AmountBase), sum(T.AmountRef)" & vbNewLine & _
                "   , round(sum(T.Quantity),10), round(sum(T.RQuantity),10)-round(sum(T.BQuantity),10), round(sum(T.BQuantity),10)" & vbNewLine & _
                "   , round(sum(T.OInQuantity),10), round(sum(T.OOutQuantity),10)-round(sum(T.BQuantity),10), round(sum(T.PInQuantity),10), round(sum(T.POutQuantity),10)" & vbNewLine & _
                "   , round(sum(T.OInQuantity)-sum(T.OOutQuantity)+sum(T.PInQuantity)-sum(T.POutQuantity),10), round(sum(T.Quantity)+sum(T.RQuantity)-sum(T.BQuantity),10)" & vbNewLine & _
                If(Not CountAlternativeQuantity, _
                "    , 0, 0, 0, 0, 0, 0, 0, 0", _
                "   , round(sum(T.AltQuantity),10), round(sum(T.RAltQuantity),10)" & vbNewLine & _
                "   , round(sum(T.OInAltQuantity),10), round(sum(T.OOutAltQuantity),10), round(sum(T.PInAltQuantity),10), round(sum(T.POutAltQuantity),10)" & vbNewLine & _
                "   , round(sum(T.OInAltQuantity)-sum(T.OOutAltQuantity)+sum(T.PInAltQuantity)-sum(T.POutAltQuantity),10), round(sum(T.AltQuantity)+sum(T.RAltQuantity),10)") & vbNewLine & _
               "from " & TmpTable & " T inner join GRArticle A with (nolock) on A.ID=T.ArticleID" & vbNewLine & _
                "group by T.ArticleID" & If(WithoutStore, "", ", T.StoreID") & ", A.ArticleType, A.Cost, A.MnQuantity", SQLExecuteEnum.sqlExecuteIgnoreErrors)

            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL drop table " & TmpTable, SQLExecuteEnum.sqlExecuteIgnoreErrors)
        End If

        ' Critical-quantity pruning compares MnQuantity with TotalQuantity plus
        ' PreReservedQuantity. "B" keeps rows at or below the minimum and "O" keeps rows at or
        ' above it. With MnQuantity 10, TotalQuantity 7 and PreReservedQuantity 1 (sum 8), "B"
        ' keeps the row and "O" deletes it.
        If CStr(DPInventoryB.Field("ShowOnlyCriticalQ")) = "B" Then
            mSAFConnect.ExecuteSQL("DELETE FROM DPInventoryBRow WHERE IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) _
                 & " AND MnQuantity<(TotalQuantity+PreReservedQuantity)")

        ElseIf CStr(DPInventoryB.Field("ShowOnlyCriticalQ")) = "O" Then
            mSAFConnect.ExecuteSQL("DELETE FROM DPInventoryBRow WHERE IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) _
                & " AND MnQuantity>(TotalQuantity+PreReservedQuantity)")

        ElseIf CStr(DPInventoryB.Field("ShowOnlyCriticalQ")) = "N" Then
            '== do nothing
        End If

        ' Serial-number detail is built only after DPInventoryBRow is filled, because series rows
        ' are joined to those rows to get IDDPInventoryBRow. A reserve whose article and store
        ' have no report row is dropped.
        If CDbl(DPInventoryB.Field("IsSeriesRequired")) <> 0 Then
            ' Receipts (positive) and issues (negative) per stock reserve, split into normal, 'P'
            ' and 'R' columns. DealState is in the GROUP BY so the CASE over it is allowed next to
            ' the sums.
            SQL = "           select R.IDGRArticle, R.IDReceiverStore as IDDRStore, SRRel.IDDRStockReserve" & vbNewLine & _
                "               , case when R.DealState=N'' then sum(SRRel.Quantity) else 0 end as Quantity, case when R.DealState=N'P' then sum(SRRel.Quantity) else 0 end as PQuantity, case when R.DealState=N'R' then sum(SRRel.Quantity) else 0 end as RQuantity" & vbNewLine & _
                "               , case when R.DealState=N'' then sum(SRRel.AltQuantity) else 0 end as AltQuantity, case when R.DealState=N'P' then sum(SRRel.AltQuantity) else 0 end as PAltQuantity, case when R.DealState=N'R' then sum(SRRel.AltQuantity) else 0 end as RAltQuantity" & vbNewLine & _
                "           from DDStoreDRow R with (nolock)" & vbNewLine & _
                "               inner join DRStockReserveRel SRRel with (nolock) on R.ID=SRRel.IDDDStoreDRow" & vbNewLine & _
                "           where R.IDReceiverStore is not null" & DateFilterField & DRRStoreFilter & Filter & WithRev & vbNewLine & _
                "           group by R.IDGRArticle, R.IDReceiverStore, SRRel.IDDRStockReserve, R.DealState" & vbNewLine & _
                "           union all select R.IDGRArticle, R.IDSenderStore, SRRel.IDDRStockReserve" & vbNewLine & _
                "               , case when R.DealState=N'' then -sum(SRRel.Quantity) else 0 end, case when R.DealState=N'P' then -sum(SRRel.Quantity) else 0 end, case when R.DealState=N'R' then -sum(SRRel.Quantity) else 0 end" & vbNewLine & _
                "               , case when R.DealState=N'' then -sum(SRRel.AltQuantity) else 0 end, case when R.DealState=N'P' then -sum(SRRel.AltQuantity) else 0 end, case when R.DealState=N'R' then -sum(SRRel.AltQuantity) else 0 end" & vbNewLine & _
                "           from DDStoreDRow R with (nolock)" & vbNewLine & _
                "               inner join DRStockReserveRel SRRel with (nolock) on R.ID=SRRel.IDDDStoreDRow" & vbNewLine & _
                "           where R.IDSenderStore is not null" & DateFilterField & DRSStoreFilter & Filter & WithRev & vbNewLine & _
                "           group by R.IDGRArticle, R.IDSenderStore, SRRel.IDDRStockReserve, R.DealState"

            ' The reserve query above becomes a derived table joined to this definition's rows by
            ' article, and also by store unless WithoutStore is set. HAVING drops reserves whose
            ' normal, pre-reserved and reserved sums are all zero.
            SQL = "insert into DPInventoryBSeries (IDDRStockReserve, SerialNo, IDDPInventoryB, IDDPInventoryBRow" & vbNewLine & _
                "   , Quantity, PreReservedQuantity, ReservedQuantity" & vbNewLine & _
                "   , AltQuantity, PAltQuantity, RAltQuantity" & vbNewLine & _
                "   , TotalQuantity, TotalAltQuantity)" & vbNewLine & _
                "select S.ID, S.SerialNo, " & CStr(DPInventoryB.Field("ID")) & ", I.ID" & vbNewLine & _
                "   , sum(T.Quantity), sum(T.PQuantity), sum(T.RQuantity)" & vbNewLine & _
                "   , sum(T.AltQuantity), sum(T.PAltQuantity), sum(T.RAltQuantity)" & vbNewLine & _
                "   , sum(T.Quantity)+sum(T.RQuantity), sum(T.AltQuantity)+sum(T.RAltQuantity)" & vbNewLine & _
                "from DPInventoryBRow I" & vbNewLine & _
                "   inner join (" & vbNewLine & _
                SQL & vbNewLine & _
                "               ) T on I.IDGRArticle=T.IDGRArticle" & If(WithoutStore, "", " and I.IDDRStore=T.IDDRStore") & vbNewLine & _
                "   inner join DRStockReserve S on S.ID=T.IDDRStockReserve" & vbNewLine & _
                "where I.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & vbNewLine & _
                "group by I.ID, S.ID, S.SerialNo" & vbNewLine & _
                "having sum(T.Quantity)<>0 or sum(T.PQuantity)<>0 or sum(T.RQuantity)<>0"

            mSAFConnect.ExecuteSQL(SQL, SQLExecuteEnum.sqlExecuteStandard)
        End If
        If Not CallBack Is Nothing Then
            If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
            If Not CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "") Then GoTo CancelTrans
        End If

        ' With HideRefDifference set, the empty-row test ignores AmountRef, so rows whose only
        ' non-zero value is AmountRef are also removed. Rows that still have series rows are
        ' always kept.
        If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "HideRefDifference", 0, False)) Then
            ' ShowNullFlows off removes every all-zero row. With it on and ShowArchiveRegisters
            ' off, only all-zero rows of articles whose RECORD_STATE is 'A' are removed. With both
            ' on, nothing is removed.
            If CInt(DPInventoryB.Field("ShowNullFlows")) = 0 Then
                mSAFConnect.ExecuteSQL("DELETE A FROM DPInventoryBRow A" & vbNewLine & _
                    "WHERE A.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & vbNewLine & _
                    vbTab & "AND A.Amount=0 AND A.AmountBase=0 AND A.Quantity=0 AND A.PreReservedQuantity=0 AND A.ReservedQuantity=0 AND A.AltQuantity=0 AND A.PAltQuantity=0 AND A.RAltQuantity=0" & vbNewLine & _
                    vbTab & "AND NOT EXISTS(SELECT * FROM DPInventoryBSeries B WHERE A.ID=B.IDDPinventoryBRow)", SQLExecuteEnum.sqlExecuteStandard)
            Else
                If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "ShowArchiveRegisters", 0, False)) Then
                    mSAFConnect.ExecuteSQL("DELETE A FROM DPInventoryBRow A" & vbNewLine & _
                        "WHERE A.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & vbNewLine & _
                        vbTab & "AND A.Amount=0 AND A.AmountBase=0 AND A.Quantity=0 AND A.PreReservedQuantity=0 AND A.ReservedQuantity=0 AND A.AltQuantity=0 AND A.PAltQuantity=0 AND A.RAltQuantity=0" & vbNewLine & _
                        vbTab & "AND NOT EXISTS(SELECT * FROM DPInventoryBSeries B WHERE A.ID=B.IDDPinventoryBRow)" & vbNewLine & _
                        vbTab & "AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=A.IDGRArticle AND X.RECORD_STATE=N'A')", SQLExecuteEnum.sqlExecuteStandard)
                End If
            End If
        Else
            ' Same three cases as above, but AmountRef must also be zero for a row to count as
            ' empty.
            If CInt(DPInventoryB.Field("ShowNullFlows")) = 0 Then
                mSAFConnect.ExecuteSQL("DELETE A FROM DPInventoryBRow A" & vbNewLine & _
                    "WHERE A.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & vbNewLine & _
                    vbTab & "AND A.Amount=0 AND A.AmountBase=0 AND A.AmountRef=0 AND A.Quantity=0 AND A.PreReservedQuantity=0 AND A.ReservedQuantity=0 AND A.AltQuantity=0 AND A.PAltQuantity=0 AND A.RAltQuantity=0" & vbNewLine & _
                    vbTab & "AND NOT EXISTS(SELECT * FROM DPInventoryBSeries B WHERE A.ID=B.IDDPinventoryBRow)", SQLExecuteEnum.sqlExecuteStandard)
            Else
                If Not CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "ShowArchiveRegisters", 0, False)) Then
                    mSAFConnect.ExecuteSQL("DELETE A FROM DPInventoryBRow A" & vbNewLine & _
                        "WHERE A.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & vbNewLine & _
                        vbTab & "AND A.Amount=0 AND A.AmountBase=0 AND A.AmountRef=0 AND A.Quantity=0 AND A.PreReservedQuantity=0 AND A.ReservedQuantity=0 AND A.AltQuantity=0 AND A.PAltQuantity=0 AND A.RAltQuantity=0" & vbNewLine & _
                        vbTab & "AND NOT EXISTS(SELECT * FROM DPInventoryBSeries B WHERE A.ID=B.IDDPinventoryBRow)" & vbNewLine & _
                        vbTab & "AND EXISTS (SELECT * FROM GRArticle X WHERE X.ID=A.IDGRArticle AND X.RECORD_STATE=N'A')", SQLExecuteEnum.sqlExecuteStandard)
                End If
            End If
        End If
        ' When ShowNullQuantities is set, every row with a non-zero Quantity or ReservedQuantity
        ' is deleted, so only the zero-stock rows remain.
        If CBool(DPInventoryB.Field("ShowNullQuantities")) Then
            mSAFConnect.ExecuteSQL("DELETE A FROM DPInventoryBRow A" & vbNewLine & _
                "WHERE A.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & " AND (A.Quantity<>0 OR A.ReservedQuantity<>0)", SQLExecuteEnum.sqlExecuteStandard)
        End If
		
		' A price list is applied only when IDGRPriceList is non-zero. Prices are taken as of
		' EndDate, or as of today when EndDate is unset (before 1900).
		If CInt(DPInventoryB.Field("IDGRPriceList")) <> 0 Then
			ItemDate = DPInventoryB.Field("EndDate")
			If ItemDate < #1/1/1900# Then ItemDate = Today
			' A price entry applies when its BeginDate is on or before ItemDate and its EndDate is
			' either at or after ItemDate or has an integer day value below 2, which this query
			' treats as open-ended.
			mSAFConnect.ExecuteSQL("UPDATE R" & vbNewLine & _
                "SET Price=P.Price" & vbNewLine & _
                "from DPInventoryBRow R, GRPriceListRel P" & vbNewLine & _
                "WHERE R.IDDPInventoryB=" & CStr(DPInventoryB.Field("ID")) & vbNewLine & _
                vbTab & "AND P.IDGRPriceList=" & CStr(DPInventoryB.Field("IDGRPriceList")) & vbNewLine & _
                vbTab & "AND R.IDGRArticle=P.IDGRArticle AND P.BeginDate<=" & SQLDate(ItemDate, False, False) & vbNewLine & _
                vbTab & "AND (cast(P.EndDate as int)<2 OR P.EndDate>=" & SQLDate(ItemDate, False, False) & ")", SQLExecuteEnum.sqlExecuteStandard)
		End If
		' The scratch table is dropped with errors ignored. On the fast path it was never created,
		' so the existence check makes this a no-op.
		On Error Resume Next
		
		If Trim(TmpTable) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL DROP TABLE " & TmpTable, SQLExecuteEnum.sqlExecuteStandard)
		
		On Error GoTo PostProgress
		' Both output tables go through SwitchCurFields. If either call returns False, control
		' reaches PostProgress without CancelTransaction set, so the failure message is shown.
		If Not SwitchCurFields(mSAFConnect, "DPInventoryBRow", Params, "IDDPInventoryB=" & CStr(DPInventoryB.Field("ID"))) Then
			GoTo PostProgress
		End If
		If Not SwitchCurFields(mSAFConnect, "DPInventoryBSeries", Params, "IDDPInventoryB=" & CStr(DPInventoryB.Field("ID"))) Then
			GoTo PostProgress
		End If
		mSAFConnect.Attributes(SAFTypeLibNET.ISAFConnectAttributeEnum.SAFSetLastTmpTable) = "DPInventoryBRow"
		mSAFConnect.Attributes(SAFTypeLibNET.ISAFConnectAttributeEnum.SAFSetLastTmpTable) = "DPInventoryBSeries"
		' ReturnID is set only on the fully successful path.
		Params.ParamsValue("ReturnID") = DPInventoryB.Field("ID")
		CancelTransaction = True
' Reached both by falling through after success and by any runtime error. The temp table is
' dropped again, and Err.Description is captured for the message. It is empty on success.
PostProgress: 
		If Trim(TmpTable) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL DROP TABLE " & TmpTable, SQLExecuteEnum.sqlExecuteStandard)
		CancelProgressBar = Err.Description
		
		If CancelTransaction = False Then
			GoTo FatalError
			Resume
FatalError: 
		End If
		
		If CancelProgress Then
			mSAFConnect.Rollback()
		End If
		DPInventoryB = Nothing
		' The last increment and SAFPBExit close the progress display. The translated error
		' message with the captured description is shown only when the run did not succeed.
		If Not CallBack Is Nothing Then
			Call CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBIncrement, "")
			If CancelTransaction = False Then Call CallBack.MsgBox(SAFFormIDEnum.SAF_DPInventoryB_Form, mSAFConnect.Parent.Translate("Mes_ReportError", , SAFLanguageEnum.enuSAFLanguageEnglish) & vbNewLine & CancelProgressBar, SAFTypeLibNET.SAFMsgBoxStyle.SAFExclamation)
			Call CallBack.Notify(SAFFormIDEnum.SAF_DPInventoryB_Form, enuSAFNotifies.SAFPBExit, "")
		End If
		Exit Function
' A cancelled progress step lands here. Only "Cancelled" is set; the temp-table cleanup and the
' SAFPBExit notification are not run on this route.
CancelTrans: 
		Params.ParamsValue("Cancelled") = True
	End Function
	
	''' <summary>
	''' Reloads the definition named by the first "ID" value through its SAFType. If
	''' SAFServFunctions.FillCodes returns True, it puts the ID in "ReturnID". The function result
	''' is never assigned.
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams)
		Dim DPInventoryB As SAFTypeLibNET.ISAFObject
		DPInventoryB = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "ID=" & CStr(CLng(pParams.ParamsValue("ID", 1))), "", SAFRecordSetType.dbOpenForwardOnly)
		If SAFServFunctions.FillCodes(DPInventoryB) Then
			pParams.ParamsValue("ReturnID") = DPInventoryB.Field("ID")
		End If
		DPInventoryB = Nothing
	End Function
	
	''' <summary>
	''' Reads the LastStrucChange option and passes the command on to mData with the same
	''' parameters.
	''' </summary>
	Public Function UpdateTableStruc(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        Dim LastStruc As Integer
		
        LastStruc = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        Call mData.Execute("UpdateTableStruc", pParams, 0)
    End Function
	
	''' <summary>
	''' Reruns SwitchCurFields on both output tables of the given definition. Errors are ignored, so
	''' one failing table does not stop the other.
	''' </summary>
	Public Function SwitchBaseRefFields(ByRef pParams As SAFParamsTypeLib.ISAFParams)
		Dim ScheduleID As Integer
		On Error Resume Next
		ScheduleID = pParams.ParamsValue("ID", 1)
		Call SwitchCurFields(mSAFConnect, "DPInventoryBRow", pParams, "IDDPInventoryB=" & ScheduleID)
		Call SwitchCurFields(mSAFConnect, "DPInventoryBSeries", pParams, "IDDPInventoryB=" & ScheduleID)
	End Function
	
	''' <summary>
	''' Missing parameters are created here, with pID stored as the first "ID" value when non-zero,
	''' so the called functions always receive a params object. Names are matched case-insensitively
	''' under Option Compare Text. Unknown names go to mData with pID 0, because the ID already
	''' travels in params.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                params.ParamsValue("ID", 1) = pID
            End If
        End If

        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
            Case "MakeReport"
                Return MakeReport(params)
            Case Else
                Return mData.Execute(name, params, 0)
        End Select

    End Function
	
	''' <summary>
	''' Declares the definition's schema on mData. The field list is cleared first so a second call
	''' does not duplicate fields. The ID lists used by MakeReport are memo fields holding
	''' comma-separated IDs. Object fields link the child tables and lookup records. The base query
	''' is set last.
	''' </summary>
	Private Sub InitFields()
        Dim Field As SAFTypeLibNET.ISAFField
        Dim LinkField As SAFTypeLibNET.ISAFProperty
        Dim fields As SAFTypeLibNET.ISAFFields

        fields = mData.Fields
        fields.Clear()
        Field = fields.newField

        With Field
            ' Primary identifier of a definition. MakeReport writes it into every output row and
            ' uses it to delete and reselect them.
            .Name = "ID"
            .FType = SAFDataType.dbLong
            .Attributes(ISAFFieldAttributeEnum.SAFIDField) = True
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexForeignKey
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dbInteger
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "WITHOUTSTORE"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "STORECODES"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "STORECATCODES"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            ' One letter is enough: MakeReport uses "N", "B" and "O", and treats empty or "0" as
            ' no filter.
            .Name = "SHOWONLYCRITICALQ"
            .FType = SAFDataType.dbText
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "SHOWNULLQUANTITIES"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "SHOWNULLFLOWS"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "RESERVEDD"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "PRERESERVEDD"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "PRERESERVEDAMOUNT"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "ISSERIESREQUIRED"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "GRARTICLEIDS"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "GRARTICLECTGR"
            .FType = SAFDataType.dbText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFEmptyValue) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "GRARTICLECATIDS"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            ' MakeReport treats values before 1900 as unset, which switches off the upper date
            ' limit.
            .Name = "ENDDATE"
            .FType = SAFDataType.dbDate
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "DRSTOREIDS"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "DRSTORECATIDS"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "DOCUMENTS"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "COUNTORDERS"
            .FType = SAFDataType.dbBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "ARTICLECODES"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "ARTICLECATCODES"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "ARTCOMPANYIDS"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "ARTCOMPANYCODES"
            .FType = SAFDataType.dbMemo
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.dbLong
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFLinkToTable) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            ' Zero means no price list; MakeReport then skips the price update.
            .Name = "IDGRPRICELIST"
            .FType = SAFDataType.dbLong
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFLinkToTable) = True
        End With
        fields.Add(Field)
        Field = fields.newField
        With Field
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.dbLong
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFLinkToTable) = True
            .IndexType = IndexTypeEnum.SAFIndexDuplicates
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "IDSAFForms"
            .FType = SAFDataType.dbLong
            .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            .Attributes(ISAFFieldAttributeEnum.SAFLinkToTable) = True
            .IndexType = IndexTypeEnum.SAFIndexDuplicates
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            .Name = "CurrencyMode"
            .FType = SAFDataType.dbText
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.SAFNotNullValue) = True
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            ' Child collection of report rows selected by IDDPINVENTORYB equal to this record's
            ' ID, with updates cascaded.
            .Name = "DPINVENTORYBROW"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DPINVENTORYBROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFCascadeUpdate Or SAFTypeLibNET.LinkAttributeEnum.SAFCollection
            .LinkQuery = "IDDPINVENTORYB=<?>"
            LinkField = .LinkProperty
            With LinkField
                .Name = "IDDPINVENTORYB"
                .Value = "ID"
            End With
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            ' Series rows are linked the same way, but updates and deletes are restricted rather
            ' than cascaded.
            .Name = "DPINVENTORYBSERIES"
            .FType = SAFDataType.SAFObject
            .LinkObject = "DPINVENTORYBSERIES"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFRestrictUpdate Or SAFTypeLibNET.LinkAttributeEnum.SAFRestrictDelete Or SAFTypeLibNET.LinkAttributeEnum.SAFCollection
            .LinkQuery = "IDDPINVENTORYB=<?>"
            LinkField = .LinkProperty
            With LinkField
                .Name = "IDDPINVENTORYB"
                .Value = "ID"
            End With
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            ' Lookup of the owning user through IDSAFUSER.
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFConnectionRequired
            .LinkQuery = "ID=<?>"
            LinkField = .LinkProperty
            With LinkField
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(Field)

        Field = fields.newField
        With Field
            ' Lookup of the selected price list through IDGRPRICELIST.
            .Name = "GRPRICELIST"
            .FType = SAFDataType.SAFObject
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFConnectionRequired
            .LinkQuery = "ID=<?>"
            LinkField = .LinkProperty
            With LinkField
                .Name = "ID"
                .Value = "IDGRPRICELIST"
            End With
        End With
        fields.Add(Field)

        mData.Query = "SELECT * FROM DPINVENTORYB"
    End Sub
	
	Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Type name used by AfterUpdate when it reloads a definition through InitObject.
            ISAFObject_SAFType = "DPInventoryB"
        End Get
	End Property
	
	Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		Dim ReturnValue As Boolean
		
		ReturnValue = mData.AddNew()
		
		ISAFObject_AddNew = ReturnValue
	End Function
	
	''' <summary>
	''' Order matters: OnUpdate defaults the document flags, CheckIDFields runs on mData, and only
	''' then is the record written.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        OnUpdate()
        Call SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update()
    End Function
	
	Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate()
	End Function
	
	Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		ISAFObject_Delete = mData.Delete()
	End Function
	
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function
	
	Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec()
	End Function
	
	Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec()
	End Function
	
	Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec()
	End Function
	
	Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec()
	End Function
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
             ISAFObject_Count = mData.Count()
        End Get
	End Property
	
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDown) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function
	
	Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
             ISAFObject_LinkProperty = mData.LinkProperty
        End Get
	End Property
	
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
             ISAFObject_Fields = mData.Fields
        End Get
	End Property
	
	''' <summary>
	''' Reads go straight to mData, but writes of scalar values to a dotted name are routed to a
	''' linked object. "SAFUSER.Name" writes Name on the object returned by mData.Field("SAFUSER"),
	''' after mData is marked as a link. Only the first dot splits the name, so "A.B.C" passes "B.C"
	''' down to object A. Object values other than strings are assigned directly without that split.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
             ISAFObject_Field = mData.Field(pIndex)
        End Get
		Set(ByVal value As Object)
			If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
				If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
					Dim ix As Integer
					Dim ObjA As SAFTypeLibNET.ISAFObject
					mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectIsLink) = True
					ix = InStr(1, pIndex, ".", CompareMethod.Binary)
					ObjA = mData.Field(Left(pIndex, ix - 1))
					ObjA.Field(Mid(pIndex, ix + 1)) = value
				Else
                    mData.Field(pIndex) = value
                End If
            End If
		End Set
	End Property
	
	Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
             ISAFObject_Order = mData.Order
        End Get
		Set(ByVal value As String)
            mData.Order = value
        End Set
	End Property
	
	Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
             ISAFObject_Filter = mData.Filter
        End Get
		Set(ByVal value As String)
            mData.Filter = value
        End Set
	End Property
	
	Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
             ISAFObject_Query = mData.Query
        End Get
		Set(ByVal value As String)
            mData.Query = value
        End Set
	End Property
	
	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
             ISAFObject_BOF = mData.BOF
        End Get
	End Property
	
	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
             ISAFObject_EOF = mData.EOF
        End Get
	End Property
	
	Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
             ISAFObject_Bookmark = mData.Bookmark
        End Get
		Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
	End Property
	
	''' <summary>
	''' Some attributes are answered here instead of by mData. SAFObjectIsNew and SAFObjectEdit
	''' always read False. The structure flags request a full build, upgrade and content refresh.
	''' Index 55 returns params naming ID as the clustered and primary column. Index 39 returns a
	''' two-row array listing each child table with its IDDPINVENTORYB link column and False. All
	''' other indices and every write go to mData.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim StructureSpecs(,) As Object
            Dim CreateParams As SAFParamsTypeLib.ISAFParams
            Select Case index
                Case 55 ' Clustered Index
                    CreateParams = mSAFConnect.Parent.newISAFParams
                    CreateParams.ParamsValue("Clustered") = "ID"
                    CreateParams.ParamsValue("Primary") = "ID"
                    ISAFObject_Attributes = CreateParams
                Case 39 ' SAFObjectCascadeUpdates
					ReDim StructureSpecs(2 - 1, 3 - 1)
                    StructureSpecs(0, 0) = "DPInventoryBRow"
                    StructureSpecs(0, 1) = "IDDPINVENTORYB"
                    StructureSpecs(0, 2) = False
                    StructureSpecs(1, 0) = "DPInventoryBSeries"
                    StructureSpecs(1, 1) = "IDDPINVENTORYB"
                    StructureSpecs(1, 2) = False
                    ISAFObject_Attributes = StructureSpecs
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectLastError
                    ISAFObject_Attributes = mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectIsNew
                    ISAFObject_Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectEdit
                    ISAFObject_Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectStructureFlags
                    ISAFObject_Attributes = SAFTypeLibNET.ISAFBuildFlagEnum.SAFBuildFullStruc Or SAFTypeLibNET.ISAFBuildFlagEnum.SAFBuildFullUpgrade Or SAFTypeLibNET.ISAFBuildFlagEnum.SAFRefreshFullContent
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
		Set(ByVal value As Object)
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
				mData.Attributes(index) = value
            End If
        End Set
	End Property
	
	Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
             ISAFObject_Tag = mData.Tag
        End Get
		Set(ByVal value As Object)
            mData.Tag = value
        End Set
	End Property
	
	''' <summary>
	''' The first assignment creates mData, links it back to this object and runs InitFields. Later
	''' assignments replace only mSAFConnect and leave the existing mData connection as it was.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
	End Property
	
	''' <summary>
	''' Holds the owning object for callers; this class never uses it itself.
	''' </summary>
	Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
	End Property
End Class

' Wraps the generic record object obtained from the connection as a COM object for production
' documents read through DDPRODUCTION, and adds the rules specific to them. Setting SAFConnect
' creates the inner object mData and builds its field schema; most ISAFObject members simply
' forward to mData. AddNew stamps the new record's document name and reference type. Update and
' Delete run checks and GDocument-level processing before handing the save or delete to mData.
' Execute sends AfterUpdate, ChangeDealState and UpdateTableStruc to this class and every other
' command to mData. ChangeDealState moves documents between the deal states "", "P" and "R" after
' checking stock and lot balances, and it renumbers, re-dates and audits each document it changes.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients reach this class
''' only through ISAFObject. They create it late-bound by the ProgId given here.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> <ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> <ComVisible(True)> <ProgId("DDProduction_NET.DDProduction")> Public Class DDProduction
	
	Implements ISAFObject
	
	''' <summary>
	''' The connection supplied through the SAFConnect property. Every query, option lookup,
	''' translation and SQL statement in this class goes through it, so the property must be set
	''' before any other member is used.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' The inner record object, created once in the SAFConnect setter. It holds the records, fields
	''' and query. Every ISAFObject member that this class does not override forwards to it.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property. Nothing else in this class reads it.
	''' </summary>
	Private mParent As ISAFObject
	
	''' <summary>
	''' Set by IsValid when a check fails and returned by Attributes(safoaErrorInfoText). A caller
	''' that gets False from IsValid reads the reason here. IsValid does not clear it on success.
	''' </summary>
	Private mErrorDescription As String = ""
	''' <summary>
	''' Captured by Update from the record's IsCertified field before saving, and read by IsValid.
	''' It starts False, so IsValid passes this check until Update has seen a certified record.
	''' </summary>
	Private WasCertified As Boolean
	
	''' <summary>
	''' Runs right after mData.AddNew. DocName "DDProduction" on a DDMovement reference type is what
	''' the safoajRefDoc query in InitFields and the correction in UpdateTableStruc use to pick out
	''' production documents among movements.
	''' </summary>
	Private Sub OnAddNew()
		
		mData.Field("DocName") = "DDProduction"
		mData.Field("REFTYPE") = "DDMovement"
		
	End Sub
	
    ''' <summary>
    ''' Guard called by Delete before anything is removed. It raises error vbObjectError + 612 with
    ''' source SAFServer in three cases: the document is certified, another document's rows use a
    ''' stock reserve created by this document's rows, or removing the rows would drive a stock
    ''' balance negative. Delete has no handler, so any raise aborts the whole delete.
    ''' </summary>
    Private Sub OnDelete()
        Dim mRecSet As ISAFObject
        Dim mRecSetD1 As ISAFObject
        Dim DeficientArticles As String
        Dim ID As Integer

        ' The certified test comes first, so a certified document is refused before any query
        ' runs.
        If mData.Field("ISCertified") Then
            ' Raise is given only the number, so it uses the Source and Description just set on
            ' the Err object. Clearing first keeps values left over from an earlier error out of
            ' this one.
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.saflgMTLocalized)
            Err.Raise(vbObjectError + 612)
        End If

        ' Finds rows of other documents (R2.IDDoc<>R1.IDDoc) that are linked through
        ' DRStockReserveRel to a reserve whose IDDDStoreDRow is a row of this document. For
        ' example, if this document's row 10 owns reserve 3 and row 55 of another document relates
        ' to reserve 3, row 55 is returned and the delete is refused.
        mRecSet = mSAFConnect.Parent.InitObject("SELECT R2.ID" & vbCrLf & _
                                                "FROM DRStockReserve S, DDStoreDRow R1, DDStoreDRow R2, DRStockReserveRel SR" & vbCrLf & _
                                                "WHERE R1.IDDoc=" & CStr(mData.Field("ID")) & " AND R1.ID=S.IDDDStoreDRow AND S.ID=SR.IDDRStockReserve AND R2.ID=SR.IDDDStoreDRow AND R2.IDDoc<>R1.IDDoc", _
                                                "", "", "", SAFRecordSetType.saftStatic)
        ' Any returned row is enough to refuse. The recordset is released before raising, because
        ' the raise leaves the method.
        If Not mRecSet.EOF Then
            mRecSet = Nothing
            Err.Clear()
            Err.Source = "SAFServer"
            ' The translated text is prefixed with a line break, so it starts on its own line in
            ' whatever message shows the description.
            Err.Description = vbCrLf & mSAFConnect.Parent.Translate("Err_DeleteSeries", SAFLanguageEnum.saflgMTLocalized)
            Err.Raise(vbObjectError + 612)
        End If
        mRecSet = Nothing

        ' The balance check is skipped for documents in deal state "P" and when the user option
        ' SDConsignmD/CheckStockReserve is 0.
        DeficientArticles = ""
        If mData.Field("DealState") <> "P" AndAlso CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckStockReserve", 0, False)) <> 0 Then
            ID = mData.Field("ID")
            ' Per article and store, this sums BaseQuantity of the document's rows, excluding
            ' article type 'S'. It keeps receiving stores with a positive sum and sending stores
            ' with a negative sum, which are the quantities removing the rows would take out of
            ' stock. UNION removes duplicate result rows.
            mRecSetD1 = mSAFConnect.Parent.InitObject("SELECT A.ID AS ArticleID, A.Code AS ArticleCode, S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q" & vbCrLf & _
                                                      "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf & _
                                                      "WHERE A.ID=R.IDGRArticle AND S.ID=R.IDReceiverStore AND R.IDDoc=" & CStr(ID) & " AND R.ArticleType<>'S'" & vbCrLf & _
                                                      "GROUP BY A.ID, A.Code, S.ID, S.Code" & vbCrLf & _
                                                      "HAVING SUM(R.BaseQuantity)>0" & vbCrLf & _
                                                      "UNION SELECT A.ID AS ArticleID, A.Code AS ArticleCode, S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q" & vbCrLf & _
                                                      "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf & _
                                                      "WHERE A.ID=R.IDGRArticle AND S.ID=R.IDSenderStore AND R.IDDoc=" & CStr(ID) & " AND R.ArticleType<>'S'" & vbCrLf & _
                                                      "GROUP BY A.ID, A.Code, S.ID, S.Code" & vbCrLf & _
                                                      "HAVING SUM(R.BaseQuantity)<0", _
                                                      "", "", "", SAFRecordSetType.saftStatic)
            With mRecSetD1
                Do While Not .EOF
                    ' The rounded current balance minus the absolute quantity must not go below
                    ' zero. For example, a balance of 5 with Q of -8 gives 5 - 8 = -3, so that
                    ' article and store are recorded and the loop stops. Only the first failing
                    ' pair is reported.
                    If CDec(SAFServFunctions.Round(SAFServFunctions.CountStockBalance(mSAFConnect, .Field("ArticleID"), .Field("StoreID")) - Math.Abs(CDec(.Field("Q"))))) < 0 Then
                        DeficientArticles = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.saflgMTLocalized) & ": " & .Field("ArticleCode") & vbCrLf & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.saflgMTLocalized) & ": " & .Field("StoreCode")
                        Exit Do
                    End If
                    .NextRec()
                Loop
            End With
            mRecSetD1 = Nothing
            ' A non-empty text means a shortfall was found. The message starts with ":" and a line
            ' break, then the translated explanation and the article/store lines.
            If DeficientArticles <> "" Then
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = ":" & vbCrLf & mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.saflgMTLocalized) & vbCrLf & vbCrLf & DeficientArticles
                Err.Raise(vbObjectError + 612)
            End If
        End If

    End Sub
	
	''' <summary>
	''' Valid only when mData's own validation passes and the last Update did not see a certified
	''' document. On failure the reason is stored in mErrorDescription, for
	''' Attributes(safoaErrorInfoText) to return.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			
			' mData's error text is copied so that callers asking this object for the reason get
			' mData's message rather than an empty one.
			If Not mData.IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.safoaErrorInfoText)
				IsValid = False
				Exit Property
			End If
			
			' The certified state is the value captured by the most recent Update on this
			' instance, not a fresh read of the record.
			If WasCertified Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.saflgMTLocalized)
				IsValid = False
				Exit Property
			End If
			
			IsValid = True
			
		End Get
	End Property
	
	''' <summary>
	''' Order matters here. OnDelete may raise and stop everything. Then the stock reserves owned by
	''' this document's rows are deleted. Then mData deletes the record and returns the result.
	''' </summary>
	Private Function Delete() As Boolean Implements ISAFObject.Delete
		
		OnDelete()
		
		' This must run while the DDStoreDRow rows still exist, because the EXISTS subquery
		' reaches the reserves through rows whose IDDoc is this document.
		mSAFConnect.ExecuteSQL("DELETE FROM DRStockReserve " & vbCrLf & _
		                       "WHERE EXISTS (SELECT * FROM DDStoreDRow R " & _
		                       "WHERE R.ID = DRStockReserve.IDDDStoreDRow AND R.IDDoc = " & CStr(mData.Field("ID")) & ")")
		
		' The result of the delete is whatever mData.Delete returns.
		Delete = mData.Delete
		
	End Function
	
    ''' <summary>
    ''' Saves the record in three stages. First it prepares fields and remembers the certified flag.
    ''' Then it lets a GDocument object run DocUpdate on this record; a False result cancels the
    ''' edit and returns False. Finally it gives the record a GUID if it lacks one, and saves
    ''' through mData.Update.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim Params As ISAFParams
        Dim mDocument As ISAFObject
        Dim IsNewRec As Boolean

        With mData
            ' The new-record flag is read before any field change, so the Description2 default
            ' below applies only to records being inserted.
            IsNewRec = CBool(mData.Attributes(ISAFObjectAttributeEnum.safoaIsNewRec))

            ' Remembered for IsValid, which rejects changes while this is True.
            WasCertified = .Field("IsCertified")

            ' DESCRIPTION2 is declared safoNotEmpty in InitFields. A single space keeps a new
            ' record from carrying an empty value there.
            If IsNewRec AndAlso .Field("Description2") = "" Then
                .let_Field("Description2", " ")
            End If
        End With

        ' The GDocument object does the shared document processing. It receives this record
        ' through the DocObj parameter, not a copy of its fields.
        mDocument = mSAFConnect.Parent.NewObject("GDocument")
        Params = mSAFConnect.Parent.newISAFParams

        ParamsValue(Params, "DocObj") = mData

        ' On failure, pending changes are cancelled and the during-fields-assignment attribute is
        ' switched off before returning False, so the record is left out of edit mode.
        If Not CBool(mDocument.Execute("DocUpdate", Params)) Then
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.safoaDuringFieldsAssignment, False)
            Update = False
            Exit Function
        End If

        Params = Nothing
        mDocument = Nothing

        ' IsDBNull is tested first and OrElse short-circuits, so a null GUID is never compared to
        ' "". An existing GUID is kept.
        If IsDBNull(mData.Field("DocGUID")) OrElse mData.Field("DocGUID") = "" Then
            mData.let_Field("DocGUID", System.Guid.NewGuid.ToString)
        End If

        ' DocGUID is set after DocUpdate succeeds and before this final save, so the new GUID is
        ' stored with the record.
        Update = mData.Update

    End Function
	
	''' <summary>
	''' Post-save processing, reached through Execute("AfterUpdate"), including from
	''' ChangeDealState. Params must hold ID(1) and may hold DocObj and CallBack. If the current
	''' record is not in state "P" and the pre-reservation options are on, it attaches rows to the
	''' document, checks balances, and on a shortfall switches the document and its rows to "P". It
	''' then always runs GDocument's AfterUpdate with the same Params, and finally recalculates
	''' article costs when the cost options are set.
	''' </summary>
	Public Function AfterUpdate(ByRef Params As ISAFParams)
		
		Dim ID As Integer
		Dim mRecSet As ISAFObject
		Dim mRecSetD1 As ISAFObject
		Dim CheckProductionBalance, CreatePreReservation, CheckStockReserve As Boolean
		Dim DeficientArticles As String
		Dim SQL As String
		Dim callBack As ISAFCallback
        Dim mRecDocType As Integer
        Dim mRecSeries As Integer
        Dim cost, findLastCost As Integer
        Dim mRecArticle As ISAFObject
        Dim params2 As ISAFParams
        Dim i As Integer
		
		' A missing DocObj entry must not raise, so errors are ignored just for this read. mRecSet
		' is then left Nothing, and normal error handling is restored right after.
		On Error Resume Next
		mRecSet = ParamsValue(Params, "DocObj")
		On Error GoTo 0
		
		If Params.Exists("CallBack") Then
			callBack = ParamsValue(Params, "CallBack")
		End If
		
		' Every SQL statement below uses only the first ID in Params.
		ID = ParamsValue(Params, "ID", 1)
		
		' With no DocObj given, the document is loaded by ID and stored back into Params. This way
		' the GDocument AfterUpdate call below always receives one. mRecSet itself stays Nothing.
		If mRecSet Is Nothing Then
			ParamsValue(Params, "DocObj") = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "ID=" & CStr(ParamsValue(Params, "ID", 1)), "", SAFRecordSetType.saftStatic)
		End If
		
		' The deal state tested below comes from this instance's current mData record, not from
		' the DocObj in Params.
		DeficientArticles = ""
		SQL = ""
		
		' UseBookedOrder is read for user 0, while the two check options are per user.
		' UseBookedOrder only decides whether booked quantities (BQ) are subtracted in the query
		' below.
		CreatePreReservation = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, False)
		CheckStockReserve = mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckStockReserve", 0, False)
		CheckProductionBalance = mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckProductionBalance", 0, False)
		
		' This builds the row filter. Both checks on excludes type 'S'; only the reserve check
		' keeps 'G'; only the production check keeps 'P'. Neither leaves SQL empty, which skips
		' the whole pre-reservation block.
		If CheckStockReserve And CheckProductionBalance Then
			SQL = " AND R.ArticleType<>N'S'"
		ElseIf CheckStockReserve Then 
			SQL = " AND R.ArticleType=N'G'"
		ElseIf CheckProductionBalance Then 
			SQL = " AND R.ArticleType=N'P'"
		End If
		
		If mData.Field("DealState") <> "P" Then
			' Both an article-type filter and the DDProduction/CreatePreReservation option are
			' needed. The values are Booleans, so And evaluates both sides but the result is an
			' ordinary logical And.
			If SQL <> "" And CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "DDProduction", "CreatePreReservation", 0, False)) <> 0 Then
				' Rows created under this document (IDGDocument) are pointed at it through IDDoc
				' and take its DocDate. The balance query filters on IDDoc, so this must run
				' first.
				mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET IDDoc=" & CStr(ID) & ", DocDate=" & SQLDate(mData.Field("DocDate")) & vbCrLf & "WHERE IDGDocument=" & CStr(ID), SQLExecuteEnum.sqlexeCommand)
				' Rows whose IDFirst points to one of those rows get the same IDDoc and DocDate,
				' so they are counted too. The UPDATE ... FROM ... INNER JOIN form and the with
				' (nolock) hints below are Transact-SQL syntax.
				mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf & "SET IDDoc=" & CStr(ID) & ", DocDate=" & SQLDate(mData.Field("DocDate")) & vbCrLf & "from DDStoreDRow R INNER JOIN DDStoreDRow X ON X.ID=R.IDFirst" & vbCrLf & "WHERE X.IDGDocument=" & CStr(ID), SQLExecuteEnum.sqlexeCommand)
				' Per article and store on both receiving and sending sides, this gives the summed
				' quantity Q and a BQ value. BQ is the summed BQuantity from DCurBalanceStore when
				' UseBookedOrder is on, otherwise the literal 0. The article-type filter is
				' spliced into both halves of the union.
				SQL = "select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf & "   , " & If(CreatePreReservation, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf & "from DDStoreDRow R with (nolock)" & vbCrLf & "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf & "   inner join DRStore S with (nolock) on S.ID=R.IDReceiverStore" & vbCrLf & "where R.IDDoc=" & CStr(ID) & SQL & vbCrLf & "group by A.ID, A.Code, S.ID, S.Code" & vbCrLf & "union select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf & "   , " & If(CreatePreReservation, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf & "from DDStoreDRow R with (nolock)" & vbCrLf & "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf & "   inner join DRStore S with (nolock) on S.ID=R.IDSenderStore" & vbCrLf & "where R.IDDoc=" & CStr(ID) & SQL & vbCrLf & "group by A.ID, A.Code, S.ID, S.Code"
				mRecSetD1 = mSAFConnect.Parent.InitObject(SQL, ,,, SAFRecordSetType.saftDynamic)
				Do While Not mRecSetD1.EOF
					' A pair is short when the rounded stock balance minus BQ is negative. For
					' example, a balance of 10 with BQ of 12 gives -2, so the pair is recorded and
					' the loop ends at that first failure.
					If CDec(SAFServFunctions.Round(SAFServFunctions.CountStockBalance(mSAFConnect, mRecSetD1.Field("ArticleID"), mRecSetD1.Field("StoreID")))) - CDec(mRecSetD1.Field("BQ")) < 0 Then
						DeficientArticles = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.saflgMTLocalized) & ": " & mRecSetD1.Field("ArticleCode") & vbCrLf & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.saflgMTLocalized) & ": " & mRecSetD1.Field("StoreCode")
						Exit Do
					End If
					mRecSetD1.NextRec()
				Loop 
				mRecSetD1 = Nothing
				' A shortfall does not fail the save. Instead the document is moved to
				' pre-reserved state "P", and the user is told when a callback is available.
				If DeficientArticles <> "" Then
					' Without a callback the switch to "P" happens silently.
					If Not callBack Is Nothing Then
						callBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.saflgMTLocalized) & vbCrLf & vbCrLf & DeficientArticles & vbCrLf & vbCrLf & mSAFConnect.Parent.Translate("Mes_MarkAsReserved", SAFLanguageEnum.saflgMTLocalized), SAFMsgBoxStyle.saflInformation)
					End If
					' The target document type and series come from the per-user options in
					' section "DDProduction.DDProductionP". A missing option reads as 0.
					mRecDocType = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, ISAFObject_SAFType & "." & ISAFObject_SAFType & "P", "GRDocType", 0, False))
					mRecSeries = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, ISAFObject_SAFType & "." & ISAFObject_SAFType & "P", "GRDocSeries", 0, False))
					' DealState always becomes 'P', but type and series are changed only when both
					' options are nonzero. For example, type 7 with series 0 changes only
					' DealState.
					mSAFConnect.ExecuteSQL("UPDATE GDocument" & vbCrLf & "SET DealState=N'P'" & If(mRecDocType <> 0 And mRecSeries <> 0, ", IDGRDocType=" & CStr(mRecDocType) & ", IDGRDocSeries=" & CStr(mRecSeries), "") & vbCrLf & "WHERE ID=" & CStr(ID), SQLExecuteEnum.sqlexeCommand)
					' Rows are matched by IDDoc, the link set at the start of this block, so the
					' rows attached there are switched too.
					mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'P' WHERE IDDoc=" & CStr(ID), SQLExecuteEnum.sqlexeCommand)
				End If
			End If
		End If
		
		' GDocument's AfterUpdate runs on every path, with the same Params that now hold DocObj.
		' The mRecSet variable is simply reused for it.
		mRecSet = mSAFConnect.Parent.NewObject("GDocument")
		mRecSet.Execute("AfterUpdate", Params)

        'Izchisliavane na priblizitelna sebestoinost

        cost = mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "CountCost", 0, False)
        findLastCost = mSAFConnect.GetUserOption(mSAFConnect.UserID, ISAFObject_SAFType, "FindLastCost", 0, False)

        If cost <> 0 Or findLastCost <> 0 Then
            ' The distinct articles on this document's rows, excluding type 'S', are what the
            ' GRArticle commands below recalculate.
            mRecArticle = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRArticle " & vbCrLf & "FROM DDStoreDRow " & _
                                                        "WHERE IDDoc = " & CStr(ID) & " AND ArticleType<>'S'", , , , _
                                                        SAFRecordSetType.saftDynamic)
            params2 = mSAFConnect.Parent.NewISAFParams
            ' IDs are stored as ID(1), ID(2), and so on in reading order. For example, articles 15
            ' and 22 give ID(1)=15 and ID(2)=22. With no rows, params2 holds no IDs, but the
            ' commands are still executed.
            i = 1
            While Not mRecArticle.EOF
                ParamsValue(params2, "ID", i) = mRecArticle.Field("IDGRArticle")
                i = i + 1
                mRecArticle.NextRec()
            End While
            mRecArticle = Nothing
            ' One GRArticle object runs both commands on the same list, CountCost first, each only
            ' when its option is nonzero.
            mRecArticle = mSAFConnect.Parent.NewObject("GRArticle")
            If Not (cost = 0) Then
                mRecArticle.Execute("CountCost", params2)
            End If
            If Not (findLastCost = 0) Then
                mRecArticle.Execute("FindLastCost", params2)
            End If
            mRecArticle = Nothing
            params2 = Nothing
        End If

        mRecSet = Nothing

    End Function
	
	''' <summary>
	''' Runs a data correction during a structure update, then always forwards the command to mData.
	''' The correction runs only when the database option LastStrucChange is nonzero and below 37028
	''' and Action is "Update_View". It sets DocName to "DDProduction" on every DDMovement GDocument
	''' that has a DDStoreDRow row with a non-empty CompletionType.
	''' </summary>
	Public Function UpdateTableStruc(ByRef Params As ISAFParams)
		
		Dim LastStrucChange As Integer
		
		' No value is produced; callers through Execute get Nothing.
		UpdateTableStruc = Nothing
		
		LastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
		' A value of 0 (option not set) skips the correction, as does any value of 37028 or more.
		' For example, 37000 runs it and 37028 does not.
		If LastStrucChange <> 0 And LastStrucChange < 37028 Then
			If ParamsValue(Params, "Action") = "Update_View" Then
				'-- Prekryvane na DocumentName za usluga DDProduction
				mSAFConnect.ExecuteSQL("UPDATE D" & vbCrLf & "SET DocName=N'" & ISAFObject_SAFType & "'" & vbCrLf & "from GDocument D" & vbCrLf & "WHERE D.RefType=N'DDMovement' AND (SELECT COUNT(*) FROM DDStoreDRow R WHERE D.ID=R.IDGDocument AND R.CompletionType<>'')>0")
			End If
		End If
		' mData still runs its own structure update for this type, whether or not the correction
		' ran.
		mData.Execute("UpdateTableStruc", Params)
		
	End Function
	
	''' <summary>
	''' Toggles the deal state of every document listed under ID in Params. Each document must be in
	''' the state read from the first ID. The method optionally asks the user for date and numbering
	''' choices, takes the target type and series from options, and per document checks stock and
	''' lot balances, rewrites header fields, updates its rows, runs AfterUpdate and writes an audit
	''' entry. Documents that fail are skipped, not rolled back. err_handler is the common exit: it
	''' finishes the progress bar and reports result through the callback.
	''' </summary>
	Public Function ChangeDealState(ByRef Params As ISAFParams)
		
		Dim mRecSet As ISAFObject
		Dim RecSetD1 As ISAFObject
		Dim Params1 As ISAFParams
		Dim AfterParams As ISAFParams
		Dim IDParams As ISAFParams
		Dim callBack As ISAFCallback
		Dim CheckProductionBalance, CheckStockReserve As Boolean
		Dim NotChanged As Boolean
		Dim DealState, NewDealState As String
		Dim SQL As String
		Dim LotSQL As String
		Dim result As String
		Dim mUserID As Integer
		Dim GrDocType, GRDocSeries As Integer
		Dim AuditChanges As Boolean
		Dim SourceDocNo, DocDate As String
		Dim DatDocDate As Date
		Dim DeficientArticles As String
		Dim stockReserves As String
		Dim RecSet, RecSetT, RecSetOld As ISAFObject
        Dim NewDealT, DealT As String
        Dim currentId As Integer

        Dim p As Integer
        Dim progressMax, progressMaxValue As Integer
		
		' The generic failure text is the default, so any jump to err_handler before the final
		' summary reports it. Paths where the user cancels set result to "" and end without a
		' message.
		result = mSAFConnect.Parent.Translate("Err_ChangeDealState", SAFLanguageEnum.saflgMTLocalized)
		
		' Any runtime error from here on jumps to err_handler. That abandons the remaining IDs and
		' reports whatever result holds at that moment.
		On Error GoTo err_handler
		
		mUserID = mSAFConnect.UserID

		' Without a callback there is no progress, dialog or message. The outcome is then visible
		' only in the data and in ReturnID.
		If Params.Exists("CallBack") Then
			callBack = ParamsValue(Params, "CallBack")
		End If
		
		' More than 10 IDs get an 11-step bar, advanced about once per tenth of the list. Up to 10
		' IDs get one step per ID plus one, the final step being sent in err_handler.
		If SAFServFunctions.ParamsCount(Params, "ID") > 10 Then
			If Not callBack Is Nothing Then
				callBack.Notify(1001, enuSAFNotifies.saflNotifyOpenProgressBar, "", 11)
			End If
            ' Dividing gives a Double, and CInt rounds halves to even. So 25 IDs give 2.5, which
            ' becomes 2, and 100 IDs give 10. With 10 or fewer IDs this stays 0.
            progressMaxValue = CInt(SAFServFunctions.ParamsCount(Params, "ID") / 10)
		Else
			If Not callBack Is Nothing Then
				callBack.Notify(1001, enuSAFNotifies.saflNotifyOpenProgressBar, "", SAFServFunctions.ParamsCount(Params, "ID") + 1)
			End If
		End If

        ' Only the first ID is read here. Its deal state becomes the state every listed document
        ' must be in before it is changed.
        RecSetT = mSAFConnect.Parent.InitObject("SELECT DealState FROM GDocument WHERE ID=" & CStr(ParamsValue(Params, "ID", 1)), , , , SAFRecordSetType.saftStatic)
        If RecSetT Is Nothing Then
            GoTo err_handler
        ElseIf RecSetT.EOF Then
            GoTo err_handler
        Else
            DealState = RecSetT.Field("DealState")
            ' Only "", "P" and "R" are accepted. DealT is the type name plus the state, such as
            ' "DDProduction" or "DDProductionP". Any other state ends at err_handler with the
            ' generic message.
            If DealState = "" Or DealState = "P" Or DealState = "R" Then
                DealT = ISAFObject_SAFType & DealState
            Else
                GoTo err_handler
            End If
        End If

        ' For these three types the new state follows from the current one alone: "" becomes "P",
        ' and "P" or "R" becomes "".
        If ISAFObject_SAFType = "DDProduction" Or ISAFObject_SAFType = "PDReceiptD" Or ISAFObject_SAFType = "DDMovement" Then
            If DealState = "" Then
                NewDealState = "P"
            Else
                NewDealState = ""
            End If
        Else
            If Not callBack Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
                Params1 = mSAFConnect.Parent.newISAFParams
                If DealT = ISAFObject_SAFType Then
                    ParamsValue(Params1, "DealState") = New Object() {"PreReserved", "Reserved"}
                    ParamsValue(Params1, "DealState", "DefaultValue") = "PreReserved"
                ElseIf DealT = ISAFObject_SAFType & "P" Then
                    ParamsValue(Params1, "DealState") = New Object() {ISAFObject_SAFType, "Reserved"}
                    ParamsValue(Params1, "DealState", "DefaultValue") = ISAFObject_SAFType
                Else
                    ParamsValue(Params1, "DealState") = New Object() {ISAFObject_SAFType, "PreReserved"}
                    ParamsValue(Params1, "DealState", "DefaultValue") = ISAFObject_SAFType
                End If
                ParamsValue(Params1, "DealState", "Translate") = True
                If callBack.InputBox(1001, Params1, SAFMsgBoxStyle.saflOkCancel) Then
                    If ParamsValue(Params1, "DealState") = ISAFObject_SAFType Then
                        NewDealState = ""
                    ElseIf ParamsValue(Params1, "DealState") = "PreReserved" Then
                        NewDealState = "P"
                    Else
                        NewDealState = "R"
                    End If
                Else
                    result = ""
                    GoTo err_handler
                End If
                Params1 = Nothing
            Else
                NewDealState = ParamsValue(Params, "DealState")
            End If
        End If

        ' Moving to "P" is refused unless this type's CreatePreReservation option is on. NewDealT
        ' is built the same way as DealT, so the transition key below reads, for example,
        ' "DDProduction.DDProductionP".
        If NewDealState = "P" Then
            If Not CBool(mSAFConnect.GetUserOption(mUserID, ISAFObject_SAFType, "CreatePreReservation", 0, False)) Then
                result = mSAFConnect.Parent.Translate("Err_NoPreReservations", SAFLanguageEnum.saflgMTLocalized)
                GoTo err_handler
            End If
            NewDealT = ISAFObject_SAFType & "P"
        ElseIf NewDealState = "R" Then
            NewDealT = ISAFObject_SAFType & "R"
        Else
            NewDealT = ISAFObject_SAFType
        End If

        ' The default number and date choices are per-transition options, with "Current" when
        ' unset.
        SourceDocNo = mSAFConnect.GetUserOption(mUserID, DealT & "." & NewDealT, "SourceDocNo", "Current", False)
        DocDate = mSAFConnect.GetUserOption(mUserID, DealT & "." & NewDealT, "DocDate", "Current", False)

        ' The dialog is shown only with a callback and without NoUI. Otherwise the option values
        ' read above are used unchanged, and DatDocDate keeps its default Date value.
        Params1 = mSAFConnect.Parent.newISAFParams
        ' The DocDate choices are "", Current, DeliveryDate and FromSourceDoc. "" means use the
        ' explicit DocDateValue, which defaults to today.
        If Not callBack Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
            ParamsValue(Params1, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
            ParamsValue(Params1, "DocDate", "DefaultValue") = DocDate
            ParamsValue(Params1, "DocDate", "Translate") = True
            ParamsValue(Params1, "DocDate", "SelectOnly") = True
            ParamsValue(Params1, "DocDateValue") = Today
            ParamsValue(Params1, "DocDateValue", "DateFormat") = True
            ParamsValue(Params1, "DocDateValue", "DefaultValue") = Today
            ParamsValue(Params1, "SourceDocNo") = New Object() {"Current", "FromSourceDoc"}
            ParamsValue(Params1, "SourceDocNo", "DefaultValue") = SourceDocNo
            ParamsValue(Params1, "SourceDocNo", "Translate") = True
            ' Cancelling sets result to "", so err_handler only completes the progress bar and
            ' shows no error.
            If callBack.InputBox(1001, Params1, SAFMsgBoxStyle.saflOkCancel) Then
                ' Upper-casing matches the literals tested further down, such as "DELIVERYDATE"
                ' and "FROMSOURCEDOC". Option Compare Text would also match other cases.
                DocDate = UCase(ParamsValue(Params1, "DocDate"))
                ' DatDocDate is set only when the dialog returns a real date. Otherwise it stays
                ' the default Date value, which the date step below treats as absent.
                If IsDate(ParamsValue(Params1, "DocDateValue")) Then
                    DatDocDate = CDate(ParamsValue(Params1, "DocDateValue"))
                End If
                ' Only "FROMSOURCEDOC" keeps the existing numbers. Any other choice clears them
                ' later.
                SourceDocNo = UCase(ParamsValue(Params1, "SourceDocNo"))
            Else
                result = ""
                GoTo err_handler
            End If
        End If

        ' Both must be configured for the transition. For example, a transition with type 4 and
        ' series 0 stops with the translated series-missing message before any document is
        ' touched.
        GrDocType = CInt(mSAFConnect.GetUserOption(mUserID, DealT & "." & NewDealT, "GRDocType", 0, False))
        GRDocSeries = CInt(mSAFConnect.GetUserOption(mUserID, DealT & "." & NewDealT, "GRDocSeries", 0, False))
        If GrDocType = 0 Then
            result = mSAFConnect.Parent.Translate(NewDealT, SAFLanguageEnum.saflgMTLocalized) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.saflgMTLocalized) & "!"
            GoTo err_handler
        ElseIf GRDocSeries = 0 Then
            result = mSAFConnect.Parent.Translate("tTargetName", SAFLanguageEnum.saflgMTLocalized) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.saflgMTLocalized) & "!"
            GoTo err_handler
        End If

        DeficientArticles = ""
        SQL = ""
        RecSetOld = Nothing

        ' This builds the same article-type filter as AfterUpdate. An empty filter skips only the
        ' quantity check, not the lot check.
        CheckStockReserve = mSAFConnect.GetUserOption(mUserID, "SDConsignmD", "CheckStockReserve", 0, False)
        CheckProductionBalance = mSAFConnect.GetUserOption(mUserID, "SDConsignmD", "CheckProductionBalance", 0, False)

        If CheckStockReserve And CheckProductionBalance Then
            SQL = " AND R.ArticleType<>N'S'"
        ElseIf CheckStockReserve Then
            SQL = " AND R.ArticleType=N'G'"
        ElseIf CheckProductionBalance Then
            SQL = " AND R.ArticleType=N'P'"
        End If

        stockReserves = ""

        ' Each ID entry is processed on its own. Every skip jumps to the label at the loop's end,
        ' so progress is counted for all entries, including ID 0.
        For Each IDParams In SAFServFunctions.ParamsObject(Params, "ID")
            currentId = SAFServFunctions.ParamsValue(IDParams, "")

            ' A zero ID is passed over without counting as a failure.
            If Not currentId = 0 Then
                ' The document is reloaded as this type, filtered on both its ID and the expected
                ' state, and the update later goes through this object.
                mRecSet = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, , "(ID=" & CStr(currentId) & " AND DealState=N'" & DealState & "')", , SAFRecordSetType.saftStatic)
                If Not mRecSet Is Nothing Then
                    With mRecSet
                        ' No match means the document is missing or in a different state. It is
                        ' skipped without setting NotChanged, so it does not affect the summary
                        ' message.
                        If .EOF Then
                            GoTo NextRecord_Err_NoPreReserv
                        End If

                        ' Certified documents are skipped the same silent way.
                        If .Field("ISCertified") Then
                            GoTo NextRecord_Err_NoPreReserv
                        End If

                        ' The quantity and lot checks run only for transitions into or out of "P".
                        ' A change from "R" to "" skips them.
                        If DealState = "P" Or NewDealState = "P" Then
                            ' Without an article-type filter only the lot check below runs.
                            If SQL <> "" Then
                                ' Per article and store, quantities with non-zero sums are flagged
                                ' Income 1 for the receiving side and 0 for the sending side. The
                                ' adjustment below picks its sign from that flag.
                                RecSetD1 = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 1 AS Income" & vbCrLf & "FROM DDStoreDRow R, DRStore S" & vbCrLf & "WHERE S.ID=R.IDReceiverStore AND R.IDDoc=" & CStr(currentId) & SQL & vbCrLf & "GROUP BY R.IDGRArticle, S.ID" & vbCrLf & "HAVING SUM(R.BaseQuantity)<>0" & vbCrLf & "UNION SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 0 AS Income" & vbCrLf & "FROM DDStoreDRow R, DRStore S" & vbCrLf & "WHERE S.ID=R.IDSenderStore AND R.IDDoc=" & CStr(currentId) & SQL & vbCrLf & "GROUP BY R.IDGRArticle, S.ID" & vbCrLf & "HAVING SUM(R.BaseQuantity)<>0",,,, SAFRecordSetType.saftStatic)
                                Do While Not RecSetD1.EOF
                                    ' For receiving rows Q is added, or subtracted when moving to
                                    ' "P". For sending rows Q is subtracted when moving to "", and
                                    ' added otherwise. For example, moving to "P" with a balance
                                    ' of 3 and receiving Q of 5 gives 3 - 5 = -2, so the document
                                    ' fails.
                                    If CDec(SAFServFunctions.Round(SAFServFunctions.CountStockBalance(mSAFConnect, RecSetD1.Field("IDGRArticle"), RecSetD1.Field("StoreID")) + If(CInt(RecSetD1.Field("Income")) = 1, If(NewDealState <> "P", CDec(RecSetD1.Field("Q")), -CDec(RecSetD1.Field("Q"))), If(NewDealState = "", -CDec(RecSetD1.Field("Q")), CDec(RecSetD1.Field("Q")))))) < 0 Then
                                        ' One failure is enough to mark the whole run as not fully
                                        ' changed.
                                        NotChanged = True

                                        ' With exactly one ID the same query is rerun with codes,
                                        ' so the message can list every failing article and store,
                                        ' not just the first. With several IDs only the flag is
                                        ' set.
                                        If SAFServFunctions.ParamsCount(Params, "ID") = 1 Then
                                            RecSetD1 = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 1 AS Income, A.Code AS ArticleCode, S.Code AS StoreCode" & vbCrLf & "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf & "WHERE S.ID=R.IDReceiverStore AND R.IDGRArticle=A.ID AND R.IDDoc=" & CStr(currentId) & SQL & vbCrLf & "GROUP BY R.IDGRArticle, S.ID, A.Code, S.Code" & vbCrLf & "HAVING SUM(R.BaseQuantity)<>0" & vbCrLf & "UNION SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 0 AS Income, A.Code AS ArticleCode, S.Code AS StoreCode" & vbCrLf & "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf & "WHERE S.ID=R.IDSenderStore AND R.IDGRArticle=A.ID AND R.IDDoc=" & CStr(currentId) & SQL & vbCrLf & "GROUP BY R.IDGRArticle, S.ID, A.Code, S.Code" & vbCrLf & "HAVING SUM(R.BaseQuantity)<>0",,,, SAFRecordSetType.saftStatic)
                                            Do While Not RecSetD1.EOF
                                                ' This is the same balance-plus-adjustment rule as
                                                ' the first pass, applied to every row so all
                                                ' shortfalls are collected.
                                                If CDec(SAFServFunctions.Round(SAFServFunctions.CountStockBalance(mSAFConnect, CInt(RecSetD1.Field("IDGRArticle")), CInt(RecSetD1.Field("StoreID"))) + If(CInt(RecSetD1.Field("Income")) = 1, If(NewDealState <> "P", CDec(RecSetD1.Field("Q")), -CDec(RecSetD1.Field("Q"))), If(NewDealState = "", -CDec(RecSetD1.Field("Q")), CDec(RecSetD1.Field("Q")))))) < 0 Then
                                                    DeficientArticles = DeficientArticles & vbCrLf & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.saflgMTLocalized) & ": " & RecSetD1.Field("ArticleCode") & "; " & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.saflgMTLocalized) & ": " & RecSetD1.Field("StoreCode")
                                                End If
                                                RecSetD1.NextRec()
                                            Loop
                                        End If
                                        ' The recordset is released before skipping, because the
                                        ' jump bypasses the release after the loop.
                                        RecSetD1 = Nothing

                                        GoTo NextRecord_Err_NoPreReserv

                                    End If
                                    RecSetD1.NextRec()
                                Loop
                                RecSetD1 = Nothing
                            End If

                            'Nova proverka za nalichnost po partidi
                            If Not CInt(mSAFConnect.GetUserOption(mUserID, "SDConsignmD", "CheckLotReserve", 1, False)) = 0 And CInt(mSAFConnect.GetUserOption(mUserID, "DRStore", "StockReservePreReservation", -1, False)) = 0 Then
                                ' On Microsoft SQL Server a single query does the check. Elsewhere
                                ' the reserve IDs are collected first, and a longer query with
                                ' nested parenthesised joins is used.
                                If (mSAFConnect.DBType = DBTypeEnum.saftMSQL) Then
                                    LotSQL = "SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " & vbCrLf & _
                                        "FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle " & vbCrLf & _
                                        "	INNER JOIN DRStore S ON R.IDReceiverStore = S.ID " & vbCrLf & _
                                        "	INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q " & vbCrLf & _
                                        "			FROM DRStockReserveRel " & vbCrLf & _
                                        "			GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow " & vbCrLf & _
                                        "	INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID " & vbCrLf & _
                                        "	LEFT JOIN DCurDRStockReserve C ON (DR.ID = C.IDDRStockReserve AND C.IDDRStore = R.IDReceiverStore) " & vbCrLf & _
                                        "WHERE R.IDDoc = " & CStr(currentId) & vbCrLf & _
                                        "GROUP BY DR.SerialNo, S.Code, A.Code " & vbCrLf & _
                                        "HAVING IsNull(Sum(C.Quantity + C.RQuantity), 0) " & If(DealState = "P", "+", "-") & " IsNull(Sum(Rel.Q), 0) < 0 " & vbCrLf & _
                                        "UNION ALL SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " & vbCrLf & _
                                        "FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle " & vbCrLf & _
                                        "	INNER JOIN DRStore S ON R.IDSenderStore = S.ID " & vbCrLf & _
                                        "	INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q " & vbCrLf & _
                                        "			FROM DRStockReserveRel " & vbCrLf & _
                                        "			GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow " & vbCrLf & _
                                        "	INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID " & vbCrLf & _
                                        "	LEFT JOIN DCurDRStockReserve C ON (DR.ID = C.IDDRStockReserve AND C.IDDRStore = R.IDSenderStore) " & vbCrLf & _
                                        "WHERE R.IDDoc = " & CStr(currentId) & vbCrLf & _
                                        "GROUP BY DR.SerialNo, S.Code, A.Code " & vbCrLf & _
                                        "HAVING IsNull(Sum(C.Quantity + C.RQuantity), 0) " & _
                                        If(DealState = "P", "-", "+") & " IsNull(Sum(Rel.Q), 0) < 0 "
                                    ' Lines are returned per serial number, store and article.
                                    ' Each one's current reserve quantity (Quantity plus
                                    ' RQuantity, null as 0) is combined with the document's
                                    ' related quantity. Leaving "P" adds it on the receiving side
                                    ' and subtracts it on the sending side; otherwise the signs
                                    ' swap. For example, entering "P" with 2 in store and 3
                                    ' related on the receiving side gives -1, so it is listed.
                                    RecSetD1 = mSAFConnect.Parent.InitObject(LotSQL,,,, SAFRecordSetType.saftForwardOnly)
                                Else
                                    ' Collects the distinct reserves this document's rows relate
                                    ' to. Their IDs form the IN lists of the query below.
                                    RecSetD1 = mSAFConnect.Parent.InitObject("SELECT DISTINCT B.IDDRStockReserve " & vbCrLf & _
                                    "FROM DDStoreDRow A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow " & vbCrLf & _
                                    "WHERE A.IDDoc = " & CStr(currentId),,,,SAFRecordSetType.saftDynamic)

                                    ' With no reserves the empty recordset is kept, and the EOF
                                    ' test after this block sees no lot problem.
                                    If Not RecSetD1.EOF Then
                                        stockReserves = ""
                                        Do Until RecSetD1.EOF
                                            stockReserves = stockReserves & CStr(RecSetD1.Field("IDDRStockReserve")) & ","
                                            RecSetD1.NextRec()
                                        Loop
                                        ' Drops the trailing comma, so "12,40," becomes "12,40".
                                        ' This is reached only after at least one ID was appended,
                                        ' so the list is never empty.
                                        stockReserves = Left(stockReserves, Len(stockReserves) - 1)

                                        RecSetD1 = Nothing

                                        ' For each reserve and store, C nets the related
                                        ' quantities of rows not in state 'P': plus on receiving
                                        ' stores, minus on sending stores. This half keeps
                                        ' receiving-store lines where that net combined with this
                                        ' document's related quantity goes below zero. The sign
                                        ' rule is the same as in the other query.
                                        LotSQL = "SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " & vbCrLf & _
                                        "FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow) " & vbCrLf & _
                                        "	INNER JOIN GRArticle A ON A.ID = R.IDGRArticle) " & vbCrLf & _
                                        "	INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID) " & vbCrLf & _
                                        "	LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q " & vbCrLf & _
                                        "			FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ " & vbCrLf & _
                                        "					FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " & vbCrLf & _
                                        "					WHERE A.IDDRStockReserve IN (" & stockReserves & ") AND D.IDReceiverStore Is Not Null " & _
                                        " AND D.DealState <> 'P' " & vbCrLf & _
                                        "					GROUP BY A.IDDRStockReserve, D.IDReceiverStore " & vbCrLf & _
                                        "					UNION ALL SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ " & vbCrLf & _
                                        "					FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " & vbCrLf & _
                                        "					WHERE A.IDDRStockReserve IN (" & stockReserves & ") AND D.IDSenderStore Is Not Null AND D.DealState <> 'P' " & vbCrLf & _
                                        "					GROUP BY A.IDDRStockReserve, D.IDSenderStore) R " & vbCrLf & _
                                        "			GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve) " & vbCrLf & _
                                        "	LEFT JOIN DRStore S ON C.IDDRStore = S.ID) " & vbCrLf & _
                                        "WHERE DR.ID IN (" & stockReserves & ") AND C.IDDRStore = R.IDReceiverStore AND R.IDDoc = " & CStr(currentId) & vbCrLf & _
                                        "GROUP BY DR.SerialNo, S.Code, A.Code " & vbCrLf & _
                                        "HAVING Sum(C.Q) " & If(DealState = "P", "+", "-") & " Sum(Rel.Quantity) < 0 "

                                        ' The second half does the same for the sending store,
                                        ' with the opposite sign. UNION ALL keeps both halves'
                                        ' lines even when they repeat.
                                        LotSQL = LotSQL & _
                                        "UNION ALL SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " & vbCrLf & _
                                        "FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow) " & vbCrLf & _
                                        "	INNER JOIN GRArticle A ON A.ID = R.IDGRArticle) " & vbCrLf & _
                                        "	INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID) " & vbCrLf & _
                                        "	LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q " & vbCrLf & _
                                        "			FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ " & vbCrLf & _
                                        "					FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " & vbCrLf & _
                                        "					WHERE A.IDDRStockReserve IN (" & stockReserves & ") AND D.IDReceiverStore Is Not Null AND D.DealState <> 'P' " & vbCrLf & _
                                        "					GROUP BY A.IDDRStockReserve, D.IDReceiverStore " & vbCrLf & _
                                        "					UNION ALL SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ " & vbCrLf & _
                                        "					FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " & vbCrLf & _
                                        "					WHERE A.IDDRStockReserve IN (" & stockReserves & ") AND D.IDSenderStore Is Not Null AND D.DealState <> 'P' " & vbCrLf & _
                                        "					GROUP BY A.IDDRStockReserve, D.IDSenderStore) R " & vbCrLf & _
                                        "			GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve) " & vbCrLf & _
                                        "	LEFT JOIN DRStore S ON C.IDDRStore = S.ID) " & vbCrLf & _
                                        "WHERE DR.ID IN (" & stockReserves & ") AND C.IDDRStore = R.IDSenderStore AND R.IDDoc = " & CStr(currentId) & vbCrLf & _
                                        "GROUP BY DR.SerialNo, S.Code, A.Code " & vbCrLf & _
                                        "HAVING Sum(C.Q) " & _
                                        If(DealState = "P", "-", "+") & " Sum(Rel.Quantity) < 0"
                                        RecSetD1 = mSAFConnect.Parent.InitObject(LotSQL,,,, SAFRecordSetType.saftDynamic)
                                    End If
                                End If

                                ' Any returned line fails the document. Each line adds article,
                                ' serial and store to the message, whatever the number of IDs.
                                If Not RecSetD1.EOF Then
                                    NotChanged = True

                                    ' Lot lines are collected for every run, while quantity lines
                                    ' are collected only for single-ID runs.
                                    Do Until RecSetD1.EOF
                                        DeficientArticles = DeficientArticles & vbCrLf & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.saflgMTLocalized) & ": " & RecSetD1.Field("ArticleCode") & "; " & mSAFConnect.Parent.Translate("DRStockReserve", SAFLanguageEnum.saflgMTLocalized) & ": " & RecSetD1.Field("SerialNo") & "; " & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.saflgMTLocalized) & ": " & RecSetD1.Field("StoreCode")
                                        RecSetD1.NextRec()
                                    Loop
                                    RecSetD1 = Nothing

                                    GoTo NextRecord_Err_NoPreReserv
                                End If
                            End If
                        End If

                        ' When auditing is on for this type, the header is read before any field
                        ' changes, so the log can compare old and new values.
                        AuditChanges = CBool(mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", .SAFType, 0, 4))

                        If AuditChanges Then
                            ' Inner joins to GRDocType and GRDocSeries mean a header without
                            ' either gives no old snapshot row.
                            RecSetOld = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries" & vbCrLf & _
                            "FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType)" & vbCrLf & _
                            "	INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" & vbCrLf & _
                            "WHERE D.ID=" & CStr(currentId), , , ,SAFRecordSetType.saftDynamic)
                        End If

                        ' Unless numbers are kept from the source document, DocNo is set to 0 and
                        ' SourceDocNo is cleared before saving.
                        If SourceDocNo <> "FROMSOURCEDOC" Then
                            .Field("DocNo") = 0
                            .Field("SourceDocNo") = ""
                        End If

                        ' A change of series also sets DocNo to 0, even when FROMSOURCEDOC kept
                        ' the number above.
                        If CInt(.Field("IDGRDocSeries")) <> GRDocSeries Then
                            .Field("DocNo") = 0
                        End If

                        ' These branches choose the document date. "" with a dialog date after
                        ' 1900 uses that date. DELIVERYDATE copies DeliveryDate. FROMSOURCEDOC
                        ' keeps the dates. Anything else uses today. Without the dialog DatDocDate
                        ' is the default Date, so a "" option falls through to today. DealDate
                        ' always follows DocDate.
                        If DocDate = "" And DatDocDate > #1/1/1900# Then
                            .Field("DocDate") = DatDocDate
                            .Field("DealDate") = DatDocDate
                        ElseIf DocDate = "DELIVERYDATE" Then
                            .Field("DocDate") = .Field("DeliveryDate")
                            .Field("DealDate") = .Field("DocDate")
                        ElseIf DocDate <> "FROMSOURCEDOC" Then
                            .Field("DocDate") = Today
                            .Field("DealDate") = .Field("DocDate")
                        End If

                        ' Type, series and state are written last, and then the record is saved
                        ' through the reloaded object's Update.
                        .Field("IDGRDocType") = GrDocType
                        .Field("IDGRDocSeries") = GRDocSeries
                        .Field("DealState") = NewDealState
                        ' A failed save is cancelled and counted as not changed. The document's
                        ' rows are then left as they were, because the row updates below are
                        ' skipped.
                        If Not .Update() Then
                            .CancelUpdate()
                            NotChanged = True
                            GoTo NextRecord_Err_NoPreReserv
                        End If

                        ' On Microsoft SQL Server the rows take the new state. Leaving "P" also
                        ' zeroes Cost on every row whose ArticleType is not 'P'. sqlSilentExec is
                        ' added to both statements.
                        If (mSAFConnect.DBType = DBTypeEnum.saftMSQL) Then
                            ' Rows are matched by IDDoc, the same link AfterUpdate sets.
                            If DealState = "P" Then
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=case when ArticleType=N'P' then Cost else 0 end, DealState=N'" & NewDealState & "'" & vbCrLf & _
                                "WHERE IDDoc=" & CStr(currentId), SQLExecuteEnum.sqlexeCommand + SQLExecuteEnum.sqlSilentExec)
                            Else
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set DealState=N'" & NewDealState & "'" & vbCrLf & _
                                "WHERE IDDoc=" & CStr(currentId), SQLExecuteEnum.sqlexeCommand + SQLExecuteEnum.sqlSilentExec)
                            End If
                        Else
                            ' On other databases only the Cost reset runs, and it zeroes Cost on
                            ' every row of the document.
                            If DealState = "P" Then
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0 WHERE IDDoc=" & CStr(currentId))
                            End If
                        End If


                        ' Returning to "" runs AfterUpdate with its own params, so a
                        ' DealStateChanged flag left there by that call can be read back.
                        If NewDealState = "" Then
                            AfterParams = mSAFConnect.Parent.NewISAFParams

                            ' The flag in these params counts as a failure even though the save
                            ' succeeded.
                            ParamsValue(AfterParams, "ID", 1) = currentId
                            mRecSet.Execute("AfterUpdate", AfterParams)

                            ' The state check inside AfterUpdate can move a document back to "P";
                            ' a DealStateChanged flag of True marks the document as not changed.
                            If CBool(ParamsValue(AfterParams, "DealStateChanged")) Then
                                NotChanged = True
                            End If

                            AfterParams = Nothing
                        Else
                            ' Execute builds the params itself from currentId here, because none
                            ' are passed.
                            mRecSet.Execute("AfterUpdate", , currentId)
                        End If

                        ' The header is read again after the save and AfterUpdate, and compared
                        ' field by field with the snapshot taken before the changes.
                        If AuditChanges Then
                            RecSet = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries" & vbCrLf & _
                                                                   "FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType)" & vbCrLf & _
                                                                   "	INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" & vbCrLf & _
                                                                   "WHERE D.ID=" & CStr(currentId),,,, SAFRecordSetType.saftDynamic)
                            With RecSet
                                If Not .EOF Then
									' The log text always names the state change, for example
									' DDProduction deal state changed: "" -> "P". It then adds one
									' line for each of DocNo, SourceDocNo, both dates, type code
									' and series code that differs. The document date is also
									' passed as an OLE Automation day number truncated to an
									' integer.
									mSAFConnect.WriteLog(LogActionEnum.saflgaChangeDoc, ISAFObject_SAFType, currentId, ISAFObject_SAFType & " deal state changed: """ & RecSetOld.Field("DealState") & """ -> """ & .Field("DealState") & """" & vbCrLf & If(CStr(RecSetOld.Field("DocNo")) <> CStr(.Field("DocNo")), "DOCNO: " & CStr(RecSetOld.Field("DocNo")) & " -> " & CStr(.Field("DocNo")) & vbCrLf, "") & If(CStr(RecSetOld.Field("SourceDocNo")) <> CStr(.Field("SourceDocNo")), "SOURCEDOCNO: " & CStr(RecSetOld.Field("SourceDocNo")) & " -> " & CStr(.Field("SourceDocNo")) & vbCrLf, "") & If(CDate(RecSetOld.Field("DocDate")) <> CDate(.Field("DocDate")), "DOCDATE: " & CStr(RecSetOld.Field("DocDate")) & " -> " & CStr(.Field("DocDate")) & vbCrLf, "") & If(CDate(RecSetOld.Field("DealDate")) <> CDate(.Field("DealDate")), "DEALDATE: " & CStr(RecSetOld.Field("DealDate")) & " -> " & CStr(.Field("DealDate")) & vbCrLf, "") & If(CStr(RecSetOld.Field("DocType")) <> CStr(.Field("DocType")), "GRDOCTYPE.Code: " & CStr(RecSetOld.Field("DocType")) & " -> " & CStr(.Field("DocType")) & vbCrLf, "") & If(CStr(RecSetOld.Field("DocSeries")) <> CStr(.Field("DocSeries")), "GRDOCSERIES.Code: " & CStr(RecSetOld.Field("DocSeries")) & " -> " & CStr(.Field("DocSeries")) & vbCrLf, ""), .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate()))
                                End If
                            End With
                            RecSet = Nothing

                            RecSetOld = Nothing

                        End If
                    End With
                End If
            End If

' Every processed ID arrives here, skipped or not. Each arrival counts one item toward the
' progress bar.
NextRecord_Err_NoPreReserv:
            p = p + 1

            ' With 0 as the step size, every item advances the bar. With a step of 10 (100 IDs),
            ' the bar advances at items 1, 11, 21 and so on up to 91, which is ten steps plus the
            ' final one.
            If p > progressMax Then
                If Not callBack Is Nothing Then
                    callBack.Notify(1001, enuSAFNotifies.saflNotifyProgress)
                End If
                progressMax = progressMax + progressMaxValue
            End If

        Next IDParams

		
		' ReturnID is always the first listed ID, whether or not that document changed.
		ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", 1)
		' A single ID gets a specific message: the shortfall list when there is one, otherwise the
		' single-document failure text. Several IDs get the generic text. No failure leaves result
		' empty.
		If NotChanged Then
			If SAFServFunctions.ParamsCount(Params, "ID") = 1 Then
				If DeficientArticles = "" Then
					result = mSAFConnect.Parent.Translate("Err_ChangeDealState1", SAFLanguageEnum.saflgMTLocalized)
				Else
					result = mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.saflgMTLocalized) & vbCrLf & DeficientArticles
				End If
			Else
				result = mSAFConnect.Parent.Translate("Err_ChangeDealState", SAFLanguageEnum.saflgMTLocalized)
			End If
		Else
			result = ""
		End If
		
' Reached by falling through after the loop, by every GoTo, and by runtime errors.
err_handler: 
		' Errors are ignored from here, so cleanup and notifications always run to the end.
		On Error Resume Next
		If Not callBack Is Nothing Then
            callBack.Notify(1001, enuSAFNotifies.saflNotifyProgress)

            ' An empty result closes the progress bar as complete. Any text is shown as a warning
            ' box instead.
            If result = "" Then
				callBack.Notify(1001, enuSAFNotifies.saflNotifyComplete)
			Else
                callBack.MsgBox(1001, result, SAFMsgBoxStyle.saflExclamation)
            End If
        End If
        Params1 = Nothing
        RecSetT = Nothing
        mRecSet = Nothing

    End Function
	
	''' <summary>
	''' Command entry point. When no params are given, a new set is created, and ID(1) is filled
	''' only for a nonzero pID, since CBool(0) is False. Three command names run this class's
	''' methods; every other name goes to mData with the same params.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		
		' params is ByRef, so the new set replaces a Nothing variable that the caller passed by
		' name.
		If params Is Nothing Then
			params = mSAFConnect.Parent.NewISAFParams
			If CBool(pID) Then
				ParamsValue(params, "ID", 1) = pID
			End If
		End If
		
		
		' Option Compare Text makes this match case-insensitive, so "changedealstate" reaches
		' ChangeDealState.
		Select Case name
			Case "AfterUpdate"
				ISAFObject_Execute = AfterUpdate(params)
				
			Case "ChangeDealState"
				ISAFObject_Execute = ChangeDealState(params)
				
			Case "UpdateTableStruc"
				ISAFObject_Execute = UpdateTableStruc(params)
				
			' Commands such as DocUpdate and Delete variants that this class does not handle keep
			' mData's behaviour.
			Case Else
				ISAFObject_Execute = mData.Execute(name, params)
		End Select
	End Function
	
	''' <summary>
	''' Rebuilds mData's schema. It clears the field list, then adds plain fields and link fields.
	''' Each link field (saftClass) names a LinkObject and a LinkQuery with a &lt;?&gt; marker, and
	''' its LinkProperty pairs a column of the linked object (Name) with a field of this record
	''' (Value). It finally sets the reference-document query and the base query.
	''' </summary>
	Private Sub InitFields()

        Dim f As ISAFField

        ' Clearing first means a repeated call rebuilds the list instead of adding duplicate
        ' fields.
        With mData.Fields
            .Clear()

            ' The record key. It is system-managed and not editable, and the link fields whose
            ' LinkProperty Value is "ID" use it.
            f = .newField
            With f
                .Name = "ID"
                .FType = SAFDataType.saftInteger

                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)
	
            ' saifNoDSDesign is set on most plain fields below. The attribute is kept per field,
            ' so copying a field block must keep its attribute lines.
            f = .newField
            With f
                .Name = "USEPACKAGE"
                .FType = SAFDataType.saftString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "FILESOURCE"
                .FType = SAFDataType.saftString
                .Size = 512
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
            End With
            .Add(f)

            ' Declared not empty, which is why Update writes a single space into it for new
            ' records.
            f = .newField
            With f
                .Name = "DESCRIPTION2"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safoNotEmpty) = True
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
            End With
            .Add(f)

            ' SYS_FLAGS and TS, like ID, are system fields that cannot be edited.
            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saftSmallInt

                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TS"
                .FType = SAFDataType.saftTime

                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Money totals come in three variants with the suffixes "", BASE and REF, here and for
            ' taxes and approximation differences below.
            f = .newField
            With f
                .Name = "TOTALAMOUNT"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Indexed and not empty. ChangeDealState clears it unless the number is kept from the
            ' source document.
            f = .newField
            With f
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safoNotEmpty) = True
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            ' The REXCHANGERATE fields are not editable, unlike EXCHANGERATE and EXCHANGERATEREF
            ' further down.
            f = .newField
            With f
                .Name = "REXCHANGERATEREF"
                .FType = SAFDataType.saftFloat

                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "REXCHANGERATE"
                .FType = SAFDataType.saftFloat

                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' REFERENCENO is limited to 20 characters and is indexed.
            f = .newField
            With f
                .Name = "REFERENCENO"
                .FType = SAFDataType.saftString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "PROMPTDATE"
                .FType = SAFDataType.saftTime
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.saftDecimal
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' A group of Boolean flags, all system fields hidden from data-source design.
            f = .newField
            With f
                .Name = "ISCHANGED"
                .FType = SAFDataType.saftBoolean
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Marked not saveable, yet OnDelete, Update and ChangeDealState all read it to block
            ' changes to certified documents.
            f = .newField
            With f
                .Name = "ISCERTIFIED"
                .Attributes(ISAFFieldAttributeEnum.safoNotSaveable) = True
                .FType = SAFDataType.saftBoolean
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "ISAPPROXIMATED"
                .FType = SAFDataType.saftBoolean
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GROSS_NET"
                .FType = SAFDataType.saftBoolean
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXTERNALID"
                .FType = SAFDataType.saftString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safoNotEmpty) = True
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXPLANATION"
                .FType = SAFDataType.saftMemo
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXCHANGERATEREF"
                .FType = SAFDataType.saftFloat
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXCHANGERATE"
                .FType = SAFDataType.saftFloat
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' DOCSTATE and DEALSTATE each hold one character. The deal-state code refers only to
            ' DEALSTATE.
            f = .newField
            With f
                .Name = "DOCSTATE"
                .FType = SAFDataType.saftString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' ChangeDealState writes 0 here when it resets the number.
            f = .newField
            With f
                .Name = "DOCNO"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Holds the 12-character "DDProduction" set by OnAddNew and by UpdateTableStruc within
            ' its 20-character size. It is indexed for the reference-document filter.
            f = .newField
            With f
                .Name = "DOCNAME"
                .FType = SAFDataType.saftString
                .Size = 20

                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            ' Not editable through the field list. Update fills it with a new GUID string when it
            ' is null or empty.
            f = .newField
            With f
                .Name = "DOCGUID"
                .FType = SAFDataType.saftGUID
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DOCDATE"
                .FType = SAFDataType.saftTime
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DESCRIPTION"
                .FType = SAFDataType.saftMemo

                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True

                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Holds "", "P" or "R", the states ChangeDealState accepts.
            f = .newField
            With f
                .Name = "DEALSTATE"
                .FType = SAFDataType.saftString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DEALDATE"
                .FType = SAFDataType.saftTime
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            ' Defaults to "N" for new records.
            f = .newField
            With f
                .Name = "BOOKSTATE"
                .FType = SAFDataType.saftString
                .Size = 2
                .DefaultValue = "N"
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "APPROXDIFFERENCE"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "APPROXDIFFERENCEBASE"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "APPROXDIFFERENCEREF"
                .FType = SAFDataType.saftMoney
                .Attributes(ISAFFieldAttributeEnum.saifNoDSDesign) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Indexed, matching the I_DDProduction_IDPDORDER index that the personalization query
            ' attribute describes.
            f = .newField
            With f
                .Name = "IDPDORDER"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            ' These integer links are not editable and not null. Each pairs with a read-only link
            ' field further down.
            f = .newField
            With f
                .Name = "IDSENDERSTORE"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
            End With
            .Add(f)

            ' Unique index, and the key behind the GDOCUMENT link. The personalization attribute
            ' also names it as the clustered and primary key.
            f = .newField
            With f
                .Name = "IDREF"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .IndexType = IndexTypeEnum.saixUnique
            End With
            .Add(f)

            ' One-to-one, cascade-deleting, recursive link to the GDOCUMENT row whose ID equals
            ' this record's IDREF.
            f = .newField
            With f
                .Name = "GDOCUMENT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoLinkField) = True
                .LinkAttributes = LinkAttributeEnum.saflkOneToOne Or LinkAttributeEnum.saflkDeleteCascade Or LinkAttributeEnum.saflkRecursive

                .LinkQuery = "ID=<?>"
                .LinkObject = "GDOCUMENT"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREF"
                End With

            End With
            .Add(f)

            ' Read-only link to the PDORDER whose IDREF equals this record's IDPDORDER. Unlike
            ' most links it matches on IDREF rather than ID.
            f = .newField
            With f
                .Name = "PDORDER"
                .FType = SAFDataType.saftClass

                .LinkObject = "PDORDER"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly

                .LinkQuery = "IDREF=<?>"

                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDPDORDER"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SENDERSTORE"
                .FType = SAFDataType.saftClass

                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly

                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSENDERSTORE"
                End With
            End With
            .Add(f)

            ' From here the ID fields are system fields as well as not editable and not null.
            f = .newField
            With f
                .Name = "IDPARTNERBACC"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDOWNERBACC"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' Five A and five B register keys, each with a matching read-only link field below.
            f = .newField
            With f
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDDRSTORE"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRTAX"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDSAFUSER"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDOWNER"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDPARTNER"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDWORKER"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDSAFFILE"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.saftInteger
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .IndexType = IndexTypeEnum.saixIndex
            End With
            .Add(f)

            ' Set to "DDMovement" by OnAddNew. The reference-document query relies on that value
            ' together with DocName.
            f = .newField
            With f
                .Name = "REFTYPE"
                .FType = SAFDataType.saftString
                .Size = 30
                .Attributes(ISAFFieldAttributeEnum.safoNotForEdit) = True
                .Attributes(ISAFFieldAttributeEnum.safoNotNull) = True
                .IndexType = IndexTypeEnum.saixIndex
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
            End With
            .Add(f)

            ' One-to-many links keyed on this record's ID without cascade, such as this one, leave
            ' the linked rows in place when the document is deleted.
            f = .newField
            With f
                .Name = "SOURCEDOCVDVROW"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany

                .LinkQuery = "IDSOURCEDOC=<?>"

                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            ' Read-only lookup links, each resolving one ID field of this record against the
            ' target's ID.
            f = .newField
            With f
                .Name = "PARTNERBACC"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNERBACC"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "OWNERBACC"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNERBACC"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRDOCSERIES"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCSERIES"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCTYPE"
                End With
            End With
            .Add(f)

            ' Comments, document relations in both directions and tax rows are one-to-many and
            ' cascade-deleted with the document.
            f = .newField
            With f
                .Name = "GRCOMMENT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRCOMMENT"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany Or LinkAttributeEnum.saflkDeleteCascade
                .LinkQuery = "IDGDOCUMENT=<?>"

                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "PREVDOCREL"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany Or LinkAttributeEnum.saflkDeleteCascade
                .LinkQuery = "IDPREVDOC=<?>"

                With .LinkProperty
                    .Name = "IDPREVDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "NEXTDOCREL"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany Or LinkAttributeEnum.saflkDeleteCascade
                .LinkQuery = "IDNEXTDOC=<?>"

                With .LinkProperty
                    .Name = "IDNEXTDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GDTAX"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GDTAX"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany Or LinkAttributeEnum.saflkDeleteCascade
                .LinkQuery = "IDGDOCUMENT=<?>"

                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            ' The journal entry is one-to-one and cascade-deleted. It is matched on the target's
            ' IDDOC.
            f = .newField
            With f
                .Name = "JOURNALENTRY"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "BBOOKING"
                .LinkAttributes = LinkAttributeEnum.saflkOneToOne Or LinkAttributeEnum.saflkDeleteCascade

                .LinkQuery = "IDDOC=<?>"

                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GAREGISTER1"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GAREGISTER2"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GAREGISTER3"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GAREGISTER4"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GAREGISTER5"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GBREGISTER1"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GBREGISTER2"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GBREGISTER3"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GBREGISTER4"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GBREGISTER5"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DRSTORE"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRPROJECT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRTAX"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRCURRENCY"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SAFUSER"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "OWNER"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNER"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "PARTNER"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNER"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GRCOMPANY"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "WORKER"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(f)

            ' Booking orders are linked one-to-many without cascade.
            f = .newField
            With f
                .Name = "BDBOOKINGORDER"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "BDBOOKINGO"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany

                .LinkQuery = "IDSOURCEDOC=<?>"

                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            ' The BTBOOKING entries are cascade-deleted, unlike the booking orders above.
            f = .newField
            With f
                .Name = "TJOURNALENTRY"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "BTBOOKING"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany Or LinkAttributeEnum.saflkDeleteCascade
                .LinkQuery = "IDDOC=<?>"

                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SOURCEDOCSAFBT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany
                .LinkQuery = "IDSOURCEDOC=<?>"

                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SAFBTRANSACTION"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany
                .LinkQuery = "IDGDOCUMENT=<?>"

                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "GDCONTRACT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(f)

            ' Rows created under this document, matched on IDGDOCUMENT, are cascade-deleted.
            ' AfterUpdate copies this link into IDDoc, which DOCDDSDROW uses.
            f = .newField
            With f
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany Or LinkAttributeEnum.saflkDeleteCascade Or LinkAttributeEnum.saflkRecursive
                .LinkQuery = "IDGDOCUMENT=<?>"

                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            ' Rows attached through IDDoc. This is the link that OnDelete, AfterUpdate and
            ' ChangeDealState query. It has no cascade, so Delete removes the stock reserves of
            ' these rows explicitly.
            f = .newField
            With f
                .Name = "DOCDDSDROW"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany
                .LinkQuery = "IDDOC=<?>"

                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            ' SAFFILE is a read-only lookup. Notes and drafts below are one-to-many without
            ' cascade.
            f = .newField
            With f
                .Name = "SAFFILE"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SAFNOTEROW"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "SAFNOTEROW"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany

                .LinkQuery = "IDGDOCUMENT=<?>"

                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            ' Drafts are linked twice, once through IDCREATEDDOC1 and once through IDCREATEDDOC2.
            f = .newField
            With f
                .Name = "DOC1DRAFT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany
                .LinkQuery = "IDCREATEDDOC1=<?>"

                With .LinkProperty
                    .Name = "IDCREATEDDOC1"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DOC2DRAFT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.saflkOneToMany
                .LinkQuery = "IDCREATEDDOC2=<?>"

                With .LinkProperty
                    .Name = "IDCREATEDDOC2"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "BRACCOUNT"
                .FType = SAFDataType.saftClass
                .Attributes(ISAFFieldAttributeEnum.safoSystem) = True
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.saflkReadOnly
                .LinkQuery = "ID=<?>"

                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(f)

        End With

        ' Reference documents are the DDMovement records with DocName 'DDProduction', the value
        ' OnAddNew and UpdateTableStruc give them.
        mData.Attributes(ISAFObjectAttributeEnum.safoajRefDoc) = "SELECT * FROM DDMovement WHERE DocName='DDProduction'"
        ' The base query reads DDPRODUCTION. Filter and Order set through this object apply to
        ' mData's query.
        mData.Query = "SELECT * FROM DDPRODUCTION"

    End Sub
	
	''' <summary>
	''' Always "DDProduction". ChangeDealState and AfterUpdate use it for option sections, state
	''' keys such as "DDProductionP", object loading and log entries.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "DDProduction"
		End Get
	End Property
	
	''' <summary>
	''' Initialisation is entirely mData's.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init
	End Function
	
	''' <summary>
	''' The new record's DocName and REFTYPE are stamped even when mData.AddNew returns False.
	''' </summary>
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		
		ISAFObject_AddNew = mData.AddNew
        ' Runs after AddNew, so the stamped values land on the record just added.
        OnAddNew()

    End Function
	
	''' <summary>
	''' Also called by Update when DocUpdate fails.
	''' </summary>
	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	
    ''' <summary>
    ''' Navigation, counting, requery, find and row fetching all act on mData's records unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function
	
	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function
	
	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function
	
	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec
	End Function
	
	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property
	
	''' <summary>
	''' The three flags pass straight through; this class adds no requery logic.
	''' </summary>
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saxFindFirstBased) As Boolean Implements ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function
	
	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property
	
    ''' <summary>
    ''' Reads forward unchanged. Writes are split three ways. Non-string objects are assigned as
    ''' references. A dotted name writes into a linked object. Anything else is a plain value
    ''' assignment through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
			Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' This mirrors the COM difference between assigning an object (Set) and a value (Let).
            ' Strings are values even though they are references in .NET.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            Else
                ' Splits at the first dot. For example, "GRDOCTYPE.Code" writes Code on the object
                ' held in the GRDOCTYPE field, and "A.B.C" passes "B.C" on to A's object. The
                ' linked-field-changed attribute is set before the write.
                If InStr(1, pIndex, ".") > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.safoaLinkedFieldChanged, True)
                    Dim dotPos As Integer = InStr(1, pIndex, ".")
                    Dim linkedObject As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                    linkedObject.Field(Mid(pIndex, dotPos + 1)) = Value
                Else
                    ' Undotted value assignments go through let_Field, the same call Update uses
                    ' for DESCRIPTION2 and DOCGUID.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property
	
	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property
	
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
		End Set
	End Property
	
    ''' <summary>
    ''' Six attributes are answered here. All others, and all writes, go to mData, with the same
    ''' reference-versus-value split as Field.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes an index I_DDProduction_IDPDORDER on field IDPDORDER, and names IDREF
                ' as both the clustered and the primary key.
                Case ISAFObjectAttributeEnum.safoajPersonalizationDefaultQuery
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "I_DDProduction_IDPDORDER", "Field_1") = "IDPDORDER"
                    ParamsValue(params, "Clustered") = "IDREF"
                    ParamsValue(params, "Primary") = "IDREF"
                    Return params

                Case ISAFObjectAttributeEnum.saoaAuditColumns
                    ' Each entry gives a table, a column that refers to this document, and a flag.
                    ' The flag is True only for VDVoucherRow, BDBookingO and DOPosition. A table
                    ' can appear more than once with different columns.
                    Dim columns(,) As Object = New Object(,) { _
                    {"VDVoucherRow", "IDSOURCEDOC", True}, _
                    {"GRComment", "IDGDOCUMENT", False}, _
                    {"GDocRel", "IDPREVDOC", False}, _
                    {"GDocRel", "IDNEXTDOC", False}, _
                    {"GDTax", "IDGDOCUMENT", False}, _
                    {"BBooking", "IDDOC", False}, _
                    {"BDBookingO", "IDSOURCEDOC", True}, _
                    {"BTBooking", "IDDOC", False}, _
                    {"BPBookingRow", "IDDOC", False}, _
                    {"BPDaybookRow", "IDGDOCUMENT", False}, _
                    {"VPBalanceVoucher", "IDGDOCUMENT", False}, _
                    {"VPBalanceDoc", "IDGDOCUMENT", False}, _
                    {"VPIBalanceRow", "IDGDOCUMENT", False}, _
                    {"VPIBalanceDoc", "IDGDOCUMENT", False}, _
                    {"VPIBalanceDoc", "IDSOURCEDOC", False}, _
                    {"VPIBalanceDoc", "IDSDINVOICE", False}, _
                    {"VPIMadeOutVoucher", "IDGDOCUMENT", False}, _
                    {"VPIMadeOutDoc", "IDGDOCUMENT", False}, _
                    {"VPIMadeOutPenalty", "IDGDOCUMENT", False}, _
                    {"VPFlowRow", "IDGDOCUMENT", False}, _
                    {"VPFlowDoc", "IDGDOCUMENT", False}, _
                    {"VPSettlVoucher", "IDGDOCUMENT", False}, _
                    {"VPSettlDoc", "IDGDOCUMENT", False}, _
                    {"SAFBTransaction", "IDSOURCEDOC", False}, _
                    {"SAFBTransaction", "IDGDOCUMENT", False}, _
                    {"VPTelebankRow", "IDGDOCUMENT", False}, _
                    {"DOPosition", "IDGDOCUMENT", True}, _
                    {"DDStoreDRow", "IDGDOCUMENT", False}, _
                    {"DDStoreDRow", "IDDOC", False}, _
                    {"SAFNoteRow", "IDGDOCUMENT", False}, _
                    {"SAFNote", "IDGDOCUMENT", False}, _
                    {"GDDraft", "IDCREATEDDOC1", False}, _
                    {"GDDraft", "IDCREATEDDOC2", False}, _
                    {"BPGLedgerRow", "IDGDOCUMENT", False}, _
                    {"VPIKMDInf", "IDGDOCUMENT", False}}
                    Return columns

                ' Returns the text IsValid stored, not mData's own error text.
                Case ISAFObjectAttributeEnum.safoaErrorInfoText
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.saoaReadOnly
                    Return False

                Case ISAFObjectAttributeEnum.saoaWriteOnFetch
                    Return False

                ' A fixed mask value returned without consulting mData.
                Case ISAFObjectAttributeEnum.saoaObjectSaveMask
                    Return 3065
            End Select

            ' Reached for every index not handled above.
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Non-string objects are stored by reference; other values go through let_Attributes.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
		End Set
	End Property
	
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' Setting the connection is what makes the object usable. The first set creates mData from the
	''' connection, points its Parent back here, gives it the connection and builds the schema.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' mData is created only once. A later set replaces mSAFConnect here, but mData keeps
			' the connection it was given first.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	''' <summary>
	''' Holds the value assigned by whoever owns this object. Within this class only this property
	''' reads or writes it.
	''' </summary>
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property
	
End Class

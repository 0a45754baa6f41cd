' Moves a batch of documents, given as "ID" entries in Params, between the passive, pre-reserved
' and reserved deal states. It reads the current state from the first document, takes the target
' state, date rules, document type and series from a dialog through the optional callback or from
' Params and user options, and then walks every ID. The walk checks stock balances and lot
' reserves, rewrites numbering, dates and state, updates the rows and runs AfterUpdate. Failures
' are gathered into bStateChanged and ErrorMessage1 and reported once at MyError_Exit, which every
' path reaches. Option Compare Text makes every string comparison here case-insensitive, so "p"
' matches "P" and "current" matches "CURRENT".
Option Compare Text
Imports Mellaria.SAF.ServFunctions

Partial Public Class SDConsignmD

    'Change deal state of the given documents - passive, pre-reserved or reserved
    '------------------------------------------
    Public Function ChangeDealState(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        Dim mNotify As SAFTypeLibNET.ISAFCallback = Nothing
        ' Default message for every early exit; paths that mean a user cancel or a clean finish
        ' set it to "" so that no message box is shown.
        Dim ErrorMessage As String = mSAFConnect.Parent.Translate("Err_ChangeDealState")
        ' Any runtime error from here on jumps to MyError_Exit and shows the default message.
        On Error GoTo MyError_Exit
Dim lID As Integer
Dim lCount As Integer
Dim rsDoc As SAFTypeLibNET.ISAFObject
Dim lUserID As Integer = mSAFConnect.UserID
Dim Doc As SAFTypeLibNET.ISAFObject
Dim DocParams As SAFParamsTypeLib.ISAFParams
Dim bStateChanged As Boolean
Dim lValue As Integer
Dim lRepeat As Integer
Dim sInputDealState, sOutputDealState, sInputSAFType, sOutputSAFType As String
Dim rs As SAFTypeLibNET.ISAFObject
Dim GRTermPaymentParams As SAFParamsTypeLib.ISAFParams
Dim sPromptDate As String
Dim sDocDate As String
Dim ChosenDocDate As Date
Dim sSourceDocNo As String
Dim sDateTypes() As String
Dim lDocTypeID As Integer
Dim lDocSeriesID As Integer
Dim lPromptTime As Integer
Dim bAudit As Boolean

        ' The callback is optional; without it no progress is reported and no dialog is shown, so
        ' the target state must come from Params.
        If Params.Exists("CallBack") Then mNotify = SAFServFunctions.ParamsValue(Params, "CallBack")

        ' More than ten IDs are reported as 11 progress steps, pausing once every lCount
        ' documents. Ten or fewer get one step per document plus one. For 30 IDs lCount is 3, so
        ' pauses fire on documents 1, 4, 7, ..., 28 (ten of them), and the exit adds the eleventh.
        If SAFServFunctions.ParamsCount(Params, "ID") > 10 Then
            If Not mNotify Is Nothing Then Call mNotify.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotify_NotifyProgress, "", 11)
            lCount = SAFServFunctions.ParamsCount(Params, "ID") / 10
        Else
            If Not mNotify Is Nothing Then Call mNotify.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotify_NotifyProgress, "", SAFServFunctions.ParamsCount(Params, "ID") + 1)
        End If

        rsDoc = mSAFConnect.Parent.InitObject("SELECT DealState FROM GDocument WHERE ID=" & CInt(SAFServFunctions.ParamsValue(Params, "ID", 1)), , , , SAFTypeLibNET.SAFRecordSetType.SAFDynasetTypeSmallDynaset)
        If rsDoc Is Nothing Then
            GoTo MyError_Exit
        ElseIf rsDoc.EOF Then
            GoTo MyError_Exit
        Else
            sInputDealState = rsDoc.Field("DealState")
            ' The empty state means passive, and the passive object type is SAFType with no
            ' suffix; any other stored state aborts with the default message.
            If sInputDealState = "" Or sInputDealState = "P" Or sInputDealState = "R" Then
                sInputSAFType = SAFType & sInputDealState
            Else
                GoTo MyError_Exit
            End If
        End If

        ' The target-state dialog needs both a callback and NoUI not set; the list offered leaves
        ' out the state the documents are already in.
        If Not mNotify Is Nothing And Not CBool(SAFServFunctions.ParamsValue(Params, "NoUI")) Then
            DocParams = mSAFConnect.Parent.newISAFParams
            If sInputSAFType = SAFType Then
                SAFServFunctions.ParamsValue(DocParams, "DealState") = New Object() {"PreReserved", "Reserved"}
                SAFServFunctions.ParamsValue(DocParams, "DealState", "DefaultValue") = "PreReserved"
            ElseIf sInputSAFType = SAFType & "P" Then
                SAFServFunctions.ParamsValue(DocParams, "DealState") = New Object() {SAFType, "Reserved"}
                SAFServFunctions.ParamsValue(DocParams, "DealState", "DefaultValue") = SAFType
            Else
                SAFServFunctions.ParamsValue(DocParams, "DealState") = New Object() {SAFType, "PreReserved"}
                SAFServFunctions.ParamsValue(DocParams, "DealState", "DefaultValue") = SAFType
            End If
            SAFServFunctions.ParamsValue(DocParams, "DealState", "Translate") = True
            If mNotify.InputBox(1001, DocParams) Then
                If SAFServFunctions.ParamsValue(DocParams, "DealState") = SAFType Then
                    sOutputDealState = ""
                Else
                    ' Any answer other than passive or PreReserved is taken as reserved.
                    If SAFServFunctions.ParamsValue(DocParams, "DealState") = "PreReserved" Then sOutputDealState = "P" Else sOutputDealState = "R"
                End If
            Else
                ' A cancelled dialog clears the message, so the exit only finishes progress.
                ErrorMessage = ""
                GoTo MyError_Exit
            End If
            DocParams = Nothing
        Else
            ' Without a dialog, Params DealState is used as is; any value other than P or R makes
            ' the documents passive.
            sOutputDealState = SAFServFunctions.ParamsValue(Params, "DealState")
        End If

        If sOutputDealState = "P" Then
            ' Going to pre-reserved is refused unless the user option CreatePreReservation is on.
            If Not CBool(mSAFConnect.GetUserOption(lUserID, SAFType, "CreatePreReservation")) Then
                ErrorMessage = mSAFConnect.Parent.Translate("Err_NoPreReservations")
                GoTo MyError_Exit
            End If
            sOutputSAFType = SAFType & "P"
        ElseIf sOutputDealState = "R" Then
            sOutputSAFType = SAFType & "R"
        Else
            sOutputSAFType = SAFType
        End If

        ' These options are stored per transition, keyed as input type, a dot, then output type,
        ' so pre-reserved to reserved uses SAFType & "P." & SAFType & "R".
        sSourceDocNo = mSAFConnect.GetUserOption(lUserID, sInputSAFType & "." & sOutputSAFType, "SourceDocNo", "Current")
        sDocDate = mSAFConnect.GetUserOption(lUserID, sInputSAFType & "." & sOutputSAFType, "DocDate", "Current")
        sPromptDate = mSAFConnect.GetUserOption(lUserID, sInputSAFType & "." & sOutputSAFType, "PromptDate", "Count")

        ' The prompt-date list holds the translated Count and FromSourceDoc first, then every
        ' non-empty term-payment code in code order.
        ReDim sDateTypes(1)
        sDateTypes(0) = mSAFConnect.Parent.Translate("Count")
        sDateTypes(1) = mSAFConnect.Parent.Translate("FromSourceDoc")
        rs = mSAFConnect.Parent.InitObject("SELECT Code FROM GRTermPayment ORDER BY Code", , , , SAFTypeLibNET.SAFRecordSetType.SAFDynasetTypeSmallDynaset)
        Do While Not rs.EOF
            If rs.Field("Code") <> "" Then
                ReDim Preserve sDateTypes(UBound(sDateTypes) + 1)
                sDateTypes(UBound(sDateTypes)) = rs.Field("Code")
            End If
            Call rs.NextRec
        Loop
        rs = Nothing

        DocParams = mSAFConnect.Parent.newISAFParams
        If Not mNotify Is Nothing And Not CBool(SAFServFunctions.ParamsValue(Params, "NoUI")) Then
            SAFServFunctions.ParamsValue(DocParams, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
            SAFServFunctions.ParamsValue(DocParams, "DocDate", "DefaultValue") = sDocDate
            SAFServFunctions.ParamsValue(DocParams, "DocDate", "Translate") = True
            SAFServFunctions.ParamsValue(DocParams, "DocDate", "SelectOnly") = True
            SAFServFunctions.ParamsValue(DocParams, "DocDateValue") = Today
            SAFServFunctions.ParamsValue(DocParams, "DocDateValue", "DateFormat") = True
            SAFServFunctions.ParamsValue(DocParams, "DocDateValue", "DefaultValue") = Today
            SAFServFunctions.ParamsValue(DocParams, "SourceDocNo") = New Object() {"Current", "FromSourceDoc"}
            SAFServFunctions.ParamsValue(DocParams, "SourceDocNo", "DefaultValue") = sSourceDocNo
            SAFServFunctions.ParamsValue(DocParams, "SourceDocNo", "Translate") = True
            SAFServFunctions.ParamsValue(DocParams, "PromptDate") = sDateTypes
            SAFServFunctions.ParamsValue(DocParams, "PromptDate", "DefaultValue") = mSAFConnect.Parent.Translate(sPromptDate)
            If mNotify.InputBox(1001, DocParams) Then
                ' Dialog answers are uppercased so they match the upper-case tokens tested later.
                sDocDate = UCase(CStr(SAFServFunctions.ParamsValue(DocParams, "DocDate")))
                ' If no valid date comes back, ChosenDocDate keeps its default value, which fails
                ' the ChosenDocDate > #12/30/1899# test, so the document date falls back to Today.
                If IsDate(SAFServFunctions.ParamsValue(DocParams, "DocDateValue")) Then ChosenDocDate = SAFServFunctions.ParamsValue(DocParams, "DocDateValue")
                sSourceDocNo = UCase(CStr(SAFServFunctions.ParamsValue(DocParams, "SourceDocNo")))
                sPromptDate = UCase(CStr(SAFServFunctions.ParamsValue(DocParams, "PromptDate")))
            Else
                ErrorMessage = ""
                GoTo MyError_Exit
            End If
        Else
            ' Without a dialog the stored option is translated and uppercased, so it goes through
            ' the same matching as a dialog answer.
            sPromptDate = UCase(mSAFConnect.Parent.Translate(sPromptDate))
        End If

        ' The translated display texts are turned back into fixed tokens; any other value is taken
        ' as a term-payment code.
        If sPromptDate = UCase(mSAFConnect.Parent.Translate("Count")) Then
            sPromptDate = "COUNT"
        ElseIf sPromptDate = UCase(mSAFConnect.Parent.Translate("FromSourceDoc")) Then
            sPromptDate = "FROMSOURCEDOC"
        Else
            ' Only the first row's PromptTime of the chosen term payment is used; an unknown code
            ' aborts the whole run with the default message.
            rs = mSAFConnect.Parent.InitObject("SELECT B.PromptTime AS PromptTime FROM GRTermPayment A, GRTermPaymentRow B WHERE A.ID=B.IDGRTermPayment AND A.Code=N'" & Replace(sPromptDate, "'", "''") & "'", , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
            If rs Is Nothing Then
                GoTo MyError_Exit
            ElseIf rs.EOF Then
                GoTo MyError_Exit
            Else
                lPromptTime = rs.Field("PromptTime")
            End If
            rs = Nothing
        End If

        lDocTypeID = mSAFConnect.GetUserOption(lUserID, sInputSAFType & "." & sOutputSAFType, "GRDocType")
        lDocSeriesID = mSAFConnect.GetUserOption(lUserID, sInputSAFType & "." & sOutputSAFType, "GRDocSeries")
        ' Zero means the transition has no document type or series set up, and nothing is changed.
        If lDocTypeID = 0 Then
            ErrorMessage = mSAFConnect.Parent.Translate(sOutputSAFType) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing") & "!"
            GoTo MyError_Exit
        ElseIf lDocSeriesID = 0 Then
            ErrorMessage = mSAFConnect.Parent.Translate("tTargetName") & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing") & "!"
            GoTo MyError_Exit
        End If

        Dim NoBalanceArticles As String = ""

        Dim ErrorMessage1 As String = ""
        Dim sStockBalCriterion As String = ""
        Dim rsDoc1 As SAFTypeLibNET.ISAFObject = Nothing
        Dim rsDoc2 As SAFTypeLibNET.ISAFObject = Nothing

        Dim bCheckStockReserve As Boolean = CBool(mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "CheckStockReserve"))
        Dim bCheckProductionBalance As Boolean = CBool(mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "CheckProductionBalance"))
        If bCheckStockReserve And bCheckProductionBalance Then
            sStockBalCriterion = " AND R.ArticleType<>N'S'"
        ElseIf bCheckStockReserve Then
            sStockBalCriterion = " AND R.ArticleType=N'G'"
        ElseIf bCheckProductionBalance Then
            sStockBalCriterion = " AND R.ArticleType=N'P'"
        End If

        Dim StockReserveIDs As String = ""

' DocParams is reused as the loop variable; each entry's unnamed value is one document ID.
For Each DocParams In SAFServFunctions.ParamsObject(Params, "ID")
            lID = SAFServFunctions.ParamsValue(DocParams, "")
            ' A zero ID is skipped without counting as a failure.
            If lID Then
                ' The document is opened only while it is still in the batch's input state, so a
                ' document already moved is skipped quietly.
                Doc = mSAFConnect.Parent.InitObject(SAFType, , "(ID=" & lID & " AND DealState=N'" & sInputDealState & "')", , SAFTypeLibNET.SAFRecordSetType.SAFDynasetTypeSmallDynaset)
                If Doc Is Nothing Then GoTo NextProc
                With Doc
                    If .EOF Then GoTo NextProc
                    ' Certified documents are skipped without setting bStateChanged, so they raise
                    ' no error message.
                    If .Field("ISCertified") Then GoTo NextProc
                    ' Balance and lot checks run only when the pre-reserved state is entered or
                    ' left.
                    If sInputDealState = "P" Or sOutputDealState = "P" Then
                        If sStockBalCriterion <> "" Then
                            With mSAFConnect.Parent
                                rs = .InitObject("SELECT R.IDGRArticle, R.IDSenderStore as StoreID, SUM(R.BaseQuantity) AS Q FROM DDStoreDRow R WHERE R.IDDoc=" & lID & " AND R.IDSenderStore IS NOT NULL" & sStockBalCriterion & " GROUP BY R.IDGRArticle, R.IDSenderStore HAVING SUM(R.BaseQuantity)<>0", , , , SAFTypeLibNET.SAFRecordSetType.SAFDynasetTypeSmallDynaset)
                            End With
                            Do While Not rs.EOF
                                ' Projected balance is the current stock balance plus the row
                                ' quantity when going to pre-reserved, minus it when leaving,
                                ' rounded to 10 decimals. Leaving pre-reserved with balance 5 and
                                ' Q 8 gives -3, which blocks this document.
                                If CDec(SAFServFunctions.Round(CDec(SAFServFunctions.CountStockBalance(mSAFConnect, rs.Field("IDGRArticle"), rs.Field("StoreID"))) + If(sOutputDealState = "P", CDec(rs.Field("Q")), -CDec(rs.Field("Q"))), 10)) < 0 Then
                                    bStateChanged = True
                                    ' With a single document, every short article and store pair
                                    ' is listed for the message and stored as "articleID_storeID".
                                    ' In a batch the first shortfall is enough to skip the
                                    ' document.
                                    If SAFServFunctions.ParamsCount(Params, "ID") = 1 Then
                                        rs = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDSenderStore as StoreID, SUM(R.BaseQuantity) AS Q, A.Code AS ArticleCode, S.Code AS StoreCode FROM DDStoreDRow R, GRArticle A, DRStore S WHERE R.IDDoc=" & lID & " AND R.IDGRArticle=A.ID AND R.IDSenderStore=S.ID" & sStockBalCriterion & " GROUP BY R.IDGRArticle, R.IDSenderStore, A.Code, S.Code HAVING SUM(R.BaseQuantity)<>0", , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                                        With rs
                                            Do While Not .EOF
                                                If CDec(SAFServFunctions.Round(CDec(SAFServFunctions.CountStockBalance(mSAFConnect, rs.Field("IDGRArticle"), rs.Field("StoreID"))) + If(sOutputDealState = "P", CDec(rs.Field("Q")), -CDec(rs.Field("Q"))), 10)) < 0 Then
                                                    ErrorMessage1 = ErrorMessage1 & vbNewLine & mSAFConnect.Parent.Translate("GRArticle") & ": " & rs.Field("ArticleCode") & "; " & mSAFConnect.Parent.Translate("DRStore") & ": " & rs.Field("StoreCode")
                                                    NoBalanceArticles = NoBalanceArticles & "," & rs.Field("IDGRArticle") & "_" & rs.Field("StoreID")
                                                End If
                                                Call .NextRec()
                                            Loop
                                        End With
                                    End If
                                    rs = Nothing
                                    ' Skipping to NextProc leaves the document unchanged.
                                    GoTo NextProc
                                End If
                                rs.NextRec()
                            Loop
                            rs = Nothing
                        End If

                        ' The lot-reserve check runs when CheckLotReserve is nonzero (default 1)
                        ' and StockReservePreReservation equals 0 (default -1).
                        If CInt(mSAFConnect.GetUserOption(lUserID, "SDConsignmD", "CheckLotReserve", 1)) <> 0 And CInt(mSAFConnect.GetUserOption(lUserID, "DRStore", "StockReservePreReservation", -1)) = 0 Then
                            If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.SAFDBTypeSQLServer Then
                                With mSAFConnect.Parent
                                    ' For each reserve serial, store and article, the reserve's
                                    ' current quantity minus the linked quantity when leaving
                                    ' pre-reserved, or plus it otherwise, must not fall below
                                    ' zero; every row returned is a violation.
                                    rs = .InitObject("SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle INNER JOIN DRStore S ON R.IDSenderStore = S.ID INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q FROM DRStockReserveRel GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID LEFT JOIN DCurDRStockReserve C ON DR.ID = C.IDDRStockReserve WHERE C.IDDRStore = R.IDSenderStore AND R.IDDoc = " & lID & " GROUP BY DR.SerialNo, S.Code, A.Code HAVING Sum(C.Quantity + C.RQuantity) " & IIf(sInputDealState = "P", "-", "+") & " Sum(Rel.Q) < 0", , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                                End With
                            Else
                                ' On other databases the document's reserve IDs are collected
                                ' first and put into an IN list for the balance query.
                                rs = mSAFConnect.Parent.InitObject("SELECT DISTINCT B.IDDRStockReserve FROM DDStoreDRow A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow WHERE A.IDDoc = " & lID, , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                                If Not rs.EOF Then
                                    StockReserveIDs = ""
                                    Do While Not rs.EOF
                                        StockReserveIDs &= rs.Field("IDDRStockReserve") & ","
                                        Call rs.NextRec
                                    Loop
                                    ' Drops the trailing comma, so "12,15," becomes "12,15".
                                    StockReserveIDs = Left(StockReserveIDs, Len(StockReserveIDs) - 1)
                                    rs = Nothing
                                    With mSAFConnect.Parent
                                        rs = .InitObject("SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow) INNER JOIN GRArticle A ON A.ID=R.IDGRArticle) INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID) LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID WHERE A.IDDRStockReserve IN (" & StockReserveIDs & ") AND D.IDReceiverStore Is Not Null  AND D.DealState <> 'P' GROUP BY A.IDDRStockReserve, D.IDReceiverStore UNION ALL SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID WHERE A.IDDRStockReserve IN (" & StockReserveIDs & ") AND D.IDSenderStore Is Not Null AND D.DealState <> 'P' GROUP BY A.IDDRStockReserve, D.IDSenderStore) R GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve) LEFT JOIN DRStore S ON C.IDDRStore = S.ID) WHERE DR.ID IN (" & StockReserveIDs & ") AND C.IDDRStore = R.IDSenderStore AND R.IDDoc = " & lID & " GROUP BY DR.SerialNo, S.Code, A.Code HAVING Sum(C.Q) " & IIf(sInputDealState = "P", "-", "+") & " Sum(Rel.Quantity) < 0", , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                                    End With
                                End If
                            End If
                            ' When the document has no reserve links on the non-SQL Server path,
                            ' rs is still the empty first recordset, so this test passes.
                            If Not rs.EOF Then
                                bStateChanged = True
                                Do While Not rs.EOF
                                    ErrorMessage1 = ErrorMessage1 & vbNewLine & mSAFConnect.Parent.Translate("GRArticle") & ": " & rs.Field("ArticleCode") & "; " & mSAFConnect.Parent.Translate("DRStockReserve") & ": " & rs.Field("SerialNo") & "; " & mSAFConnect.Parent.Translate("DRStore") & ": " & rs.Field("StoreCode")
                                    rs.NextRec()
                                Loop
                                rs = Nothing
                                GoTo NextProc
                            End If
                        End If
                    End If

                    ' With audit on, the header is read before the change so the log can show old
                    ' and new values.
                    bAudit = mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", .SAFType)
                    If bAudit Then
                        rsDoc1 = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType) INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries WHERE D.ID=" & lID, , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                    End If
                    ' Unless numbering is kept from the source, DocNo is set to 0 and SourceDocNo
                    ' cleared; a change of series also sets DocNo to 0.
                    If sSourceDocNo <> "FROMSOURCEDOC" Then
                        .Field("DocNo") = 0
                        .Field("SourceDocNo") = ""
                    End If
                    If .Field("IDGRDocSeries") <> lDocSeriesID Then
                        .Field("DocNo") = 0
                    End If
                    ' A DocDate in Params wins; after it comes the date chosen in the dialog when
                    ' the option is empty, then the delivery date, then keeping the date, and
                    ' Today for Current or anything else. Without the dialog ChosenDocDate is
                    ' never set, so an empty option also gives Today.
                    If IsDate(SAFServFunctions.ParamsValue(Params, "DocDate")) Then
                        .Field("DocDate") = SAFServFunctions.ParamsValue(Params, "DocDate")
                        .Field("DealDate") = .Field("DocDate")
                    ElseIf sDocDate = "" And ChosenDocDate > #12/30/1899# Then
                        .Field("DocDate") = ChosenDocDate
                        .Field("DealDate") = ChosenDocDate
                    ElseIf sDocDate = "DELIVERYDATE" Then
                        .Field("DocDate") = .Field("DeliveryDate")
                        .Field("DealDate") = .Field("DocDate")
                    ElseIf sDocDate = "FROMSOURCEDOC" Then
                        'don't change DocDate
                    Else
                        .Field("DocDate") = Today
                        .Field("DealDate") = .Field("DocDate")
                    End If
                    ' COUNT uses the first row of the document's own term payment, so a document
                    ' without one keeps its PromptDate; a chosen code adds its fixed lPromptTime.
                    ' For example, 30 days gives DocDate plus 30.
                    If sPromptDate = "FROMSOURCEDOC" Then
                        'don't change PromptDate
                    ElseIf sPromptDate = "COUNT" Then
                        If .Field("IDGRTermPayment") Then
                            rsDoc = mSAFConnect.Parent.InitObject("SELECT PromptTime FROM GRTermPaymentRow WHERE IDGRTermPayment=" & .Field("IDGRTermPayment"), , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                            If Not rsDoc.EOF Then .Field("PromptDate") = CDate(.Field("DocDate")).AddDays(CInt(rsDoc.Field("PromptTime")))
                            rsDoc = Nothing
                        End If
                    Else
                        .Field("PromptDate") = CDate(.Field("DocDate")).AddDays(lPromptTime)
                    End If
                    If .Field("PromptDate") < .Field("DocDate") Then .Field("PromptDate") = #12/30/1899#
                    .Field("IDGRDocType") = lDocTypeID
                    .Field("IDGRDocSeries") = lDocSeriesID
                    .Field("DealState") = sOutputDealState
                    ' A failed save is cancelled and counted as a failure; the rows and
                    ' AfterUpdate are then left alone.
                    If Not .Update() Then
                        Call .CancelUpdate()
                        bStateChanged = True
                        GoTo NextProc
                    End If
                    ' On SQL Server the rows take the new DealState with triggers fired; leaving
                    ' pre-reserved also zeroes Cost. Elsewhere only the Cost reset is run.
                    If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.SAFDBTypeSQLServer Then
                        If sInputDealState = "P" Then
                            Call mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0, DealState=N'" & Replace(sOutputDealState, "'", "''") & "' WHERE IDDoc=" & lID, SAFTypeLibNET.SQLExecuteEnum.SAFSQLFireTriggers)
                        Else
                            Call mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set DealState=N'" & Replace(sOutputDealState, "'", "''") & "' WHERE IDDoc=" & lID, SAFTypeLibNET.SQLExecuteEnum.SAFSQLFireTriggers)
                        End If
                    Else
                        If sInputDealState = "P" Then
                            Call mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0 WHERE IDDoc=" & lID)
                        End If
                    End If
                    ' Going passive passes a params object to AfterUpdate, which may return
                    ' DealStateChanged; that flag counts as a failure for the final message.
                    If sOutputDealState = "" Then
                        GRTermPaymentParams = mSAFConnect.Parent.newISAFParams
                        SAFServFunctions.ParamsValue(GRTermPaymentParams, "ID", 1) = lID
                        Call .Execute("AfterUpdate", GRTermPaymentParams)
                        If SAFServFunctions.ParamsValue(GRTermPaymentParams, "DealStateChanged") Then bStateChanged = True
                        GRTermPaymentParams = Nothing
                    Else
                        Call .Execute("AfterUpdate", , lID)
                    End If
                    If bAudit Then
                        rsDoc2 = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType) INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries WHERE D.ID=" & lID, , , , SAFTypeLibNET.SAFRecordSetType.SAFForwardOnlyTypeSnapshot)
                        With rsDoc2
                            ' The log entry always states the state change, adds one line for each
                            ' of DocNo, SourceDocNo, DocDate, DealDate, type code and series code
                            ' that differs, and passes DocDate as a whole OLE day number.
                            If Not .EOF Then mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.SAFLogAction_Update, SAFType, lID, SAFType & " deal state changed: """ & rsDoc1.Field("DealState") & """ -> """ & .Field("DealState") & """" & vbNewLine & IIf(rsDoc1.Field("DocNo") <> .Field("DocNo"), "DOCNO: " & rsDoc1.Field("DocNo") & " -> " & .Field("DocNo") & vbNewLine, "") & IIf(rsDoc1.Field("SourceDocNo") <> .Field("SourceDocNo"), "SOURCEDOCNO: " & rsDoc1.Field("SourceDocNo") & " -> " & .Field("SourceDocNo") & vbNewLine, "") & IIf(rsDoc1.Field("DocDate") <> .Field("DocDate"), "DOCDATE: " & rsDoc1.Field("DocDate") & " -> " & .Field("DocDate") & vbNewLine, "") & IIf(rsDoc1.Field("DealDate") <> .Field("DealDate"), "DEALDATE: " & rsDoc1.Field("DealDate") & " -> " & .Field("DealDate") & vbNewLine, "") & IIf(rsDoc1.Field("DocType") <> .Field("DocType"), "GRDOCTYPE.Code: " & rsDoc1.Field("DocType") & " -> " & .Field("DocType") & vbNewLine, "") & IIf(rsDoc1.Field("DocSeries") <> .Field("DocSeries"), "GRDOCSERIES.Code: " & rsDoc1.Field("DocSeries") & " -> " & .Field("DocSeries") & vbNewLine, ""), .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate()))
                        End With
                        rsDoc2 = Nothing
                        rsDoc1 = Nothing
                    End If
                End With
            End If
NextProc:
            ' Written after every document so callers get the current article and store list
            ' without its leading comma, even if the loop stops early.
            SAFServFunctions.ParamsValue(Params, "BalanceErrors") = If(NoBalanceArticles = "", "", Mid(NoBalanceArticles, 2))
            'send notifies
            lRepeat = lRepeat + 1
            ' Pauses progress every lCount documents; with lCount 0, as for ten or fewer IDs, it
            ' pauses after each one.
            If lRepeat > lValue Then
                If Not mNotify Is Nothing Then
                    Call mNotify.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotify_PauseProgress, "", Nothing)
                End If
                lValue = lValue + lCount
            End If
Next

        ' The first ID is returned whether or not it was changed.
        SAFServFunctions.ParamsValue(Params, "ReturnID") = SAFServFunctions.ParamsValue(Params, "ID", 1)

        ' A single document gets the shortage list when there is one, or the specific failure
        ' text; a batch gets only the generic message.
        If bStateChanged Then
            If SAFServFunctions.ParamsCount(Params, "ID") = 1 Then
                If ErrorMessage1 = "" Then
                    ErrorMessage = mSAFConnect.Parent.Translate("Err_ChangeDealState1")
                Else
                    ErrorMessage = mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance") & vbNewLine & ErrorMessage1
                End If
            Else
                ErrorMessage = mSAFConnect.Parent.Translate("Err_ChangeDealState")
            End If
        Else
            ErrorMessage = ""
        End If

' Every path ends here: success, cancel, failed check or runtime error. Errors are ignored during
' cleanup. An empty message finishes progress; any other message is shown as a warning.
MyError_Exit:
        On Error Resume Next
        If Not mNotify Is Nothing Then
            Call mNotify.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotify_PauseProgress, "", Nothing)
            If ErrorMessage = "" Then
                Call mNotify.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotify_FinishProgress, "", Nothing)
            Else
                Call mNotify.MsgBox(1001, ErrorMessage, vbExclamation + vbOKOnly)
            End If
        End If
        DocParams = Nothing
        rs = Nothing
        Doc = Nothing
    End Function
End Class

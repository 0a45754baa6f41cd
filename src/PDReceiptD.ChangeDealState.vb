' Switches the deal state of the listed documents among plain (""), pre-reserved ("P") and
' reserved ("R"), and on the way rewrites their number, dates, prompt date, document type and
' series. ChangeDealState takes the source state from the first ID, picks a target state (a fixed
' toggle for DDProduction and PDReceiptD, otherwise a dialog or the DealState parameter), and then
' reads user options keyed by the source-to-target pair. It then loops over every ID. A document
' moving into or out of "P" may be skipped by stock-balance or lot-reserve checks that collect an
' error list. Each updated document has its rows synced, runs AfterUpdate, and may be audited.
' Progress and the final outcome go through the optional callback, and every failure path ends at
' ErrorExit.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Partial Public Class PDReceiptD
    ''' <summary>
    ''' Reads "ID" (one or more document IDs), "CallBack", "NoUI" and "DealState" from Params and
    ''' writes "ReturnID" back into it. The outcome reaches the caller through the callback and
    ''' Params rather than through an assigned return value.
    ''' </summary>
    Public Function ChangeDealState(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        ' Stays Nothing when no callback is passed, and every dialog, progress step and message
        ' below is then skipped.
        Dim Callback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback = Nothing
        Dim DocID As Integer
        Dim NotifyNo As Integer
        Dim NotifyStep As Integer
        ' Only set when there are more than 10 IDs. Otherwise it stays 0, and every document posts
        ' a progress step. The division gives a Double that is rounded into the Integer: 25 IDs
        ' give 2.5, which becomes 2, and 35 IDs give 3.5, which becomes 4.
        Dim NotifyDelta As Integer
        ' Set whenever a document is rejected by a check, fails to update or reports
        ' DealStateChanged. This selects a failure message at the end instead of OK.
        Dim ChangeDealStateExec As Boolean
        Dim RecordSet As SAFTypeLibNET.ISAFObject
        Dim CurrentUser As Integer
        Dim CheckReserve As Boolean
        Dim CheckProduction As Boolean
        Dim SourceDealState As String
        Dim DealStateFilter As String
        Dim SourceSAFType As String
        Dim TargetSAFType As String
        Dim TargetDealState As String
        Dim DDoc As SAFTypeLibNET.ISAFObject
        Dim DDoc1 As SAFTypeLibNET.ISAFObject
        Dim DDoc2 As SAFTypeLibNET.ISAFObject
        Dim RS As SAFTypeLibNET.ISAFObject
        Dim P As SAFParamsTypeLib.ISAFParams
        Dim P1 As SAFParamsTypeLib.ISAFParams
        Dim IDParam As SAFParamsTypeLib.ISAFParams
        ' ErrMsg starts as the generic failure text, so every jump to ErrorExit shows it unless
        ' ErrMsg was cleared first. An empty ErrMsg reports OK with no message.
        Dim ErrMsg As String = mSAFConnect.Parent.Translate("Err_ChangeDealState")
        Dim ErrList As String
        Dim DocDate As String
        Dim SourceDocNo As String
        Dim PromptDate As String
        Dim Options As String()
        Dim AuditDDoc As Boolean
        Dim WorkDate As Date
        Dim DRSerialNumbers As String
        Dim DocType As Integer
        Dim DocSeries As Integer
        Dim PromptTime As Integer
        On Error GoTo ErrorExit

        CurrentUser = mSAFConnect.UserID

        If Params.Exists("CallBack") Then Callback = ParamsValue(Params, "CallBack")

        ' The prepared step count covers the loop plus the one extra step always sent at
        ' ErrorExit. For example, 5 IDs prepare 6 steps: one per document and the final one. Long
        ' lists are capped at 11.
        If ParamsCount(Params, "ID") > 10 Then
            If Callback IsNot Nothing Then Callback.Notify(1001, enuSAFNotifies.SAFNotifyPrepare, "", 11)
            NotifyDelta = ParamsCount(Params, "ID") / 10
        Else
            If Callback IsNot Nothing Then Callback.Notify(1001, enuSAFNotifies.SAFNotifyPrepare, "", ParamsCount(Params, "ID") + 1)
        End If

        ' Only the first ID decides the source state. Every other ID is later opened with a filter
        ' on this same state, so a document in a different state is simply not found and is
        ' skipped.
        DDoc = mSAFConnect.Parent.InitObject("SELECT DealState FROM GDocument WHERE ID=" & CStr(CInt(ParamsValue(Params, "ID", "1"))), "", "", "", SAFRecordSetType.SAFForwardCursor)
        If DDoc Is Nothing Then GoTo ErrorExit Else If DDoc.EOF Then GoTo ErrorExit
        SourceDealState = CStr(DDoc.Field("DealState"))
        ' Only "", "P" and "R" are accepted as source states. For example, SAFType PDReceiptD in
        ' state "P" gives the SourceSAFType PDReceiptDP, which is used below to key the transition
        ' options.
        If SourceDealState = "" Or SourceDealState = "P" Or SourceDealState = "R" Then
            SourceSAFType = SAFType & SourceDealState
        Else
            GoTo ErrorExit
        End If

        ' These two types never ask and never go to "R": "" becomes "P", and both "P" and "R"
        ' become "".
        If SAFType = "DDProduction" Or SAFType = "PDReceiptD" Then
            If SourceDealState = "" Then TargetDealState = "P" Else TargetDealState = ""
        Else
            If Callback IsNot Nothing And CBool(ParamsValue(Params, "NoUI")) = False Then
                P = mSAFConnect.Parent.newISAFParams
                ' The dialog offers only the two states that differ from the current one, as
                ' untranslated labels that are translated for display. The current state's own
                ' label is never a choice.
                If SourceSAFType = SAFType Then
                    ParamsValue(P, "DealState") = New Object() {"PreReserved", "Reserved"}
                    ParamsValue(P, "DealState", "DefaultValue") = "PreReserved"
                ElseIf SourceSAFType = SAFType & "P" Then
                    ParamsValue(P, "DealState") = New Object() {SAFType, "Reserved"}
                    ParamsValue(P, "DealState", "DefaultValue") = SAFType
                Else
                    ParamsValue(P, "DealState") = New Object() {SAFType, "PreReserved"}
                    ParamsValue(P, "DealState", "DefaultValue") = SAFType
                End If
                ParamsValue(P, "DealState", "Translate") = True
                If Callback.InputBox(1001, P, SAFMsgBoxStyle.MsgBoxOKCancel, "") Then
                    ' Maps the chosen label back to a state code: the plain type name gives "",
                    ' PreReserved gives "P" and anything else gives "R".
                    If CStr(ParamsValue(P, "DealState")) = SAFType Then
                        TargetDealState = ""
                    ElseIf CStr(ParamsValue(P, "DealState")) = "PreReserved" Then
                        TargetDealState = "P"
                    Else
                        TargetDealState = "R"
                    End If
                Else
                    ' Cancel clears ErrMsg, so ErrorExit reports OK without showing a message box.
                    ErrMsg = ""
                    GoTo ErrorExit
                End If
                P = Nothing
            Else
                ' Without UI the target comes straight from the DealState parameter. For
                ' TargetSAFType below, any value other than "P" or "R" falls into the plain
                ' branch.
                TargetDealState = ParamsValue(Params, "DealState")
            End If
        End If

        If TargetDealState = "P" Then
            ' Moving into pre-reservation requires the user option CreatePreReservation. Without
            ' it, the whole call stops before any document is touched.
            If Not CBool(mSAFConnect.GetUserOption(CurrentUser, SAFType, "CreatePreReservation", 0, False)) Then
                ErrMsg = mSAFConnect.Parent.Translate("Err_NoPreReservations")
                GoTo ErrorExit
            End If
            TargetSAFType = SAFType & "P"
        ElseIf TargetDealState = "R" Then
            TargetSAFType = SAFType & "R"
        Else
            TargetSAFType = SAFType
        End If

        ' All three options are stored per transition under a key such as PDReceiptDP.PDReceiptD.
        ' The defaults are Current, Current and Count.
        SourceDocNo = mSAFConnect.GetUserOption(CurrentUser, SourceSAFType & "." & TargetSAFType, "SourceDocNo", "Current", False)
        DocDate = mSAFConnect.GetUserOption(CurrentUser, SourceSAFType & "." & TargetSAFType, "DocDate", "Current", False)
        PromptDate = mSAFConnect.GetUserOption(CurrentUser, SourceSAFType & "." & TargetSAFType, "PromptDate", "Count", False)

        ' The first two entries are translated fixed choices, and every non-empty payment-term
        ' code is appended after them. The choice made is resolved back into one of these at the
        ' PromptDate normalization below.
        ReDim Options(1)
        Options(0) = mSAFConnect.Parent.Translate("Count")
        Options(1) = mSAFConnect.Parent.Translate("FromSourceDoc")

        DDoc = mSAFConnect.Parent.InitObject("SELECT Code FROM GRTermPayment ORDER BY Code", "", "", "", SAFRecordSetType.SAFForwardCursor)
        While Not DDoc.EOF
            If CStr(DDoc.Field("Code")) <> "" Then
                ReDim Preserve Options(UBound(Options) + 1)
                Options(UBound(Options)) = CStr(DDoc.Field("Code"))
            End If
            DDoc.NextRec()
        End While
        DDoc = Nothing

        ' A second dialog, shown only with UI, lets the user choose the date, document-number and
        ' prompt-date handling for every document in this run.
        P = mSAFConnect.Parent.newISAFParams
        If Callback IsNot Nothing And CBool(ParamsValue(Params, "NoUI")) = False Then
            ParamsValue(P, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
            ParamsValue(P, "DocDate", "DefaultValue") = DocDate
            ParamsValue(P, "DocDate", "Translate") = True
            ParamsValue(P, "DocDate", "SelectOnly") = True
            ParamsValue(P, "DocDateValue") = Today()
            ParamsValue(P, "DocDateValue", "DateFormat") = True
            ParamsValue(P, "DocDateValue", "DefaultValue") = Today()

            ParamsValue(P, "SourceDocNo") = New Object() {"Current", "FromSourceDoc"}
            ParamsValue(P, "SourceDocNo", "DefaultValue") = SourceDocNo
            ParamsValue(P, "SourceDocNo", "Translate") = True

            ParamsValue(P, "PromptDate") = Options
            ParamsValue(P, "PromptDate", "DefaultValue") = mSAFConnect.Parent.Translate(PromptDate)
            If Callback.InputBox(1001, P, SAFMsgBoxStyle.MsgBoxOKCancel, "") Then
                ' Upper-casing lets the comparisons below match the fixed tokens such as
                ' DELIVERYDATE. On the non-UI path DocDate keeps its stored casing, and Option
                ' Compare Text makes those comparisons case-insensitive anyway.
                DocDate = UCase(CStr(ParamsValue(P, "DocDate")))
                ' If the field holds no valid date, WorkDate keeps its default value, which is
                ' earlier than 1900. The "" date choice then falls through to the Else branch
                ' below and uses today.
                If IsDate(ParamsValue(P, "DocDateValue")) Then WorkDate = ParamsValue(P, "DocDateValue")
                SourceDocNo = UCase(CStr(ParamsValue(P, "SourceDocNo")))
                PromptDate = UCase(CStr(ParamsValue(P, "PromptDate")))
            Else
                ErrMsg = ""
                GoTo ErrorExit
            End If
        Else
            ' The stored option is translated and upper-cased here so it can be compared against
            ' the same translated labels as a value picked in the dialog.
            PromptDate = UCase(mSAFConnect.Parent.Translate(PromptDate))
        End If

        ' Normalizes the two fixed choices to the tokens COUNT and FROMSOURCEDOC. Anything else is
        ' treated as a payment-term code, and its PromptTime is looked up once for all documents.
        If PromptDate = UCase(mSAFConnect.Parent.Translate("Count")) Then
            PromptDate = "COUNT"
        ElseIf PromptDate = UCase(mSAFConnect.Parent.Translate("FromSourceDoc")) Then
            PromptDate = "FROMSOURCEDOC"
        Else
            ' Takes PromptTime from the first matching term row. An unknown code, or a code with
            ' no rows, ends the call with the generic error.
            DDoc = mSAFConnect.Parent.InitObject("SELECT B.PromptTime AS PromptTime FROM GRTermPayment A, GRTermPaymentRow B" & vbCrLf & "WHERE A.ID=B.IDGRTermPayment AND A.Code=N'" & Replace(PromptDate, "'", "''") & "'", "", "", "", SAFRecordSetType.SAFForwardCursor)
            If DDoc Is Nothing Then
                GoTo ErrorExit
            Else
                If DDoc.EOF Then GoTo ErrorExit
                PromptTime = DDoc.Field("PromptTime")
            End If
            DDoc = Nothing
        End If

        ' Both IDs are required per transition, and a value of 0 means not configured. Either one
        ' missing aborts the call before any document is changed.
        DocType = mSAFConnect.GetUserOption(CurrentUser, SourceSAFType & "." & TargetSAFType, "GRDocType", 0, False)
        DocSeries = mSAFConnect.GetUserOption(CurrentUser, SourceSAFType & "." & TargetSAFType, "GRDocSeries", 0, False)

        If DocType = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate(TargetSAFType) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing") & "!"
            GoTo ErrorExit
        ElseIf DocSeries = 0 Then
            ErrMsg = mSAFConnect.Parent.Translate("tTargetName") & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing") & "!"
            GoTo ErrorExit
        End If

        ErrList = ""
        DealStateFilter = ""

        DDoc1 = Nothing : DDoc2 = Nothing

        ' These checks are read from the SDConsignmD option set, not from this type's own options.
        CheckReserve = mSAFConnect.GetUserOption(CurrentUser, "SDConsignmD", "CheckStockReserve", 0, False)
        CheckProduction = mSAFConnect.GetUserOption(CurrentUser, "SDConsignmD", "CheckProductionBalance", 0, False)

        ' Builds the row filter for the stock check. Both checks select every article type except
        ' 'S', reserve alone selects 'G' and production alone selects 'P'. With neither, the
        ' filter stays empty and the stock-balance check below is skipped.
        If CheckReserve And CheckProduction Then
            DealStateFilter = " AND R.ArticleType<>N'S'"
        ElseIf CheckReserve Then
            DealStateFilter = " AND R.ArticleType=N'G'"
        ElseIf CheckProduction Then
            DealStateFilter = " AND R.ArticleType=N'P'"
        End If

        DRSerialNumbers = ""

        ' Each entry is one ID. A zero ID is treated as False and skipped, but it still advances
        ' progress.
        For Each IDParam In ParamsObject(Params, "ID")
            DocID = ParamsValue(IDParam, "")
            If DocID Then
                ' Requiring the source state here means documents whose state differs from the
                ' first ID's are skipped without being counted as failures. Certified documents
                ' are skipped the same way.
                RecordSet = mSAFConnect.Parent.InitObject(SAFType, "", "(ID=" & CStr(DocID) & " AND DealState=N'" & SourceDealState & "')", "", SAFRecordSetType.SAFForwardCursor)
                If Not RecordSet Is Nothing Then
                    With RecordSet
                        If .EOF Then GoTo Err_Next
                        If CBool(.Field("ISCertified")) Then GoTo Err_Next

                        ' Stock and lot checks apply only when the change enters or leaves "P". A
                        ' change between "" and "R" skips them.
                        If SourceDealState = "P" Or TargetDealState = "P" Then
                            If DealStateFilter <> "" Then
                                ' Sums the document's receiving rows per article and store,
                                ' leaving out pairs whose total is zero.
                                RS = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDReceiverStore as StoreID, SUM(R.BaseQuantity) AS Q" & vbCrLf & _
                                        "FROM DDStoreDRow R" & vbCrLf & _
                                        "WHERE R.IDDoc=" & CStr(DocID) & " AND R.IDReceiverStore IS NOT NULL" & DealStateFilter & vbCrLf & _
                                        "GROUP BY R.IDGRArticle, R.IDReceiverStore" & vbCrLf & _
                                        "HAVING SUM(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.SAFForwardCursor)
                                While Not RS.EOF
                                    ' Leaving "P" adds the document's quantity to the current
                                    ' balance, and entering "P" subtracts it. For example, a
                                    ' balance of 5 with Q of 8 when entering "P" gives -3, so the
                                    ' document is rejected. Rounding to 10 decimals keeps tiny
                                    ' float residues from counting as negative.
                                    If CDec(Round(SAFServFunctions.CountStockBalance(mSAFConnect, RS.Field("IDGRArticle"), RS.Field("StoreID"), 0, False, False, False) + If(TargetDealState <> "P", CDec(RS.Field("Q")), -CDec(RS.Field("Q"))), 10)) < 0 Then

                                        ChangeDealStateExec = True
                                        ' Failing articles and stores are listed only when a
                                        ' single document is processed. With several IDs, the
                                        ' generic message at the end is all the user sees. Either
                                        ' way the document is left unchanged.
                                        If ParamsCount(Params, "ID") = 1 Then
                                            RS = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDReceiverStore as StoreID, SUM(R.BaseQuantity) AS Q, A.Code AS ArticleCode, S.Code AS StoreCode" & vbCrLf & _
                                                    "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf & _
                                                    "WHERE R.IDDoc=" & CStr(DocID) & " AND R.IDGRArticle=A.ID AND R.IDReceiverStore=S.ID" & DealStateFilter & vbCrLf & _
                                                    "GROUP BY R.IDGRArticle, R.IDReceiverStore, A.Code, S.Code" & vbCrLf & _
                                                    "HAVING SUM(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.SAFForwardCursor)
                                            With RS
                                                While Not .EOF
                                                    ' Repeats the same balance test for each row, now
                                                    ' with article and store codes available for the
                                                    ' error list.
                                                    If CDec(Round(SAFServFunctions.CountStockBalance(mSAFConnect, .Field("IDGRArticle"), .Field("StoreID"), 0, False, False, False) +
                                                            If(TargetDealState <> "P", CDec(RS.Field("Q")), -CDec(RS.Field("Q"))), 10)) < 0 Then
                                                        ErrList = ErrList & vbCrLf & mSAFConnect.Parent.Translate("GRArticle") & ": " & CStr(.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStore") & ": " & CStr(.Field("StoreCode"))
                                                    End If
                                                    .NextRec()
                                                End While
                                            End With
                                        End If
                                        RS = Nothing
                                        GoTo Next_Doc
                                    End If
                                    RS.NextRec()
                                End While
                                RS = Nothing
                            End If

                            ' The lot-reserve check defaults to on (1). MS SQL runs one query, and
                            ' other databases run the two-step version below.
                            If CInt(mSAFConnect.GetUserOption(CurrentUser, "SDConsignmD", "CheckLotReserve", 1, False)) Then
                                If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.MSSQL Then
                                    ' For each lot and store, this compares the current reserve
                                    ' (quantity plus RQuantity, with 0 when missing) with the
                                    ' quantity this document links to the lot. The link is added
                                    ' when leaving "P" and subtracted otherwise. For example, a
                                    ' reserve of 4 and a link of 6 when entering "P" gives -2, so
                                    ' the lot is listed.
                                    RS = mSAFConnect.Parent.InitObject("SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " & vbCrLf & _
                                        "FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle " & vbCrLf & _
                                        vbTab & "INNER JOIN DRStore S ON R.IDReceiverStore = S.ID " & vbCrLf & _
                                        vbTab & "INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q " & vbCrLf & _
                                        vbTab & vbTab & vbTab & "FROM DRStockReserveRel " & vbCrLf & _
                                        vbTab & vbTab & vbTab & "GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow " & vbCrLf & _
                                        vbTab & "INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID " & vbCrLf & _
                                        vbTab & "LEFT JOIN DCurDRStockReserve C ON (DR.ID = C.IDDRStockReserve AND C.IDDRStore = R.IDReceiverStore) " & vbCrLf & _
                                        "WHERE R.IDDoc = " & CStr(DocID) & " GROUP BY DR.SerialNo, S.Code, A.Code " & vbCrLf & _
                                        "HAVING IsNull(Sum(C.Quantity + C.RQuantity), 0) " & If(SourceDealState = "P", "+", "-") & " IsNull(Sum(Rel.Q), 0) < 0", "", "", "", SAFRecordSetType.SAFForwardSingleCursor)
                                Else
                                    ' Collects the distinct lot IDs linked to the document into a
                                    ' comma list for the IN clauses that follow. Left removes the
                                    ' trailing comma, turning "12,15," into "12,15".
                                    RS = mSAFConnect.Parent.InitObject("SELECT DISTINCT B.IDDRStockReserve FROM DDStoreDRow A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow WHERE A.IDDoc = " & CStr(DocID), "", "", "", SAFRecordSetType.SAFForwardSingleCursor)
                                    If Not RS.EOF Then
                                        DRSerialNumbers = ""
                                        While Not RS.EOF
                                            DRSerialNumbers = DRSerialNumbers & CStr(RS.Field("IDDRStockReserve")) & ","
                                            RS.NextRec()
                                        End While
                                        DRSerialNumbers = Left(DRSerialNumbers, Len(DRSerialNumbers) - 1)
                                        RS = Nothing
                                        ' Rebuilds each lot's per-store balance from the links of
                                        ' documents not in "P": receiving stores count positive
                                        ' and sending stores negative. That balance is then
                                        ' compared with this document's links, using the same sign
                                        ' rule as the MS SQL query.
                                        RS = mSAFConnect.Parent.InitObject("SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " & vbCrLf & _
                                                "FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow) " & vbCrLf & _
                                                vbTab & "INNER JOIN GRArticle A ON A.ID=R.IDGRArticle) " & vbCrLf & _
                                                vbTab & "INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID) " & vbCrLf & _
                                                vbTab & "LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q " & vbCrLf & _
                                                vbTab & vbTab & vbTab & "FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE A.IDDRStockReserve IN (" & DRSerialNumbers & ") AND D.IDReceiverStore Is Not Null AND D.DealState <> 'P' " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "GROUP BY A.IDDRStockReserve, D.IDReceiverStore " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "UNION ALL SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "WHERE A.IDDRStockReserve IN (" & DRSerialNumbers & ") AND D.IDSenderStore Is Not Null AND D.DealState <> 'P' " & vbCrLf & _
                                                vbTab & vbTab & vbTab & vbTab & vbTab & "GROUP BY A.IDDRStockReserve, D.IDSenderStore) R " & vbCrLf & _
                                                vbTab & vbTab & vbTab & "GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve) " & vbCrLf & _
                                                vbTab & "LEFT JOIN DRStore S ON C.IDDRStore = S.ID) " & vbCrLf & _
                                                "WHERE DR.ID IN (" & DRSerialNumbers & ") AND C.IDDRStore = R.IDReceiverStore AND R.IDDoc = " & CStr(DocID) & vbCrLf & _
                                                "GROUP BY DR.SerialNo, S.Code, A.Code " & vbCrLf & _
                                                "HAVING Sum(C.Q) " & If(SourceDealState = "P", "+", "-") & " Sum(Rel.Quantity) < 0", "", "", "", SAFRecordSetType.SAFForwardSingleCursor)
                                    End If
                                End If
                                ' On non-MS SQL databases with no linked lots, RS is still the
                                ' empty first query at EOF, so the document passes this check.
                                If Not RS.EOF Then
                                    ChangeDealStateExec = True
                                    While Not RS.EOF
                                        ' Each listed lot names the article, the lot's SerialNo
                                        ' and the store code on one line of the error text.
                                        ErrList = ErrList & vbCrLf & mSAFConnect.Parent.Translate("GRArticle") & ": " & CStr(RS.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStockReserve") & ": " & CStr(RS.Field("SerialNo")) & "; " & mSAFConnect.Parent.Translate("DRStore") & ": " & CStr(RS.Field("StoreCode"))
                                        RS.NextRec()
                                    End While
                                    RS = Nothing
                                    GoTo Next_Doc
                                End If
                            End If
                        End If

                        ' With auditing on, a snapshot of the header is taken before the update
                        ' (DDoc1) and another after AfterUpdate (DDoc2), and the log entry is
                        ' built from their differences.
                        AuditDDoc = mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", .SAFType, 0, 4) <> 0
                        If AuditDDoc Then
                            DDoc1 = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries" & vbCrLf & _
                                "FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType) INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" & vbCrLf & _
                                "WHERE D.ID=" & CStr(DocID), "", "", "", SAFRecordSetType.SAFForwardSingleCursor)
                        End If

                        ' Unless the source number is kept, DocNo is reset to 0 and SourceDocNo is
                        ' cleared. A change of series resets DocNo even when the source number is
                        ' kept.
                        If SourceDocNo <> "FROMSOURCEDOC" Then
                            .Field("DocNo") = 0
                            .Field("SourceDocNo") = ""
                        End If
                        If CInt(.Field("IDGRDocSeries")) <> DocSeries Then .Field("DocNo") = 0

                        ' A "" choice uses the date entered in the dialog, DELIVERYDATE copies
                        ' DeliveryDate and FROMSOURCEDOC leaves both dates alone. Any other value,
                        ' including the default Current, sets today. DealDate always follows
                        ' DocDate.
                        If DocDate = "" And WorkDate > #1/1/1900# Then
                            .Field("DocDate") = WorkDate
                            .Field("DealDate") = WorkDate
                        ElseIf DocDate = "DELIVERYDATE" Then
                            .Field("DocDate") = .Field("DeliveryDate")
                            .Field("DealDate") = .Field("DocDate")
                        ElseIf DocDate = "FROMSOURCEDOC" Then
                        Else
                            .Field("DocDate") = Today
                            .Field("DealDate") = .Field("DocDate")
                        End If

                        ' FROMSOURCEDOC keeps the prompt date as it is. COUNT recalculates it from
                        ' the document's own payment term, and a named term adds its PromptTime.
                        ' For example, a PromptTime of 30 sets PromptDate to DocDate plus 30 days,
                        ' and it must run after DocDate has been set above.
                        If PromptDate = "FROMSOURCEDOC" Then
                        ElseIf PromptDate = "COUNT" Then
                            ' A document with no payment term (ID 0) keeps its prompt date. Only
                            ' the first term row is used.
                            If CInt(.Field("IDGRTermPayment")) Then
                                DDoc = mSAFConnect.Parent.InitObject("SELECT PromptTime FROM GRTermPaymentRow WHERE IDGRTermPayment=" & CStr(.Field("IDGRTermPayment")), "", "", "", SAFRecordSetType.SAFForwardCursor)
                                If Not DDoc.EOF Then .Field("PromptDate") = CDate(.Field("DocDate")).AddDays(CInt(DDoc.Field("PromptTime")))
                                DDoc = Nothing
                            End If
                        Else
                            .Field("PromptDate") = CDate(.Field("DocDate")).AddDays(PromptTime)
                        End If

                        .Field("IDGRDocType") = DocType
                        .Field("IDGRDocSeries") = DocSeries
                        ' The new state is written last, together with the configured type and
                        ' series, so it is saved in the same Update as the other field changes.
                        .Field("DealState") = TargetDealState

                        ' A failed update is cancelled and marked as a failure. The rows,
                        ' AfterUpdate and audit are then skipped for that document.
                        If Not .Update() Then
                            .CancelUpdate()
                            ChangeDealStateExec = True
                            GoTo Next_Doc
                        End If

                        ' On MS SQL the rows take the new DealState, and leaving "P" also zeroes
                        ' their Cost. On other databases this step only zeroes Cost when leaving
                        ' "P".
                        If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.MSSQL Then
                            If SourceDealState = "P" Then
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0, DealState=N'" & Replace(TargetDealState, "'", "''") & "' WHERE IDDoc=" & CStr(DocID), SAFTypeLibNET.SQLExecuteEnum.SAFExecChange)
                            Else
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set DealState=N'" & Replace(TargetDealState, "'", "''") & "' WHERE IDDoc=" & CStr(DocID), SAFTypeLibNET.SQLExecuteEnum.SAFExecChange)
                            End If
                        Else
                            If SourceDealState = "P" Then mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0 WHERE IDDoc=" & CStr(DocID))
                        End If

                        ' Becoming plain passes the ID through a fresh parameter set so
                        ' AfterUpdate can report DealStateChanged, which is counted as a failure.
                        ' Other targets pass the ID as the third argument.
                        If TargetDealState = "" Then
                            P1 = mSAFConnect.Parent.newISAFParams
                            ParamsValue(P1, "ID", "1") = DocID
                            .Execute("AfterUpdate", P1, 0)
                            If CBool(ParamsValue(P1, "DealStateChanged")) Then ChangeDealStateExec = True
                            P1 = Nothing
                        Else
                            .Execute("AfterUpdate", Nothing, DocID)
                        End If

                        If AuditDDoc Then
                            DDoc2 = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries" & vbCrLf & _
                                "FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType) INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" & vbCrLf & _
                                "WHERE D.ID=" & CStr(DocID), "", "", "", SAFRecordSetType.SAFForwardSingleCursor)
                            With DDoc2
                                ' The log always records the state change and adds one line for
                                ' each header field that differs between the two snapshots. It
                                ' also passes the new SourceDocNo and DocDate as a whole-day OLE
                                ' Automation date number.
                                If Not .EOF Then mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.SAFAIUpdate, SAFType, DocID, SAFType & " deal state changed: """ & CStr(DDoc1.Field("DealState")) & """ -> """ & CStr(.Field("DealState")) & """" & vbCrLf & _
                                    If(CStr(DDoc1.Field("DocNo")) <> CStr(.Field("DocNo")), "DOCNO: " & CStr(DDoc1.Field("DocNo")) & " -> " & CStr(.Field("DocNo")) & vbCrLf, "") & _
                                    If(CStr(DDoc1.Field("SourceDocNo")) <> CStr(.Field("SourceDocNo")), "SOURCEDOCNO: " & CStr(DDoc1.Field("SourceDocNo")) & " -> " & CStr(.Field("SourceDocNo")) & vbCrLf, "") & _
                                    If(CDate(DDoc1.Field("DocDate")) <> CDate(.Field("DocDate")), "DOCDATE: " & CStr(DDoc1.Field("DocDate")) & " -> " & CStr(.Field("DocDate")) & vbCrLf, "") & _
                                    If(CDate(DDoc1.Field("DealDate")) <> CDate(.Field("DealDate")), "DEALDATE: " & CStr(DDoc1.Field("DealDate")) & " -> " & CStr(.Field("DealDate")) & vbCrLf, "") & _
                                    If(CStr(DDoc1.Field("DocType")) <> CStr(.Field("DocType")), "GRDOCTYPE.Code: " & CStr(DDoc1.Field("DocType")) & " -> " & CStr(.Field("DocType")) & vbCrLf, "") & _
                                    If(CStr(DDoc1.Field("DocSeries")) <> CStr(.Field("DocSeries")), "GRDOCSERIES.Code: " & CStr(DDoc1.Field("DocSeries")) & " -> " & CStr(.Field("DocSeries")) & vbCrLf, "") _
                                    , CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate))
                            End With
                            DDoc2 = Nothing
                            DDoc1 = Nothing
                        End If

                    End With
                End If
            End If
' Rejected, skipped and completed documents all land here, so each loop pass advances progress
' exactly once.
Next_Doc:
' NotifyStep starts at 0. With NotifyDelta 0, every pass posts a step. With NotifyDelta 2, steps
' are posted at documents 1, 3, 5 and so on.
Err_Next:   NotifyNo = NotifyNo + 1
            If NotifyNo > NotifyStep Then
                If Not Callback Is Nothing Then Callback.Notify(1001, enuSAFNotifies.SAFNotifyStep, "", Nothing)
                NotifyStep = NotifyStep + NotifyDelta
            End If
        Next
        ' ReturnID is always the first ID, whether or not any document changed.
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", "1")
        ' For a single document, the final message is the stock list if there is one, and
        ' otherwise Err_ChangeDealState1. Several documents get the generic message. When nothing
        ' failed, the message is empty and the result is OK.
        If ChangeDealStateExec Then
            If ParamsCount(Params, "ID") = 1 Then
                If ErrList = "" Then
                    ErrMsg = mSAFConnect.Parent.Translate("Err_ChangeDealState1")
                Else
                    ErrMsg = mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance") & vbCrLf & ErrList
                End If
            Else
                ErrMsg = mSAFConnect.Parent.Translate("Err_ChangeDealState")
            End If
        Else : ErrMsg = ""
        End If
' Reached by the explicit jumps, by runtime errors through On Error GoTo, and after a normal loop.
' It sends the final progress step that the Prepare count reserved.
ErrorExit:
        ' From here errors are ignored, so a failing callback cannot raise again during the final
        ' report and cleanup.
        On Error Resume Next
        If Callback IsNot Nothing Then
            Callback.Notify(1001, enuSAFNotifies.SAFNotifyStep, "", Nothing)
            If ErrMsg = "" Then
                Callback.Notify(1001, enuSAFNotifies.SAFNotifyOK, "", Nothing)
            Else
                Callback.MsgBox(1001, ErrMsg, SAFMsgBoxStyle.MsgBoxOKOnly + SAFMsgBoxStyle.MsgBoxExclamation, "", "", 0)
            End If
        End If
        P = Nothing
        DDoc = Nothing : RecordSet = Nothing
    End Function
End Class

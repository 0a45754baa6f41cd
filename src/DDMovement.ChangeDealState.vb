' Switches the deal state of one or more documents between none (""), pre-reserved ("P") and
' reserved ("R"), and updates their stock rows to match. It reads the state of the first ID, picks
' the target state, reads numbering and date policies from user options or from dialogs, then runs
' each ID through the same steps: load, check stock and lot balances, rewrite header fields, sync
' rows, run AfterUpdate and write an audit log. Every failure or cancel jumps to the ErrorHandler
' label, where ProcMessage decides between a silent end and a message box. Option Compare Text
' makes every string comparison in the file case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class DDMovement
    Implements ISAFObject

#Region "Functions"

    '--------------------------------------------------------------------------------------------------------------
    '   Type: function
    '   Name: ChangeDealState
    '   Action: Changes DealState to inverse state. Posts/undoes post stock movements.
    '--------------------------------------------------------------------------------------------------------------
    Public Function ChangeDealState(ByRef Params As ISAFParams)
        Const ProcName As String = "ChangeDealState"

        Dim DocSeriesID As Integer
        Dim DocTypeID As Integer
        Dim ProcMessage As String
        Dim CallBack As ISAFCallback
        Dim DocNo As Integer
        Dim DealState As String
        Dim SourceSAFType As String
        Dim SQL As String
        Dim RSet As ISAFObject
        Dim Rset1 As ISAFObject
        Dim RSet2 As ISAFObject
        Dim PrPar As ISAFParams
        Dim DocParam As ISAFParams
        Dim UpdatePar As ISAFParams
        Dim RollBack As Boolean
        Dim UserID As Integer
        Dim DocDateOption As String
        Dim TargetSAFType As String
        Dim Values As String()
        Dim SourceDocNoOption As String
        Dim ChosenDocDate As Date

        Dim TargetDealState As String

        Dim UseStockAccounting As Boolean

        Dim Text As String
        Dim ArticleTypeFilter As String
        Dim ReserveIDs As String
        Dim TotalItemCount As Integer
        Dim ProgressRatio As Integer
        Dim ProgressCount As Integer
        Dim CheckStockReserve As Boolean
        Dim CheckProductionBalance As Boolean

        Dim rsAfterInsert As ISAFObject
        Dim rsBeforeInsert As ISAFObject

        ' The generic error message is preset, so any jump to ErrorHandler that does not set
        ' ProcMessage shows it. Setting ProcMessage to "" turns a jump into a silent end.
        ProcMessage = mSAFConnect.Parent.Translate("Err_ChangeDealState")
        ' Any runtime error from here on lands in ErrorHandler with whatever ProcMessage holds at
        ' that moment.
        On Error GoTo ErrorHandler
        ' UserID holds the current user ID and is the user key for every
        ' GetUserOption call below.
        UserID = mSAFConnect.UserID

        ' CallBack is optional. Without it no progress, dialogs or messages appear, and the target
        ' state must come from Params "DealState".
        If Params.Exists("CallBack") Then
            CallBack = ParamsValue(Params, "CallBack")
        End If


        ' With more than 10 IDs the bar gets 11 steps and ProgressRatio spaces the notifications.
        ' For example, 25 IDs gives 2.5, which is rounded to even on assignment and becomes 2.
        ' With 10 or fewer IDs the bar gets one step per ID plus one, and ProgressRatio stays 0.
        If ParamsCount(Params, "ID") > 10 Then
            If Not (CallBack Is Nothing) Then
                CallBack.Notify(1001, enuSAFNotifies.Notifies_StartProgress, "", 11)
            End If
            ProgressRatio = ParamsCount(Params, "ID") / 10
        Else
            If Not (CallBack Is Nothing) Then
                CallBack.Notify(1001, enuSAFNotifies.Notifies_StartProgress, "", ParamsCount(Params, "ID") + 1)
            End If
        End If


        ' Only the first ID decides the source state. The per-document query below filters on this
        ' same DealState, so any other ID in a different state is skipped without being flagged.
        RSet = mSAFConnect.Parent.InitObject("SELECT DealState FROM GDocument WHERE ID=" & CInt(ParamsValue(Params, "ID", 1)), , , , SAFRecordSetType.SAFRecordSet_ForwardOnly)
        ' A missing first document ends with the generic message.
        If RSet Is Nothing Then GoTo ErrorHandler
        If RSet.EOF Then GoTo ErrorHandler

        DealState = RSet.Field("DealState")
        ' Only "", "P" and "R" are accepted; anything else ends with the generic message.
        ' SourceSAFType is the type name plus the source state, e.g. "DDMovement" & "P" =
        ' "DDMovementP". It serves as a key prefix for the user options below.
        If DealState = "" Or DealState = "P" Or DealState = "R" Then
            SourceSAFType = SAFType & DealState
        Else
            GoTo ErrorHandler
        End If

        ' These three types only toggle: "" goes to "P", and "P" or "R" goes back to "". No dialog
        ' is shown.
        If SAFType = "DDProduction" Or SAFType = "PDReceiptD" Or SAFType = "DDMovement" Then
            If DealState = "" Then
                TargetDealState = "P"
            Else
                TargetDealState = ""
            End If
        Else
            ' For other types the dialog offers the two states the document is not in. SAFType
            ' itself stands for the plain state. For example, from "P" it offers SAFType and
            ' Reserved, with SAFType preselected.
            If Not CallBack Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then

                PrPar = mSAFConnect.Parent.newISAFParams()
                If SourceSAFType = SAFType Then
                    ParamsValue(PrPar, "DealState") = New Object() {"PreReserved", "Reserved"}
                    ParamsValue(PrPar, "DealState", "DefaultValue") = "PreReserved"
                ElseIf SourceSAFType = SAFType & "P" Then
                    ParamsValue(PrPar, "DealState") = New Object() {SAFType, "Reserved"}
                    ParamsValue(PrPar, "DealState", "DefaultValue") = SAFType
                Else
                    ParamsValue(PrPar, "DealState") = New Object() {SAFType, "PreReserved"}
                    ParamsValue(PrPar, "DealState", "DefaultValue") = SAFType
                End If

                ParamsValue(PrPar, "DealState", "Translate") = True

                ' A cancelled dialog clears ProcMessage, so the handler just ends progress without
                ' a message.
                If CallBack.InputBox(1001, PrPar) Then
                    ' The answer maps back to a state code: SAFType gives "", PreReserved gives
                    ' "P", and anything else gives "R".
                    If CStr(ParamsValue(PrPar, "DealState")) = SAFType Then
                        TargetDealState = ""
                    Else
                        If CStr(ParamsValue(PrPar, "DealState")) = "PreReserved" Then
                            TargetDealState = "P"
                        Else
                            TargetDealState = "R"
                        End If
                    End If
                Else
                    ProcMessage = ""
                    GoTo ErrorHandler
                End If
                PrPar = Nothing
            Else
                ' Without a dialog the caller supplies the target state code directly.
                TargetDealState = ParamsValue(Params, "DealState")
            End If
        End If


        ' Moving into pre-reservation is refused unless the user option CreatePreReservation is
        ' set for SAFType. TargetSAFType adds the state letter, so DDMovement going to "P" gives
        ' "DDMovementP".
        If TargetDealState = "P" Then
            If Not CBool(mSAFConnect.GetUserOption(UserID, SAFType, "CreatePreReservation")) Then
                ProcMessage = mSAFConnect.Parent.Translate("Err_NoPreReservations")
                GoTo ErrorHandler
            End If
            TargetSAFType = SAFType & "P"
        ElseIf TargetDealState = "R" Then
            TargetSAFType = SAFType & "R"
        Else
            TargetSAFType = SAFType
        End If
        ' Both policies are read under the key "source.target", for example
        ' "DDMovement.DDMovementP". Each defaults to "Current" when the option is not set.
        SourceDocNoOption = mSAFConnect.GetUserOption(UserID, SourceSAFType & "." & TargetSAFType, "SourceDocNo", "Current")
        DocDateOption = mSAFConnect.GetUserOption(UserID, SourceSAFType & "." & TargetSAFType, "DocDate", "Current")

        ReDim Values(1)
        ' Values starts with the two translated labels, then gets each payment term code appended.
        Values(0) = mSAFConnect.Parent.Translate("Count")
        Values(1) = mSAFConnect.Parent.Translate("FromSourceDoc")

        ' Empty codes are skipped and each non-empty code grows the array by one. With codes A and
        ' B, Values ends with four entries.
        RSet = mSAFConnect.Parent.InitObject("SELECT Code FROM GRTermPayment ORDER BY Code", , , , SAFRecordSetType.SAFRecordSet_ForwardOnly)

        Do While Not RSet.EOF
            If CStr(RSet.Field("Code")) <> "" Then
                ReDim Preserve Values(UBound(Values) + 1)
                Values(UBound(Values)) = RSet.Field("Code")
            End If
            RSet.NextRec()
        Loop
        RSet = Nothing

        PrPar = mSAFConnect.Parent.newISAFParams()
        ' The second dialog lets the user override the date and number policy. "" in DocDate means
        ' the date typed into DocDateValue is used. Both answers are upper-cased before they are
        ' compared below.
        If Not CallBack Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
            ParamsValue(PrPar, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
            ParamsValue(PrPar, "DocDate", "DefaultValue") = DocDateOption
            ParamsValue(PrPar, "DocDate", "Translate") = True
            ParamsValue(PrPar, "DocDate", "SelectOnly") = True

            ParamsValue(PrPar, "DocDateValue") = Today
            ParamsValue(PrPar, "DocDateValue", "DateFormat") = True
            ParamsValue(PrPar, "DocDateValue", "DefaultValue") = Today
            ParamsValue(PrPar, "SourceDocNo") = New Object() {"Current", "FromSourceDoc"}
            ParamsValue(PrPar, "SourceDocNo", "DefaultValue") = SourceDocNoOption
            ParamsValue(PrPar, "SourceDocNo", "Translate") = True
            If CallBack.InputBox(1001, PrPar) Then
                DocDateOption = UCase(ParamsValue(PrPar, "DocDate"))
                ' A non-date entry leaves ChosenDocDate at its default, which later sends the ""
                ' policy to today.
                If IsDate(ParamsValue(PrPar, "DocDateValue")) Then ChosenDocDate = ParamsValue(PrPar, "DocDateValue")
                SourceDocNoOption = UCase(ParamsValue(PrPar, "SourceDocNo"))
            Else
                ' Cancelling here also ends silently, before any document is touched.
                ProcMessage = ""
                GoTo ErrorHandler
            End If
        End If

        ' Document type and series come from the same "source.target" option key. Zero means not
        ' configured and stops the run before the loop.
        DocTypeID = mSAFConnect.GetUserOption(UserID, SourceSAFType & "." & TargetSAFType, "GRDocType")
        DocSeriesID = mSAFConnect.GetUserOption(UserID, SourceSAFType & "." & TargetSAFType, "GRDocSeries")

        If DocTypeID = 0 Then
            ' The missing-type message is prefixed with the translated target type name.
            ProcMessage = mSAFConnect.Parent.Translate(TargetSAFType) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing") & "!"
            GoTo ErrorHandler
        ElseIf DocSeriesID = 0 Then
            ProcMessage = mSAFConnect.Parent.Translate("tTargetName") & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing") & "!"
            GoTo ErrorHandler
        End If

        Text = ""
        ArticleTypeFilter = ""

        rsBeforeInsert = Nothing
        rsAfterInsert = Nothing

        ' These two options pick the article types whose balances are checked. Both set excludes
        ' type 'S', one alone limits the check to 'G' or 'P', and neither leaves the filter empty,
        ' which skips the balance check entirely.
        CheckStockReserve = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve")
        CheckProductionBalance = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckProductionBalance")
        If CheckStockReserve And CheckProductionBalance Then
            ArticleTypeFilter = " AND R.ArticleType<>N'S'"
        ElseIf CheckStockReserve Then
            ArticleTypeFilter = " AND R.ArticleType=N'G'"
        ElseIf CheckProductionBalance Then
            ArticleTypeFilter = " AND R.ArticleType=N'P'"
        End If
        ReserveIDs = ""
        ' Each ID entry is processed in order. An ID of 0 does no work but still reaches NextItem
        ' and counts toward progress.
        For Each DocParam In ParamsObject(Params, "ID")
            DocNo = ParamsValue(DocParam, "")
            If DocNo <> 0 Then
                ' The record is opened through the SAFType object and filtered on the source state
                ' as well as the ID. Its fields are written back further down.
                Rset1 = mSAFConnect.Parent.InitObject(SAFType, , "(ID=" & DocNo & " AND DealState=N'" & DealState & "')", , SAFRecordSetType.SAFRecordSet_ForwardOnly)
                If Not Rset1 Is Nothing Then
                    With Rset1
                        ' Documents that are not in the source state, or are certified, are
                        ' skipped without setting RollBack, so they produce no error message.
                        If .EOF Then GoTo NextItem
                        If CBool(.Field("ISCertified")) Then GoTo NextItem

                        ' Balances matter only when pre-reservation is entered or left, because
                        ' those moves add or remove the document's quantities in stock.
                        If DealState = "P" Or TargetDealState = "P" Then
                            If ArticleTypeFilter <> "" Then
                                ' Quantities are summed per article and store on both sides of the
                                ' move: Income 1 marks the receiving store and Income 0 the
                                ' sending store. Pairs whose total is zero are dropped.
                                RSet2 = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 1 AS Income" & vbNewLine & _
                                    "FROM DDStoreDRow R, DRStore S" & vbNewLine & _
                                    "WHERE S.ID=R.IDReceiverStore AND R.IDDoc=" & DocNo & ArticleTypeFilter & vbNewLine & _
                                    "GROUP BY R.IDGRArticle, S.ID" & vbNewLine & _
                                    "HAVING SUM(R.BaseQuantity)<>0" & vbNewLine & _
                                    "UNION SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 0 AS Income" & vbNewLine & _
                                    "FROM DDStoreDRow R, DRStore S" & vbNewLine & _
                                    "WHERE S.ID=R.IDSenderStore AND R.IDDoc=" & DocNo & ArticleTypeFilter & vbNewLine & _
                                    "GROUP BY R.IDGRArticle, S.ID" & vbNewLine & _
                                    "HAVING SUM(R.BaseQuantity)<>0", , , , SAFRecordSetType.SAFRecordSet_ForwardOnly)

                                Do While Not RSet2.EOF
                                    ' The projected balance is the current balance plus a signed
                                    ' Q. A receiving row adds Q unless the target is "P". A
                                    ' sending row subtracts Q only when the target is "". For
                                    ' example, balance 5 with a receiving Q of 8 and target "P"
                                    ' gives 5 - 8 = -3, which is below zero, so the document is
                                    ' rejected.
                                    If CDec(Round(CountStockBalance(mSAFConnect, RSet2.Field("IDGRArticle"), RSet2.Field("StoreID")) + CDbl(If(CInt(RSet2.Field("Income")) = 1, If(TargetDealState <> "P", CDec(RSet2.Field("Q")), -CDec(RSet2.Field("Q"))), If(TargetDealState = "", -CDec(RSet2.Field("Q")), CDec(RSet2.Field("Q"))))), 10)) < 0 Then
                                        RollBack = True
                                        ' Only a single-document run lists the offending pairs.
                                        ' The query is repeated with article and store codes, and
                                        ' each pair that would go negative is added to Text.
                                        If ParamsCount(Params, "ID") = 1 Then
                                            RSet2 = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 1 AS Income, A.Code AS ArticleCode, S.Code AS StoreCode" & vbNewLine & _
                                                "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbNewLine & _
                                                "WHERE S.ID=R.IDReceiverStore AND R.IDGRArticle=A.ID AND R.IDDoc=" & DocNo & ArticleTypeFilter & vbNewLine & _
                                                "GROUP BY R.IDGRArticle, S.ID, A.Code, S.Code" & vbNewLine & _
                                                "HAVING SUM(R.BaseQuantity)<>0" & vbNewLine & _
                                                "UNION SELECT R.IDGRArticle, S.ID AS StoreID, SUM(R.BaseQuantity) AS Q, 0 AS Income, A.Code AS ArticleCode, S.Code AS StoreCode" & vbNewLine & _
                                                "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbNewLine & _
                                                "WHERE S.ID=R.IDSenderStore AND R.IDGRArticle=A.ID AND R.IDDoc=" & DocNo & ArticleTypeFilter & vbNewLine & _
                                                "GROUP BY R.IDGRArticle, S.ID, A.Code, S.Code" & vbNewLine & _
                                                "HAVING SUM(R.BaseQuantity)<>0", , , , SAFRecordSetType.SAFRecordSet_ForwardOnly)

                                            With RSet2
                                                Do While Not .EOF
                                                    If CDec(Round(CountStockBalance(mSAFConnect, .Field("IDGRArticle"), .Field("StoreID")) + CDbl(If(CInt(RSet2.Field("Income")) = 1, If(TargetDealState <> "P", CDec(RSet2.Field("Q")), -CDec(RSet2.Field("Q"))), If(TargetDealState = "", -CDec(RSet2.Field("Q")), CDec(RSet2.Field("Q"))))), 10)) < 0 Then
                                                        Text = Text & vbNewLine & mSAFConnect.Parent.Translate("GRArticle") & ": " & CStr(.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStore") & ": " & CStr(.Field("StoreCode"))
                                                    End If
                                                    .NextRec()
                                                Loop
                                            End With
                                        End If
                                        RSet2 = Nothing
                                        ' The document is left unchanged and the loop moves to the
                                        ' next ID.
                                        GoTo NextItem
                                    Else
                                        RSet2.NextRec()
                                    End If
                                Loop
                                RSet2 = Nothing
                            End If
                            ' The lot reserve check runs when CheckLotReserve (default 1) is
                            ' non-zero and StockReservePreReservation (default -1) is exactly 0.
                            If Not CInt(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckLotReserve", 1)) = 0 And CInt(mSAFConnect.GetUserOption(UserID, "DRStore", "StockReservePreReservation", -1)) = 0 Then
                                If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.DBType_SQLServer Then
                                    ' One half handles receiving stores and the other sending
                                    ' stores. Each keeps the lots whose current reserved quantity,
                                    ' after the document's relation quantity is applied, would
                                    ' drop below zero. The sign flips with the source state:
                                    ' leaving "P" adds on the receiving side and subtracts on the
                                    ' sending side.
                                    SQL = "SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " + vbNewLine + _
                                        "FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle " + vbNewLine + _
                                        vbTab + "INNER JOIN DRStore S ON R.IDReceiverStore = S.ID " + vbNewLine + _
                                        vbTab + "INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q " + vbNewLine + _
                                        vbTab + vbTab + vbTab + "FROM DRStockReserveRel " + vbNewLine + _
                                        vbTab + vbTab + vbTab + "GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow " + vbNewLine + _
                                        vbTab + "INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID " + vbNewLine + _
                                        vbTab + "LEFT JOIN DCurDRStockReserve C ON DR.ID=C.IDDRStockReserve AND C.IDDRStore=R.IDReceiverStore" + vbNewLine + _
                                        "WHERE R.IDDoc = " & CStr(DocNo) & vbNewLine + _
                                        "GROUP BY DR.SerialNo, S.Code, A.Code " + vbNewLine + _
                                        "HAVING IsNull(Sum(C.Quantity+C.RQuantity), 0) " & If(DealState = "P", "+", "-") & " IsNull(Sum(Rel.Q), 0) < 0 " + vbNewLine + _
                                        "UNION ALL SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " + vbNewLine + _
                                        "FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID = R.IDGRArticle " + vbNewLine + _
                                        vbTab + "INNER JOIN DRStore S ON R.IDSenderStore = S.ID " + vbNewLine + _
                                        vbTab + "INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q FROM DRStockReserveRel GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow " + vbNewLine + _
                                        vbTab + "INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID " + vbNewLine + _
                                        vbTab + "LEFT JOIN DCurDRStockReserve C ON DR.ID = C.IDDRStockReserve AND C.IDDRStore = R.IDSenderStore" + vbNewLine + _
                                        "WHERE R.IDDoc = " & CStr(DocNo) & vbNewLine + _
                                        "GROUP BY DR.SerialNo, S.Code, A.Code " + vbNewLine + _
                                        "HAVING IsNull(Sum(C.Quantity + C.RQuantity), 0) " & If(DealState = "P", "-", "+") & " IsNull(Sum(Rel.Q), 0) < 0 "
                                    RSet2 = mSAFConnect.Parent.InitObject(SQL, , , , SAFRecordSetType.SAFRecordSet_DbBrowser)
                                Else
                                    ' Other databases first collect the distinct reserve IDs
                                    ' linked to the document's rows, to build an IN list such as
                                    ' "12,15".
                                    RSet2 = mSAFConnect.Parent.InitObject("SELECT DISTINCT B.IDDRStockReserve " + vbNewLine + _
                                        "FROM DDStoreDRow A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow " + vbNewLine + _
                                        "WHERE A.IDDoc = " & CStr(DocNo), , , , SAFRecordSetType.SAFRecordSet_Information)
                                    ' With no linked reserves, RSet2 stays on this empty result,
                                    ' so the EOF test after the branch lets the document pass.
                                    If Not RSet2.EOF Then
                                        ReserveIDs = ""
                                        Do While Not RSet2.EOF
                                            ReserveIDs = ReserveIDs & CStr(RSet2.Field("IDDRStockReserve")) & ","
                                            RSet2.NextRec()
                                        Loop
                                        ' The loop ran at least once, so there is always a
                                        ' trailing comma to drop.
                                        ReserveIDs = Left(ReserveIDs, Len(ReserveIDs) - 1)
                                        RSet2 = Nothing
                                        ' Balances are rebuilt here from the relations of rows not
                                        ' in "P": receiving stores count positive and sending
                                        ' stores negative. The result is grouped per lot and
                                        ' store, then compared with the document's own relation
                                        ' quantities, using the same sign rule as the SQL Server
                                        ' query.
                                        SQL = "SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " + vbNewLine + _
                                            "FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow) " + vbNewLine + _
                                            vbTab + "INNER JOIN GRArticle A ON A.ID = R.IDGRArticle) " + vbNewLine + _
                                            vbTab + "INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID) " + vbNewLine + _
                                            vbTab + "LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q " + vbNewLine + _
                                            vbTab + vbTab + vbTab + "FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "WHERE A.IDDRStockReserve IN (" & ReserveIDs & ") AND D.IDReceiverStore Is Not Null AND D.DealState <> 'P' " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "GROUP BY A.IDDRStockReserve, D.IDReceiverStore " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "UNION ALL SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "WHERE A.IDDRStockReserve IN (" & ReserveIDs & ") AND D.IDSenderStore Is Not Null AND D.DealState <> 'P' " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "GROUP BY A.IDDRStockReserve, D.IDSenderStore) R " + vbNewLine + _
                                            vbTab + vbTab + vbTab + "GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve) " + vbNewLine + _
                                            vbTab + "LEFT JOIN DRStore S ON C.IDDRStore = S.ID) " + vbNewLine + _
                                            "WHERE DR.ID IN (" & ReserveIDs & ") AND C.IDDRStore = R.IDReceiverStore AND R.IDDoc = " & CStr(DocNo) + vbNewLine + _
                                            "GROUP BY DR.SerialNo, S.Code, A.Code " + vbNewLine + _
                                            "HAVING Sum(C.Q) " & If(DealState = "P", "+", "-") & " Sum(Rel.Quantity) < 0 " + vbNewLine + _
                                            "UNION ALL SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " + vbNewLine + _
                                            "FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow) " + vbNewLine + _
                                            vbTab + "INNER JOIN GRArticle A ON A.ID = R.IDGRArticle) " + vbNewLine + _
                                            vbTab + "INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID) " + vbNewLine + _
                                            vbTab + "LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q " + vbNewLine + _
                                            vbTab + vbTab + vbTab + "FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "WHERE A.IDDRStockReserve IN (" & ReserveIDs & ") AND D.IDReceiverStore Is Not Null AND D.DealState <> 'P' " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "GROUP BY A.IDDRStockReserve, D.IDReceiverStore " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "UNION ALL SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "WHERE A.IDDRStockReserve IN (" & ReserveIDs & ") AND D.IDSenderStore Is Not Null AND D.DealState <> 'P' " + vbNewLine + _
                                            vbTab + vbTab + vbTab + vbTab + vbTab + "GROUP BY A.IDDRStockReserve, D.IDSenderStore) R " + vbNewLine + _
                                            vbTab + vbTab + vbTab + "GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve) " + vbNewLine + _
                                            vbTab + "LEFT JOIN DRStore S ON C.IDDRStore = S.ID) " + vbNewLine + _
                                            "WHERE DR.ID IN (" & ReserveIDs & ") AND C.IDDRStore = R.IDSenderStore AND R.IDDoc = " & CStr(DocNo) + vbNewLine + _
                                            "GROUP BY DR.SerialNo, S.Code, A.Code " + vbNewLine + _
                                            "HAVING Sum(C.Q) " & If(DealState = "P", "-", "+") & " Sum(Rel.Quantity) < 0"
                                        RSet2 = mSAFConnect.Parent.InitObject(SQL, , , , SAFRecordSetType.SAFRecordSet_Information)
                                    End If
                                End If
                                ' Any returned row is a lot that would go negative. The document
                                ' is rejected, and each lot is added to Text with its article,
                                ' serial number and store.
                                If Not RSet2.EOF Then
                                    RollBack = True
                                    Do While Not RSet2.EOF
                                        Text = Text & vbNewLine & mSAFConnect.Parent.Translate("GRArticle") & ": " & CStr(RSet2.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStockReserve") & ": " & CStr(RSet2.Field("SerialNo")) & "; " & mSAFConnect.Parent.Translate("DRStore") & ": " & CStr(RSet2.Field("StoreCode"))
                                        RSet2.NextRec()
                                    Loop
                                    RSet2 = Nothing

                                    GoTo NextItem
                                End If
                            End If
                        End If

                        ' When GetAudit reports true for this document type, the header is
                        ' captured before and after the change so the log can show what differed.
                        UseStockAccounting = mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", .SAFType, 0, 4)
                        If UseStockAccounting Then

                            rsBeforeInsert = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries" & vbNewLine & _
                                "FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType)" & vbNewLine & _
                                vbTab & "INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" & vbNewLine & _
                                "WHERE D.ID=" & DocNo, , , , SAFRecordSetType.SAFRecordSet_Information)
                        End If
                        ' Without the UI, DocDateOption and SourceDocNoOption keep the raw user-option
                        ' values, which are not upper-cased. The comparisons with "FROMSOURCEDOC" and
                        ' "DELIVERYDATE" still match because Option Compare Text makes string
                        ' equality case-insensitive.
                        If SourceDocNoOption <> "FROMSOURCEDOC" Then
                            ' Unless the user chose to keep the source numbers, the document
                            ' number is zeroed and the source number is cleared.
                            .Field("DocNo") = 0
                            .Field("SourceDocNo") = ""
                        End If
                        ' Moving to another series always zeroes DocNo, even when the source
                        ' numbers are kept.
                        If CInt(.Field("IDGRDocSeries")) <> DocSeriesID Then .Field("DocNo") = 0

                        ' The "" option takes the entered date only if it is after 30 Dec
                        ' 1899, the zero of OLE dates. When no dialog was shown, or the entry
                        ' was not a date, ChosenDocDate keeps its default value. That value
                        ' fails this test, so the date falls through to today. FROMSOURCEDOC
                        ' keeps both dates unchanged. DealDate always follows DocDate.
                        If DocDateOption = "" And ChosenDocDate > #12/30/1899# Then
                            .Field("DocDate") = ChosenDocDate
                            .Field("DealDate") = ChosenDocDate
                        ElseIf DocDateOption = "DELIVERYDATE" Then
                            .Field("DocDate") = .Field("DeliveryDate")
                            .Field("DealDate") = .Field("DocDate")
                        ElseIf DocDateOption = "FROMSOURCEDOC" Then
                        Else
                            .Field("DocDate") = Today
                            .Field("DealDate") = .Field("DocDate")
                        End If
                        ' Type, series and state are written last, so they go out in the same
                        ' Update as the number and date changes.
                        .Field("IDGRDocType") = DocTypeID
                        .Field("IDGRDocSeries") = DocSeriesID
                        .Field("DealState") = TargetDealState
                        ' A failed Update discards every field change made above. The run is
                        ' flagged as failed, and the rows are left untouched.
                        If Not .Update() Then
                            .CancelUpdate()
                            RollBack = True
                            GoTo NextItem
                        End If

                        ' On SQL Server the rows take the new state, with quotes doubled inside
                        ' the literal. On other databases only Cost is reset here. Leaving "P"
                        ' zeroes Cost in both cases.
                        If mSAFConnect.DBType = SAFTypeLibNET.DBTypeEnum.DBType_SQLServer Then
                            If DealState = "P" Then
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0, DealState=N'" & Replace(TargetDealState, "'", "''") & "'" & vbNewLine & "WHERE IDDoc=" & DocNo, SAFTypeLibNET.SQLExecuteEnum.SQLExecute_NoDTCConnect)
                            Else
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set DealState=N'" & Replace(TargetDealState, "'", "''") & "'" & vbNewLine & "WHERE IDDoc=" & DocNo, SAFTypeLibNET.SQLExecuteEnum.SQLExecute_NoDTCConnect)
                            End If
                        Else
                            If DealState = "P" Then
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0 WHERE IDDoc=" & DocNo, SAFTypeLibNET.SQLExecuteEnum.SQLExecute_Default)
                            End If
                        End If

                        ' Only a move back to "" passes the ID in a parameter set and reads
                        ' DealStateChanged back. When that flag is set, the document counts as
                        ' failed, even though its update has already been stored.
                        If TargetDealState = "" Then
                            UpdatePar = mSAFConnect.Parent.newISAFParams()
                            ParamsValue(UpdatePar, "ID", 1) = DocNo
                            .Execute("AfterUpdate", UpdatePar)
                            If ParamsValue(UpdatePar, "DealStateChanged") Then RollBack = True
                            UpdatePar = Nothing
                        Else
                            .Execute("AfterUpdate", Nothing, DocNo)
                        End If

                        If UseStockAccounting Then

                            ' The after-snapshot uses the same query as the before-snapshot, so
                            ' the fields can be compared pair by pair.
                            rsAfterInsert = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate, D.DealState, T.Code AS DocType, S.Code AS DocSeries" & vbNewLine & _
                                                               "FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType)" & vbNewLine & _
                                                               vbTab & "INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" & vbNewLine & _
                                                               "WHERE D.ID=" & DocNo, , , , SAFRecordSetType.SAFRecordSet_Information)

                            With rsAfterInsert
                                ' The log always records the old and new state, plus one line for
                                ' each number, date, type code or series code that differs. The
                                ' source number and the DocDate (as an OLE number) are passed as
                                ' extra log arguments.
                                If (Not .EOF) Then

                                    'AUDITOVÁNÍ
                                    With mSAFConnect
                                        .WriteLog(LogActionEnum.LogAction_DealStateChanged, SAFType, DocNo, SAFType & " deal state changed: """ & CStr(rsBeforeInsert.Field("DealState")) & """ -> """ & CStr(rsAfterInsert.Field("DealState")) & """" + vbNewLine +
                                                  If(CStr(rsBeforeInsert.Field("DocNo")) <> CStr(rsAfterInsert.Field("DocNo")), "DOCNO: " & CStr(rsBeforeInsert.Field("DocNo")) & " -> " & CStr(rsAfterInsert.Field("DocNo")) & vbNewLine, "") +
                                                  If(CStr(rsBeforeInsert.Field("SourceDocNo")) <> CStr(rsAfterInsert.Field("SourceDocNo")), "SOURCEDOCNO: " & CStr(rsBeforeInsert.Field("SourceDocNo")) & " -> " & CStr(rsAfterInsert.Field("SourceDocNo")) & vbNewLine, "") +
                                                  If(CDate(rsBeforeInsert.Field("DocDate")) <> CDate(rsAfterInsert.Field("DocDate")), "DOCDATE: " & CStr(rsBeforeInsert.Field("DocDate")) & " -> " & CStr(rsAfterInsert.Field("DocDate")) & vbNewLine, "") +
                                                  If(CDate(rsBeforeInsert.Field("DealDate")) <> CDate(rsAfterInsert.Field("DealDate")), "DEALDATE: " & CStr(rsBeforeInsert.Field("DealDate")) & " -> " & CStr(rsAfterInsert.Field("DealDate")) & vbNewLine, "") +
                                                  If(CStr(rsBeforeInsert.Field("DocType")) <> CStr(rsAfterInsert.Field("DocType")), "GRDOCTYPE.Code: " & CStr(rsBeforeInsert.Field("DocType")) & " -> " & CStr(rsAfterInsert.Field("DocType")) & vbNewLine, "") +
                                                  If(CStr(rsBeforeInsert.Field("DocSeries")) <> CStr(rsAfterInsert.Field("DocSeries")), "GRDOCSERIES.Code: " & CStr(rsBeforeInsert.Field("DocSeries")) & " -> " & CStr(rsAfterInsert.Field("DocSeries")) & vbNewLine, ""), CStr(rsAfterInsert.Field("SourceDocNo")), CDate(rsAfterInsert.Field("DocDate")).ToOADate())
                                    End With
                                End If
                            End With
                            ' Both snapshots are cleared so the next document takes fresh ones.
                            rsAfterInsert = Nothing
                            rsBeforeInsert = Nothing
                        End If
                    End With
                End If
            End If
' Every skip, rejection and normal completion arrives here. With ProgressRatio 2, the check fires
' at items 1, 3, 5 and so on. With ratio 0, it fires at every item.
NextItem:
            ProgressCount = ProgressCount + 1
            If ProgressCount > TotalItemCount Then
                If Not (CallBack Is Nothing) Then
                    CallBack.Notify(1001, enuSAFNotifies.Notifies_Progress, "", Nothing)
                End If
                TotalItemCount = TotalItemCount + ProgressRatio
            End If
        Next

        ' ReturnID always carries the first ID, whether or not any document changed.
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", 1)
        ' A single document with collected Text shows the stock or lot list. A single document
        ' without Text shows Err_ChangeDealState1. Several documents show only the generic
        ' message, even when Text was filled.
        If RollBack Then
            If ParamsCount(Params, "ID") = 1 Then
                If Text = "" Then
                    ProcMessage = mSAFConnect.Parent.Translate("Err_ChangeDealState1")
                Else
                    ProcMessage = mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance") & vbNewLine & Text
                End If
            Else
                ProcMessage = mSAFConnect.Parent.Translate("Err_ChangeDealState")
            End If
        Else
            ' No failure leaves ProcMessage empty, so the handler closes the progress bar instead
            ' of showing a message.
            ProcMessage = ""
        End If

' Normal completion falls through into this label as well. Resume Next keeps the cleanup running
' even if a callback call fails.
ErrorHandler:
        On Error Resume Next
        If Not CallBack Is Nothing Then
            ' After the final progress step, an empty ProcMessage ends the progress bar. Any other
            ' text is shown in a message box instead.
            CallBack.Notify(1001, enuSAFNotifies.Notifies_Progress, "", Nothing)
            If ProcMessage = "" Then
                CallBack.Notify(1001, enuSAFNotifies.Notifies_EndProgress, "", Nothing)
            Else
                CallBack.MsgBox(1001, ProcMessage, vbOKOnly)
            End If
        End If

        ' The function never assigns its return value. Results reach the caller through Params
        ' "ReturnID" and the callback.
        PrPar = Nothing
        RSet = Nothing
        Rset1 = Nothing

    End Function

#End Region


End Class

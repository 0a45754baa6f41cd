' Moves the documents listed in Params between the plain, pre-reserved ("P") and reserved ("R")
' deal states. The first ID's current state is the source. The target comes from a dialog or from
' the DealState parameter. The target document type, series, date rule and numbering rule come
' from user options keyed by the source and target pair. Each document is then checked against
' stock balances and lot reserves, and if it passes, its header is rewritten, its rows are
' updated, AfterUpdate runs and an audit entry may be logged. Skipped documents only set a flag
' that becomes one message at the end. Errors and cancels both exit through the err_ label. Option
' Compare Text makes every string comparison here case-insensitive, which the option-value tests
' rely on.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class SDExpenseD
    Implements ISAFObject

    ''' <summary>
    ''' Params carries the ID list (the first is read under key "1"), plus optional CallBack, NoUI
    ''' and DealState entries. No return value is assigned, so results reach the caller through
    ''' Params "ReturnID" and the callback's status and message calls.
    ''' </summary>
    Public Function ChangeDealState(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        Dim callback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback = Nothing

        ' Default message for the err_ handler. Any runtime error after the next line jumps there
        ' with this text, while a user cancel blanks it so the handler only hides the status.
        Dim err_ChangeDealState As String = mSAFConnect.Parent.Translate("Err_ChangeDealState", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage)
        On Error GoTo err_
        Dim UserID As Integer = mSAFConnect.UserID
        Dim grecs As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim rec As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim recA As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim DealState As String
        Dim SourceDealState As String
        Dim SourceDocNoOption As String
        Dim DocDateOption As String
        Dim NewDocDateValue As Date
        Dim parNew As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Dim parID As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
        Dim NewDealState As String
        Dim NewDealType As String
        Dim NewDocType As Integer
        Dim NewDocSeries As Integer
        ' Set whenever a document is skipped for any reason (stock, lot reserve, failed Update, or
        ' AfterUpdate reporting DealStateChanged), not only for stock shortages. It decides the
        ' final message.
        Dim passiveInStockBal As Boolean = False

        If Params.Exists("CallBack") Then
            callback = ParamsValue(Params, "CallBack")
        End If

        Dim ItemsCount As Integer
        Dim p As Integer
        ' Progress stepping. With more than 10 IDs the status gets 11 steps. For example, 30 IDs
        ' give ItemsCount 3, so the status clears at the 1st, 4th, 7th ID and so on. With 10 or
        ' fewer, ItemsCount stays 0 and the status clears after every ID.
        If ParamsCount(Params, "ID") > 10 Then
            If Not callback Is Nothing Then callback.Notify(1001, enuSAFNotifies.SAFNotifyErrors, "", 11)
            ' Assigning the Double quotient to an Integer rounds it, so 25 IDs give 2 (half rounds
            ' to even) and 26 IDs give 3.
            ItemsCount = ParamsCount(Params, "ID") / 10
        Else
            If Not callback Is Nothing Then callback.Notify(1001, enuSAFNotifies.SAFNotifyErrors, "", ParamsCount(Params, "ID") + 1)
        End If
        ' The first ID's state is used as the source state for the whole batch. Later documents in
        ' another state are not found by the filtered query in the loop and are passed over.
        grecs = mSAFConnect.Parent.InitObject("SELECT DealState FROM GDocument WHERE ID=" & CInt(ParamsValue(Params, "ID", "1")), "", "", "", Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.ForwardOnly)
        If grecs Is Nothing Then
            GoTo err_
        ElseIf grecs.EOF Then
            GoTo err_
        Else
            SourceDealState = grecs.Field("DealState")
            ' Only the three known states are accepted. DealState becomes SAFType plus the suffix,
            ' for example SAFType & "P", and names the source in option keys and in the dialog
            ' choices below.
            If SourceDealState = "" Or SourceDealState = "P" Or SourceDealState = "R" Then
                DealState = Me.SAFType & SourceDealState
            Else
                GoTo err_
            End If
        End If

        ' The dialog offers only the two states other than the source, with translated labels.
        ' Without a callback, or with NoUI, the target suffix is read directly from Params
        ' "DealState".
        If Not callback Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
            parNew = mSAFConnect.Parent.newISAFParams
            If DealState = Me.SAFType Then
                ParamsValue(parNew, "DealState") = New Object() {"PreReserved", "Reserved"}
                ParamsValue(parNew, "DealState", "DefaultValue") = "PreReserved"
            ElseIf DealState = Me.SAFType & "P" Then
                ParamsValue(parNew, "DealState") = New Object() {Me.SAFType, "Reserved"}
                ParamsValue(parNew, "DealState", "DefaultValue") = Me.SAFType
            Else
                ParamsValue(parNew, "DealState") = New Object() {Me.SAFType, "PreReserved"}
                ParamsValue(parNew, "DealState", "DefaultValue") = Me.SAFType
            End If
            ParamsValue(parNew, "DealState", "Translate") = True
            If callback.InputBox(1001, parNew, SAFMsgBoxStyle.OKCancel, "") Then
                ' Maps the chosen label back to the stored suffix: SAFType gives "", PreReserved
                ' gives "P", and anything else gives "R".
                If CStr(ParamsValue(parNew, "DealState")) = Me.SAFType Then
                    NewDealState = ""
                ElseIf CStr(ParamsValue(parNew, "DealState")) = "PreReserved" Then
                    NewDealState = "P"
                Else
                    NewDealState = "R"
                End If
            Else
                err_ChangeDealState = ""
                GoTo err_
            End If
            parNew = Nothing
        Else
            ' The value is used as given. Only "P" and "R" select a suffixed NewDealType; any
            ' other value selects plain SAFType.
            NewDealState = ParamsValue(Params, "DealState")
        End If

        ' Moving into pre-reservation is allowed only when the user option CreatePreReservation is
        ' set. Its default of 0 refuses it.
        If NewDealState = "P" Then
            If Not CBool(mSAFConnect.GetUserOption(UserID, Me.SAFType, "CreatePreReservation", 0, False)) Then
                err_ChangeDealState = mSAFConnect.Parent.Translate("Err_NoPreReservations", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage)
                GoTo err_
            End If
            NewDealType = Me.SAFType & "P"
        ElseIf NewDealState = "R" Then
            NewDealType = Me.SAFType & "R"
        Else
            NewDealType = Me.SAFType
        End If
        ' Options are keyed by "<source>.<target>". For example, SAFType & "P" & "." & SAFType &
        ' "R" is used when going from pre-reserved to reserved, so each transition has its own
        ' defaults, document type and series.
        SourceDocNoOption = mSAFConnect.GetUserOption(UserID, DealState & "." & NewDealType, "SourceDocNo", "Current", False)
        DocDateOption = mSAFConnect.GetUserOption(UserID, DealState & "." & NewDealType, "DocDate", "Current", False)

        parNew = mSAFConnect.Parent.newISAFParams
        ' A second dialog lets the user override how DocDate and the document number are set.
        ' Choices are upper-cased here. On the NoUI path the stored option values are kept as they
        ' are, and they still match the upper-case tests because of Option Compare Text.
        If Not callback Is Nothing And Not CBool(ParamsValue(Params, "NoUI")) Then
            ParamsValue(parNew, "DocDate") = New Object() {"", "Current", "DeliveryDate", "FromSourceDoc"}
            ParamsValue(parNew, "DocDate", "DefaultValue") = DocDateOption
            ParamsValue(parNew, "DocDate", "Translate") = True
            ParamsValue(parNew, "DocDate", "SelectOnly") = True
            ParamsValue(parNew, "DocDateValue") = Today
            ParamsValue(parNew, "DocDateValue", "DateFormat") = True
            ParamsValue(parNew, "DocDateValue", "DefaultValue") = Today
            ParamsValue(parNew, "SourceDocNo") = New Object() {"Current", "FromSourceDoc"}
            ParamsValue(parNew, "SourceDocNo", "DefaultValue") = SourceDocNoOption
            ParamsValue(parNew, "SourceDocNo", "Translate") = True
            If callback.InputBox(1001, parNew, SAFMsgBoxStyle.OKCancel, "") Then
                DocDateOption = UCase(CStr(ParamsValue(parNew, "DocDate")))
                ' An invalid date entry leaves NewDocDateValue at its Date default, which the date
                ' test in the loop treats as no date.
                If IsDate(ParamsValue(parNew, "DocDateValue")) Then
                    NewDocDateValue = ParamsValue(parNew, "DocDateValue")
                End If
                SourceDocNoOption = UCase(CStr(ParamsValue(parNew, "SourceDocNo")))
            Else
                err_ChangeDealState = ""
                GoTo err_
            End If

        End If

        ' Both the target type and the target series must be configured for this transition. A 0,
        ' which is also the default, aborts before any document is touched.
        NewDocType = mSAFConnect.GetUserOption(UserID, DealState & "." & NewDealType, "GRDocType", 0, False)
        NewDocSeries = mSAFConnect.GetUserOption(UserID, DealState & "." & NewDealType, "GRDocSeries", 0, False)
        If NewDocType = 0 Then
            err_ChangeDealState = mSAFConnect.Parent.Translate(NewDealType, SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & "!"
            GoTo err_
        ElseIf NewDocSeries = 0 Then
            err_ChangeDealState = mSAFConnect.Parent.Translate("tTargetName", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & "!"
            GoTo err_
        End If

        ' Collects one line per failing article/store or lot across the checks. It is shown only
        ' when exactly one ID was passed.
        Dim ArticleCodes As String = ""
        Dim sqlArticleTypeFilter As String = ""
        Dim recAudit As Mellaria.SAF.SAFTypeLibNET.ISAFObject = Nothing
        ' These two options choose which article types the stock-balance check covers. Both set
        ' covers everything except S, stock only covers G, production only covers P, and neither
        ' skips the stock check.
        Dim CheckStockReserve As Boolean = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve", 0, False)
        Dim CheckProductionBalance As Boolean = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckProductionBalance", 0, False)
        If CheckStockReserve And CheckProductionBalance Then
            sqlArticleTypeFilter = " AND R.ArticleType<>N'S'"
        ElseIf CheckStockReserve Then
            sqlArticleTypeFilter = " AND R.ArticleType=N'G'"
        ElseIf CheckProductionBalance Then
            sqlArticleTypeFilter = " AND R.ArticleType=N'P'"
        End If
        Dim StockReserveList As String = ""
        Dim changeStateAudit As Boolean
        Dim i As Integer
        Dim DocID As Integer
        ' Each ID is processed on its own. A document that fails a check jumps to Next_ID and only
        ' sets passiveInStockBal, so the remaining documents still change state.
        For Each parID In ParamsObject(Params, "ID")
            DocID = ParamsValue(parID, "")
            If DocID <> 0 Then
                ' Filtering on SourceDealState passes over documents not in the batch's source
                ' state. An empty result or a certified document is skipped as well.
                rec = mSAFConnect.Parent.InitObject(Me.SAFType, "", "(ID=" & DocID & " AND DealState=N'" & SourceDealState & "')", "", Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.ForwardOnly)
                If Not rec Is Nothing Then
                    With rec
                        If .EOF Then
                            GoTo Next_ID
                        ElseIf .Field("ISCertified") Then
                            GoTo Next_ID
                        ElseIf SourceDealState = "P" Or NewDealState = "P" Then
                            If sqlArticleTypeFilter <> "" Then
                                'lookup item row where item is missing in stock balance
                                recA = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDSenderStore as StoreID, SUM(R.BaseQuantity) AS Q FROM DDStoreDRow R WHERE R.IDDoc=" & DocID & " AND R.IDSenderStore IS NOT NULL" & sqlArticleTypeFilter & " GROUP BY R.IDGRArticle, R.IDSenderStore HAVING SUM(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.ForwardOnly)
                                Do Until recA.EOF
                                    ' The new balance is the current stock balance minus Q, unless
                                    ' the target is P, in which case Q is added. The result is
                                    ' rounded to 10 decimals. For example, balance 5 and Q 8 going
                                    ' from P to R gives -3, so the document is blocked.
                                    If CDec(SAFServFunctions.Round(
                                        CDec(SAFServFunctions.CountStockBalance(mSAFConnect, recA.Field("IDGRArticle"), recA.Field("StoreID"), 0, False, False, False)) +
                                            If(NewDealState <> "P", -CDec(recA.Field("Q")), CDec(recA.Field("Q"))), 10)) < 0 Then
                                        passiveInStockBal = True
                                        ' For a single document the rows are read again with
                                        ' article and store codes, so every failing line can be
                                        ' listed in the final message. With several IDs only the
                                        ' flag is set.
                                        If ParamsCount(Params, "ID") = 1 Then
                                            recA = mSAFConnect.Parent.InitObject("SELECT R.IDGRArticle, R.IDSenderStore as StoreID, SUM(R.BaseQuantity) AS Q, A.Code AS ArticleCode, S.Code AS StoreCode FROM DDStoreDRow R, GRArticle A, DRStore S WHERE R.IDDoc=" & DocID & " AND R.IDGRArticle=A.ID AND R.IDSenderStore=S.ID" & sqlArticleTypeFilter & " GROUP BY R.IDGRArticle, R.IDSenderStore, A.Code, S.Code HAVING SUM(R.BaseQuantity)<>0", "", "", "", SAFRecordSetType.ForwardOnly)
                                            With recA
                                                Do Until .EOF
                                                    If CDec(SAFServFunctions.Round(
                                                            CDec(SAFServFunctions.CountStockBalance(mSAFConnect, .Field("IDGRArticle"), .Field("StoreID"), 0, False, False, False)) +
                                                                If(NewDealState <> "P", -CDec(recA.Field("Q")), CDec(recA.Field("Q"))), 10)) < 0 Then
                                                        ArticleCodes &= vbNewLine & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & ": " & CStr(.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & ": " & CStr(.Field("StoreCode"))
                                                    End If
                                                    .NextRec()
                                                Loop
                                            End With
                                        End If
                                        recA = Nothing
                                        ' Leaving the document here also abandons the outer loop,
                                        ' whose recordset may have been replaced by the detailed
                                        ' query above.
                                        GoTo Next_ID
                                    End If
                                    recA.NextRec()
                                Loop
                                recA = Nothing
                            End If
                            ' The lot check runs when CheckLotReserve is non-zero (default 1) and
                            ' StockReservePreReservation is 0. With the latter at its default of
                            ' -1, the check is skipped.
                            If Not CInt(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckLotReserve", 1, False)) = 0 And CInt(mSAFConnect.GetUserOption(UserID, "DRStore", "StockReservePreReservation", -1, False)) = 0 Then
                                ' SQL Server path. For each lot, store and article, the current
                                ' reserve (Quantity + RQuantity) is combined with this document's
                                ' linked quantity, subtracted when leaving P and added otherwise.
                                ' Every group that ends below zero is returned.
                                If mSAFConnect.DBType = DBTypeEnum.dbSQLServer Then
                                    recA = mSAFConnect.Parent.InitObject("SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode " _
                                        & "FROM DDStoreDRow R INNER JOIN GRArticle A ON A.ID=R.IDGRArticle INNER JOIN DRStore S ON R.IDSenderStore = S.ID" _
                                        & " INNER JOIN (SELECT IDDDStoreDRow, IDDRStockReserve, Sum(Quantity) AS Q FROM DRStockReserveRel GROUP BY IDDDStoreDRow, IDDRStockReserve) Rel ON R.ID = Rel.IDDDStoreDRow" _
                                        & " INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID" _
                                        & " LEFT JOIN DCurDRStockReserve C ON DR.ID = C.IDDRStockReserve" _
                                        & " WHERE C.IDDRStore = R.IDSenderStore AND R.IDDoc = " & DocID _
                                        & " GROUP BY DR.SerialNo, S.Code, A.Code" _
                                        & " HAVING Sum(C.Quantity + C.RQuantity) " & If(SourceDealState = "P", "-", "+") & " Sum(Rel.Q) < 0" _
                                        , "", "", "", SAFRecordSetType.Dynamic)
                                Else
                                    ' Other databases. The document's linked lot IDs are gathered
                                    ' first, then each lot's current balance per store is built
                                    ' from rows not in state P. Receiver-store quantities count as
                                    ' positive and sender-store quantities as negative.
                                    recA = mSAFConnect.Parent.InitObject("SELECT DISTINCT B.IDDRStockReserve FROM DDStoreDRow A INNER JOIN DRStockReserveRel B ON A.ID = B.IDDDStoreDRow WHERE A.IDDoc = " & DocID, "", "", "", SAFRecordSetType.Dynamic)
                                    ' With no lot links, recA stays on this empty recordset, so
                                    ' the EOF test below finds nothing to report.
                                    If Not recA.EOF Then
                                        StockReserveList = ""
                                        Do Until recA.EOF
                                            StockReserveList &= CStr(recA.Field("IDDRStockReserve")) & ","
                                            recA.NextRec()
                                        Loop
                                        ' Drops the trailing comma, so "12,15," becomes "12,15"
                                        ' for both IN lists.
                                        StockReserveList = Left(StockReserveList, Len(StockReserveList) - 1)
                                        recA = Nothing
                                        recA = mSAFConnect.Parent.InitObject("SELECT DR.SerialNo, S.Code AS StoreCode, A.Code AS ArticleCode" _
                                            & " FROM (((((DDStoreDRow R INNER JOIN DRStockReserveRel Rel ON R.ID = Rel.IDDDStoreDRow)" _
                                            & " INNER JOIN GRArticle A ON A.ID=R.IDGRArticle)" _
                                            & " INNER JOIN DRStockReserve DR ON Rel.IDDRStockReserve = DR.ID)" _
                                            & " LEFT JOIN (SELECT R.IDDRStockReserve, R.IDDRStore, Sum(R.RQ) AS Q " _
                                            & "FROM (SELECT A.IDDRStockReserve, D.IDReceiverStore AS IDDRStore, Sum(A.Quantity) AS RQ" _
                                            & " FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID" _
                                            & " WHERE A.IDDRStockReserve IN (" & StockReserveList & ")" _
                                            & " AND D.IDReceiverStore Is Not Null " _
                                            & " AND D.DealState <> 'P'" _
                                            & " GROUP BY A.IDDRStockReserve, D.IDReceiverStore" _
                                            & " UNION ALL" _
                                            & " SELECT A.IDDRStockReserve, D.IDSenderStore AS IDDRStore, -Sum(A.Quantity) AS RQ" _
                                            & " FROM DRStockReserveRel A INNER JOIN DDStoreDRow D ON A.IDDDStoreDRow = D.ID" _
                                            & " WHERE A.IDDRStockReserve IN (" & StockReserveList & ")" _
                                            & " AND D.IDSenderStore Is Not Null" _
                                            & " AND D.DealState <> 'P'" _
                                            & " GROUP BY A.IDDRStockReserve, D.IDSenderStore) R" _
                                            & " GROUP BY R.IDDRStockReserve, R.IDDRStore) C ON DR.ID = C.IDDRStockReserve)" _
                                            & " LEFT JOIN DRStore S ON C.IDDRStore = S.ID)" _
                                            & " WHERE DR.ID IN (" & StockReserveList & ")" _
                                            & " AND C.IDDRStore = R.IDSenderStore AND R.IDDoc = " & DocID _
                                            & " GROUP BY DR.SerialNo, S.Code, A.Code" _
                                            & " HAVING Sum(C.Q) " & If(SourceDealState = "P", "-", "+") & " Sum(Rel.Quantity) < 0" _
                                            , "", "", "", SAFRecordSetType.Dynamic)
                                    End If
                                End If
                                ' Any returned row means a lot would go negative. All such rows
                                ' are listed with article, lot serial and store, and the document
                                ' is skipped.
                                If Not recA.EOF Then
                                    passiveInStockBal = True
                                    Do Until recA.EOF
                                        ArticleCodes &= vbNewLine & mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & ": " & CStr(recA.Field("ArticleCode")) & "; " & mSAFConnect.Parent.Translate("DRStockReserve", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & ": " & CStr(recA.Field("SerialNo")) & "; " & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & ": " & CStr(recA.Field("StoreCode"))
                                        recA.NextRec()
                                    Loop
                                    recA = Nothing
                                    GoTo Next_ID
                                End If
                            End If
                        End If
                        ' When auditing is on, the number, dates, state, type and series are read
                        ' before any change, so they can be compared with the row read again after
                        ' AfterUpdate.
                        changeStateAudit = mSAFConnect.GetAudit(mSAFConnect.UserID, "Document", .SAFType, 0, 4)
                        If changeStateAudit Then
                            recAudit = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate" _
                                & ", D.DealState, T.Code AS DocType, S.Code AS DocSeries" _
                                & " FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType)" _
                                & " INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries" _
                                & " WHERE D.ID=" & DocID, "", "", "", SAFRecordSetType.Dynamic)
                        End If
                        ' Unless the source number is kept, DocNo is reset to 0 and SourceDocNo is
                        ' cleared. A series change resets DocNo in every case.
                        If SourceDocNoOption = "FROMSOURCEDOC" Then
                        Else
                            .Field("DocNo") = 0
                            .Field("SourceDocNo") = ""
                        End If
                        If CInt(.Field("IDGRDocSeries")) <> NewDocSeries Then
                            .Field("DocNo") = 0
                        End If
                        ' NewDocDateValue stays at the Date default when no valid date was
                        ' entered or NoUI is set. That fails this test, so an empty DocDate choice
                        ' falls to the Else branch and uses today.
                        If DocDateOption = "" AndAlso NewDocDateValue > #12/30/1899# Then
                            .Field("DocDate") = NewDocDateValue
                            .Field("DealDate") = NewDocDateValue
                        ElseIf DocDateOption = "DELIVERYDATE" Then
                            .Field("DocDate") = .Field("DeliveryDate")
                            .Field("DealDate") = .Field("DocDate")
                        ElseIf DocDateOption = "FROMSOURCEDOC" Then
                        Else
                            .Field("DocDate") = Today
                            .Field("DealDate") = .Field("DocDate")
                        End If
                        ' Type, series and state are saved in one Update together with the number
                        ' and date changes. On failure the edit is cancelled and the document
                        ' counts as skipped.
                        .Field("IDGRDocType") = NewDocType
                        .Field("IDGRDocSeries") = NewDocSeries
                        .Field("DealState") = NewDealState
                        If Not .Update() Then
                            .CancelUpdate()
                            passiveInStockBal = True
                            GoTo Next_ID
                        End If
                        ' Row DealState is updated only on SQL Server. Leaving P zeroes row Cost
                        ' on either database type.
                        If mSAFConnect.DBType = DBTypeEnum.dbSQLServer Then
                            If SourceDealState = "P" Then
                                'take data from DDStoreDRow.Cost for preserved doc
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0, DealState=N'" & Replace(NewDealState, "'", "''") & "' WHERE IDDoc=" & DocID, SQLExecuteEnum.NoRecords)
                            Else
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set DealState=N'" & Replace(NewDealState, "'", "''") & "' WHERE IDDoc=" & DocID, SQLExecuteEnum.NoRecords)
                            End If
                        Else
                            If SourceDealState = "P" Then
                                'take data from DDStoreDRow.Cost for preserved doc
                                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow Set Cost=0 WHERE IDDoc=" & DocID, SQLExecuteEnum.Standard)
                            End If
                        End If
                        ' Returning to the plain state calls AfterUpdate with an ID parameter and
                        ' reads back DealStateChanged. A true value sets passiveInStockBal, so the
                        ' end message is shown. Other targets pass DocID directly.
                        If NewDealState = "" Then
                            parNew = mSAFConnect.Parent.newISAFParams
                            ParamsValue(parNew, "ID", "1") = DocID
                            .Execute("AfterUpdate", parNew, 0)
                            If ParamsValue(parNew, "DealStateChanged") Then passiveInStockBal = True
                            parNew = Nothing
                        Else
                            .Execute("AfterUpdate", Nothing, DocID)
                        End If
                        ' Only changed fields are logged, each as "old -> new". The entry also
                        ' carries the new SourceDocNo and DocDate converted to an integer OLE
                        ' Automation day number.
                        If changeStateAudit Then
                            recA = mSAFConnect.Parent.InitObject("SELECT D.DocNo, D.SourceDocNo, D.DocDate, D.DealDate" _
                                & ", D.DealState, T.Code AS DocType, S.Code AS DocSeries" _
                                & " FROM (GDocument D INNER JOIN GRDocType T ON T.ID=D.IDGRDocType)" _
                                & " INNER JOIN GRDocSeries S ON S.ID=D.IDGRDocSeries WHERE D.ID=" & DocID, "", "", "", SAFRecordSetType.Dynamic)
                            With recA
                                If Not .EOF Then
                                    mSAFConnect.WriteLog(LogActionEnum.Updated _
                                        , Me.SAFType _
                                        , DocID _
                                        , Me.SAFType & " deal state changed: """ & CStr(recAudit.Field("DealState")) & """ -> """ & CStr(.Field("DealState")) & """" & vbNewLine _
                                            & If(CStr(recAudit.Field("DocNo")) = CStr(.Field("DocNo")), "", "DOCNO: " & CStr(recAudit.Field("DocNo")) & " -> " & CStr(.Field("DocNo")) & vbNewLine) _
                                            & If(CStr(recAudit.Field("SourceDocNo")) = CStr(.Field("SourceDocNo")), "", "SOURCEDOCNO: " & CStr(recAudit.Field("SourceDocNo")) & " -> " & CStr(.Field("SourceDocNo")) & vbNewLine) _
                                            & If(CDate(recAudit.Field("DocDate")) = CDate(.Field("DocDate")), "", "DOCDATE: " & CStr(recAudit.Field("DocDate")) & " -> " & CStr(.Field("DocDate")) & vbNewLine) _
                                            & If(CDate(recAudit.Field("DealDate")) = CDate(.Field("DealDate")), "", "DEALDATE: " & CStr(recAudit.Field("DealDate")) & " -> " & CStr(.Field("DealDate")) & vbNewLine) _
                                            & If(CStr(recAudit.Field("DocType")) = CStr(.Field("DocType")), "", "GRDOCTYPE.Code: " & CStr(recAudit.Field("DocType")) & " -> " & CStr(.Field("DocType")) & vbNewLine) _
                                            & If(CStr(recAudit.Field("DocSeries")) = CStr(.Field("DocSeries")), "", "GRDOCSERIES.Code: " & CStr(recAudit.Field("DocSeries")) & " -> " & CStr(.Field("DocSeries")) & vbNewLine) _
                                        , CStr(.Field("SourceDocNo")) _
                                        , CInt(CDate(.Field("DocDate")).ToOADate()))
                                End If
                            End With
                            recA = Nothing
                            recAudit = Nothing
                        End If
                    End With
                End If
            End If
' Reached for every ID, whether changed or skipped, so progress advances once per ID.
Next_ID:
            i = i + 1
            If i > p Then
                If Not callback Is Nothing Then
                    callback.Notify(1001, enuSAFNotifies.SAFClearStatus, "", Nothing)
                End If
                p = p + ItemsCount
            End If
        Next
        ' ReturnID is always the first ID, whether or not that document changed.
        ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", "1")
        ' A single document gets a specific message: its listed lines, or Err_ChangeDealState1
        ' when nothing was listed. Several documents get the generic message. With no skips the
        ' message is empty and the status is only hidden.
        If passiveInStockBal Then
            If ParamsCount(Params, "ID") = 1 Then
                If ArticleCodes = "" Then
                    err_ChangeDealState = mSAFConnect.Parent.Translate("Err_ChangeDealState1", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage)
                Else
                    err_ChangeDealState = mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage) & vbNewLine & ArticleCodes
                End If
            Else
                err_ChangeDealState = mSAFConnect.Parent.Translate("Err_ChangeDealState", SAFLanguageEnum.DatabaseLanguage, SAFLanguageEnum.UserLanguage)
            End If
        Else
            err_ChangeDealState = ""
        End If

' Shared exit for success, cancel and runtime errors. Resume Next keeps cleanup from raising. The
' callback hides the status for an empty message and otherwise shows the message.
err_:
        On Error Resume Next
        If Not callback Is Nothing Then
            callback.Notify(1001, enuSAFNotifies.SAFClearStatus, "", Nothing)
            If err_ChangeDealState = "" Then
                callback.Notify(1001, enuSAFNotifies.SAFHideStatus, "", Nothing)
            Else
                callback.MsgBox(1001, err_ChangeDealState, SAFMsgBoxStyle.Exclamation, "", "", 0)
            End If
        End If
        parNew = Nothing
        grecs = Nothing
        rec = Nothing
    End Function

End Class

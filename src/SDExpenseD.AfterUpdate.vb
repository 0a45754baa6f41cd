' After an expense document is saved, this code rebuilds its package-article rows, can check stock
' balances for the goods being shipped, and can switch the document and its rows to deal state
' 'P'. It then runs the generic GDocument AfterUpdate with the same Params. Params supplies ID,
' CallBack and DocObj, and it gets DocObj and DealStateChanged written back. The current record
' mData supplies UsePackage, DealState and DocDate. Each step builds SQL text, runs it through
' mSAFConnect, and reads results row by row.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SDExpenseD
    Implements ISAFObject

    Public Function AfterUpdate(ByRef Params As ISAFParams) As Object
        Dim Callback As ISAFCallback = Nothing
        Dim DocID As Integer
        Dim UserID As Integer
        Dim CheckStockReserve As Boolean
        Dim CheckProductionBalance As Boolean
        Dim CheckStockReserveSelString As String
        Dim rsMain As ISAFObject
        Dim Mes As String
        Dim UseBookedOrder As Boolean

        Dim DocObj As ISAFObject
        Dim rsD As ISAFObject
        Dim rsHead As ISAFObject = Nothing
        Dim WarehouseCost As Decimal

        ' This option is read for user 0, not for the current user as the later options are.
        UseBookedOrder = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0, 0)

        ' Errors are ignored here, so if Params has no DocObj, DocObj just stays Nothing.
        On Error Resume Next

        DocObj = ParamsValue(Params, "DocObj")

        On Error GoTo 0

        UserID = mSAFConnect.UserID

        If Params.Exists("CallBack") Then
            Callback = ParamsValue(Params, "CallBack")
        End If

        DocID = ParamsValue(Params, "ID", 1)

        ' If the caller passed no DocObj, a dynamic recordset for this ID is opened and stored in
        ' Params, so the GDocument call at the end receives one.
        If DocObj Is Nothing Then
            ParamsValue(Params, "DocObj") = mSAFConnect.Parent.InitObject(SAFType, , "ID=" & DocID, , SAFRecordSetType.rsSQLOpenDynamic)
        End If

        'PACKAGE ARTICLE
        If (CInt(mSAFConnect.GetUserOption(UserID, "SDExpenseD", "UsePackage", 0, False)) <> 0) And Trim(mData.Field("UsePackage")) = "" Or Trim(mData.Field("UsePackage")) = "Y" Then
            ' The test above reads as (option on And UsePackage blank) Or UsePackage = 'Y',
            ' because And binds tighter than Or. So 'Y' forces this block to run whatever the
            ' option says. Existing rows for priced package articles are deleted first, so that
            ' saving again replaces them instead of adding copies.
            mSAFConnect.ExecuteSQL("DELETE A FROM DDStoreDRow A WHERE Exists (SELECT * FROM GRArticle X WHERE X.ID = A.IDGRArticle AND X.PackagePrice <> 0) AND A.IDGDocument = " & DocID, SQLExecuteEnum.SQL_SIMPLE)
            ' For each package article A linked from a document article B, B's base quantity is
            ' summed and then multiplied by B's TareMultiplier, with 0 treated as 1. Each store
            ' pair and multiplier gets its own group. For example, 12 units with multiplier 6 give
            ' Q = 72. Groups whose sum is zero are left out.
            rsD = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, D.IDSenderStore, D.IDReceiverStore, Sum(D.BaseQuantity) * case when B.TareMultiplier = 0 then 1 else B.TareMultiplier end AS Q FROM (GRArticle A INNER JOIN GRArticle B ON A.ID = B.IDPackageArticle) INNER JOIN DDStoreDRow D ON D.IDGRArticle = B.ID WHERE A.PackagePrice <> 0 AND D.IDGDocument = " & DocID & " GROUP BY A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, B.TareMultiplier, D.IDSenderStore, D.IDReceiverStore HAVING Sum(D.BaseQuantity) <> 0", , , , SAFRecordSetType.rsSQLSelect)
            If Not rsD.EOF Then
                ' The header is read only when there is at least one row to insert, and its fields
                ' are copied into every inserted row.
                rsHead = mSAFConnect.Parent.InitObject("SELECT IDDRStore, IDPartner, IDGRDepartment, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 FROM GDocument WHERE ID = " & DocID, , , , SAFRecordSetType.rsSQLSelect)
            End If
            While Not rsD.EOF
                ' Cost is the unit cost from CountCost at the sender store times Q, rounded to 2
                ' decimals.
                WarehouseCost = Round(CDec(CountCost(mSAFConnect, rsD.Field("ID"), rsD.Field("IDSenderStore"), DocID, False, rsD.Field("ArticleType"), 0)) * CDec(rsD.Field("Q")), 2)
                With rsHead
                    ' The header's IDPartner goes into IDGRCompany. The income account is filled
                    ' only when the FillBRAccount option is nonzero. Quantity and BaseQuantity
                    ' both take Q. Amount is PackagePrice × Q rounded to 2 decimals, so 0.15 × 72
                    ' = 10.80.
                    mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, IDGRArticle, IDSenderStore, IDGRUnit, IDRealIncomeAccount, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDGRTax, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5, ArticleType, Name, Quantity, BaseQuantity, UnitPrice, Amount, Cost) VALUES (" & DocID & ", " & DocID & ", " & IDNull(rsD.Field("ID")) & ", " & IDNull(rsD.Field("IDSenderStore")) & ", " & IDNull(rsD.Field("IDGRUnit")) & ", " & If(CInt(mSAFConnect.GetUserOption(UserID, "SDConsignmD", "FillBRAccount", 0, False)) = 0, "Null", IDNull(rsD.Field("IDRealAccount"))) & ", " & IDNull(.Field("IDPartner")) & ", " & IDNull(.Field("IDGRDepartment")) & ", " & IDNull(.Field("IDGRProject")) & ", " & IDNull(.Field("IDWorker")) & ", " & IDNull(rsD.Field("IDGRTax")) & ", " & IDNull(.Field("IDGARegister1")) & ", " & IDNull(.Field("IDGARegister2")) & ", " & IDNull(.Field("IDGARegister3")) & ", " & IDNull(.Field("IDGARegister4")) & ", " & IDNull(.Field("IDGARegister5")) & ", " & IDNull(.Field("IDGBRegister1")) & ", " & IDNull(.Field("IDGBRegister2")) & ", " & IDNull(.Field("IDGBRegister3")) & ", " & IDNull(.Field("IDGBRegister4")) & ", " & IDNull(.Field("IDGBRegister5")) & ", '" & Replace(CStr(rsD.Field("ArticleType")), "'", "''") & "', '" & Replace(CStr(rsD.Field("Name")), "'", "''") & "', " & SQLDouble(rsD.Field("Q")) & ", " & SQLDouble(rsD.Field("Q")) & ", " & SQLDouble(rsD.Field("PackagePrice")) & ", " & SQLDouble(Round(CDec(rsD.Field("PackagePrice")) * CDec(rsD.Field("Q")), 2)) & ", " & SQLDouble(WarehouseCost) & ")", SQLExecuteEnum.SQL_SIMPLE)
                End With
                rsD.NextRec()
            End While
            rsD = Nothing
            rsHead = Nothing
        End If
        Mes = ""

        CheckStockReserveSelString = ""

        CheckStockReserve = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckStockReserve", 0, 0)

        CheckProductionBalance = mSAFConnect.GetUserOption(UserID, "SDConsignmD", "CheckProductionBalance", 0, 0)

        ' The article-type filter works like this: with both options on, any type except 'S'; with
        ' only the reserve option, 'G'; with only the production option, 'P'. With neither, the
        ' filter stays empty and the check below is skipped.
        If CheckStockReserve And CheckProductionBalance Then
            CheckStockReserveSelString = " AND R.ArticleType<>N'S'"
        ElseIf CheckStockReserve Then
            CheckStockReserveSelString = " AND R.ArticleType=N'G'"
        ElseIf CheckProductionBalance Then
            CheckStockReserveSelString = " AND R.ArticleType=N'P'"
        End If

        ' Documents already in deal state 'P' are not checked again.
        If CStr(mData.Field("DealState")) <> "P" Then

            If (CheckStockReserveSelString <> "") And (CInt(mSAFConnect.GetUserOption(UserID, "SDExpenseD", "CreatePreReservation", 0, 0)) <> 0) Then

                ' The document's rows are stamped with IDDoc and DocDate. So are the rows whose
                ' IDFirst points at them. This lets the query below and the update at the end
                ' select all of these rows by IDDoc.
                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET IDDoc=" & DocID & ", DocDate=" & SQLDate(mData.Field("DocDate"), False, False) & " WHERE IDGDocument=" & DocID, SQLExecuteEnum.SQL_SIMPLE)
                mSAFConnect.ExecuteSQL("UPDATE R  SET IDDoc=" & DocID & ", DocDate=" & SQLDate(mData.Field("DocDate"), False, False) & " from DDStoreDRow R INNER JOIN DDStoreDRow X ON X.ID=R.IDFirst WHERE X.IDGDocument=" & DocID, SQLExecuteEnum.SQL_SIMPLE)

                ' Rows are grouped by article and sender store. BQ is the booked quantity from
                ' DCurBalanceStore when UseBookedOrder is on, and 0 otherwise.
                rsMain = mSAFConnect.Parent.InitObject("select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf & _
                  "   , " & If(UseBookedOrder, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf & _
                  "from DDStoreDRow R with (nolock)" & vbCrLf & _
                  "   inner join GRArticle A with (nolock) on A.Id=R.IDGRArticle" & vbCrLf & _
                  "   inner join DRStore S with (nolock) on S.ID=R.IDSenderStore" & vbCrLf & _
                  "where R.IDDoc=" & DocID & CheckStockReserveSelString & vbCrLf & _
                  "group by A.ID, A.Code, S.ID, S.Code", "", "", "", SAFRecordSetType.rsSQLSelect)

                With rsMain
                    While Not .EOF
                        ' A pair counts as short when its balance, rounded to 10 decimals, minus
                        ' BQ is below zero. For example, a balance of 5 and BQ of 8 give -3. The
                        ' loop stops at the first short pair, so the message names only that one.
                        If CDec(Round(CDec(CountStockBalance(mSAFConnect, .Field("ArticleID"), .Field("StoreID"), 0, False, False, False)), 10)) - CDec(.Field("BQ")) < 0 Then
                            Mes = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.SAF_LANG_USER, SAFLanguageEnum.SAF_LANG_DEFAULT) & ": " & .Field("ArticleCode") & vbCrLf & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.SAF_LANG_USER, SAFLanguageEnum.SAF_LANG_DEFAULT) & ": " & .Field("StoreCode")
                            Exit While
                        End If

                        .NextRec()
                    End While
                End With
                rsMain = Nothing
                If Mes <> "" Then
                    ' The message is shown only when a callback was supplied, but the state change
                    ' below happens either way.
                    If Not Callback Is Nothing Then

                        Callback.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.SAF_LANG_USER, SAFLanguageEnum.SAF_LANG_DEFAULT) & vbCrLf & vbCrLf & Mes & vbCrLf & vbCrLf & mSAFConnect.Parent.Translate("Mes_MarkAsReserved", SAFLanguageEnum.SAF_LANG_USER, SAFLanguageEnum.SAF_LANG_DEFAULT), SAFMsgBoxStyle.SAF_MB_ICONINFORMATION, "", "", 0)

                    End If

                    Dim DRDocType As Integer
                    Dim DRDocSeries As Integer
                    ' The option section is the object type name, a dot, and the type name again
                    ' with 'P' appended.
                    DRDocType = mSAFConnect.GetUserOption(UserID, Me.SAFType + "." + Me.SAFType + "P", "GRDocType", 0, False)
                    DRDocSeries = mSAFConnect.GetUserOption(UserID, Me.SAFType + "." + Me.SAFType + "P", "GRDocSeries", 0, False)

                    ' The document type and series are replaced only when both options are
                    ' nonzero.
                    mSAFConnect.ExecuteSQL("UPDATE GDocument SET DealState=N'P'" + _
                                  If(DRDocType <> 0 And DRDocSeries <> 0, ", IDGRDocType=" & DRDocType & ", IDGRDocSeries=" & DRDocSeries, "") & " WHERE ID=" & DocID, SQLExecuteEnum.SQL_SIMPLE)
                    mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'P' WHERE IDDoc=" & DocID, SQLExecuteEnum.SQL_SIMPLE)

                    ' Tells the caller that the deal state was changed by this call.
                    ParamsValue(Params, "DealStateChanged") = True
                End If
            End If

        End If

        ' Refresh parent object
        DocObj = mSAFConnect.Parent.NewObject("GDocument")
        ' GDocument's AfterUpdate runs with the same Params, which now always holds DocObj.
        DocObj.Execute("AfterUpdate", Params, 0)
        DocObj = Nothing
    End Function

    ''' <summary>
    ''' Turns 0 into the SQL literal Null and any other ID into its number text. Because the
    ''' parameter is an Integer, field values are converted when the function is called.
    ''' </summary>
    Private Function IDNull(ByVal pID As Integer) As String
        IDNull = If(pID = 0, "Null", CStr(pID))
    End Function
End Class

' Post-save processing for a store movement document, run after its header and rows are written.
' It rebuilds package-deposit rows from the packaging linked to each article. It then checks the
' stock balance per article and store and, if any would go negative, marks the document and its
' rows with deal state P. Next it runs the generic GDocument after-update with the same Params and
' optionally recalculates article costs. Last, it closes source orders whose rows are fully
' delivered. Option Compare Text makes the state and flag comparisons below case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class DDMovement
    Implements ISAFObject
 
    ''' <summary>
    ''' Params must carry the document ID; DocObj and CallBack are optional. A DocObj built here is
    ''' stored back into Params, so the GDocument call later in this method receives it.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As ISAFParams)
        Dim vCallBack As ISAFCallback = Nothing
        Dim vCheckStockReserve As Boolean
        Dim vCheckProductionBalance As Boolean
        Dim vUsePackage As Boolean
        Dim vI As Integer

        Dim vFilterString As String

        Dim vDocID As Integer
        Dim vSeries As Integer
        Dim vDocType As Integer
        Dim vUserID As Integer
        Dim vNehnutelnost As String

        Dim vRecordSet As ISAFObject = Nothing
        Dim vDocument As ISAFObject = Nothing
        Dim vDoc As ISAFObject

        Dim vRecordSet2 As ISAFObject
        Dim vCount As Integer
        Dim vParams As ISAFParams
        Dim vPackage As ISAFObject

        vUsePackage = mSAFConnect.GetUserOption(0, "SDOrder", "UseBookedOrder", 0)

        ' Reading DocObj fails when the key is absent, so errors are suppressed only for that read
        ' and vDoc stays Nothing.
        On Error Resume Next
        vDoc = ParamsValue(Params, "DocObj")
        On Error GoTo 0

        If Params.Exists("CallBack") Then
            vCallBack = ParamsValue(Params, "CallBack")
        End If

        vDocID = ParamsValue(Params, "ID", "1")
        vUserID = mSAFConnect.UserID
        ' Only Params receives the loaded object; vDoc itself stays Nothing until it is reassigned
        ' to the GDocument object.
        If vDoc Is Nothing Then
            ParamsValue(Params, "DocObj") = mSAFConnect.Parent.InitObject(Me.SAFType, "", "ID=" & ParamsValue(Params, "ID", "1"), "", SAFRecordSetType.srtObject)
        End If

        '' DELETE Balikove polozky      
        If CInt(mSAFConnect.GetUserOption(vUserID, "DDMovement", "UsePackage", 0)) <> 0 And Trim(mData.Field("UsePackage")) = "" Or Trim(mData.Field("UsePackage")) = "Y" Then

            ' And binds tighter than Or, so a document flag of Y always rebuilds packages, a blank
            ' flag defers to the user option, and any other value skips. Existing package rows are
            ' deleted first, so repeated saves do not add them twice.
            mSAFConnect.ExecuteSQL("DELETE A FROM DDStoreDRow A " & vbCrLf &
    "WHERE Exists (SELECT * FROM GRArticle X WHERE X.ID = A.IDGRArticle AND X.PackagePrice <> 0) AND A.IDGDocument = " & vDocID)

            '' Take rows
            vRecordSet2 = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice" & vbCrLf &
      vbTab & ", D.IDSenderStore, D.IDReceiverStore, Sum(D.BaseQuantity)*case when B.TareMultiplier=0 then 1 else B.TareMultiplier end AS Q " & vbCrLf &
      "FROM (GRArticle A INNER JOIN GRArticle B ON A.ID = B.IDPackageArticle) " & vbCrLf &
      vbTab & "INNER JOIN DDStoreDRow D ON D.IDGRArticle = B.ID " & vbCrLf &
      "WHERE A.PackagePrice <> 0 AND D.IDGDocument = " & vDocID & vbCrLf &
      "GROUP BY A.ID, A.IDGRUnit, A.IDRealAccount, A.IDGRTax, A.ArticleType, A.Name, A.PackagePrice, B.TareMultiplier, D.IDSenderStore, D.IDReceiverStore " & vbCrLf &
      "HAVING Sum(D.BaseQuantity) <> 0")

            ' Header dimensions are loaded only when at least one package row will be inserted.
            If Not vRecordSet2.EOF Then
                vDocument = mSAFConnect.Parent.InitObject("SELECT IDDRStore, IDPartner, IDGRDepartment, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5 " & vbCrLf &
      "FROM GDocument " & vbCrLf &
      "WHERE ID = " & vDocID)
            End If

            Do While Not vRecordSet2.EOF
                With vDocument
                    ' The partner ID is written to IDGRCompany, and the income account is filled
                    ' only when FillBRAccount is on. Quantity and BaseQuantity both get Q. Amount
                    ' is PackagePrice times Q rounded to 2 places, e.g. 0.15 × 24 = 3.60. Text
                    ' values have their quotes doubled.
                    mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, IDGRArticle, IDSenderStore, IDReceiverStore, IDGRUnit, IDRealIncomeAccount, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDGRTax, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5, ArticleType, Name, Quantity, BaseQuantity, UnitPrice, Amount) " & vbCrLf &
            "VALUES (" & vDocID & ", " & vDocID & ", " & IDNull(vRecordSet2.Field("ID")) & ", " & IDNull(vRecordSet2.Field("IDSenderStore")) & _
            ", " & IDNull(vRecordSet2.Field("IDReceiverStore")) & ", " & IDNull(vRecordSet2.Field("IDGRUnit")) & ", " & If(CInt(mSAFConnect.GetUserOption(vUserID, "SDConsignmD", "FillBRAccount", 0)) <> 0, IDNull(vRecordSet2.Field("IDRealAccount")), "Null") & _
            ", " & IDNull(.Field("IDPartner")) & ", " & IDNull(.Field("IDGRDepartment")) & _
            ", " & IDNull(.Field("IDGRProject")) & ", " & IDNull(.Field("IDWorker")) & ", " & IDNull(vRecordSet2.Field("IDGRTax")) & ", " & IDNull(.Field("IDGARegister1")) & _
            ", " & IDNull(.Field("IDGARegister2")) & ", " & IDNull(.Field("IDGARegister3")) & ", " & IDNull(.Field("IDGARegister4")) & ", " & IDNull(.Field("IDGARegister5")) & ", " & IDNull(.Field("IDGBRegister1")) & ", " & IDNull(.Field("IDGBRegister2")) & ", " & IDNull(.Field("IDGBRegister3")) & ", " & IDNull(.Field("IDGBRegister4")) & ", " & IDNull(.Field("IDGBRegister5")) & ", '" & Replace(vRecordSet2.Field("ArticleType"), "'", "''") & "', '" & Replace(vRecordSet2.Field("Name"), "'", "''") & "', " & SQLDouble(vRecordSet2.Field("Q")) & ", " & SQLDouble(vRecordSet2.Field("Q")) & ", " & SQLDouble(vRecordSet2.Field("PackagePrice")) & ", " & SQLDouble(Round(CDec(vRecordSet2.Field("PackagePrice")) * CDec(vRecordSet2.Field("Q")), 2)) & ")")
                End With
                vRecordSet2.NextRec()
            Loop
            vRecordSet2 = Nothing
            vDocument = Nothing
        End If

        vNehnutelnost = ""
        vFilterString = ""

        vCheckStockReserve = mSAFConnect.GetUserOption(vUserID, "SDConsignmD", "CheckStockReserve", 0)
        vCheckProductionBalance = mSAFConnect.GetUserOption(vUserID, "SDConsignmD", "CheckProductionBalance", 0)

        ' The filter chooses which row types are checked: both options check everything except
        ' type S, reserve alone checks G, and production alone checks P. With neither, the filter
        ' stays empty and the whole check below is skipped.
        If vCheckStockReserve And vCheckProductionBalance Then
            vFilterString = " AND R.ArticleType<>N'S'"
        ElseIf vCheckStockReserve Then
            vFilterString = " AND R.ArticleType=N'G'"
        ElseIf vCheckProductionBalance Then
            vFilterString = " AND R.ArticleType=N'P'"
        End If

        ' Documents already in deal state P are not checked again.
        If CStr(mData.Field("DealState")) <> "P" Then

            If vFilterString <> "" And CInt(mSAFConnect.GetUserOption(vUserID, "DDMovement", "CreatePreReservation", 0)) <> 0 Then

                ' IDDoc and DocDate must be stamped before the balance query, because that query
                ' selects rows by R.IDDoc. The second update also stamps rows whose IDFirst points
                ' at a row of this document.
                mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow" & vbCrLf &
                "SET IDDoc=" & vDocID & ", DocDate=" & SQLDate(mData.Field("DocDate")) & vbCrLf & _
                "WHERE IDGDocument=" & vDocID)

                mSAFConnect.ExecuteSQL("UPDATE R" & vbCrLf &
                "SET IDDoc=" & vDocID & ", DocDate=" & SQLDate(mData.Field("DocDate")) & vbCrLf & _
                "from DDStoreDRow R INNER JOIN DDStoreDRow X ON X.ID=R.IDFirst" & vbCrLf &
                "WHERE X.IDGDocument=" & vDocID)

                ' Quantities are grouped per article and store, once for receiving stores and once
                ' for sending stores. BQ is the booked balance from DCurBalanceStore only when
                ' UseBookedOrder is set, otherwise 0.
                vRecordSet = mSAFConnect.Parent.InitObject("select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf &
                "   , " & If(vUsePackage, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf &
                "from DDStoreDRow R with (nolock)" & vbCrLf &
                "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf &
                "   inner join DRStore S with (nolock) on S.ID=R.IDReceiverStore" & vbCrLf &
                "where R.IDDoc=" & vDocID & vFilterString & vbCrLf &
                "group by A.ID, A.Code, S.ID, S.Code" & vbCrLf &
                "union select A.ID as ArticleID, A.Code as ArticleCode, S.ID as StoreID, S.Code as StoreCode, sum(R.BaseQuantity) as Q" & vbCrLf &
                "   , " & If(vUsePackage, "isnull((select sum(X.BQuantity) from DCurBalanceStore X with (nolock) where A.ID=X.IDGRArticle and S.ID=X.IDDRStore),0)", "0") & " as BQ" & vbCrLf &
                "from DDStoreDRow R with (nolock)" & vbCrLf &
                "   inner join GRArticle A with (nolock) on A.ID=R.IDGRArticle" & vbCrLf &
                "   inner join DRStore S with (nolock) on S.ID=R.IDSenderStore" & vbCrLf &
                "where R.IDDoc=" & vDocID & vFilterString & vbCrLf &
                "group by A.ID, A.Code, S.ID, S.Code")
                With vRecordSet
                    Do While Not .EOF
                        ' The current balance, rounded to 10 places, less the booked quantity must
                        ' not be negative. For example, a balance of 5 with BQ 8 gives -3 and
                        ' flags the pair. Only the first failing article and store go into the
                        ' message.
                        If CDec(Round(ServFunctions.CountStockBalance(mSAFConnect, .Field("ArticleID"), .Field("StoreID")), 10)) - CDec(.Field("BQ")) < 0 Then
                            vNehnutelnost = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slInternational) & ": " & .Field("ArticleCode") & vbCrLf & _
                                mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slInternational) & ": " & .Field("StoreCode")
                            Exit Do
                        End If
                        .NextRec()
                    Loop
                End With
                vRecordSet = Nothing
                If vNehnutelnost <> "" Then
                    ' Without a callback the user sees no message, but the state change below
                    ' still happens.
                    If Not vCallBack Is Nothing Then
                        vCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slInternational) & vbCrLf & vbCrLf & vNehnutelnost & vbCrLf & vbCrLf & mSAFConnect.Parent.Translate("Mes_MarkAsReserved", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slInternational))
                    End If
                    ' Values are read from the option key "<SAFType>.<SAFType>P". The GRDocType
                    ' option ends up in IDGRDocType and GRDocSeries in IDGRDocSeries. They are
                    ' applied only when both are nonzero, otherwise only DealState changes.
                    vSeries = mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType & "." & Me.SAFType & "P", "GRDocType", 0)
                    vDocType = mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType & "." & Me.SAFType & "P", "GRDocSeries", 0)
                    mSAFConnect.ExecuteSQL("UPDATE GDocument" & vbCrLf &
                                            "SET DealState=N'P'" & If((Not vSeries = 0) And (Not vDocType = 0), ", IDGRDocType=" & vSeries & ", IDGRDocSeries=" & vDocType, "") & vbCrLf & _
                    "WHERE ID=" & vDocID)
                    mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET DealState=N'P' WHERE IDDoc=" & vDocID)
                End If
            End If
        End If

        ''COUNT COST
        vDoc = mSAFConnect.Parent.NewObject("GDocument")
        ' The generic GDocument after-update runs with the same Params, which now hold DocObj.
        vDoc.Execute("AfterUpdate", Params)
        vCount = mSAFConnect.GetUserOption(mSAFConnect.UserID, "PDReceiptD", "CountCost", 0)

        ' A nonzero CountCost option acts as True. Each distinct article ID on the document,
        ' except type S, is passed as ID 1, 2, 3 and so on to GRArticle.CountCost.
        If vCount Then
            vPackage = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRArticle " & vbCrLf &
      "FROM DDStoreDRow WHERE IDDoc = " & vDocID & " AND ArticleType<>'S'")


            vParams = mSAFConnect.Parent.newISAFParams
            vI = 1
            With vPackage
                Do While Not .EOF
                    ParamsValue(vParams, "ID", vI) = .Field("IDGRArticle")
                    vI = vI + 1
                    .NextRec()
                Loop
            End With

            vPackage = Nothing

            vPackage = mSAFConnect.Parent.NewObject("GRArticle")

            If vCount <> 0 Then
                vPackage.Execute("CountCost", vParams)
            End If
            vPackage = Nothing
            vParams = Nothing
        End If

        ' The order is set to F when no order row has a base quantity greater than the quantity
        ' delivered by movements linked to it. For example, an ordered 10 with deliveries of 6 and
        ' 4 is complete.
        If Not CBool(mSAFConnect.GetUserOption(vUserID, "DDOrder.DDMovement", "NotFinishOrder", 0)) Then
            mSAFConnect.ExecuteSQL("UPDATE O SET DocState=N'F' FROM DDOrder O, GDocRel REL WHERE REL.IDNextDoc=" & mData.Field("ID") & " AND O.ID=REL.IDPrevDoc AND NOT EXISTS(SELECT R.ID, R.BaseQuantity, SUM(ISNULL(DR.BaseQuantity,0)) FROM (PDOrderRow R LEFT JOIN GDocRel GR ON R.IDDoc=GR.IDPrevDoc) LEFT JOIN (SELECT R2.* FROM L_DDMovement L INNER JOIN DDStoreDRow R2 ON L.IDRef=R2.IDDoc) DR ON DR.OrderRowID=R.ID WHERE O.ID=R.IDDoc AND (DR.IDDoc=GR.IDNextDoc OR DR.IDDoc IS NULL) GROUP BY R.ID, R.BaseQuantity HAVING R.BaseQuantity>SUM(ISNULL(DR.BaseQuantity,0)))", SQLExecuteEnum.soUpdate)
        End If

        vDoc = Nothing
    End Function

    ''' <summary>
    ''' Zero maps to SQL Null so that unset foreign keys are not written as ID 0.
    ''' </summary>
    Private Function IDNull(ByVal pID As Integer) As String
        IDNull = If(pID = 0, "Null", CStr(pID))
    End Function


    ''' <summary>
    ''' This delegates the structure update to the data object and always returns Nothing.
    ''' </summary>
    Function UpdateTableStruc(ByRef Params As ISAFParams)
        UpdateTableStruc = Nothing
        mData.Execute("UpdateTableStruc", Params)
    End Function
End Class

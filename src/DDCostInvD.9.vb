Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class DDCostInvD
    Implements ISAFObject

    ''' <summary>
    ''' Builds the correction rows of the DDCostInvD document given by the ID parameter: the
    ''' average-cost differences that CreateCostInventoryDoc makes, per article (or per article and
    ''' store), each spread over the period's issues (EndDate to DocDate) by quantity, as
    ''' CreateFIFODetailCostInventoryDoc spreads the FIFO differences.
    ''' </summary>
    Function CreateDetailCostInventoryDoc(ByRef pParams As ISAFParams) As Object
        Dim i As Integer
        Dim l As Boolean
        Dim wFlag As Boolean
        Dim CallBack As ISAFCallback = Nothing
        Dim rsObj As ISAFObject
        Dim rsObj3 As ISAFObject
        Dim idDoc As Integer
        Dim wDate As Date
        Dim wTT As String = ""
        Dim wTT2 As String = ""
        Dim wID As String
        Dim wWhere3 As String = ""

        CreateDetailCostInventoryDoc = Nothing
        ' The differences to spread; without a document ID back, CreateCostInventoryDoc has already
        ' reported its error.
        CreateCostInventoryDoc(pParams)
        If CInt(SAFServFunctions.ParamsValue(pParams, "ReturnID")) = 0 Then Exit Function
        On Error GoTo err_

        If pParams.Exists("CallBack") Then
            CallBack = CType(SAFServFunctions.ParamsValue(pParams, "CallBack"), SAFTypeLibNET.ISAFCallback)
        End If
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Initiate, "", 8)
        End If

        idDoc = CInt(SAFServFunctions.ParamsValue(pParams, "ReturnID"))
        rsObj = mSAFConnect.Parent.InitObject("DDCostInvD", "", "ID=" & idDoc, "", SAFRecordSetType.SAFOpenDynamic)
        If rsObj Is Nothing OrElse rsObj.EOF Then
            GoTo err_
        End If
        l = CBool(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False))

        wTT = "tmpCostInv_" & mSAFConnect.UserID
        wTT2 = "tmpCostInv2_" & mSAFConnect.UserID
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT & "', N'U') IS NOT NULL DROP TABLE " & wTT, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT2 & "', N'U') IS NOT NULL DROP TABLE " & wTT2, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        On Error GoTo err_

        mSAFConnect.ExecuteSQL("CREATE TABLE " & wTT & " (IDGRArticle int, IDSenderStore int, Cost money, CostRef money)", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        mSAFConnect.ExecuteSQL("CREATE TABLE " & wTT2 & " (IDGRArticle int, ArticleType nvarchar(1), IDSenderStore int" &
            ", IDGRProject int, IDGRDepartment int, IDWorker int, IDGRCompany int, IDBRAccount int" &
            ", IDGARegister1 int, IDGARegister2 int, IDGARegister3 int, IDGARegister4 int, IDGARegister5 int" &
            ", IDGBRegister1 int, IDGBRegister2 int, IDGBRegister3 int, IDGBRegister4 int, IDGBRegister5 int" &
            ", Cost money, CostRef money" &
            ", Quantity decimal(19,5))", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        ' The document's difference rows become the amounts to spread: per article, or per article
        ' and store when cost is kept by store.
        mSAFConnect.ExecuteSQL("INSERT INTO " & wTT & " (IDGRArticle, IDSenderStore, Cost, CostRef)" & vbCrLf &
            "SELECT IDGRArticle, " & If(l, "IDSenderStore", "NULL") & ", SUM(Cost), SUM(CostRef) FROM DDStoreDRow" & vbCrLf &
            "WHERE IDGDocument=" & idDoc & " GROUP BY IDGRArticle" & If(l, ", IDSenderStore", ""), SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idDoc, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        With rsObj
            wDate = CDate(.Field("DocDate"))
            wID = " AND R.DocDate BETWEEN " & SQLDate(.Field("EndDate"), False, False) & " AND " & SQLDate(wDate, False, False)
            If CInt(.Field("IDDRStore")) <> 0 Then
                wWhere3 = " AND R.IDSenderStore = " & CStr(.Field("IDDRStore"))
            End If
        End With

        ' The allocation basis is the period's issues, summed per article, store and analytic
        ' dimension.
        mSAFConnect.ExecuteSQL("INSERT INTO " & wTT2 & "(IDGRArticle, ArticleType, IDSenderStore, IDGRProject, IDGRDepartment, IDWorker, IDGRCompany, IDBRAccount" & vbCrLf &
            "	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
            "	, Cost, CostRef, Quantity)" & vbCrLf &
            "SELECT R.IDGRArticle, R.ArticleType, R.IDSenderStore, R.IDGRProject, R.IDGRDepartment, R.IDWorker, R.IDGRCompany, D.IDBRAccount" & vbCrLf &
            "	, R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf &
            "	, SUM(R.Cost), SUM(R.CostRef), SUM(R.BaseQuantity)" & vbCrLf &
            "FROM DDStoreDRow R left join GDocument D on R.IDDoc=D.ID" & vbCrLf &
            "WHERE R.ArticleType <> 'S' AND R.DealState <> 'P' AND R.BaseQuantity >= 0" & vbCrLf &
            "	AND R.IDReceiverStore IS NULL AND R.IDSenderStore IS NOT NULL" & wID & wWhere3 & vbCrLf &
            "GROUP BY R.IDGRArticle, R.ArticleType, R.IDSenderStore, R.IDGRProject, R.IDGRDepartment, R.IDWorker, R.IDGRCompany, D.IDBRAccount" &
            ", R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5" &
            ", R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        ' Each issue row gets difference * its quantity / the total issued quantity, rounded to two
        ' decimals; by store, difference and total are matched per article and store.
        mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGRArticle, ArticleType, IDSenderStore, IDGDocument, IDDoc, DocDate" & vbCrLf &
            "	, IDGRCompany, IDGRDepartment, IDGRProject, IDWorker, IDBRAccount" & vbCrLf &
            "	, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf &
            "	, Cost, CostRef)" & vbCrLf &
            "SELECT T.IDGRArticle, T.ArticleType, T.IDSenderStore, " & idDoc & ", " & idDoc & ", " & SQLDate(wDate, False, False) & vbCrLf &
            "	, T.IDGRCompany, T.IDGRDepartment, T.IDGRProject, T.IDWorker, T.IDBRAccount" & vbCrLf &
            "	, T.IDGARegister1, T.IDGARegister2, T.IDGARegister3, T.IDGARegister4, T.IDGARegister5, T.IDGBRegister1, T.IDGBRegister2, T.IDGBRegister3, T.IDGBRegister4, T.IDGBRegister5" & vbCrLf &
            "	, ROUND(T1.Cost * T.Quantity / S.Quantity, 2), ROUND(T1.CostRef * T.Quantity / S.Quantity, 2)" & vbCrLf &
            "FROM (" & wTT2 & " T INNER JOIN " & wTT & " T1 ON T.IDGRArticle = T1.IDGRArticle" & If(l, " AND T.IDSenderStore = T1.IDSenderStore", "") & ")" & vbCrLf &
            "	INNER JOIN (SELECT X.IDGRArticle" & If(l, ", X.IDSenderStore", "") & ", SUM(X.Quantity) AS Quantity FROM " & wTT2 & " X GROUP BY X.IDGRArticle" & If(l, ", X.IDSenderStore", "") & ") S" &
            " ON T.IDGRArticle = S.IDGRArticle" & If(l, " AND T.IDSenderStore = S.IDSenderStore", "") & vbCrLf &
            "WHERE S.Quantity <> 0", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Update, "", Nothing)
        End If

        ' Nonzero rows get consecutive SortNo values; zero rows are deleted right after.
        rsObj3 = mSAFConnect.Parent.InitObject("SELECT ID, Cost, CostRef, 0 AS SYS_FLAGS, SortNo FROM DDStoreDRow WHERE IDDoc=" & idDoc, "", "", "", SAFRecordSetType.SAFOpenDynamic)
        With rsObj3
            Do While Not .EOF
                If CType(.Field("Cost"), Decimal) <> 0 Or CType(.Field("CostRef"), Decimal) <> 0 Then
                    i = i + 1
                    .Field("SortNo") = i
                End If
                .Update()
                .NextRec()
            Loop
        End With
        rsObj3 = Nothing

        If CBool(mSAFConnect.GetUserOption(0, "Reports", "HideRefDifference", 0, False)) Then
            mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idDoc & " AND Cost=0", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        Else
            mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idDoc & " AND Cost=0 and CostRef=0", SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If
        mSAFConnect.ExecuteSQL("UPDATE L_DDCostInvD SET DocType=N'D' WHERE IDRef=" & idDoc, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        rsObj.Execute("AfterUpdate", pParams, 0)
        SAFServFunctions.ParamsValue(pParams, "ReturnID") = idDoc
        wFlag = True
' The success path also falls through here. Temp tables are always dropped, and wFlag decides
' whether the error message is shown.
err_:
        On Error Resume Next
        If Trim(wTT) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT & "', N'U') IS NOT NULL DROP TABLE " & wTT, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT2 & "', N'U') IS NOT NULL DROP TABLE " & wTT2, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If
        rsObj = Nothing

        If Not CallBack Is Nothing Then
            If Not wFlag Then
                CallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFLanguageDB, SAFLanguageEnum.SAFLanguageEXE), 0, "", "", 0)
            End If
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Terminate, "", Nothing)
        End If
    End Function

End Class

' Builds the per-issue cost correction rows for the document that CreateCostInventoryDoc creates.
' The steps run in order: reopen that document, sum its own difference rows into a per-user
' temporary table, and delete those rows. Then pass the issue date window and the optional store
' condition to SpreadDifferences along with both temporary table names. On success it sets
' DocType, runs AfterUpdate and returns the ID in ReturnID. Every exit through err_ drops the
' temporary tables and closes the callback's progress, and a message is shown only when the run
' failed.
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
    ''' CreateFIFODetailCostInventoryDoc spreads the FIFO differences (and, like it, not in a trial build).
    ''' </summary>
    Function CreateDetailCostInventoryDoc(ByRef pParams As ISAFParams) As Object
#If SAFTRIAL <> 1 Then
        Dim CostByStore As Boolean
        Dim wFlag As Boolean
        Dim CallBack As ISAFCallback = Nothing
        Dim rsObj As ISAFObject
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
        ' From here on, any error jumps to err_, which cleans up and reports Err_CreateDoc; errors
        ' raised before this line are not handled in this function.
        On Error GoTo err_

        If pParams.Exists("CallBack") Then
            CallBack = CType(SAFServFunctions.ParamsValue(pParams, "CallBack"), SAFTypeLibNET.ISAFCallback)
        End If
        If Not CallBack Is Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Initiate, "", 8)
        End If

        idDoc = CInt(SAFServFunctions.ParamsValue(pParams, "ReturnID"))
        rsObj = mSAFConnect.Parent.InitObject("DDCostInvD", "", "ID=" & idDoc, "", SAFRecordSetType.SAFOpenDynamic)
        ' A document that cannot be reopened counts as a failure, because wFlag is still False at
        ' err_.
        If rsObj Is Nothing OrElse rsObj.EOF Then
            GoTo err_
        End If
        ' With the option unset, the default 0 gives False, so differences are kept per article
        ' only.
        CostByStore = CBool(mSAFConnect.GetOption(0, "CostCounting", "CostByStore", 0, False))

        ' Each user gets their own pair of tables, for example tmpCostInv_7 and tmpCostInv2_7 for
        ' user 7.
        wTT = "tmpCostInv_" & mSAFConnect.UserID
        wTT2 = "tmpCostInv2_" & mSAFConnect.UserID
        ' Tables left behind by an earlier run that broke off are dropped first; Resume Next keeps
        ' a failing DROP from stopping the build.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT & "', N'U') IS NOT NULL DROP TABLE " & wTT, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT2 & "', N'U') IS NOT NULL DROP TABLE " & wTT2, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        On Error GoTo err_

        ' wTT holds the summed amounts per article, or per article and store. wTT2 is created
        ' empty here, and only SpreadDifferences, which receives both names, can use it.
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
            "SELECT IDGRArticle, " & If(CostByStore, "IDSenderStore", "NULL") & ", SUM(Cost), SUM(CostRef) FROM DDStoreDRow" & vbCrLf &
            "WHERE IDGDocument=" & idDoc & " GROUP BY IDGRArticle" & If(CostByStore, ", IDSenderStore", ""), SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        ' This must follow the INSERT above, which reads these same rows; in the other order there
        ' would be nothing left to spread.
        mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDGDocument=" & idDoc, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        With rsObj
            wDate = CDate(.Field("DocDate"))
            ' wID holds the condition on R.DocDate; BETWEEN includes both EndDate and DocDate.
            wID = " AND R.DocDate BETWEEN " & SQLDate(.Field("EndDate"), False, False) & " AND " & SQLDate(wDate, False, False)
            ' A store of 0 leaves wWhere3 empty, so issues from every store take part.
            If CInt(.Field("IDDRStore")) <> 0 Then
                wWhere3 = " AND R.IDSenderStore = " & CStr(.Field("IDDRStore"))
            End If
        End With

        SpreadDifferences(idDoc, wDate, wID, wWhere3, CostByStore, wTT, wTT2, CallBack)
        mSAFConnect.ExecuteSQL("UPDATE L_DDCostInvD SET DocType=N'D' WHERE IDRef=" & idDoc, SQLExecuteEnum.SQLExecuteRunOnLocalServer)

        rsObj.Execute("AfterUpdate", pParams, 0)
        ' Returning the ID and setting wFlag marks success, so err_ below skips the error message.
        SAFServFunctions.ParamsValue(pParams, "ReturnID") = idDoc
        wFlag = True
' Reached both by falling through on success and by a jump on error; Resume Next lets each cleanup
' step run even if an earlier one fails.
err_:
        On Error Resume Next
        ' wTT is still empty when the jump came before the table names were set (the document
        ' could not be reopened), so there is nothing to drop.
        If Trim(wTT) <> "" Then
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT & "', N'U') IS NOT NULL DROP TABLE " & wTT, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & wTT2 & "', N'U') IS NOT NULL DROP TABLE " & wTT2, SQLExecuteEnum.SQLExecuteRunOnLocalServer)
        End If
        rsObj = Nothing

        If Not CallBack Is Nothing Then
            If Not wFlag Then
                CallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFLanguageDB, SAFLanguageEnum.SAFLanguageEXE), 0, "", "", 0)
            End If
            ' Sent on every path, closing the progress that the Initiate notify opened.
            CallBack.Notify(1001, enuSAFNotifies.SAFNotifiesMsgText_Terminate, "", Nothing)
        End If
#End If
    End Function

End Class

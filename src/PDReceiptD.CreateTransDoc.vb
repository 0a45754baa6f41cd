Option Compare Text

Partial Public Class PDReceiptD
   Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject, Mellaria.SAF.SAFTypeLibNET.ISAFCallback

   Public Function CreateTransDoc(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
      Dim lRowCount As Integer
      Dim lGRDocSeries As Integer
      Dim lGRDocType As Integer
      Dim lIDGRCompany As Integer
      Dim lPartnerCode As String

      Dim lParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
      Dim lParams1 As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
      Dim lISAFCallback As Mellaria.SAF.SAFTypeLibNET.ISAFCallback = Nothing
      Dim lISAFServer As Mellaria.SAF.SAFTypeLibNET.ISAFServer
      Dim lISAFDocument As Mellaria.SAF.SAFTypeLibNET.ISAFObject
      Dim lSQL, lTmpTransDocRows, lTargetTable As String
      Dim lRecordSet As Mellaria.SAF.SAFTypeLibNET.ISAFObject
      Dim lProportion As String
      Dim lMessageString As String = ""
      Dim lValue As Object
      Dim lArray As String()
      Dim lIDTransDoc As Integer
      Dim lUserID As Integer
      Dim lDocDate As Date = Today()
      Dim lRowsOnCurrentDoc As Boolean
      Dim lSourceDocNo As String
      Dim lExecuteNext As Boolean
      Dim lLocked As Boolean
      Dim lAmount As Decimal
      Dim lQuantity As Decimal
      Dim lTransDocAmount As Decimal
      Dim lIsQuantity As Boolean

      ' if error occurs, terminate execution of the procedure and continue with next step
      On Error GoTo ErrHandler
   
      ' Connection to the SAF server
      lISAFServer = mSAFConnect.Parent

      lUserID = mSAFConnect.UserID

      If pParams.Exists("CallBack") Then
         ' Get the Callback param, a pointer to the calling module. This is used to display messages (progress, errors etc)
         lISAFCallback = CType(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack"), Mellaria.SAF.SAFTypeLibNET.ISAFCallback)
      End If

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresStart, , 8) ' Display progress

      lTmpTransDocRows = ""

   
      ' Initialize the temporary table name and database table name
      lTargetTable = "tmpTransDoc_" & lUserID

      ' Delete the temporary table if it already exists
      On Error Resume Next
      ' On Error Resume Next keeps a failed DROP from ending the run.
      mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & lTargetTable & "', N'U') IS NOT NULL DROP TABLE " & lTargetTable, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecDirect)
      On Error GoTo ErrHandler

      ' Create the temporary table
      mSAFConnect.ExecuteSQL("CREATE TABLE " & lTargetTable & " (ID int)", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)

      ' Execute this part of the procedure for each row in the sheet to be updated
      If Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsCount(pParams, "RowID") > 0 Then
         For Each lParams In CType(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsObject(pParams, "RowID"), System.Collections.IEnumerable)
            lValue = CType(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, ""), Integer)
            ' Zero IDs are skipped. The list is built with a leading comma, which Mid(..., 2)
            ' strips in the copy's row filter. An empty list means no row filter.
            If CType(lValue, Integer) <> 0 Then lTmpTransDocRows = lTmpTransDocRows & "," & lValue
         Next lParams
      End If

      ' Execute this part of the procedure for each record in the sheet to be updated
      If Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsCount(pParams, "ID") > 0 Then
         For Each lParams In CType(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsObject(pParams, "ID"), System.Collections.IEnumerable)
            lValue = CType(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, ""), Integer)

            ' Declares a new ISAFParam object. This ISAFParam will be used in the next statement.
            lParams1 = lISAFServer.newISAFParams

            ' Sets the current document ID
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams1, "ID", "1") = lValue

            ' Sets the document type to be locked. Every other parameter needed for the logging will be determined by the SAF server from the GDocument record
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams1, "SAFType") = "GDocument"

            ' Lock the document
            If Not CBool(mSAFConnect.Execute("Lock", lParams1)) Then
               ' Set the locked flag
               lLocked = True
               ' lLocked only adds Err_DocumentLocked to the message. Documents locked earlier in
               ' this loop are still released at ErrHandler.
               GoTo ErrHandler
            End If

            ' Saves the document ID in a temporary table. This table will be used to create the doc rel.
            mSAFConnect.ExecuteSQL("INSERT INTO " & lTargetTable & " (ID) VALUES (" & lValue & ")", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)

            ' Release the ISAFParam object
            lParams1 = Nothing
         Next lParams
      Else
         ' No ID parameter ends the run with the generic Err_CreateDoc message. lIDTransDoc is
         ' still 0, so nothing is deleted.
         GoTo ErrHandler
      End If

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd)

      ' Get the document type and series of the documents to be created in this procedure from the user options.
      lGRDocType = mSAFConnect.GetUserOption(lUserID, "PDReceiptD", "GRDocType")
      lGRDocSeries = mSAFConnect.GetUserOption(lUserID, "PDReceiptD", "GRDocSeries")
   
      If lGRDocType = 0 Then
         lMessageString = lISAFServer.Translate("PDReceiptD") & " - " & lISAFServer.Translate("Err_DocTypeMissing")
         GoTo ErrHandler
      ElseIf lGRDocSeries = 0 Then
         lMessageString = lISAFServer.Translate("PDReceiptD") & " - " & lISAFServer.Translate("Err_DocSeriesMissing")
         GoTo ErrHandler
      End If

      lPartnerCode = ""

      lSourceDocNo = ""

      lSQL = ""

      ' Instruct the SAF server to display archived records if the user wishes so. 
      If Not CBool(mSAFConnect.GetUserOption(lUserID, "GDocument", "ShowArchiveRegisters")) Then lSQL = " AND RECORD_STATE<>'A'"
      ' Get the amount to be transferred from the sheet to be updated

      lRecordSet = lISAFServer.InitObject("SELECT SUM(R.Amount) AS Amount, SUM(R.AmountBase) AS AmountBase, SUM(R.Quantity) AS Quantity" & vbCrLf & _
         "FROM DDStoreDRow R INNER JOIN " & lTargetTable & " T ON T.ID=R.IDGDocument" & If(lTmpTransDocRows = "", "", " WHERE R.ID in(" & Mid(lTmpTransDocRows, 2) & ")"), , , , Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.SAFRecordSetUpdatable)
      If Not lRecordSet.EOF Then
          lAmount = CDec(lRecordSet.Field("AmountBase"))
          lQuantity = CDec(lRecordSet.Field("Quantity"))
      End If
      lRecordSet = Nothing

      ' Create the document's partner array in the GCompany dictionary 
      lRecordSet = lISAFServer.InitObject("SELECT Code FROM GRCompany where isnull(code,'')<>'' " & lSQL & " ORDER BY Code")
      ' lRowCount starts at its default of 0, so codes fill indices 0 to Count-1.
      ReDim mPartnerArr(lRecordSet.Count - 1)
      Do While Not lRecordSet.EOF
         mPartnerArr(lRowCount) = lRecordSet.Field("Code")
         lRowCount = lRowCount + 1
         lRecordSet.NextRec()
      Loop
      lRecordSet = Nothing

      ' Create the document's company array in the GCompany dictionary 
      lRowCount = 1
      lRecordSet = lISAFServer.InitObject("SELECT Name FROM GRCompany where isnull(name,'')<>'' " & lSQL & " ORDER BY Name")
      ' The array has one extra slot. Index 0 holds the blank entry that matches the empty
      ' default, and names start at index 1.
      ReDim lArray(lRecordSet.Count)
      lArray(0) = ""
      Do While Not lRecordSet.EOF
         lArray(lRowCount) = lRecordSet.Field("Name")
         lRowCount = lRowCount + 1
         lRecordSet.NextRec()
      Loop
      lRecordSet = Nothing

      lProportion = mSAFConnect.GetUserOption(lUserID, "CreateTransDoc", "Proportion", "Amount")

      ' Appending rows to an existing document is offered only when exactly one source document is
      ' selected. Otherwise lRowsOnCurrentDoc stays False and a new document is always created.
      If Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsCount(pParams, "ID") = 1 Then
         lRowsOnCurrentDoc = mSAFConnect.GetUserOption(lUserID, "CreateTransDoc", "RowsOnCurrentDoc")
      End If

      ' Populates the lParams ISAFParam object with the required values that will be passed into the ISAFCallback interface
      lParams = lISAFServer.newISAFParams
      ' Without a callback, or with NoUI set, no dialog is shown. The date then stays at today's
      ' date, the amount at 0, the partner code empty and the split by value. RowsOnCurrentDoc
      ' keeps the user option value.
      If Not lISAFCallback Is Nothing And Not CBool(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "NoUI")) Then
         If Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsCount(pParams, "ID") = 1 Then
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "RowsOnCurrentDoc") = New Object() {"Yes", "No"}
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "RowsOnCurrentDoc", "DefaultValue") = If(lRowsOnCurrentDoc, "Yes", "No")
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "RowsOnCurrentDoc", "Translate") = True
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "RowsOnCurrentDoc", "SelectOnly") = True
         End If
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "DocDate") = Today()
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "DocDate", "DateFormat") = True
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "DocDate", "DefaultValue") = Today()

         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "SourceDocNo") = ""
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "SourceDocNo", "DefaultValue") = ""

         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "CompanyName") = lArray
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "CompanyName", "DefaultValue") = ""

         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "GRCompany") = mPartnerArr
         ' The default partner is the first code in alphabetical order.
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "GRCompany", "DefaultValue") = mPartnerArr(0)
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "GRCompany", "SelectOnly") = True

         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Amount") = 0
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Amount", "DefaultValue") = 0
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Amount", "NumericFormat") = True

         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Proportion") = New Object() {"Amount", "Quantity"}
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Proportion", "DefaultValue") = lProportion
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Proportion", "Translate") = True
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Proportion", "SelectOnly") = True

         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "LabelAutoSize") = True
         Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Callback") = Me

         ' Display the user input box
         If lISAFCallback.InputBox(1001, lParams) Then
            ' Option Compare Text makes this string compare, and the one for "Quantity",
            ' case-insensitive.
            lRowsOnCurrentDoc = (CStr(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "RowsOnCurrentDoc")) = "Yes")

            ' Get parsed value from SAF.NET style Date Picker 
            If IsDate(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "DocDate")) Then
               lDocDate = CDate(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "DocDate"))
            Else
               lDocDate = Today()
            End If
            lSourceDocNo = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "SourceDocNo")
            lPartnerCode = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "GRCompany")
            If IsNumeric(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Amount")) Then
               lTransDocAmount = CDec(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Amount"))
            Else
               lTransDocAmount = 0
            End If
            If CStr(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams, "Proportion")) = "Quantity" Then
               lIsQuantity = True
            End If
         Else
            ' The user cancelled: leave without an error message
            lExecuteNext = True
            ' lExecuteNext = True makes ErrHandler skip both the message and the deletion. The
            ' locks are still released.
            GoTo ErrHandler
         End If
      End If

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresStart, , 15) ' Display progress

      If lRowsOnCurrentDoc Then
         ' Exit if eligible rows could not be found on the current document
         If CInt(Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1")) = 0 Then
            GoTo ErrHandler
         Else
            lIDTransDoc = Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1")

            ' Determine the document's partner ID programmatically (document creation optimization)
            lRecordSet = mSAFConnect.Parent.InitObject("select IsCertified, IDGRCompany from GDocument with (nolock) where ID=" & lIDTransDoc)
            If Not lRecordSet.EOF Then
               lIDGRCompany = lRecordSet.Field("IDGRCompany")
            End If
            ' A certified document stops the run with a message. Because the message is set,
            ' ErrHandler does not delete the document.
            If lRecordSet.Field("IsCertified") Then
               lRecordSet = Nothing
               lMessageString = lISAFServer.Translate("Err_ChangeCertifiedDoc")
               GoTo ErrHandler
            End If
            lRecordSet = Nothing

            ' Instantiate the document to be updated
            lISAFDocument = lISAFServer.InitObject("PDReceiptD", , "ID = " & lIDTransDoc, , Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.SAFRecordSetUpdatable)
         End If
      Else
         ' Instantiate the document to be updated
         lISAFDocument = lISAFServer.InitObject("PDReceiptD", , "0=1", , Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.SAFRecordSetUpdatable)

         ' Add a new record to the record set
         lISAFDocument.AddNew()
         With lISAFDocument
            ' Disable logging while the new document is filled in
            .Execute("DisableLogging")

            .Field("IDGRDocType") = lGRDocType
            .Field("IDGRDocSeries") = lGRDocSeries
            .Field("IDEREmployee") = Mellaria.SAF.ServFunctions.SAFServFunctions.GetEmployeeID(mSAFConnect)

            .Field("DocDate") = lDocDate
            .Field("DealDate") = lDocDate
            .Field("SourceDocNo") = lSourceDocNo

            ' Determine the document's partner ID programmatically (document creation optimization)
            lRecordSet = lISAFServer.InitObject("select C.ID, C.Name, C.LocationAddr, C.IDGRCurrency, C.IDGRTax, D.IDWorker" & vbCrLf & _
            "   , L.IDDRIntrTermDelivery, L.IDDRIntrTransport, L.IDDRIntrCustomsProc, L.DeliveryLocation, L.Country, L.InRegionFlow" & vbCrLf & _
            "   , C.IDGRTermPaymentP as IDGRTermPayment, isnull(PR.PromptTime,0) as PromptTime, isnull(PR.PenaltyPercent,0) as PenaltyPercent" & vbCrLf & _
               "   , (select top 1 X.ID from GRCompContPerson X with (nolock) where C.ID=X.IDGRCompany order by IsDefault desc, ShowInReport desc) as IDGRCompContPerson" & vbCrLf & _
               "   , (select top 1 X.ID from GRBankAccount X with (nolock) where C.ID=X.IDGRCompany order by IsDefault desc, ShowInReport desc) as IDPartnerBAcc" & vbCrLf & _
               "   , (select top 1 X.ID from GRBankAccount X with (nolock) where X.IDGRCompany=(select cast(OptValue as int) from SAFOption with (nolock) where Category=N'Owner' and Name=N'GRCompany' and isnumeric(OptValue)=1) order by IsDefault desc, ShowInReport desc) as IDOwnerBAcc" & vbCrLf & _
               "from (select top 1 ID from " & lTargetTable & ") T" & vbCrLf & _
               "   inner join GRCompany C with (nolock) on C.Code=N'" & Replace(lPartnerCode, "'", "''") & "'" & vbCrLf & _
               "   inner join L_PDReceiptD L with (nolock) on L.IDRef=T.ID" & vbCrLf & _
               "   inner join GDocument D with (nolock) on D.ID=T.ID" & vbCrLf & _
               "   left join (select IDGRTermPayment, min(ID) as ID from GRTermPaymentRow with (nolock) group by IDGRTermPayment) PR1 on PR1.IDGRTermPayment=C.IDGRTermPaymentP" & vbCrLf & _
               "   left join GRTermPaymentRow PR with (nolock) on PR.ID=PR1.ID")
            If Not lRecordSet.EOF Then
               lIDGRCompany = lRecordSet.Field("ID")
               .Field("IDPartner") = lIDGRCompany
               .Field("PartnerName") = lRecordSet.Field("Name")
               .Field("PartnerAddr") = lRecordSet.Field("LocationAddr")
               .Field("IDGRCompany") = lIDGRCompany
               .Field("CompanyName") = lRecordSet.Field("Name")
               .Field("CompanyAddr") = lRecordSet.Field("LocationAddr")
               .Field("IDGRCurrency") = lRecordSet.Field("IDGRCurrency")
               .Field("IDGRTax") = lRecordSet.Field("IDGRTax")
               .Field("IDGRTermPayment") = lRecordSet.Field("IDGRTermPayment")
               ' PromptDate is set only for a positive term. PromptTime 30 gives DocDate plus 30
               ' days. PR1 picks the lowest-ID row of the partner's payment term.
               If CInt(lRecordSet.Field("PromptTime")) > 0 Then .Field("PromptDate") = DateAdd(DateInterval.Day, CInt(lRecordSet.Field("PromptTime")), lDocDate)
               .Field("PenaltyPercent") = lRecordSet.Field("PenaltyPercent")

               .Field("IDDRIntrTermDelivery") = lRecordSet.Field("IDDRIntrTermDelivery")
               .Field("IDDRIntrTransport") = lRecordSet.Field("IDDRIntrTransport")
               .Field("IDDRIntrCustomsProc") = lRecordSet.Field("IDDRIntrCustomsProc")
               .Field("DeliveryLocation") = lRecordSet.Field("DeliveryLocation")
               .Field("Country") = lRecordSet.Field("Country")
               .Field("InRegionFlow") = lRecordSet.Field("InRegionFlow")
               .Field("IDGRCompContPerson") = lRecordSet.Field("IDGRCompContPerson")
               .Field("IDWorker") = lRecordSet.Field("IDWorker")
               .Field("IDPartnerBAcc") = lRecordSet.Field("IDPartnerBAcc")
               .Field("IDOwnerBAcc") = lRecordSet.Field("IDOwnerBAcc")
            End If
            lRecordSet = Nothing

            .Update()

            ' Exit in case of errors
            If Not .IsValid Then
               lMessageString = lISAFServer.Translate("Err_CreateDoc") & vbCrLf & .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SaveErrMsg)
               .Execute("EnableLogging")
               GoTo ErrHandler
            End If

            lIDTransDoc = .Field("ID")

            ' Re-enable logging
            .Execute("EnableLogging")
         End With
      End If
   
      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd) ' Display progress

      If Not lRowsOnCurrentDoc Then

         ' Create the doc rel between the transaction document created and the document from which it is generated
         mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (IDPrevDoc, IDNextDoc, PrevDocName, NextDocName)" & vbCrLf & _
                                       "SELECT ID, " & lIDTransDoc & ", 'PDReceiptD', 'PDReceiptD'" & vbCrLf & _
                                       "FROM " & lTargetTable, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecDirect)
      End If

      ' This reads (lAmount <> 0 And Not lIsQuantity) Or (lQuantity <> 0 And lIsQuantity).
      ' Everything down to the matching End If runs only under this test: the row copy, the
      ' IDFirst linking, the zero-row cleanup and the rounding correction.
      If (lAmount <> 0 And Not lIsQuantity) Or (lQuantity <> 0 And lIsQuantity) Then

          mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, SortNo, SYS_FLAGS" & vbCrLf & _
                                        "   , SourceIDFirst, DocDate" & vbCrLf & _
                                        "   , Quantity, BaseQuantity" & vbCrLf & _
                                      "   , Amount, StatAmount" & vbCrLf & _
                                      "   , Name, Explanation, ArticleType, CompletionType, DeliveryDate, Country" & vbCrLf & _
                                      "   , IDGRCompany, IDGRArticle, IDGRUnit, IDGRTax, IDGRProject, IDGRDepartment, IDWorker, IDReceiverStore, IDGRBarCode, IDBRAccount" & vbCrLf & _
                                      "   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf & _
                                      "SELECT case when R.IDGDocument is null then NULL else " & lIDTransDoc & " end, " & lIDTransDoc & ", R.SortNo, 1" & vbCrLf & _
                                        "   , isnull(R.IDFirst,R.ID), " & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDate(lDocDate, False, True) & vbCrLf & _
                                        "   , 0, 0" & vbCrLf & _
                                      If(lIsQuantity = False, ", round(AmountBase/" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lAmount) & "*" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lTransDocAmount) & ",2), round(AmountBase/" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lAmount) & "*" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lTransDocAmount) & ",2)", ", round(Quantity/" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lQuantity) & "*" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lTransDocAmount) & ",2), round(Quantity/" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lQuantity) & "*" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lTransDocAmount) & ",2)") & vbCrLf & _
                                      "   , R.Name, R.Explanation, R.ArticleType, R.CompletionType, R.DeliveryDate, R.Country" & vbCrLf & _
                                      "   , " & lIDGRCompany & ", R.IDGRArticle, R.IDGRUnit, D.IDGRTax, R.IDGRProject, R.IDGRDepartment, D.IDWorker, R.IDReceiverStore, R.IDGRBarCode, R.IDBRAccount" & vbCrLf & _
                                      "   , R.IDGARegister1, R.IDGARegister2, R.IDGARegister3, R.IDGARegister4, R.IDGARegister5, R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5" & vbCrLf & _
                                      "FROM DDStoreDRow R INNER JOIN " & lTargetTable & " T ON R.IDDoc=T.ID" & vbCrLf & _
                                      "   INNER JOIN GDocument D with (nolock) ON D.ID=" & lIDTransDoc & vbCrLf & _
                                      "   INNER JOIN GRArticle A with (nolock) ON A.ID=R.IDGRArticle" & vbCrLf & _
                                      "WHERE 1=1" & _
                                If(lTmpTransDocRows = "", "", " and R.ID in(" & Mid(lTmpTransDocRows, 2) & ")"), Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecDirect)


      ' The row-ID list is no longer needed, so the variable is reused for the second temp table's
      ' name.
      lTmpTransDocRows = "tmpTransDocRows_" & lUserID

      ' Delete the temporary table if it already exists
      On Error Resume Next
      mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & lTmpTransDocRows & "', N'U') IS NOT NULL DROP TABLE " & lTmpTransDocRows, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecDirect)
      On Error GoTo ErrHandler

      ' Create the temporary table
      mSAFConnect.ExecuteSQL("CREATE TABLE " & lTmpTransDocRows & " (ID int, IDFirst int)", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)

      ' Each copied row with a NULL IDGDocument gets as IDFirst the lowest ID among the target
      ' document's rows that have a non-null IDGDocument and the same SourceIDFirst. If no such
      ' row exists, IDFirst is NULL.
      mSAFConnect.ExecuteSQL("INSERT INTO " & lTmpTransDocRows & " (ID, IDFirst)" & vbCrLf & _
                                    "SELECT R.ID, (SELECT MIN(X.ID) FROM DDStoreDRow X WHERE X.SourceIDFirst=R.SourceIDFirst AND X.IDGDocument=" & lIDTransDoc & ")" & vbCrLf & _
                                    "FROM DDStoreDRow R" & vbCrLf & _
                                    "WHERE R.IDDoc=" & lIDTransDoc & " AND R.IDGDocument IS NULL", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)

      ' The index on ID supports the join in the following UPDATE.
      mSAFConnect.ExecuteSQL("CREATE INDEX ID ON " & lTmpTransDocRows & " (ID)", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)
      mSAFConnect.ExecuteSQL("UPDATE R SET IDFirst=T.IDFirst FROM DDStoreDRow R, " & lTmpTransDocRows & " T WHERE R.ID=T.ID", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)
      mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & lTmpTransDocRows & "', N'U') IS NOT NULL DROP TABLE " & lTmpTransDocRows, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)

      ' Quantity is written as 0 above, so this removes the rows of this run whose share rounded
      ' to zero.
      mSAFConnect.ExecuteSQL("DELETE FROM DDStoreDRow WHERE IDDoc=" & lIDTransDoc & " AND Amount=0 AND Quantity=0 AND SYS_FLAGS=1")
      lRecordSet = mSAFConnect.Parent.InitObject("SELECT SUM(Amount) AS A, MAX(ID) AS mxID FROM DDStoreDRow WHERE IDDoc=" & lIDTransDoc & " AND SYS_FLAGS=1")
      If Not lRecordSet.EOF AndAlso Not IsDBNull(lRecordSet.Field("A")) Then
         ' Rounding leaves the shares short of or over the entered amount. The difference goes to
         ' the highest-ID row of this run. Example: 100 split over three equal rows gives 33.33
         ' each, a sum of 99.99, so 0.01 is added to one row.
         If CDec(lRecordSet.Field("A")) <> lTransDocAmount Then
            mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow" & vbCrLf & _
                                          "SET Amount=Amount+" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lTransDocAmount - CDec(lRecordSet.Field("A"))) & ", StatAmount=StatAmount+" & Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDouble(lTransDocAmount - CDec(lRecordSet.Field("A"))) & vbCrLf & _
                                          "WHERE ID=" & CStr(lRecordSet.Field("MxID")))
         End If
      End If
      ' Clears the marker on every row of the document. When rows were added to an existing
      ' document, this also covers its older rows.
      mSAFConnect.ExecuteSQL("UPDATE DDStoreDRow SET SYS_FLAGS=0 WHERE IDDoc=" & lIDTransDoc)
      End If
   
      ' Delete the temporary table that contains the ID of the transfered records
      If Trim(lTargetTable) <> "" Then
         mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & lTargetTable & "', N'U') IS NOT NULL DROP TABLE " & lTargetTable)
      End If

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd) ' Display progress

      ' A new document that ends up with no rows is deleted and reported. An existing document is
      ' left as it is.
      If Not lRowsOnCurrentDoc Then
         lRecordSet = mSAFConnect.Parent.InitObject("select count(*) as C from DDStoreDRow with (nolock) where IDDoc=" & lIDTransDoc)
         If CInt(lRecordSet.Field("C")) = 0 Then
            lMessageString = lISAFServer.Translate("Err_CreateDoc") & vbCrLf & lISAFServer.Translate("Err_AmountsMissing") & "."
            lRecordSet = Nothing
            mSAFConnect.ExecuteSQL("delete from GDocument where ID=" & lIDTransDoc)
            GoTo ErrHandler
         End If
         lRecordSet = Nothing
      End If

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd) ' Display progress

      lRecordSet = lISAFServer.NewObject("GDocument")

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd) ' Display progress

      ' Signal to each object being updated that the update process has completed
      ' Execute code in the document's AfterUpdate part
      With lISAFDocument
         If Not .EOF Then
            lParams1 = lISAFServer.newISAFParams
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams1, "ID", "1") = lIDTransDoc
            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams1, "IsCreated") = True
            .Execute("AfterUpdate", lParams1)

            ' Write the admin log
            If mSAFConnect.GetAudit(0, "Document", "PDReceiptD") = Mellaria.SAF.SAFTypeLibNET.enuAuditOperations.auditAddOnImp Then mSAFConnect.WriteLog(Mellaria.SAF.SAFTypeLibNET.LogActionEnum.logUpdate, "PDReceiptD", .Field("ID"), "PDReceiptD Created/Updated (from: PDReceiptD)", .Field("SourceDocNo"), CInt(CDate(.Field("DocDate")).ToOADate))

            ' Get the document ID so it can be send back to the caller of this method

            Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "TargetID", 1) = .Field("ID")
            lParams1 = Nothing
         End If
      End With
      lISAFDocument = Nothing

      If Not lISAFCallback Is Nothing Then lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd) ' Display progress

      ' Share the ID of the updated document with the caller of this method
      Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "ReturnID") = lIDTransDoc

      lExecuteNext = True

' The success path falls through to here as well. lExecuteNext = True is what stops the generic
' error message and the deletion on the way out.
ErrHandler:
      ' Unlock all documents that were locked by this procedure (should there be a problem such as insufficient access rights, no access to these documents is given)
      On Error Resume Next
      ' Runs on every exit, including success and cancel. Only the user ID is passed, so the
      ' server decides which of this user's locks are released.
      lParams1 = lISAFServer.newISAFParams
      Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(lParams1, "IDSAFUser") = lUserID
      mSAFConnect.Execute("UnLock", lParams1)
      lParams1 = Nothing

      If lLocked Then
         lMessageString = lMessageString & lISAFServer.Translate("Err_DocumentLocked")
      End If

      ' Only an unexpected failure reaches this branch: no message was set and the run did not
      ' finish. lIDTransDoc holds either the new document or, in RowsOnCurrentDoc mode, the
      ' existing one, and only a new document is deleted. Known failures set lMessageString first, so
      ' they keep the document.
      If Not lExecuteNext And lMessageString = "" Then
         ' If unexpected error, delete the document
         If lIDTransDoc <> 0 And Not lRowsOnCurrentDoc Then
            mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & lIDTransDoc, Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.SQLExecNoResult)
         End If
         lMessageString = lISAFServer.Translate("Err_CreateDoc")
      End If

      lISAFDocument = Nothing

      If Not lISAFCallback Is Nothing Then
         lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFProgresEnd) ' Display progress

         ' Display messages
         If lMessageString <> "" Then
            lISAFCallback.MsgBox(1001, lMessageString, Mellaria.SAF.SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
         End If

         lISAFCallback.Notify(1001, Mellaria.SAF.SAFTypeLibNET.enuSAFNotifies.SAFSheetNamModified)
      End If
   End Function
End Class

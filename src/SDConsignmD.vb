' Business rules for a consignment document, exposed to COM as an ISAFObject that wraps the inner
' record mData and adds checks around it. Delete first runs OnDelete, which raises errors when the
' document is certified or when removing it would leave stock reservations or stock balances
' negative. It then may remove a matching uncertified SDInvoice and resets the state of preceding
' orders before deleting the record. Update saves the prior certification flag, lets a GDocument
' object run DocUpdate, and only then fills a missing DocGUID and saves. IsValid reads that saved
' flag, and the two Create functions pass conversion to an SDInvoice to GDocument's
' CreateDocument.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("SDConsignmD_NET.SDConsignmD")> _
Partial Public Class SDConsignmD
  Implements ISAFObject

  ''' <summary>
  ''' Connection used for user options, SQL execution, translation and, through its Parent, creating
  ''' other objects.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner record object that holds the document's fields; validation, delete and update all
  ''' forward to it.
  ''' </summary>
  Private mData As ISAFObject
  Private mParent As ISAFObject
  ''' <summary>
  ''' Set by IsValid when a check fails, either from mData's own error or from a translated message.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Only Update assigns it, so it stays False until the first Update on this instance.
  ''' </summary>
  Private WasCertified As Boolean						' True if document was certified before update

  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806")>
  Private Sub OnDelete()
    Dim StockReserveDescription As String = ""

    ' Certified documents are rejected here, and Err.Raise stops Delete before any data is
    ' changed.
    If mData.Field("ISCertified") Then
      Err.Clear()
      Err.Source = "SAFServer"
      Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc")
      Err.Raise(vbObjectError + 612)
    End If
    Dim lID As Integer = mData.Field("ID")
    Dim recSet As ISAFObject
    Dim Sql As String
    ' check if delete document will not make invalid SAFStockReserveRel
    If CStr(mData.Field("DealState")) <> "P" Or CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "DRStore", "StockReservePreReservation", -1)) <> 0 Then
      ' check if partial quantity will not remove which is needed for other warehouse operation
      Sql = "SELECT R.ID, S.ID AS SeriesID, S.SerialNo, S.IDDDStoreDRow, SUM(REL.Quantity) AS Q," &
            " (SELECT SUM(X.Quantity) FROM DRStockReserveRel X" &
            " INNER JOIN DDStoreDRow Y ON Y.ID = X.IDDDStoreDRow WHERE S.ID = X.IDDRStockReserve AND R.IDSenderStore = Y.IDReceiverStore" &
            " AND Y.DealState <> 'P') AS InQ," &
            " (SELECT SUM(X.Quantity) FROM DRStockReserveRel X" &
            " INNER JOIN DDStoreDRow Y ON Y.ID = X.IDDDStoreDRow WHERE S.ID = X.IDDRStockReserve AND R.IDSenderStore = Y.IDSenderStore " &
            If(CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "DRStore", "StockReservePreReservation", -1)) = 0, " AND Y.DealState <> 'P'", "") &
            ") AS OutQ" &
            " FROM (DDStoreDRow R" &
            " INNER JOIN DRStockReserveRel REL ON R.ID = REL.IDDDStoreDRow)" &
            " INNER JOIN DRStockReserve S ON S.ID = REL.IDDRStockReserve" &
            " WHERE REL.IDDDStoreDRow <> S.IDDDStoreDRow AND R.IDDoc = " & lID &
            " GROUP BY R.ID, S.ID, S.SerialNo, S.IDDDStoreDRow, R.IDSenderStore"
      ' For each row of this document linked to a reserve that started on a different row, Q is
      ' the linked quantity. InQ is what other non-P rows moved into the sender store against that
      ' reserve, and OutQ is what they moved out. With pre-reservation off, P rows are also left
      ' out of OutQ.
      recSet = mSAFConnect.Parent.InitObject(Sql, , , , SAFRecordSetType.SAFSnapshot)
      With recSet
        Do While Not .EOF
          ' A negative InQ - OutQ + Q blocks the delete; for example InQ 10, OutQ 15 and Q 3 give
          ' -2. Only the first such serial number is reported.
          If CDec(.Field("InQ")) - CDec(.Field("OutQ")) + CDec(.Field("Q")) < 0 Then
            StockReserveDescription = mSAFConnect.Parent.Translate("SerialNo") & ": " & CStr(.Field("SerialNo"))
            Exit Do
          End If
          .NextRec()
        Loop
      End With
      recSet = Nothing
    End If
    If StockReserveDescription <> "" Then
      Err.Clear()
      Err.Source = "SAFServer"
      Err.Description = ":" & vbNewLine & mSAFConnect.Parent.Translate("Err_PassivePartialQuantity") & vbNewLine & vbNewLine & StockReserveDescription
      Err.Raise(vbObjectError + 612)
    End If

    ' Runs only for non-P documents when CheckStockReserve is enabled; its default of 0 means off,
    ' and AndAlso skips reading the option for P.
    If CStr(mData.Field("DealState")) <> "P" AndAlso CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckStockReserve", 0)) <> 0 Then
      ' check stock balance
      Sql = "SELECT A.ID AS ArticleID, A.Code AS ArticleCode, S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q" &
            " FROM DDStoreDRow R, GRArticle A, DRStore S" &
            " WHERE A.ID=R.IDGRArticle AND S.ID=R.IDSenderStore AND R.IDDoc=" & lID & " AND R.ArticleType<>'S'" &
            " GROUP BY A.ID, A.Code, S.ID, S.Code" &
            " HAVING SUM(R.BaseQuantity)<0"
      ' Groups non-'S' article rows by article and sender store, keeping only groups whose summed
      ' BaseQuantity is negative.
      recSet = mSAFConnect.Parent.InitObject(Sql, , , , SAFRecordSetType.SAFDynamic)
      With recSet
        Do While Not .EOF
          ' Adds that negative sum to the current balance from CountStockBalance; for example a
          ' balance of 5 and Q of -8 give -3, which blocks the delete.
          If CDec(ServFunctions.SAFServFunctions.CountStockBalance(mSAFConnect, CInt(.Field("ArticleID")), CInt(.Field("StoreID")))) + CDec(.Field("Q")) < 0 Then
            StockReserveDescription =
            mSAFConnect.Parent.Translate("GRArticle") & ": " & CStr(.Field("ArticleCode")) & vbNewLine &
            mSAFConnect.Parent.Translate("DRStore") & ": " & CStr(.Field("StoreCode"))
            Exit Do
          End If
          .NextRec()
        Loop
      End With
      recSet = Nothing
      ' StockReserveDescription can only be non-empty here if this loop set it, because the
      ' reserve check above raises whenever it fills it.
      If StockReserveDescription <> "" Then
        Err.Clear()
        Err.Source = "SAFServer"
        Err.Description = ":" & vbNewLine & mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance") & vbNewLine & vbNewLine & StockReserveDescription
        Err.Raise(vbObjectError + 612)
      End If
    End If

  End Sub

  ''' <summary> Assigns some data to a new Doc before record is inserted into DB</summary>
  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806")>
  Private Sub OnAddNew()
    mData.Field("DocName") = "SDConsignmD"
    mData.Field("REFTYPE") = "SDConsignmD"
  End Sub

  ''' <summary>
  ''' Hands creation of an SDInvoice from this document to a GDocument object. Params is ByRef, so
  ''' the SourceDoc and TargetDoc values written here stay in the caller's collection. The returned
  ''' vRet stays Nothing.
  ''' </summary>
  Public Function CreateSDInvoice(ByRef Params As ISAFParams)
    Dim vRet As Object = Nothing
    Dim Doc As ISAFObject

    Doc = mSAFConnect.Parent.NewObject("GDocument")
    ParamsValue(Params, "SourceDoc") = "SDConsignmD"
    ParamsValue(Params, "TargetDoc") = "SDInvoice"
    Call Doc.Execute("CreateDocument", Params)
    Doc = Nothing

    CreateSDInvoice = vRet
  End Function

  ''' <summary>
  ''' Works like CreateSDInvoice but marks the invoice for advance payment and, when a current
  ''' record exists, passes its TotalAmount as AdvancePAmount.
  ''' </summary>
  Public Function CreateAPInvoice(ByRef Params As ISAFParams)
    Dim vRet As Object = Nothing
    Dim Doc As ISAFObject
    Doc = mSAFConnect.Parent.NewObject("GDocument")
    ParamsValue(Params, "SourceDoc") = "SDConsignmD"
    ParamsValue(Params, "TargetDoc") = "SDInvoice"
    ParamsValue(Params, "ForAdvancePayment") = True
    If Not mData Is Nothing AndAlso Not mData.EOF Then ParamsValue(Params, "AdvancePAmount") = mData.Field("TotalAmount")
    Call Doc.Execute("CreateDocument", Params)
    Doc = Nothing

    CreateAPInvoice = vRet
  End Function

#Region "ISAFObject properties, methods etc."
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' Checks run in order and stop at the first failure, and mErrorDescription holds the reason.
      If Not mData.IsValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
        ISAFObject_IsValid = False
        Exit Property
      End If

      ' At EOF there is no current record, so the document checks are skipped and the object
      ' counts as valid.
      If mData.EOF Then
        ISAFObject_IsValid = True
        Exit Property
      End If

      ' Changes in already certified documents are not allowed 
      If WasCertified Then
        mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc")
        ISAFObject_IsValid = False
        Exit Property
      End If

      If CInt(mData.Field("IDPartner")) = 0 Then
        mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded")
        ISAFObject_IsValid = False
        Exit Property
      End If

      ' And evaluates both conversions; a nonzero tax such as 12.50 with IDGRTax 0 fails.
      If CDec(mData.Field("TaxAmount")) <> 0 And CInt(mData.Field("IDGRTax")) = 0 Then
        mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID")
        ISAFObject_IsValid = False
        Exit Property
      End If

      ISAFObject_IsValid = True
    End Get
  End Property

  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806")>
  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    ' OnDelete raises on any blocking condition, so nothing below runs for certified documents or
    ' ones that would break stock.
    OnDelete()
    Dim Params As ISAFParams
    Dim recSel As ISAFObject
    Dim recPay As ISAFObject
    Dim mSAFCallBack As SAFTypeLibNET.ISAFCallback = Nothing
    If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType, "CreateSDInvoice", 0)) <> 0 Then
      ' delete created invoices
      recSel = mSAFConnect.Parent.InitObject("SELECT R.ID FROM (VDVoucherRow R INNER JOIN GDocument V ON R.IDVDVoucher=V.ID) INNER JOIN GDocRel REL ON R.IDSourceDoc=REL.IDNextDoc WHERE V.DocName=N'VDBalanceDoc' AND REL.IDPrevDoc=" & CStr(mData.Field("ID")))
      ' Invoice rows already used on a VDBalanceDoc voucher block the whole delete.
      If Not recSel.EOF Then
        recSel = Nothing
        Err.Clear()
        Err.Source = "SAFServer"
        Err.Description = mSAFConnect.Parent.Translate("Err_UsedOnVDBalanceDoc")
        Err.Raise(vbObjectError + 612)
      End If
      recSel = Nothing
      ' Selects a follow-up SDInvoice only when it is uncertified, has the same TotalAmount and is
      ' linked in forward direction, and this document has exactly one GDocRel as predecessor.
      ' Otherwise the invoice is kept.
      recSel = mSAFConnect.Parent.InitObject("SELECT I.ID AS InvoiceID" & vbNewLine &
             "FROM GDocument D with (nolock)" & vbNewLine &
             vbTab & "inner join GDocRel REL with (nolock) on D.ID=REL.IDPrevDoc" & vbNewLine &
             vbTab & "inner join GDocument I with (nolock) on I.ID=REL.IDNextDoc" & vbNewLine &
             "WHERE D.ID=" & CStr(mData.Field("ID")) & vbNewLine &
             vbTab & "and REL.PrevDocName=N'SDConsignmD' and REL.NextDocName=N'SDInvoice' and REL.OppDirection=0" & vbNewLine &
             vbTab & "and D.TotalAmount=I.TotalAmount and I.IsCertified=0" & vbNewLine &
             vbTab & "and (SELECT COUNT(*) FROM GDocRel X with (nolock) WHERE X.IDPrevDoc=" & CStr(mData.Field("ID")) & ")=1", , , , SAFRecordSetType.SAFStatic)
      If Not recSel.EOF Then
        recPay = mSAFConnect.Parent.InitObject("VDVoucher", , "VDVoucherRow.IDSourceDoc=" & CStr(recSel.Field("InvoiceID")), , SAFRecordSetType.SAFDynamic)
        If Not recPay.EOF Then
          ' Without a callback the prompt and the payment disconnection are skipped, and deletion
          ' goes ahead.
          If Not mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFCallBack) Is Nothing Then
            mSAFCallBack = mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFCallBack)
            If mSAFCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Mes_DisconnectPayment"), SAFMsgBoxStyle.MsgQuestion + SAFMsgBoxStyle.MsgYesNo) = SAFMsgBoxResult.MsgYes Then
              ' On Yes, each voucher row is pointed back at its own voucher, then AfterUpdate runs
              ' on every voucher with its ID in Params.
              mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=IDVDVoucher WHERE IDSourcedoc=" & CStr(recSel.Field("InvoiceID")))
              Do While Not recPay.EOF
                Params = mSAFConnect.Parent.newISAFParams()
                ParamsValue(Params, "ID", "1") = recPay.Field("ID")
                recPay.Execute("AfterUpdate", Params)
                Params = Nothing
                recPay.NextRec()
              Loop
            Else
              ' On No, nothing has been changed yet and the function returns False, so the
              ' document is not deleted.
              Exit Function
            End If
          End If
        End If
        ' Notes of the invoice are removed before the invoice document itself.
        mSAFConnect.ExecuteSQL("DELETE FROM SAFNote WHERE IDGDocument=" & CStr(recSel.Field("InvoiceID")))
        mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & CStr(recSel.Field("InvoiceID")))
      End If
    End If
    recPay = Nothing
    recSel = Nothing
    ' Clears DocState on every SDOrder that comes before this document in GDocRel, and then on its
    ' rows, before the record itself is deleted.
    mSAFConnect.ExecuteSQL("UPDATE O SET DocState=N'' FROM SDOrder O, GDocRel REL WHERE REL.IDNextDoc=" & CStr(mData.Field("ID")) & " AND O.ID=REL.IDPrevDoc")
    mSAFConnect.ExecuteSQL("update R" & vbNewLine &
                         "set DocState=N''" & vbNewLine &
                         "from GDocRel REL with (nolock) inner join SDOrderRow R on REL.IDPrevDoc=R.IDDoc" & vbNewLine &
                         "where REL.IDNextDoc=" & CStr(mData.Field("ID")), SQLExecuteEnum.SQLExecuteSP)
    ' The result is mData's own Delete outcome.
    ISAFObject_Delete = mData.Delete
  End Function

  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    Dim IsInsert As Boolean
    With mData
      ' Read first because the CompanyAddr default below applies only to inserts.
      IsInsert = mData.Attributes(ISAFObjectAttributeEnum.SAFNewObject)

      ' Stored before saving, so IsValid can reject edits to a document that was already certified
      ' when this update started.
      WasCertified = .Field("IsCertified") ' Save old value

      ' A blank CompanyAddr on a new record is replaced by a single space.
      If IsInsert AndAlso CStr(.Field("CompanyAddr")) = "" Then .Field("CompanyAddr") = " "
    End With
    Dim reqDoc As ISAFObject
    reqDoc = mSAFConnect.Parent.NewObject("GDocument")
    Dim Params As ISAFParams
    Params = mSAFConnect.Parent.newISAFParams()
    ParamsValue(Params, "DocObj") = mData
    ' When DocUpdate fails, the pending edit is cancelled, the new-record flag is cleared and
    ' False is returned without saving.
    If Not CBool(reqDoc.Execute("DocUpdate", Params)) Then
      CancelUpdate()
      mData.Attributes(ISAFObjectAttributeEnum.SAFNewRecord) = False
      ISAFObject_Update = False
      Exit Function
    End If
    Params = Nothing
    reqDoc = Nothing
    ' A null or empty DocGUID gets a fresh GUID string just before the save, so an existing GUID
    ' is never replaced.
    If IsDBNull(mData.Field("DocGUID")) OrElse CStr(mData.Field("DocGUID")) = "" Then mData.Field("DocGUID") = Guid.NewGuid().ToString
    ISAFObject_Update = mData.Update()

  End Function


#End Region

End Class

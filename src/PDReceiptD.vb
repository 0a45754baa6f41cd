' Implements a COM-visible receipt document object that wraps one data row (mData) and works
' through the connection mSAFConnect. Delete first runs the OnDelete checks. It then removes a
' linked invoice when the user option asks for it, drops stock reservations and clears the state
' of preceding orders. After deleting the row, it can start a last-cost recalculation for the
' affected articles. Update records the certified flag, lets a GDocument DocUpdate call accept or
' reject the row, and saves only on acceptance. IsValid reads the WasCertified value that only
' Update sets, and Notify reacts to field changes in a parameter dialog.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<ProgId("PDReceiptD_NET.PDReceiptD")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
Partial Public Class PDReceiptD
    Implements ISAFObject, ISAFCallback

    ''' <summary>
    ''' Connection used for every query, SQL statement, user option and translation in the class.
    ''' </summary>
    Dim mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Current document row; every check, update and delete works on this object.
    ''' </summary>
    Dim mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject 'PDReceiptRow
    Dim mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Holds the translated reason set by IsValid when it returns False.
    ''' </summary>
    Dim mErrorDescription As String = ""
    ''' <summary>
    ''' Set by Update from the row's IsCertified value before saving, then read by IsValid, which
    ''' rejects any save while it is True.
    ''' </summary>
    Dim WasCertified As Boolean

    Dim mQuantity As Double
    Dim mAmount As Decimal
    Dim mPartnerArr() As String

    ''' <summary>
    ''' Raises an error to block deletion, so ISAFObject_Delete stops before changing any data. It
    ''' blocks certified documents, documents tied to other documents through stock reservations,
    ''' and, optionally, deletions that would leave negative stock.
    ''' </summary>
    Private Sub OnDelete()
        Dim strTemp As String
        Dim i As Integer
        Dim objRecordSet As ISAFObject
        Dim objFormObj As Mellaria.SAF.SAFTypeLibNET.ISAFObject


        If mData.Field("ISCertified") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", , 1)
            Err.Raise(&H80040264, Nothing, Nothing, Nothing, Nothing)
        End If
        ' Finds store rows of other documents linked through reservation relations to this
        ' document's store rows; any such row means this document belongs to a series and must not
        ' be deleted.
        objRecordSet = mSAFConnect.Parent.InitObject("SELECT R2.ID" & vbCrLf & _
                                                    "FROM DRStockReserve S, DDStoreDRow R1, DDStoreDRow R2, DRStockReserveRel SR" & vbCrLf & _
                                                    "WHERE R1.IDDoc=" & mData.Field("ID") & " AND R1.ID=S.IDDDStoreDRow AND S.ID=SR.IDDRStockReserve AND R2.ID=SR.IDDDStoreDRow AND R2.IDDoc<>R1.IDDoc")
        If Not objRecordSet.EOF Then
            objRecordSet = Nothing
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = vbCrLf & mSAFConnect.Parent.Translate("Err_DeleteSeries", , 1)
            Err.Raise(&H80040264, Nothing, Nothing, Nothing, Nothing)
        End If
        objRecordSet = Nothing


        strTemp = ""
        ' Option Compare Text makes the "P" comparison case-insensitive. The stock check runs only
        ' for other deal states when the CheckStockReserve option under "SDConsignmD" is nonzero;
        ' the Integer result is used as a Boolean.
        If CStr(mData.Field("DealState")) <> "P" AndAlso CType(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckStockReserve", 0), Integer) Then
            i = mData.Field("ID")
            ' Sums the base quantity per article and receiving store for this document, skipping
            ' article type 'S' and keeping only positive totals.
            objFormObj = mSAFConnect.Parent.InitObject("SELECT A.ID AS ArticleID, A.Code AS ArticleCode, S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q" & vbCrLf & _
                            "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf & _
                            "WHERE A.ID=R.IDGRArticle AND S.ID=R.IDReceiverStore AND R.IDDoc=" & i & " AND R.ArticleType<>'S'" & vbCrLf & _
                            "GROUP BY A.ID, A.Code, S.ID, S.Code" & vbCrLf & _
                            "HAVING SUM(R.BaseQuantity)>0")
            objRecordSet = objFormObj
            While Not (objRecordSet.EOF)
                ' Subtracts this document's quantity from the current balance, rounded to 10
                ' places. For example, a balance of 5 and Q of 8 gives -3, so deleting would leave
                ' stock negative; the loop stops at the first such article.
                If CDec(SAFServFunctions.Round(CType(SAFServFunctions.CountStockBalance(mSAFConnect, objRecordSet.Field("ArticleID"), objRecordSet.Field("StoreID")), Decimal) - CDec(objRecordSet.Field("Q")), 10)) < 0 Then
                    strTemp = mSAFConnect.Parent.Translate("GRArticle", , 1) & ": " & objRecordSet.Field("ArticleCode") & vbCrLf & _
                        mSAFConnect.Parent.Translate("DRStore", , 1) & ": " & objRecordSet.Field("StoreCode")
                    Exit While
                End If
                objRecordSet.NextRec()
            End While
            objRecordSet = Nothing
            objFormObj = Nothing

            ' The error text names the article code and store code of the first failing pair.
            If strTemp <> "" Then
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = ":" & vbCrLf & _
                    mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", , 1) & vbCrLf & vbCrLf & _
                    strTemp
                Err.Raise(&H80040264, Nothing, Nothing, Nothing, Nothing)
            End If
        End If
    End Sub


    Private Sub OnAddNew()
        ' Stamps the reference type of a new row with this class's document name.
        mData.Field("REFTYPE") = "PDReceiptD"
    End Sub

#Region "ISAFCallback Members"

    ''' <summary>
    ''' Empty body, so the call returns Nothing; the same holds for InputBox (False) and MsgBox (0).
    ''' </summary>
    Private Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack

    End Function

    Private Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox

    End Function

    Private Function MsgBox(Optional ByVal callerID As Integer = 0, Optional ByVal Prompt As String = "", Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOK, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox

    End Function

    ''' <summary>
    ''' Handles dialog field-change messages passed in sMessage. It returns True for the four
    ''' handled names and the default False for any other.
    ''' </summary>
    Private Function Notify(Optional ByVal callerID As Integer = 0, Optional ByVal eNotify As enuSAFNotifies = 0, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Dim objParams As ISAFParams = Nothing
        Dim objRecordSet As ISAFObject

        ' objParams starts as Nothing, so the dialog parameters always come from vParam.
        If objParams Is Nothing Then
            objParams = vParam
        End If
        ' When rows go on the current document, the header fields are locked and focus moves to
        ' Quantity. Otherwise the header fields are unlocked and focus moves to DocDate.
        ' Comparisons such as "Yes" are case-insensitive under Option Compare Text.
        If sMessage = "RowsOnCurrentDoc" Then
            If CStr(SAFServFunctions.ParamsValue(objParams, "RowsOnCurrentDoc", "Value")) = "Yes" Then
                SAFServFunctions.ParamsValue(objParams, "DocDate", "ReadOnly") = True
                SAFServFunctions.ParamsValue(objParams, "SourceDocNo", "ReadOnly") = True
                SAFServFunctions.ParamsValue(objParams, "GRCompany", "ReadOnly") = True
                SAFServFunctions.ParamsValue(objParams, "Quantity", "SetFocus") = True
            Else
                SAFServFunctions.ParamsValue(objParams, "DocDate", "ReadOnly") = False
                SAFServFunctions.ParamsValue(objParams, "SourceDocNo", "ReadOnly") = False
                SAFServFunctions.ParamsValue(objParams, "GRCompany", "ReadOnly") = False
                SAFServFunctions.ParamsValue(objParams, "DocDate", "SetFocus") = True
            End If
            Notify = True
        ElseIf sMessage = "Amount" Or sMessage = "Quantity" Then
            If objParams Is Nothing Then
                objParams = vParam
            End If
            ' Amount and Quantity exclude each other: editing one resets the other to 0.
            If sMessage = "Amount" Then
                SAFServFunctions.ParamsValue(objParams, "Quantity", "Value") = 0
            Else
                SAFServFunctions.ParamsValue(objParams, "Amount", "Value") = 0
            End If
            Notify = True
        ElseIf sMessage = "CompanyName" Then
            If CStr(SAFServFunctions.ParamsValue(objParams, "CompanyName", "Value")) <> "" Then
                ' Looks up the company code by exact name, doubling single quotes so the name
                ' stays inside the literal. If several companies share the name, the one with the
                ' lowest ID wins; if none match, GRCompany is left unchanged.
                objRecordSet = mSAFConnect.Parent.InitObject("select top 1 Code" & vbCrLf & _
                                "from GRCompany with (nolock)" & vbCrLf & _
                                "where Name=N'" & Replace(CStr(SAFServFunctions.ParamsValue(objParams, "CompanyName", "Value")), "'", "''") & "'" & vbCrLf & _
                                "order by ID", , , , 9)
                If Not objRecordSet.EOF Then SAFServFunctions.ParamsValue(objParams, "GRCompany", "Value") = CStr(objRecordSet.Field("Code"))
                objRecordSet = Nothing
            End If
            Notify = True
        ElseIf sMessage = "GRCompany" Then
            ' A directly chosen company code clears the typed name, so the two fields do not
            ' disagree.
            SAFServFunctions.ParamsValue(objParams, "CompanyName", "Value") = ""
            Notify = True
        End If

        'Free object variables.
        objParams = Nothing
    End Function

#End Region

#Region "Dispatch Methods"
    ''' <summary>
    ''' Checks run in order and the first failure sets mErrorDescription. A row at EOF is valid
    ''' because there is no current record to check.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.av_ErrorDescription))
                ISAFObject_IsValid = False
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            ElseIf WasCertified Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", , 1)
                ISAFObject_IsValid = False
            ElseIf CInt(mData.Field("IDPartner")) = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", , 1)
                ISAFObject_IsValid = False
            ElseIf CDec(mData.Field("TaxAmount")) <> 0 And CInt(mData.Field("IDGRTax")) = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID", , 1)
                ISAFObject_IsValid = False
            Else
                ISAFObject_IsValid = True
            End If
        End Get
    End Property

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Dim objParams As ISAFParams = Nothing
        ' Runs first, so any raised error aborts before related documents or reservations are
        ' touched.
        OnDelete()

        ''Delete connected documents=======================
        If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType, "CreatePDInvoice", 0)) <> 0 Then
            ''Delete PDInvoice which is connected with this voucher
            Dim InvoiceData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
            Dim TempCheckingRowData As Mellaria.SAF.SAFTypeLibNET.ISAFObject

            ' Matches an invoice only if this receipt has exactly one next-document relation, that
            ' relation is PDReceiptD to PDInvoice, the totals are equal and the invoice is not
            ' certified.
            InvoiceData = mSAFConnect.Parent.InitObject("SELECT I.ID AS InvoiceID" & vbCrLf & _
            "FROM GDocument D, GDocRel REL, GDocument I" & vbCrLf & _
            "WHERE D.ID=" & mData.Field("ID") & " AND REL.IDPrevDoc=D.ID AND REL.IDNextDoc=I.ID" & vbCrLf & _
            vbTab & "AND (SELECT COUNT(*) FROM GDocRel X WHERE X.IDPrevDoc=" & mData.Field("ID") & ")=1 AND REL.PrevDocName=N'PDReceiptD' AND NextDocName=N'PDInvoice' AND D.TotalAmount=I.TotalAmount AND I.IsCertified=0")

            If InvoiceData.EOF = False Then
                ' Opens the voucher rows that reference the invoice before the UPDATE below
                ' rewrites their IDSourceDoc, because after that rewrite the filter would no
                ' longer match them.
                TempCheckingRowData = mSAFConnect.Parent.InitObject("VDVoucher", , "VDVoucherRow.IDSourceDoc=" & InvoiceData.Field("InvoiceID"), , Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.rsForwardOnly)

                ' Points voucher rows back to their own voucher, then runs AfterUpdate once per
                ' voucher with its ID under parameter name "1".
                mSAFConnect.ExecuteSQL("UPDATE VDVoucherRow SET IDSourceDoc=IDVDVoucher WHERE IDSourceDoc=" & InvoiceData.Field("InvoiceID"), Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.cdExecNoRecords)
                While Not TempCheckingRowData.EOF
                    objParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(objParams, "ID", "1") = TempCheckingRowData.Field("ID")
                    TempCheckingRowData.Execute("AfterUpdate", objParams)
                    objParams = Nothing
                    TempCheckingRowData.NextRec()
                End While
                ' The invoice's notes are removed before the invoice document itself.
                mSAFConnect.ExecuteSQL("DELETE FROM SAFNote WHERE IDGDocument=" & InvoiceData.Field("InvoiceID"), Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.cdExecNoRecords)
                mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & InvoiceData.Field("InvoiceID"), Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.cdExecNoRecords)
            End If
            TempCheckingRowData = Nothing
            InvoiceData = Nothing
        End If

        ' Deletes reservations that belong to this document's store rows.
        mSAFConnect.ExecuteSQL("DELETE FROM DRStockReserve " & vbCrLf & _
            "WHERE EXISTS (SELECT * FROM DDStoreDRow R WHERE R.ID = DRStockReserve.IDDDStoreDRow AND R.IDDoc = " & mData.Field("ID") & ")", _
            Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.cdExecNoRecords)

        ' Clears DocState on orders that precede this receipt, making them available again.
        mSAFConnect.ExecuteSQL("UPDATE O SET DocState=N'' FROM PDOrder O, GDocRel REL WHERE REL.IDNextDoc=" & mData.Field("ID") & " AND O.ID=REL.IDPrevDoc", Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum.cdExecNoRecords)

        ''Find last cost from accountings for articles in this voucher
        Dim CountCost, FindLastCost As Integer
        Dim objRecordSet, objFormObj As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        ' CountCost stays 0 here, so only the FindLastCost option can enable the block. Article
        ' IDs are gathered before mData.Delete, as parameters named "1", "2" and so on under "ID".
        CountCost = 0
        FindLastCost = CType(mSAFConnect.GetUserOption(mSAFConnect.UserID, Me.SAFType, "FindLastCost", 0), Integer)
        If CountCost <> 0 Or FindLastCost <> 0 Then
            objRecordSet = mSAFConnect.Parent.InitObject("SELECT DISTINCT IDGRArticle FROM DDStoreDRow WHERE IDDoc=" & mData.Field("ID"))
            '--------- Set parameters for attribute refreshupdating
            objParams = mSAFConnect.Parent.newISAFParams()
            Dim i As Integer
            i = 1
            While Not (objRecordSet.EOF)
                SAFServFunctions.ParamsValue(objParams, "ID", CStr(i)) = objRecordSet.Field("IDGRArticle")
                i = i + 1
                objRecordSet.NextRec()
            End While
            objRecordSet = Nothing
        End If
        ''=================================================

        ISAFObject_Delete = mData.Delete

        ' The recalculation runs after the row delete and whatever Delete returned; the last-cost
        ' step receives the collected article IDs.
        If CountCost <> 0 Or FindLastCost <> 0 Then
            'Create GRArticle via SAFServer object.
            objFormObj = mSAFConnect.Parent.NewObject("GRArticle")

            If CountCost <> 0 Then
                objFormObj.Execute("CountCost", objParams)
            End If
            If FindLastCost <> 0 Then
                objFormObj.Execute("FindLastCost", objParams)
            End If
            objFormObj = Nothing
            objParams = Nothing
        End If
    End Function

    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim IsNew As Boolean

        With mData
            'kontrola - iba pri vkladani riadku
            IsNew = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sc_NewRecord)
            ' Captured before DocUpdate runs, so IsValid sees the certified state the row had on
            ' entry to Update.
            WasCertified = CBool(.Field("IsCertified"))

            ' A new row with an empty company name gets a single space instead.
            If IsNew AndAlso CStr(.Field("CompanyName")) = "" Then
                .let_Field("CompanyName", " ")
            End If
        End With

        Dim objFormObj As Mellaria.SAF.SAFTypeLibNET.ISAFObject
        Dim objParams As ISAFParams
        objFormObj = mSAFConnect.Parent.NewObject("GDocument")
        objParams = mSAFConnect.Parent.newISAFParams()
        SAFServFunctions.ParamsValue(objParams, "DocObj") = mData
        ' DocUpdate gets the row under "DocObj". A False result, for example on a certified
        ' document, cancels the pending edits, clears the FirstRecord attribute and returns False
        ' without saving.
        If CBool(objFormObj.Execute("DocUpdate", objParams)) = False Then 'Is document certified and not be updated?
            Call ISAFObject_CancelUpdate()
            mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.sc_FirstRecord, False)
            ISAFObject_Update = False
        Else
            objParams = Nothing
            objFormObj = Nothing

            ' Assigns a new GUID only when DocGUID is null or empty, so an existing GUID is kept
            ' across updates.
            If IsDBNull(mData.Field("DocGUID")) OrElse CStr(mData.Field("DocGUID")) = "" Then mData.let_Field("DocGUID", System.Guid.NewGuid().ToString())
            ISAFObject_Update = mData.Update
        End If
    End Function

#End Region
End Class

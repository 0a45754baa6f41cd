' Implements a COM-visible document object over an inner record, mData, reached through the server
' connection mSAFConnect; trigger routines and the interface members act on that record. OnAddNew
' stamps the document type, and OnDelete refuses deletion by raising an error when the document is
' certified, when removing it would leave a serial-numbered reserve negative, or, under a user
' option, when it would leave negative stock. Update records the certified flag into WasCertified,
' which IsValid reads later to reject edits. Update then passes the record to the GDocument
' object's DocUpdate and commits mData only if that succeeds. Text comparison makes string tests
' such as DealState <> "P" ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("SDExpenseD_NET.SDExpenseD")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class SDExpenseD
    Implements ISAFObject

#Region "Private props"
    Private mSAFConnect As ISAFConnect
    Private mData As ISAFObject
    Private mParent As ISAFObject
#End Region

#Region "Object properties"
    ''' <summary>
    ''' Filled by IsValid with the reason for the first check that failed; stays empty until a check
    ''' fails.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' Set in Update from IsCertified; False until Update has run at least once.
    ''' </summary>
    Private WasCertified As Boolean
#End Region

#Region "Trigger Events"
    Private Sub OnAddNew()
        'Postavljamo vrijednosti
        mData.Field("DocName") = "SDExpenseD"
        mData.Field("REFTYPE") = "SDConsignmD"
    End Sub

    Private Sub OnDelete()
        'Provjera mogucnosti brisanja oznacenih D dokumenata
        Dim ErrorMes As String = ""
        ' A raised error ends the routine, so none of the later checks run for a certified
        ' document.
        If mData.Field("ISCertified") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish)
            Err.Raise(-2147220892)
        End If

        'Provjera mogucnosti brisanja stavki GO
        'Postavljanje trenutnog ID-a dokumenta, nad kojim se vrsi provjera
        Dim IDDoc As Integer = mData.Field("ID")
        Dim data, DRow As ISAFObject
        ' Each result row is one serial reserve linked to a row of this document, excluding the
        ' row that created the reserve; InQ and OutQ sum that reserve's links into and out of the
        ' row's sender store.
        data = mSAFConnect.Parent.InitObject("SELECT R.ID, S.ID AS SeriesID, S.SerialNo, S.IDDDStoreDRow, SUM(REL.Quantity) AS Q, " &
            "(SELECT SUM(X.Quantity) FROM DRStockReserveRel X INNER JOIN DDStoreDRow Y ON Y.ID=X.IDDDStoreDRow WHERE S.ID=X.IDDRStockReserve AND R.IDSenderStore=Y.IDReceiverStore) AS InQ, " &
            "(SELECT SUM(X.Quantity) FROM DRStockReserveRel X INNER JOIN DDStoreDRow Y ON Y.ID=X.IDDDStoreDRow WHERE S.ID=X.IDDRStockReserve AND R.IDSenderStore=Y.IDSenderStore) AS OutQ " &
            "FROM (DDStoreDRow R INNER JOIN DRStockReserveRel REL ON R.ID=REL.IDDDStoreDRow) INNER JOIN DRStockReserve S ON S.ID=REL.IDDRStockReserve " &
            "WHERE REL.IDDDStoreDRow<>S.IDDDStoreDRow AND R.IDDoc=" & IDDoc & " GROUP BY R.ID, S.ID, S.SerialNo, S.IDDDStoreDRow, R.IDSenderStore", "", "", "", 3)
        DRow = data
        While Not DRow.EOF
            ' If InQ is 4, OutQ is 6 and Q is 1, the test gives -1 and the delete is blocked.
            If (CDec(DRow.Field("InQ")) - CDec(DRow.Field("OutQ")) + CDec(DRow.Field("Q"))) < 0 Then
                ErrorMes = mSAFConnect.Parent.Translate("SerialNo", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish) & ": " & CStr(DRow.Field("SerialNo"))
                ' Only the first failing serial number is reported.
                Exit While
            End If
            DRow.NextRec()
        End While
        DRow = Nothing
        data = Nothing

        If ErrorMes <> "" Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = ":" & vbNewLine & mSAFConnect.Parent.Translate("Err_PassivePartialQuantity", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish) & vbNewLine & vbNewLine & ErrorMes
            Err.Raise(-2147220892)
        End If

        ' AndAlso means the user option is read only when DealState is not P; any nonzero option
        ' value enables the stock check.
        If CStr(mData.Field("DealState")) <> "P" AndAlso CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckStockReserve", 0, False)) Then
            data = mSAFConnect.Parent.InitObject("SELECT A.ID AS ArticleID, A.Code AS ArticleCode, " &
                    "S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q " &
                    "FROM DDStoreDRow R, GRArticle A, DRStore S " &
                    "WHERE A.ID=R.IDGRArticle AND S.ID=R.IDSenderStore AND R.IDDoc=" & IDDoc & " " &
                    "AND R.ArticleType<>'S' " &
                    "GROUP BY A.ID, A.Code, S.ID, S.Code " &
                    "HAVING SUM(R.BaseQuantity)<0", "", "", "", 4)
            Dim sRowStock As ISAFObject = data
            While Not sRowStock.EOF
                ' Q is negative by the HAVING clause: deleting the document takes its size off the
                ' balance, as in SDConsignmD. A balance of 2 with Q -3 gives -1 and blocks the delete.
                If CDec(CountStockBalance(mSAFConnect, CInt(sRowStock.Field("ArticleID")), CInt(sRowStock.Field("StoreID")), 0, False, False, False)) + CDec(sRowStock.Field("Q")) < 0 Then
                    ErrorMes = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish) & ": " & CStr(sRowStock.Field("ArticleCode")) & vbNewLine &
                        mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish) & ": " & CStr(sRowStock.Field("StoreCode"))
                    Exit While
                End If
                sRowStock.NextRec()
            End While
            sRowStock = Nothing
            data = Nothing

            If ErrorMes <> "" Then
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = ":" & vbNewLine & mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish) & vbNewLine & vbNewLine & ErrorMes
                Err.Raise(-2147220892)
            End If
        End If
    End Sub
#End Region

#Region "Props"
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The checks run in order and the first failure sets mErrorDescription; an invalid
            ' inner record passes its own error text through.
            If Not mData.IsValid Then
                ''Props Errors
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.sfaObjectAttrErrorsDescription))
                Return False
            ElseIf mData.EOF Then
                'ne injectamoo jer moze bitiu  Post obrisi
                Return True
            ElseIf WasCertified Then
                ' Relies on WasCertified from the last Update, so a document that was already
                ' certified when it was saved is rejected.
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish)
                Return False
            ElseIf CInt(mData.Field("IDPartner")) = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_PartnerIDNeeded", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish)
                Return False
            ElseIf (CDec(mData.Field("TaxAmount")) <> 0) And (CInt(mData.Field("IDGRTax")) = 0) Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_TaxAmountWithoutTaxID", SAFLanguageEnum.sfaCroatian, SAFLanguageEnum.sfaEnglish)
                Return False
            Else
                'Ok
                Return True
            End If
        End Get
    End Property
#End Region

#Region "Methods"
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        With mData
            Dim docAddNew As Boolean = mData.Attributes(ISAFObjectAttributeEnum.sfaObjectAttrAddNew)
            ' Captured before DocUpdate so that IsValid sees the certified state the record had
            ' when this save began.
            WasCertified = .Field("IsCertified")

            If (docAddNew) Then
                ' Only new documents get a single space in place of an empty CompanyAddr; existing
                ' documents are left as they are.
                If CStr(.Field("CompanyAddr")) = "" Then
                    .let_Field("CompanyAddr", " ")
                End If
            End If
        End With

        Dim GDocument As ISAFObject = mSAFConnect.Parent.NewObject("GDocument")
        Dim pars As ISAFParams = mSAFConnect.Parent.newISAFParams()
        ParamsValue(pars, {"DocObj"}) = mData

        ' On failure the edit is cancelled and the dirty flag is cleared, so mData.Update is never
        ' reached and nothing is committed.
        If Not CBool(GDocument.Execute("DocUpdate", pars, 0)) Then
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.sfaObjectAttrDirty, False)
            Return False
        End If

        pars = Nothing
        GDocument = Nothing

        ' A GUID is generated only when the field is null or empty, so a saved document keeps its
        ' existing one.
        If IsDBNull(mData.Field("DocGUID")) OrElse CStr(mData.Field("DocGUID")) = "" Then
            mData.let_Field("DocGUID", Guid.NewGuid().ToString())
        End If
        ' The method returns the inner record's own commit result.
        Return mData.Update
    End Function
#End Region

End Class

' Registers movement documents as a COM-visible SAF object that wraps a data object (mData) and
' adds movement rules around it. OnAddNew stamps the document type on new records. OnDelete
' refuses to delete certified documents and, if a user option asks for it, documents whose removal
' would leave some article stock negative. Update records the certification flag and passes the
' document through a GDocument "DocUpdate" call. If that call succeeds, Update assigns a GUID when
' none is set and saves through mData; IsValid reads the certification flag that Update stored.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ProgId("DDMovement_NET.DDMovement"),System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> Partial Public Class DDMovement
	Implements ISAFObject
	'********************************************************************************
	'* DDMovement: Movement registration class module                               *
	'*******************************************************************************/

    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Underlying data object: all field reads, writes, validation and the final save go through
    ''' it.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Set only in Update, from IsCertified as it stood before saving, and False until the first
    ''' Update; IsValid rejects the save whenever it is True.
    ''' </summary>
    Private WasCertified As Boolean


    Private Sub OnDelete()
        Dim rs As ISAFObject, DeletedStores As String
        Dim Quantity As Decimal

        'Validate certification...
        If mData.Field("ISCertified") Then
            ' A certified document may never be deleted, so raising saDeleteFailure here stops the
            ' delete before any stock check runs.
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.Italian, SAFLanguageEnum.Spanish)
            Err.Raise(SAFErrorEnum.saDeleteFailure)
        End If
        DeletedStores = ""
        ' The stock check runs only when DealState is not "P" and the user's CheckStockReserve
        ' option, which defaults to 0, is non-zero.
        If CStr(mData.Field("DealState")) <> "P" Then
            If CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "SDConsignmD", "CheckStockReserve", 0, False)) Then
                Dim DocID As Integer = mData.Field("ID")
                ' Per article and store, this sums row quantities for receiving stores with a
                ' positive total and for sending stores with a negative total; rows with
                ' ArticleType 'S' are left out.
                rs = mSAFConnect.Parent.InitObject("SELECT A.ID AS ArticleID, A.Code AS ArticleCode, S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q" & vbCrLf _
                          & "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf _
                          & "WHERE A.ID=R.IDGRArticle AND S.ID=R.IDReceiverStore AND R.IDDoc=" & DocID & " AND R.ArticleType<>'S'" & vbCrLf _
                          & "GROUP BY A.ID, A.Code, S.ID, S.Code" & vbCrLf _
                          & "HAVING SUM(R.BaseQuantity)>0" & vbCrLf _
                          & "UNION SELECT A.ID AS ArticleID, A.Code AS ArticleCode, S.ID AS StoreID, S.Code AS StoreCode, SUM(R.BaseQuantity) AS Q" & vbCrLf _
                          & "FROM DDStoreDRow R, GRArticle A, DRStore S" & vbCrLf _
                          & "WHERE A.ID=R.IDGRArticle AND S.ID=R.IDSenderStore AND R.IDDoc=" & DocID & " AND R.ArticleType<>'S'" & vbCrLf _
                          & "GROUP BY A.ID, A.Code, S.ID, S.Code" & vbCrLf _
                          & "HAVING SUM(R.BaseQuantity)<0", "", "", "", SAFRecordSetType.saRSReadOnly)
                With rs
                    Do Until .EOF
                        ' Math.Abs makes the negative sender totals count like the receiver
                        ' totals, and the result is rounded to 10 places; for example, a balance
                        ' of 5 minus |8| gives -3, so deleting the document would leave that stock
                        ' negative.
                        Quantity = SAFServFunctions.Round(SAFServFunctions.CountStockBalance(mSAFConnect, .Field("ArticleID"), .Field("StoreID"), 0, False, False, False) - Math.Abs(CDec(.Field("Q"))), 10)
                        If Quantity < 0 Then
                            DeletedStores = mSAFConnect.Parent.Translate("GRArticle", SAFLanguageEnum.Italian, SAFLanguageEnum.Spanish) & ": " & CStr(.Field("ArticleCode")) & vbCrLf & mSAFConnect.Parent.Translate("DRStore", SAFLanguageEnum.Italian, SAFLanguageEnum.Spanish) & ": " & CStr(.Field("StoreCode"))
                            ' Only the first article and store found to go negative is reported.
                            Exit Do
                        End If
                        .NextRec()
                    Loop
                End With
                rs = Nothing
                If DeletedStores <> "" Then
                    Err.Clear()
                    Err.Source = "SAFServer"
                    ' The translated message is followed by the article and store codes collected
                    ' in the loop above.
                    Err.Description = ":" & vbCrLf & mSAFConnect.Parent.Translate("Mes_PassiveInStockBalance", SAFLanguageEnum.Italian, SAFLanguageEnum.Spanish) & vbCrLf & vbCrLf & DeletedStores
                    Err.Raise(SAFErrorEnum.saDeleteFailure)
                End If
            End If
        End If
    End Sub

    Private Sub OnAddNew()
        ' DocName and REFTYPE get the same value on every new record.
        mData.Field("DocName") = "DDMovement"
        mData.Field("REFTYPE") = "DDMovement"
    End Sub

    Public ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The data object's own validation is checked first, and its error text is the one
            ' reported.
            If Not (mData.IsValid) Then
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.saErrorDescription)
                ISAFObject_IsValid = False
            ElseIf WasCertified Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", SAFLanguageEnum.Italian, SAFLanguageEnum.Spanish)
                ISAFObject_IsValid = False
            Else
                ISAFObject_IsValid = True
            End If
        End Get
    End Property


    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim gdoc As ISAFObject
        Dim Params As ISAFParams
        Dim IsNew As Boolean

        With mData
            IsNew = .Attributes(ISAFObjectAttributeEnum.saIsNew)
            ' The flag is read before GDocument runs, so IsValid reflects the certification state
            ' that was loaded.
            Me.WasCertified = .Field("IsCertified")
            ' For new records only, an empty Description2 is replaced by a single space.
            If IsNew AndAlso CStr(.Field("Description2")) = "" Then
                .Field("Description2") = " "
            End If
        End With


        gdoc = mSAFConnect.Parent.NewObject("GDocument")
        Params = mSAFConnect.Parent.newISAFParams
        ParamsValue(Params, "DocObj") = mData
        ' If DocUpdate fails, pending edits are cancelled and the modified flag is cleared, so
        ' Update returns False without calling mData.Update.
        If Not CBool(gdoc.Execute("DocUpdate", Params, 0)) Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saIsModified) = False
            ISAFObject_Update = False
        Else
            Params = Nothing
            gdoc = Nothing
            ' A GUID is generated only when DocGUID is null or empty, so an existing identifier is
            ' kept across saves.
            If IsDBNull(mData.Field("DocGUID")) OrElse CStr(mData.Field("DocGUID")) = "" Then
                mData.Field("DocGUID") = System.Guid.NewGuid.ToString
            End If
            ISAFObject_Update = mData.Update
        End If

    End Function
End Class

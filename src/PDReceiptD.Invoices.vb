' Both functions hand invoice creation from this receipt to a new "GDocument" server object,
' writing the source and target document names into the caller's parameter set before running its
' "CreateDocument" command; the advance-payment variant also flags the request and passes the
' current record's total.
Option Compare Text

Partial Public Class PDReceiptD
    Implements SAFTypeLibNET.ISAFObject, SAFTypeLibNET.ISAFCallback


    ''' <summary>
    ''' Returns Nothing; any result reaches the caller only through keys written into the ByRef
    ''' Params.
    ''' </summary>
    Public Function CreatePDInvoice(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        Dim RetVal As Object = Nothing


        Dim lSrvConnect As SAFTypeLibNET.ISAFServer = mSAFConnect.Parent
        Dim lGDoc As SAFTypeLibNET.ISAFObject = lSrvConnect.NewObject("GDocument")

        ServFunctions.SAFServFunctions.ParamsValue(Params, {"SourceDoc"}) = "PDReceiptD"
        ServFunctions.SAFServFunctions.ParamsValue(Params, {"TargetDoc"}) = "PDInvoice"
        lGDoc.Execute("CreateDocument", Params, 0)
        lGDoc = Nothing
        CreatePDInvoice = RetVal
    End Function

    ''' <summary>
    ''' Works like CreatePDInvoice but also marks the request as an advance payment.
    ''' </summary>
    Public Function CreateAPInvoice(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        Dim RetVal As Object = Nothing


        Dim lSrvConnect As SAFTypeLibNET.ISAFServer = mSAFConnect.Parent
        Dim lGDoc As SAFTypeLibNET.ISAFObject = lSrvConnect.NewObject("GDocument")

        ServFunctions.SAFServFunctions.ParamsValue(Params, {"SourceDoc"}) = "PDReceiptD"
        ServFunctions.SAFServFunctions.ParamsValue(Params, {"TargetDoc"}) = "PDInvoice"
        ServFunctions.SAFServFunctions.ParamsValue(Params, {"ForAdvancePayment"}) = True
        ' "AdvancePAmount" is set only when a current record exists; with no data or at EOF,
        ' whatever Params already held stays unchanged.
        If mData IsNot Nothing Then
            If Not mData.EOF Then ServFunctions.SAFServFunctions.ParamsValue(Params, {"AdvancePAmount"}) = mData.Field("TotalAmount")
        End If

        lGDoc.Execute("CreateDocument", Params, 0)
        lGDoc = Nothing
        CreateAPInvoice = RetVal
    End Function
End Class

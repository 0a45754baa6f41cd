' Marks a movement record and checks its document period before it is accepted. OnUpdate sets the
' Documents flag when no document kind is flagged, and IsValid rejects a start date later than the
' end date, both working on the fields of mData.
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

<System.Runtime.InteropServices.ProgId("DPAMovement_NET.DPAMovement")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisible(True)>
Public Partial Class DPAMovement
    Implements SAFTypeLibNET.ISAFObject

    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    Private mData As ISAFObject
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""

    Private Sub OnUpdate()
        With mData
            ' And evaluates all three conversions; Documents is set only when every flag reads
            ' zero, so any nonzero flag leaves the record unchanged.
            If CInt(.Field("Documents")) = 0 And CInt(.Field("PreReservedD")) = 0 And CInt(.Field("ReservedD")) = 0 Then
                .Field("Documents") = True
            End If
        End With
    End Sub

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' Equal start and end dates pass; only a strictly later start date fails.
            If CDate(mData.Field("DocBegDate")) > CDate(mData.Field("DocEndDate")) Then
                ' The translated message stays in mErrorDescription for the caller to read after
                ' False is returned.
                mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.English, SAFLanguageEnum.Italian)
                Return False
            End If
            Return True
        End Get
    End Property

End Class

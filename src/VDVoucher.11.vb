Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class VDVoucher

    ''' <summary>
    ''' Fills the detail tables of the report header in Params("Obj") (VPInvoicesMadeOut,
    ''' VPBalanceDebt, VPSettlements) for the header Params("ID", "1").
    ''' </summary>
    Private Function MakePaymentReport(ByRef Params As ISAFParams) As Object
        Err.Raise(vbObjectError + 513, "VDVoucher", "MakePaymentReport is not yet written")
        Return Nothing
    End Function

End Class

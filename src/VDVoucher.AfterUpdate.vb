' Implements the ISAFCallback AfterUpdate hook for VDVoucher with no action: Params is left as
' passed and Nothing is returned.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFServFunctions
Partial Public Class VDVoucher
    Implements ISAFObject
    Implements ISAFCallback

    Public Function AfterUpdate(ByRef Params As ISAFParams) As Object _
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFCallback.AfterUpdate
        Return Nothing
    End Function


End Class

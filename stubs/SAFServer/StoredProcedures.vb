' Part of the server stand-in: the database's stored procedures that the plug-ins run through
' ISAFConnect.Execute("ExecuteSP"), each written from its caller in src/. Params holds the
' procedure's Name and its parameters as SPParams(i): Value, Type, Direction, Size.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace Mellaria.SAF.DataManagement

    Friend Module StoredProcedures

        Friend Function Run(ByVal Connect As SAFConnect, ByVal Params As ISAFParams) As Object
            Dim name = CStr(ParamsValue(Params, "Name"))
            Select Case name
            End Select
            Err.Raise(vbObjectError + 5, "SAFServer", "Stored procedure " & name & " does not exist")
            Return Nothing
        End Function

    End Module

End Namespace

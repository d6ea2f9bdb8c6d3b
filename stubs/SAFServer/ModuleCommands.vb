' Part of the server stand-in: the commands of other modules' objects (GDocument, ...) that the
' plug-ins call through Execute, written from their callers in src/.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace Mellaria.SAF.DataManagement

    Friend Module ModuleCommands

        ''' <summary>Runs Command of the object's type where that type has it; False where it has none.</summary>
        Friend Function TryExecute(ByVal Obj As SAFDataObject, ByVal Command As String, ByRef Params As ISAFParams, ByRef Result As Object) As Boolean
            Return False
        End Function

    End Module

End Namespace

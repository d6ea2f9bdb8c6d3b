' Part of the server stand-in: the commands of other modules' objects (GDocument, ...) that the
' plug-ins call through Execute, written from their callers in src/.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace Mellaria.SAF.DataManagement

    Friend Module ModuleCommands

        ''' <summary>
        ''' Runs Command of the object's type where that type has it; False where it has none.
        ''' GDocument: see GDocumentCommands. Every object: DisableLogging and EnableLogging.
        ''' Another module's document (SDInvoice, PDInvoice, BDBookingO): AfterUpdate.
        ''' </summary>
        Friend Function TryExecute(ByVal Obj As SAFDataObject, ByVal Command As String, ByRef Params As ISAFParams, ByRef Result As Object) As Boolean
            If String.Equals(Obj.SAFType, "GDocument", StringComparison.OrdinalIgnoreCase) Then
                If GDocumentCommands.TryExecute(Obj, Command, Params, Result) Then Return True
            End If
            Select Case Command.ToUpperInvariant()
                Case "DISABLELOGGING", "ENABLELOGGING"
                    ' Around saves that a caller logs itself; the stand-in's data object writes no log.
                    Result = True
                    Return True
                Case "AFTERUPDATE"
                    If Obj.Parent Is Nothing AndAlso IsModuleDocument(Obj) Then
                        Result = AfterUpdate(CType(Obj.SAFConnect, SAFConnect), Params)
                        Return True
                    End If
            End Select
            Return False
        End Function

        ''' <summary>A document of another module: kept in L_(type) beside GDocument.</summary>
        Private Function IsModuleDocument(ByVal Obj As SAFDataObject) As Boolean
            Return String.Equals(GDocumentCommands.ToText(Obj.Attributes(ISAFObjectAttributeEnum.Table)), "L_" & Obj.SAFType, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The post-save step of another module's document ID(1) (or DocObj), after its creator
        ''' (VPIMadeOutDoc, VDVoucher's booking orders) saved it: an empty SourceDocNo is filled
        ''' from the series formula, as the vouchers' AfterUpdate does. Nothing else.
        ''' </summary>
        Private Function AfterUpdate(ByVal Conn As SAFConnect, ByVal Params As ISAFParams) As Boolean
            Dim id = GDocumentCommands.DocumentID(Params)
            If id = 0 Then Return False
            Dim number = GDocumentCommands.ToText(Conn.Scalar("SELECT SourceDocNo FROM GDocument WHERE ID=$p0", id)).Trim()
            If number <> "" Then Return True
            Dim p As ISAFParams = New SAFParams.SAFParams()
            ParamsValue(p, "ID", "1") = id
            Return GDocumentCommands.WriteSourceDocNo(Conn, p)
        End Function

    End Module

End Namespace

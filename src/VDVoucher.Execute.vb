Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.DataManagement

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


Partial Public Class VDVoucher
    Implements ISAFObject, ISAFCallback

    ''' <summary>
    ''' Builds a SQL condition on TableAlias.FieldName from two ID lists: both lists give two IN
    ''' tests joined by AND, and one list gives one IN test. ExclFilter only has an effect when
    ''' UserFilter is the only list; it then also lets NULL through. For example,
    ''' ComFil("IDX","D","","3,4",True) gives "(D.IDX IS NULL OR D.IDX IN (3,4))".
    ''' </summary>
    Private Function ComFil(ByVal FieldName As String,
                            ByVal TableAlias As String,
                            ByVal ReportFilter As String,
                            ByVal UserFilter As String,
                            Optional ByVal ExclFilter As Boolean = False
                            ) As String

        Dim condition As String

        ' A report filter of "0" counts as no report filter.
        If ReportFilter = "0" Then
            ReportFilter = ""
        End If

        If ReportFilter <> "" And UserFilter <> "" Then
            condition = TableAlias & "." & FieldName & " IN (" & ReportFilter & ") AND " & TableAlias & "." & FieldName & " IN (" & UserFilter & ")"
        Else
            If ReportFilter <> "" Then
                condition = TableAlias & "." & FieldName & " IN (" & ReportFilter & ")"
            Else
                If UserFilter <> "" Then
                    If ExclFilter Then
                        condition = "(" & TableAlias & "." & FieldName & " IS NULL OR " & TableAlias & "." & FieldName & " IN (" & UserFilter & "))"
                    Else
                        condition = TableAlias & "." & FieldName & " IN (" & UserFilter & ")"
                    End If
                Else
                    ' With no lists the condition is "1=1", so callers can always put " and "
                    ' before the result and still get valid SQL.
                    condition = "1=1"
                End If
            End If
        End If

        Return condition

    End Function

    Private Function CreateAPInvoice(ByRef params As ISAFParams) As Object
        ' VDBank and VDCash hold the command: it goes to the kind of the first voucher named.
        Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("SELECT DocName FROM VDVoucher WHERE ID=" & CLng(Val(CStr(ParamsValue(params, "ID", "1")))), "", "", "", SAFRecordSetType.SAFForwardOnly)
        ' If no voucher has that ID, nothing is executed and the result is Nothing.
        If rs.EOF Then Return Nothing
        Return mSAFConnect.Parent.NewObject(CStr(rs.Field("DocName"))).Execute("CreateAPInvoice", params)
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute


        If params Is Nothing Then

            params = mSAFConnect.Parent.newISAFParams

            ' For an Integer, Nothing is 0, so a pID of 0 leaves the ID unset.
            If pID <> Nothing Then

                ParamsValue(params, New String() {"ID", "1"}) = pID

            End If

        End If

        ' Names are matched without regard to case because of Option Compare Text.
        Select Case name

            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "ConvertSettlement" : Return ConvertSettlement(params)
            Case "CreateBookingOrder" : Return CreateBookingOrder(params)
            Case "CreateVoucher" : Return CreateVoucher(params)
            Case "MakePaymentReport" : Return MakePaymentReport(params)
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)
            Case "CreateAPInvoice" : Return CreateAPInvoice(params)

            ' Any command not handled here goes to mData with 0 as its ID.
            Case Else : Return mData.Execute(name, params, 0)

        End Select

    End Function

End Class

' Migrates voucher data during a database structure upgrade, guided by the stored LastStrucChange
' number and the Action parameter, then passes the same parameters to mData's UpdateTableStruc. An
' Update_Table pass saves each voucher's PayerName into tmpL_VDVoucher. A later Update_View pass
' uses that copy to fill the partner fields and then drops it, so the two actions must run in that
' order. Option Compare Text makes the Action checks case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class VDVoucher
    Implements ISAFObject
    Implements ISAFCallback

    Public Function UpdateTableStruc(ByRef Params As ISAFParams)
        ' A value of 0 skips both version-gated steps. For example, 36000 runs both, 38000 runs
        ' only the IsOutgo sync, and 41000 runs neither.
        Dim lastChange As Integer = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        If (lastChange <> 0) And (lastChange < 36998) Then
            If SAFServFunctions.ParamsValue(Params, "Action") = "Update_Table" Then
                ' This query succeeds only while L_VDVoucher still has a PayerName column.
                If SAFServFunctions.RunQuery(mSAFConnect, "SELECT PayerName FROM L_VDVoucher") Then
                    If SAFServFunctions.ExistsTable(mSAFConnect, "tmpL_VDVoucher") Then
                        ' Clearing a leftover table keeps IDs from being copied twice.
                        mSAFConnect.ExecuteSQL("DELETE FROM tmpL_VDVoucher", SQLExecuteEnum.efOnlyExecute)
                    Else
                        mSAFConnect.ExecuteSQL("CREATE TABLE tmpL_VDVoucher (ID int, PayerName nvarchar(255))", SQLExecuteEnum.efOnlyExecute)
                    End If
                    mSAFConnect.ExecuteSQL("INSERT INTO tmpL_VDVoucher (ID, PayerName) SELECT IDRef, PayerName FROM L_VDVoucher", SQLExecuteEnum.efOnlyExecute)
                End If
            Else
                If SAFServFunctions.ParamsValue(Params, "Action") = "Update_View" Then
                    If SAFServFunctions.ExistsTable(mSAFConnect, "tmpL_VDVoucher") Then
                        mSAFConnect.ExecuteSQL("UPDATE D SET IDGRCompany=D.IDPartner FROM L_VDVoucher L, tmpL_VDVoucher T, GDocument D, GRCompany C " + _
                                                "WHERE T.ID=L.IDRef AND D.ID=L.IDRef AND C.ID=D.IDPartner", SQLExecuteEnum.efOnlyExecute)
                        ' An empty saved PayerName falls back to the company name, while the
                        ' address always comes from the company.
                        mSAFConnect.ExecuteSQL("UPDATE L SET PartnerName=(case when T.PayerName=N'' then C.Name else T.PayerName end), PartnerAddr=C.LocationAddr" + _
                                                " FROM L_VDVoucher L, tmpL_VDVoucher T, GDocument D, GRCompany C WHERE T.ID=L.IDRef AND D.ID=L.IDRef AND C.ID=D.IDPartner", SQLExecuteEnum.efOnlyExecute)
                        ' Once the table is dropped, a repeated Update_View skips this block.
                        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpL_VDVoucher', N'U') IS NOT NULL DROP TABLE tmpL_VDVoucher", SQLExecuteEnum.efOnlyExecute)
                    End If
                End If
            End If
        End If
        If SAFServFunctions.ParamsValue(Params, "Action") = "Update_View" Then
            Dim mQuery As ISAFParams = mSAFConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(mQuery, "Name") = "Q_Payment"
            ' Rate differences count as profit minus loss for outgoing rows and as loss minus
            ' profit for incoming ones. Rows whose source is their own voucher are left out.
            SAFServFunctions.ParamsValue(mQuery, "Select") = "SELECT R.IDSourceDoc, round(SUM(R.Amount),2) AS CAmount, round(SUM(R.DocAmount),2) AS Amount, round(SUM(R.AmountBase+R.ApproxDifferenceBase+(case when R.IsOutgo=1 then (R.RateDiffProfit-R.RateDiffLoss) else (R.RateDiffLoss-R.RateDiffProfit) end)-R.PAmountBase),2) AS AmountBase, round(SUM(R.AmountRef+R.ApproxDifferenceRef+(case when R.IsOutgo=1 then (R.RateDiffProfitRef-R.RateDiffLossRef) else (R.RateDiffLossRef-R.RateDiffProfitRef) end)-R.PAmountRef),2) AS AmountRef" + _
                    " FROM VDVoucherRow R INNER JOIN VDVoucher V ON V.ID=R.IDVDVoucher WHERE R.IDVDVoucher<>R.IDSourceDoc AND V.DocState IN('','F') GROUP BY R.IDSourceDoc"
            mSAFConnect.Execute("CreateView", mQuery)
            mQuery = Nothing
        End If
        If (lastChange <> 0) And (lastChange < 40553) Then
            If SAFServFunctions.ParamsValue(Params, "Action") = "Update_Table" Then
                ' The view's sign choice reads the row's IsOutgo, so VDBank rows are aligned with
                ' their voucher header.
                mSAFConnect.ExecuteSQL("update R set IsOutgo=V.IsOutgo from VDVoucher V, VDVoucherRow R where V.ID=R.IDVDVoucher and V.DocName=N'VDBank' and V.IsOutgo<>R.IsOutgo", SQLExecuteEnum.efOnlyExecute)
            End If
        End If
        ' This runs after the migrations for every action and version.
        mData.Execute("UpdateTableStruc", Params, 0)
    End Function

End Class

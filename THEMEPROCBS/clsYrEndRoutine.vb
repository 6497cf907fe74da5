Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS
    ''' <summary>
    ''' The end-of-day accruals of a branch's open deposit accounts: interest earned and not credited is provided for in the
    ''' GL (the product's interest head debited, its interest payable head credited: SAM_tPrdIntGL), a row of
    ''' DEP_tIntRoutineDetl per account (Status A), until the accruals are reversed (Status R).
    ''' </summary>
    Public Class clsYrEndRoutine
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objInt As New clsIRC_IntRoutine

        ''' <summary>
        ''' AccruProposal: accrues each account's interest due on the date (FnAcctInterest DUE) less what it has accrued and
        ''' not reversed (type ACCRU); ODProposal: the same of the overdue interest of matured deposits (ODINT, type ODACCRU);
        ''' AccruReversal: reverses the branch's accruals up to the date (V903 when there are none). The task works in a
        ''' transaction it commits itself, also when the caller opened none. {"-1", "", ""}, or {"0", code, ""} with nothing
        ''' done (V904 when a product to accrue has no interest heads).
        ''' </summary>
        Public Function FnAccruEODTask(ByVal strKey As String, ByVal strBrID As String, ByVal strDate As String, ByVal strUsrID As String, ByVal strTask As String) As String()
            Dim strDt As String = clsIRC_IntRoutine.FnIso(strDate)
            Dim strRes() As String = {"-1", "", ""}
            objTxn.FuncBeginTransaction(strKey, DAComCon.UdtTransactionLevel.ReadCommitted)
            Try
                If UCase(strTask) = "ACCRUREVERSAL" Then
                    Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT r.PKID, r.Amount, COALESCE(g.IntExpGLHeadID,'') AS ExpGL, COALESCE(g.IntPrvGLHeadID,'') AS PrvGL FROM DEP_tIntRoutineDetl r " &
                                                             "LEFT JOIN SAM_tPrdIntGL g ON g.PrdID=r.PrdID WHERE r.BrID=@p0 AND r.Status='A' AND r.CalcToDt<=@p1 ORDER BY r.PKID", strBrID, strDt).Tables(0)
                    If dt.Rows.Count = 0 Then strRes = clsIRC_IntRoutine.FnFailed("V903")
                    For Each r As DataRow In dt.Rows
                        objInt.FnPostRow(strKey, r("PKID"), strBrID, strDt, CDbl(r("Amount")), "Accrued interest reversed", "R", strUsrID, {r("PrvGL"), "D", Nothing, ""}, {r("ExpGL"), "C", Nothing, ""})
                    Next
                Else
                    Dim blnOD As Boolean = UCase(strTask) = "ODPROPOSAL"
                    Dim strType As String = If(blnOD, "ODACCRU", "ACCRU")
                    For Each a As DataRow In objInt.FnOpenAccts(strKey, strDt, "", strBrID, "").Rows
                        Dim Keys() As Object = {a("BrID"), a("PrdID"), a("AcctID")}
                        Dim i As DataRow = objInt.FnAcctInterest(strKey, Keys(0), Keys(1), Keys(2), strDt).Rows(0)
                        Dim dblAccrued As Double = CDbl(objTxn.FnExecScalar(strKey, "SELECT COALESCE(SUM(Amount),0) FROM DEP_tIntRoutineDetl WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND CalcType=@p3 AND Status='A'", Keys.Concat({strType}).ToArray()))
                        Dim dblAmt As Double = Math.Round(Val(i(If(blnOD, "ODINT", "DUE"))) - dblAccrued, 2)
                        If dblAmt <= 0 Then Continue For
                        If a("ExpGL") = "" OrElse a("PrvGL") = "" Then
                            strRes = clsIRC_IntRoutine.FnFailed("V904")
                            Exit For
                        End If
                        Dim lngRow As Long = objInt.FnAddRow(strKey, Keys, strType, "", strUsrID, "FromDt", a("FromDt"), "CalcToDt", strDt, "Principal", i("PRINCIPAL"), "ROI", i("ROI"), "Amount", dblAmt)
                        objInt.FnPostRow(strKey, lngRow, a("BrID"), strDt, dblAmt, If(blnOD, "Overdue interest accrued", "Interest accrued"), "A", strUsrID, {a("ExpGL"), "D", Nothing, ""}, {a("PrvGL"), "C", Nothing, ""})
                    Next
                End If
                If strRes(0) = "-1" Then objTxn.FuncCommitTransaction(strKey) Else objTxn.FuncRollbackTransaction(strKey)
                Return strRes
            Catch
                objTxn.FuncRollbackTransaction(strKey)
                Throw
            End Try
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>
    ''' Standing instructions (DEP_tSISettings, the SI module's rows): Amount moved from a deposit account to another every
    ''' FreqMns months from NextDueDt until EndDt. Each instruction due is a row of DEP_tIntRoutineDetl (SI, RefID the SIID):
    ''' Status Y when it was carried out, F (Remarks why) when an account is not open or the balance is short.
    ''' </summary>
    Public Class ClsDALSISettings
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objInt As New clsIRC_IntRoutine
        Private ReadOnly objManip As New StrManip

        ''' <summary>
        ''' Carries out the authorised instructions of the branch due by strTxnDt, each due date once, on strTxnDt: the account
        ''' (of the currency) debited and the other credited in one voucher; the instruction's NextDueDt moves past the date.
        ''' "-1" with (1) the BOXML of what was due (ITEMDET rows).
        ''' </summary>
        Public Function FnReturnBOXML(ByVal strKey As String, ByVal strTxnDt As String, ByVal strBrID As String, ByVal strCyID As String, ByVal strUsrID As String, ByVal strLang As String) As String()
            Dim strDt As String = clsIRC_IntRoutine.FnIso(strTxnDt)
            Dim dtOut As DataTable = clsIRC_IntRoutine.FnBOGrid("SIID", "BrID", "PrdID", "AcctID", "TxnBranch", "TxnProduct", "TxnACNo", "DueDt", "TxnAmount", "Status", "Remarks")
            For Each s As DataRow In objTxn.FnExecQuery(strKey, "SELECT s.SIID, s.BrID, s.PrdID, s.AcctID, s.ToBrID, s.ToPrdID, s.ToAcctID, s.Amount, s.FreqMns, s.NextDueDt, COALESCE(s.EndDt,'') AS EndDt, COALESCE(p.PrdGLHeadID,'') AS PrdGL, " &
                                                           "COALESCE(tp.PrdGLHeadID,'') AS ToPrdGL FROM DEP_tSISettings s LEFT JOIN SAM_tProductMst p ON p.PrdID=s.PrdID LEFT JOIN SAM_tProductMst tp ON tp.PrdID=s.ToPrdID " &
                                                           "WHERE s.BrID=@p0 AND s.Approve='Y' AND s.NextDueDt<=@p1 AND (COALESCE(s.EndDt,'')='' OR s.NextDueDt<=s.EndDt) ORDER BY s.NextDueDt, s.SIID", strBrID, strDt).Tables(0).Rows
                Dim Keys() As Object = {s("BrID"), s("PrdID"), s("AcctID")}, ToKeys() As Object = {s("ToBrID"), s("ToPrdID"), s("ToAcctID")}
                Dim dblAmt As Double = CDbl(s("Amount"))
                Dim dtDue As Date = clsIRC_IntRoutine.FnDate(s("NextDueDt"))
                Do
                    Dim strDue As String = dtDue.ToString("yyyy-MM-dd")
                    Dim strWhy As String = ""
                    If objInt.FnOpenAccts(strKey, strDt, Keys(1), Keys(0), Keys(2), strCyID).Rows.Count = 0 OrElse objInt.FnOpenAccts(strKey, strDt, ToKeys(1), ToKeys(0), ToKeys(2)).Rows.Count = 0 Then
                        strWhy = "An account is not open."
                    ElseIf objInt.FnClrBaln(strKey, Keys) < dblAmt Then
                        strWhy = "The balance is short."
                    End If
                    Dim lngRow As Long = objInt.FnAddRow(strKey, Keys, "SI", If(strWhy = "", "", "F"), strUsrID, "CalcToDt", strDue, "Amount", dblAmt, "RefID", s("SIID"), "Remarks", strWhy)
                    If strWhy = "" Then objInt.FnPostRow(strKey, lngRow, Keys(0), strDt, dblAmt, "Standing instruction " & s("SIID"), "Y", strUsrID, {s("PrdGL"), "D", Keys, "SI"}, {s("ToPrdGL"), "C", ToKeys, "SI"})
                    dtOut.Rows.Add(s("SIID"), Keys(0), Keys(1), Keys(2), ToKeys(0), ToKeys(1), ToKeys(2), strDue, dblAmt, If(strWhy = "", "Y", "F"), strWhy)
                    dtDue = dtDue.AddMonths(Math.Max(1, CInt(Val(s("FreqMns")))))
                Loop While dtDue <= clsIRC_IntRoutine.FnDate(strDt) AndAlso (s("EndDt") = "" OrElse dtDue <= clsIRC_IntRoutine.FnDate(s("EndDt")))
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tSISettings SET NextDueDt=@p1, LstExecDt=@p2 WHERE SIID=@p0", s("SIID"), dtDue.ToString("yyyy-MM-dd"), strDt)
            Next
            Return New String() {"-1", objManip.FnDSToXML(dtOut.DataSet), ""}
        End Function
    End Class
End Namespace

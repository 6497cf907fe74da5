Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS.DALAppropriation
    ''' <summary>Appropriation of what is paid into or out of a deposit account against what it owes or is owed.</summary>
    Partial Public Class clsDALAppropriation
        ''' <summary>
        ''' The amounts due on an account as of strValueDt, as XML &lt;Apprptn&gt; of ApprRec rows (AcctID,
        ''' OptnDesc, PrdID, BrID, OprID, OptnTypeID, OverDueAmt, PendAmt, OsAmt): OptnTypeID 1 the
        ''' principal, its balance (OsAmt), due (OverDueAmt, PendAmt) once the deposit has matured or the
        ''' operation (strOprType) is a closure; OptnTypeID 2 the interest earned and not yet credited
        ''' (clsIRC_IntRoutine.FnAcctInterest, DUE). No rows when the account is not stored.
        ''' </summary>
        Public Function FnGetODAmt(ByVal strKey As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnsDt As String, ByVal strValueDt As String, ByVal strOprType As String) As String
            Dim ds As New DataSet("Apprptn")
            Dim dt As DataTable = ds.Tables.Add("ApprRec")
            For Each strCol As String In {"AcctID", "OptnDesc", "PrdID", "BrID", "OprID", "OptnTypeID", "OverDueAmt", "PendAmt", "OsAmt"}
                dt.Columns.Add(strCol)
            Next
            Dim objInt As New clsIRC_IntRoutine
            Dim dtInt As DataTable = objInt.FnAcctInterest(strKey, strBrID, strPrdID, strAcctID, strValueDt)
            If dtInt.Rows.Count > 0 Then
                Dim dblOs As Double = objInt.FnClrBaln(strKey, {strBrID, strPrdID, strAcctID})
                Dim strMatDt As String = dtInt.Rows(0)("MatDt")
                Dim blnDue As Boolean = UCase(strOprType).Contains("CLOSURE") OrElse (strMatDt <> "" AndAlso clsIRC_IntRoutine.FnDate(strMatDt) <= clsIRC_IntRoutine.FnDate(strValueDt))
                dt.Rows.Add(strAcctID, "Principal", strPrdID, strBrID, strOprID, 1, If(blnDue, dblOs, 0), If(blnDue, dblOs, 0), dblOs)
                dt.Rows.Add(strAcctID, "Interest", strPrdID, strBrID, strOprID, 2, dtInt.Rows(0)("DUE"), dtInt.Rows(0)("DUE"), dtInt.Rows(0)("DUE"))
            End If
            Return New StrManip().FnXMLInAttrFrmt(ds)
        End Function
    End Class
End Namespace

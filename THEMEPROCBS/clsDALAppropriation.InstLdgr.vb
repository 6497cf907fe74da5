Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DALAppropriation
    Partial Public Class clsDALAppropriation
        ''' <summary>
        ''' The appropriation a posted group was made against: for each account of the product in the group (InsGrpID of
        ''' the business date at the operating branch), its dues on that date as they stood before the group, as FnApprptn
        ''' gives them, less what the group pays it on grid rows after the product's first. The screen calls this for that first row, sets off that row
        ''' itself and fetches no account twice, so the later rows are set off here as it sets off a row.
        ''' </summary>
        Public Function Fn_SAM_sGetODAmt_View(ByVal strKey As String, ByVal strPrdID As String, ByVal strBusnDt As String, ByVal intInsGrpID As Integer, ByVal strOprBrID As String) As String
            Dim objTxn As New DAComCon, Args() As Object = {strPrdID, StrManip.FnIsoDate(strBusnDt), intInsGrpID, strOprBrID}
            Dim dtAccts As DataTable = objTxn.FnExecQuery(strKey, "SELECT d.BrID, d.PrdID, d.AcctID, d.OprID, d.OprBrID || '|' || d.BusnDt || '|' || d.InsGrpID AS RefID, COALESCE(o.OprtnType,'') AS OprtnType FROM DEP_tInstLdgrDetl d " &
                "LEFT JOIN SAM_tOprtnMst o ON o.OprtnID=d.OprID WHERE d.PrdID=@p0 AND d.BusnDt=@p1 AND d.InsGrpID=@p2 AND d.OprBrID=@p3 GROUP BY d.BrID, d.PrdID, d.AcctID ORDER BY MIN(d.PK_ID)", Args).Tables(0)
            Dim ds As DataSet = New StrManip().FnXMLToDS(FnApprptn(strKey, dtAccts, strBusnDt), "")
            For Each l As DataRow In objTxn.FnExecQuery(strKey, "SELECT BrID, AcctID, OptnTypeID, SUM(TxnAmt) AS TxnAmt FROM DEP_tInstLdgrDetl WHERE PrdID=@p0 AND BusnDt=@p1 AND InsGrpID=@p2 AND OprBrID=@p3 " &
                "AND InsGrpSlNo>(SELECT MIN(InsGrpSlNo) FROM DEP_tInstLdgrDetl WHERE PrdID=@p0 AND BusnDt=@p1 AND InsGrpID=@p2 AND OprBrID=@p3) GROUP BY BrID, AcctID, OptnTypeID", Args).Tables(0).Rows
                For Each r As DataRow In ds.Tables("ApprRec").Rows
                    If r("BrID") <> l("BrID") OrElse r("AcctID") <> l("AcctID") OrElse r("OptnTypeID") <> l("OptnTypeID") Then Continue For
                    Dim dblPaid As Double = Math.Round(CDbl(l("TxnAmt")), 2), dblPrev As Double = CDbl(r("PrevPendingAmt")), dblCurr As Double = CDbl(r("CurrPendingAmt"))
                    r("OptnAmt") = dblPaid
                    r("PrevPendingAmt") = If(dblPaid <= dblPrev, dblPrev - dblPaid, 0)
                    r("CurrPendingAmt") = If(dblPaid <= dblPrev, dblCurr, If(dblPaid - dblPrev <= dblCurr, dblCurr - dblPaid + dblPrev, 0))
                Next
            Next
            Return New StrManip().FnXMLInAttrFrmt(ds)
        End Function

        ''' <summary>
        ''' The amounts due on an account as of strValueDt for the operation strOprID (of type strOprType), as FnApprptn
        ''' gives them.
        ''' </summary>
        Public Function FnGetODAmt(ByVal strKey As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnsDt As String, ByVal strValueDt As String, ByVal strOprType As String) As String
            Dim dtAccts As New DataTable
            For Each strCol As String In {"BrID", "PrdID", "AcctID", "OprID", "RefID", "OprtnType"}
                dtAccts.Columns.Add(strCol)
            Next
            dtAccts.Rows.Add(strBrID, strPrdID, strAcctID, strOprID, "", strOprType)
            Return FnApprptn(strKey, dtAccts, strValueDt)
        End Function

        ''' <summary>
        ''' The dues of accounts (rows BrID, PrdID, AcctID, OprID, OprtnType and RefID, a group whose postings and those after
        ''' it are left out) on a date as &lt;Apprptn&gt;&lt;ApprRec .../&gt;&lt;/Apprptn&gt;, a row per account and head of the
        ''' operation: AcctID, OptnName, PrdID, BrID, OptnTypeID, OverDueAmt, PendAmt, OptnAmt, CurrDueAmt, CurrPendingAmt,
        ''' PrevDueAmt, PrevPendingAmt, OSAmt, GLHeadName, MainHead. Type 1 (principal) carries the balance (OSAmt: the
        ''' account's cleared balance, or the ledger's before the group), due too for a closure or once the deposit has matured;
        ''' type 2 the RD instalments due and unpaid (DAL_DepInstLdgr.FnDues) and the balance, for a closure the interest
        ''' earned and not yet credited (clsIRC_IntRoutine.FnAcctInterest); type 8 the RD penalty; other types nothing.
        ''' </summary>
        Friend Function FnApprptn(ByVal strKey As String, ByVal dtAccts As DataTable, ByVal strBusnDt As String) As String
            Dim objTxn As New DAComCon, objDal As New DAL_DepInstLdgr, objInt As New clsIRC_IntRoutine
            Dim ds As New DataSet("Apprptn")
            Dim dt As DataTable = ds.Tables.Add("ApprRec")
            For Each strCol As String In {"AcctID", "OptnName", "PrdID", "BrID", "OptnTypeID", "OverDueAmt", "PendAmt", "OptnAmt", "CurrDueAmt", "CurrPendingAmt", "PrevDueAmt", "PrevPendingAmt", "OSAmt", "GLHeadName", "MainHead"}
                dt.Columns.Add(strCol)
            Next
            For Each a As DataRow In dtAccts.Rows
                Dim Dues As Dictionary(Of String, Double) = objDal.FnDues(strKey, a("BrID"), a("PrdID"), a("AcctID"), strBusnDt, Convert.ToString(a("RefID")))
                Dim blnClosure As Boolean = Array.IndexOf(DAL_DepInstLdgr.Closures, UCase(a("OprtnType"))) >= 0
                If Convert.ToString(a("RefID")) = "" Then Dues("Baln") = objInt.FnClrBaln(strKey, {a("BrID"), a("PrdID"), a("AcctID")})
                If blnClosure Then
                    Dim dtInt As DataTable = objInt.FnAcctInterest(strKey, a("BrID"), a("PrdID"), a("AcctID"), strBusnDt)
                    Dues("CurrPend") = If(dtInt.Rows.Count > 0, Val(dtInt.Rows(0)("DUE")), 0)
                    Dues("PrevPend") = 0
                End If
                Dim dblPend As Double = Dues("CurrPend") + Dues("PrevPend")
                Dim strMatDt As String = StrManip.FnIsoDate(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT MatDt FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", a("BrID"), a("PrdID"), a("AcctID"))))
                Dim dblDue As Double = If(blnClosure OrElse (strMatDt <> "" AndAlso String.CompareOrdinal(strMatDt, StrManip.FnIsoDate(strBusnDt)) <= 0), Dues("Baln"), 0)
                For Each opt As DataRow In objTxn.FnExecQuery(strKey, "SELECT GLHeadName, COALESCE(OptnName,GLHeadName) AS OptnName, OptnTypeID, COALESCE(MainHead,'N') AS MainHead FROM SAM_tOprtnOptn WHERE OprtnID=@p0 ORDER BY rowid", a("OprID")).Tables(0).Rows
                    Dim Amts() As Double = New Double(7) {}
                    Select Case Convert.ToString(opt("OptnTypeID"))
                        Case "1" : Amts = {dblDue, dblDue, 0, 0, 0, 0, 0, Dues("Baln")}
                        Case "2" : Amts = {dblPend, dblPend, 0, Dues("CurrDue"), Dues("CurrPend"), Dues("PrevDue"), Dues("PrevPend"), Dues("Baln")}
                        Case "8" : Amts = {Dues("Penal"), Dues("Penal"), 0, Dues("Penal"), Dues("Penal"), 0, 0, 0}
                    End Select
                    dt.Rows.Add(New Object() {a("AcctID"), opt("OptnName"), a("PrdID"), a("BrID"), opt("OptnTypeID")}.Concat(Amts.Cast(Of Object)()).Concat({opt("GLHeadName"), opt("MainHead")}).ToArray())
                Next
            Next
            Return New StrManip().FnXMLInAttrFrmt(ds)
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DALAppropriation
    Partial Public Class clsDALAppropriation
        ''' <summary>
        ''' The appropriation a posted group was made against: for each account of the product in the group (InsGrpID of
        ''' the business date), its dues on that date without the group's own postings, as FnApprptn gives them.
        ''' </summary>
        Public Function Fn_SAM_sGetODAmt_View(ByVal strKey As String, ByVal strPrdID As String, ByVal strBusnDt As String, ByVal intInsGrpID As Integer) As String
            Dim dtAccts As DataTable = New DAComCon().FnExecQuery(strKey, "SELECT BrID, PrdID, AcctID, OprID, OprBrID || '|' || BusnDt || '|' || InsGrpID AS RefID FROM DEP_tInstLdgrDetl " &
                "WHERE PrdID=@p0 AND BusnDt=@p1 AND InsGrpID=@p2 GROUP BY BrID, PrdID, AcctID ORDER BY MIN(PK_ID)", strPrdID, StrManip.FnIsoDate(strBusnDt), intInsGrpID).Tables(0)
            Return FnApprptn(strKey, dtAccts, strBusnDt)
        End Function

        ''' <summary>
        ''' The dues of accounts (rows BrID, PrdID, AcctID, OprID, RefID: a group whose postings are left out) on a date as
        ''' &lt;Apprptn&gt;&lt;ApprRec .../&gt;&lt;/Apprptn&gt;, a row per account and head of the operation: AcctID,
        ''' OptnName, PrdID, BrID, OptnTypeID, OverDueAmt, PendAmt, OptnAmt, CurrDueAmt, CurrPendingAmt, PrevDueAmt,
        ''' PrevPendingAmt, OSAmt, GLHeadName, MainHead. Type 1 (principal) carries the balance in OSAmt; type 2 the RD
        ''' instalments due and unpaid (DAL_DepInstLdgr.FnDues) and the balance; type 8 the RD penalty; others nothing.
        ''' </summary>
        Friend Function FnApprptn(ByVal strKey As String, ByVal dtAccts As DataTable, ByVal strBusnDt As String) As String
            Dim objTxn As New DAComCon, objDal As New DAL_DepInstLdgr
            Dim ds As New DataSet("Apprptn")
            Dim dt As DataTable = ds.Tables.Add("ApprRec")
            For Each strCol As String In {"AcctID", "OptnName", "PrdID", "BrID", "OptnTypeID", "OverDueAmt", "PendAmt", "OptnAmt", "CurrDueAmt", "CurrPendingAmt", "PrevDueAmt", "PrevPendingAmt", "OSAmt", "GLHeadName", "MainHead"}
                dt.Columns.Add(strCol)
            Next
            For Each a As DataRow In dtAccts.Rows
                Dim Dues As Dictionary(Of String, Double) = objDal.FnDues(strKey, a("BrID"), a("PrdID"), a("AcctID"), strBusnDt, Convert.ToString(a("RefID")))
                Dim dblPend As Double = Dues("CurrPend") + Dues("PrevPend")
                For Each opt As DataRow In objTxn.FnExecQuery(strKey, "SELECT GLHeadName, COALESCE(OptnName,GLHeadName) AS OptnName, OptnTypeID, COALESCE(MainHead,'N') AS MainHead FROM SAM_tOprtnOptn WHERE OprtnID=@p0 ORDER BY rowid", a("OprID")).Tables(0).Rows
                    Dim Amts() As Double = New Double(7) {}
                    Select Case Convert.ToString(opt("OptnTypeID"))
                        Case "1" : Amts(7) = Dues("Baln")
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

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>The data-integrity check of the deposit accounts: their ledger against their balances, the vouchers and the day book.</summary>
    Public Class DAL_DataIntegrity
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip
        Private Const AcctIs As String = "BrID=a.BrID AND {0}PrdID=a.PrdID AND {0}AcctID=a.AcctID"

        ''' <summary>
        ''' For product type DEP, each deposit account of the branch (strAcctID, when given, that one) that has postings or
        ''' a balance, over strFromDt..strAsOnDt: Ledger, the net credit of its DEP_tAcctLdgr rows in the range; History, the
        ''' same as its balance record (DEP_tAcctBaln) implies it, the balance less the ledger's movements outside the range;
        ''' GL, the net credit of the voucher lines naming it; DayBookCnt, the day-book entries of those vouchers; Status OK
        ''' when the three amounts agree, else MISMATCH. "-1" with (1) the grid (NewDataSet of ITEMDET rows: BrID, PrdID,
        ''' AcctID, Ledger, History, DayBookCnt, GL, Status); "0" when there is no such account.
        ''' </summary>
        Public Function FnDIDetails(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdType As String, ByVal strFromDt As String, ByVal strAsOnDt As String) As String()
            If UCase(strPrdType) <> "DEP" Then Return New String() {"0", "", ""}
            Dim strNet As String = "SELECT COALESCE(SUM(CASE WHEN {1}.DrCr='C' THEN {1}.Amount ELSE -{1}.Amount END),0) FROM "
            Dim strLdgr As String = String.Format(strNet, "", "l") & "DEP_tAcctLdgr l WHERE l." & String.Format(AcctIs, "l.")
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "ITEMDET", "SELECT *, CASE WHEN Ledger=History AND Ledger=GL THEN 'OK' ELSE 'MISMATCH' END AS Status FROM (SELECT a.BrID, a.PrdID, a.AcctID, " &
                "ROUND((" & strLdgr & " AND l.TxnDt BETWEEN @p1 AND @p2),2) AS Ledger, " &
                "ROUND(COALESCE(b.ClrBaln,0)+COALESCE(b.UnClrBaln,0)-(" & strLdgr & " AND (l.TxnDt<@p1 OR l.TxnDt>@p2)),2) AS History, " &
                "(SELECT COUNT(DISTINCT k.VchNo) FROM FAS_tDayBook k JOIN FAS_tVchDetl v ON v.VchNo=k.VchNo WHERE v.Acct" & String.Format(AcctIs, "v.") & " AND k.BookDt BETWEEN @p1 AND @p2) AS DayBookCnt, " &
                "ROUND((" & String.Format(strNet, "", "v") & "FAS_tVchDetl v JOIN FAS_tVchHdr h ON h.VchNo=v.VchNo WHERE v.Acct" & String.Format(AcctIs, "v.") & " AND h.VchDt BETWEEN @p1 AND @p2),2) AS GL " &
                "FROM DEP_tDepAcctMst a LEFT JOIN DEP_tAcctBaln b ON b." & String.Format(AcctIs, "b.") & " WHERE a.BrID=@p0 AND (@p3='' OR a.AcctID=@p3) " &
                "AND (b.AcctID IS NOT NULL OR EXISTS (SELECT 1 FROM DEP_tAcctLdgr l WHERE l." & String.Format(AcctIs, "l.") & "))) ORDER BY PrdID, AcctID",
                strBrID, StrManip.FnIsoDate(strFromDt), StrManip.FnIsoDate(strAsOnDt), If(strAcctID, ""))
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objManip.FnXMLInAttrFrmt(ds), ""}
        End Function
    End Class
End Namespace

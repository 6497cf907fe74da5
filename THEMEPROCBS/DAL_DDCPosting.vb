Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DAL_Deposits
    ''' <summary>Posts the queued DDC collections into the accounts (DEP_tAcctLdgr, DEP_tAcctBaln).</summary>
    Public Class DAL_DDCPosting
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN

        ''' <summary>
        ''' Credits each queued line (Dep_tDDCUpLoad_Dtl of an authorised upload, not posted yet) of the
        ''' branch and business date of the XML's Dep_tDDCUpLoad row to its account, in one transaction of
        ''' its own: a ledger row (TxnType DDC, credit, RefType DDC, RefID BrID|DDCID|SLNo|BusnsDt) and the
        ''' cleared balance; the line is then posted ("Y"). A line whose account is no longer stored and
        ''' authorised is set aside ("E", Remarks). "-1" when every line was posted; "2" when some were set
        ''' aside; "0" when none was waiting.
        ''' </summary>
        Public Function FuncDep_DDCIns(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr)
            Dim dr As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId"), strDt As String = objGen.FnRtnEntColValue(coln, "evDateTime")
            objTxn.FuncBeginTransaction(strKey, DAComCon.UdtTransactionLevel.Serializable)
            Try
                Dim dtLines As DataTable = objTxn.FnExecQuery(strKey, "SELECT l.PKID, l.BrID, l.PrdID, l.AcctID, l.CollAmt, l.BusnsDt, l.BrID || '|' || l.DDCID || '|' || l.SLNo || '|' || l.BusnsDt AS RefID, COALESCE(a.Approve,'N') AS AcctApprove " &
                                                              "FROM Dep_tDDCUpLoad_Dtl l JOIN Dep_tDDCUpLoad u ON u.BrID=l.BrID AND u.DDCID=l.DDCID AND u.SLNo=l.SLNo AND u.BusnsDt=l.BusnsDt " &
                                                              "LEFT JOIN DEP_tDepAcctMst a ON a.BrID=l.BrID AND a.PrdID=l.PrdID AND a.AcctID=l.AcctID " &
                                                              "WHERE l.BrID=@p0 AND l.BusnsDt=@p1 AND u.Approve='Y' AND l.Approve='Y' AND l.Posted='N' ORDER BY l.PKID", dr("BrID"), dr("BusnsDt")).Tables(0)
                Dim intAside As Integer = 0
                For Each ln As DataRow In dtLines.Rows
                    If ln("AcctApprove") <> "Y" Then
                        objTxn.FnExecNonQuery(strKey, "UPDATE Dep_tDDCUpLoad_Dtl SET Posted='E', PostedDt=@p1, Remarks='The account is not stored or not authorised.' WHERE PKID=@p0", ln("PKID"), strDt)
                        intAside += 1
                        Continue For
                    End If
                    objTxn.FnInsertRow(strKey, "DEP_tAcctLdgr", ln, "TxnDt", ln("BusnsDt"), "ValueDt", ln("BusnsDt"), "TxnType", "DDC", "DrCr", "C", "Amount", ln("CollAmt"), "Narration", "Daily deposit collection",
                                       "RefType", "DDC", "CrtdBy", strUsr, "CrtdDt", strDt)
                    objTxn.FnExecNonQuery(strKey, "INSERT INTO DEP_tAcctBaln (BrID, PrdID, AcctID, ClrBaln, LstTxnDt) VALUES (@p0, @p1, @p2, @p3, @p4) " &
                                          "ON CONFLICT (BrID, PrdID, AcctID) DO UPDATE SET ClrBaln=COALESCE(ClrBaln,0)+excluded.ClrBaln, LstTxnDt=excluded.LstTxnDt", ln("BrID"), ln("PrdID"), ln("AcctID"), ln("CollAmt"), ln("BusnsDt"))
                    objTxn.FnExecNonQuery(strKey, "UPDATE Dep_tDDCUpLoad_Dtl SET Posted='Y', PostedDt=@p1 WHERE PKID=@p0", ln("PKID"), strDt)
                Next
                objTxn.FuncCommitTransaction(strKey)
                Return New String() {If(dtLines.Rows.Count = 0, "0", If(intAside > 0, "2", "-1")), strErr, ""}
            Catch
                objTxn.FuncRollbackTransaction(strKey)
                Throw
            End Try
        End Function
    End Class
End Namespace

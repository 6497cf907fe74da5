Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS
    ''' <summary>
    ''' SQL of the interest and end-of-day routines (OM_IntRoutine) and the transaction numbers of a branch per date
    ''' (FAS_tTxnID), which each posting of the routines (DEP_tIntRoutineDetl.TxnID) takes on its date.
    ''' </summary>
    Public Class DAL_IntRoutines
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>
        ''' The accounts a routine runs on: stored and authorised, in effect (DepEffDt, else DepDt) by @p0, neither closed (an authorised closure group)
        ''' nor renewed; of product @p1, branch @p2, account @p3 and currency @p4 ("" any). With the date interest is reckoned
        ''' from (FromDt), the product's GL head (PrdGL), its interest heads (ExpGL, PrvGL) and the interest payout frequency.
        ''' </summary>
        Friend Const OpenAccts As String = "SELECT a.BrID, a.PrdID, a.AcctID, COALESCE(NULLIF(a.DepEffDt,''), a.DepDt, '') AS DepEffDt, COALESCE(a.MatDt,'') AS MatDt, COALESCE(b.IntCalcUptoDt, NULLIF(a.DepEffDt,''), a.DepDt, '') AS FromDt, " &
            "COALESCE(p.PrdGLHeadID,'') AS PrdGL, COALESCE(g.IntExpGLHeadID,'') AS ExpGL, COALESCE(g.IntPrvGLHeadID,'') AS PrvGL, UPPER(COALESCE((SELECT i.IntRepayFreq FROM DEP_tAcctIntParam i " &
            "WHERE i.BrID=a.BrID AND i.PrdID=a.PrdID AND i.AcctID=a.AcctID), (SELECT i.IntRepayFreq FROM SAM_tPrdIntParam i WHERE i.PrdID=a.PrdID), '')) AS RepayFreq " &
            "FROM DEP_tDepAcctMst a JOIN SAM_tProductMst p ON p.PrdID=a.PrdID LEFT JOIN SAM_tPrdIntGL g ON g.PrdID=a.PrdID LEFT JOIN DEP_tAcctBaln b ON b.BrID=a.BrID AND b.PrdID=a.PrdID AND b.AcctID=a.AcctID " &
            "WHERE a.Approve='Y' AND COALESCE(NULLIF(a.DepEffDt,''), a.DepDt, '')<=@p0 AND (@p1='' OR a.PrdID=@p1) AND (@p2='' OR a.BrID=@p2) AND (@p3='' OR a.AcctID=@p3) AND (@p4='' OR COALESCE(NULLIF(a.AcctCyID,''), p.CyID, @p4)=@p4) " &
            "AND NOT EXISTS (SELECT 1 FROM DEP_tDepAcctMst n WHERE n.BrID=a.BrID AND n.OldPrdID=a.PrdID AND n.OldAcctID=a.AcctID AND n.Approve='Y') " &
            "AND NOT EXISTS (SELECT 1 FROM DEP_tInstLdgrDetl d JOIN SAM_tOprtnMst o ON o.OprtnID=d.OprID WHERE d.BrID=a.BrID AND d.PrdID=a.PrdID AND d.AcctID=a.AcctID AND d.Approve='Y' " &
            "AND o.OprtnType IN ('CLOSURE','PRECLOSURE','PRECLOSUREWD')) ORDER BY a.BrID, a.PrdID, a.AcctID"

        ''' <summary>
        ''' The SQL the charge routine names as stored procedures. CHRG_SGetDDCAccts: the open accounts (as OpenAccts, its
        ''' parameters, @p5 the charge type) a collector collects for, with the date they were last charged (LastChrgDt, "" for
        ''' never). The others take the account (@p0-@p2) and the period after @p3 up to @p4: the amount collected (DDC credits),
        ''' the days with a collection, and the VRD amount (what the deposit holds).
        ''' </summary>
        Friend Shared ReadOnly Procs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"CHRG_SGetDDCAccts", "SELECT x.*, COALESCE((SELECT MAX(r.CalcToDt) FROM DEP_tIntRoutineDetl r WHERE r.BrID=x.BrID AND r.PrdID=x.PrdID AND r.AcctID=x.AcctID AND r.CalcType=@p5 AND r.Status='Y'),'') AS LastChrgDt " &
                                  "FROM (" & OpenAccts & ") x JOIN DEP_tDepAcctMst m ON m.BrID=x.BrID AND m.PrdID=x.PrdID AND m.AcctID=x.AcctID WHERE COALESCE(m.DDCNo,'')<>''"},
            {"CHRG_sGetDDCColnAmt", "SELECT COALESCE(SUM(Amount),0) FROM DEP_tAcctLdgr WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND TxnType='DDC' AND DrCr='C' AND TxnDt>@p3 AND TxnDt<=@p4"},
            {"CHRG_sGetDDCDays", "SELECT COUNT(DISTINCT TxnDt) FROM DEP_tAcctLdgr WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND TxnType='DDC' AND DrCr='C' AND TxnDt>@p3 AND TxnDt<=@p4"},
            {"CHRG_sGetDDCVRDAmt", "SELECT COALESCE((SELECT ClrBaln FROM DEP_tAcctBaln WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2),0)"}}

        ''' <summary>
        ''' Resets the transaction numbers of the branch ("" every branch) on the date: the last number given becomes the
        ''' highest that the date's postings hold (0 for none), so numbering goes on from what was really posted; strTxnRun
        ''' records whether the routine has run ("Y") or is about to ("N"). "-1" with (1) the branch's last number.
        ''' </summary>
        Public Function FnFAS_sReInitializeTXNID(ByVal strKey As String, ByVal strBrID As String, ByVal strTxnDt As String, ByVal strTxnRun As String) As String()
            Dim strDt As String = clsIRC_IntRoutine.FnIso(strTxnDt)
            objTxn.FnExecNonQuery(strKey, "INSERT OR IGNORE INTO FAS_tTxnID (BrID, TxnDt, LastTxnID) SELECT @p0, @p1, 0 WHERE @p0<>''", strBrID, strDt)
            objTxn.FnExecNonQuery(strKey, "UPDATE FAS_tTxnID SET LastTxnID=COALESCE((SELECT MAX(r.TxnID) FROM DEP_tIntRoutineDetl r WHERE r.BrID=FAS_tTxnID.BrID AND r.PostDt=FAS_tTxnID.TxnDt),0), TxnRun=@p2 " &
                                  "WHERE TxnDt=@p1 AND (@p0='' OR BrID=@p0)", strBrID, strDt, strTxnRun)
            Return New String() {"-1", Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT LastTxnID FROM FAS_tTxnID WHERE BrID=@p0 AND TxnDt=@p1", strBrID, strDt)), ""}
        End Function

        ''' <summary>The next transaction number of the branch on the date (yyyy-MM-dd), taken.</summary>
        Friend Function FnNextTxnID(ByVal strKey As String, ByVal strBrID As String, ByVal strDt As String) As Long
            objTxn.FnExecNonQuery(strKey, "INSERT OR IGNORE INTO FAS_tTxnID (BrID, TxnDt, LastTxnID, TxnRun) VALUES (@p0, @p1, 0, 'N')", strBrID, strDt)
            objTxn.FnExecNonQuery(strKey, "UPDATE FAS_tTxnID SET LastTxnID=LastTxnID+1 WHERE BrID=@p0 AND TxnDt=@p1", strBrID, strDt)
            Return CLng(objTxn.FnExecScalar(strKey, "SELECT LastTxnID FROM FAS_tTxnID WHERE BrID=@p0 AND TxnDt=@p1", strBrID, strDt))
        End Function
    End Class
End Namespace

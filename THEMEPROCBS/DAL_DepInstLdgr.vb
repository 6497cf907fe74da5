Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' The instalment ledger's data: the operations it posts (SAM_tOprtnMst) with their menus, heads and automatic lines;
    ''' its groups (DEP_tInstLdgrHdr and the lines DEP_tInstLdgrDetl, key OprBrID, BusnDt, InsGrpID) and their history;
    ''' the facts of the deposit accounts it posts to (status, dues, penalty). Dates may come as yyyy-MM-dd or dd-MM-yyyy.
    ''' Reads answer "-1" (found) or "0"; account checks answer "-1" or "0" with rows ERRORNO, CTRL, VALUE.
    ''' </summary>
    Public Class DAL_DepInstLdgr
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip
        Friend Const GrpWhere As String = "OprBrID=@p0 AND BusnDt=@p1 AND InsGrpID=@p2"
        Friend Shared ReadOnly Closures() As String = {"CLOSURE", "PRECLOSURE", "PRECLOSUREWD"}

        ''' <summary>The operation's type (OPENING, RECEIPTS, CLOSURE, PRECLOSURE, PRECLOSUREWD); "" when it is not set up.</summary>
        Public Function Fn_SAM_sSelOprtnType(ByVal strKey As String, ByVal strOprID As String) As String
            Return UCase(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT OprtnType FROM SAM_tOprtnMst WHERE OprtnID=@p0", strOprID)))
        End Function

        ''' <summary>"Y" when the operation is on a recurring deposit product (PrdGrpID RD), else "N".</summary>
        Public Function Fn_DEP_sChkRDOprtn(ByVal strKey As String, ByVal strOprID As String) As String
            Return If(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT p.PrdGrpID FROM SAM_tOprtnMst o JOIN SAM_tProductMst p ON p.PrdID=o.PrdID WHERE o.OprtnID=@p0", strOprID)) = "RD", "Y", "N")
        End Function

        ''' <summary>"-1" with (1) the PrdID and ShowApprop of an operation the menu posts; "0" when it posts no such operation.</summary>
        Public Function Fn_SAM_sSelOprtnPrdID(ByVal strKey As String, ByVal strOprID As String, ByVal strMnuID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT o.PrdID, COALESCE(o.ShowApprop,'N') AS ShowApprop FROM SAM_tOprtnMst o JOIN SAM_tMnuOprtn m ON m.OprtnID=o.OprtnID WHERE o.OprtnID=@p0 AND m.MnuID=@p1 LIMIT 1", strOprID, strMnuID))
        End Function

        Public Function Fn_SAM_sSelIsDDCReq(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(IsDDCReq,'N') AS IsDDCReq FROM SAM_tPrdParams WHERE PrdID=@p0", strPrdID))
        End Function

        ''' <summary>"-1" with (1) the heads of the operation in order: GLHeadName, OptnTypeID, OptnName, MainHead.</summary>
        Public Function Func_SAM_sSelOprsOptions(ByVal strKey As String, ByVal strOprID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT GLHeadName, OptnTypeID, COALESCE(OptnName,GLHeadName) AS OptnName, COALESCE(MainHead,'N') AS MainHead FROM SAM_tOprtnOptn WHERE OprtnID=@p0 ORDER BY rowid", strOprID))
        End Function

        ''' <summary>"-1" with (1) how an automatic line (strPurpose Reversal or Penalty_Colln) of the operation's option type posts: AOprtnID, TxnProduct, TxnACNo, SetlmntID, HeadName, GLHeadGrp, VchType, GLType, GLHead, AutoCr, IDHID, OprtnName.</summary>
        Public Function Fn_SAM_sGetXsIntRev(ByVal strKey As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strOptnTypeID As String, ByVal strPrdID As String, ByVal strPurpose As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT a.AOprtnID, @p2 AS TxnProduct, '' AS TxnACNo, a.SetlmntID, COALESCE(s.SetlmntName,a.SetlmntID) AS HeadName, '' AS GLHeadGrp, COALESCE(a.VchType,'') AS VchType, " &
                "COALESCE(g.GLType,'') AS GLType, COALESCE(a.GLHead,'') AS GLHead, COALESCE(a.AutoCr,'N') AS AutoCr, '' AS IDHID, COALESCE(o.OprtnName,a.AOprtnID) AS OprtnName FROM SAM_tOprtnAutoLn a " &
                "LEFT JOIN SAM_tSetlmntMst s ON s.SetlmntID=a.SetlmntID LEFT JOIN FAS_tGLHeadMst g ON g.GLHeadID=a.GLHead LEFT JOIN SAM_tOprtnMst o ON o.OprtnID=a.AOprtnID WHERE a.OprtnID=@p0 AND a.OptnTypeID=@p1 AND a.Purpose=@p3", strOprID, strOptnTypeID, strPrdID, strPurpose))
        End Function

        ''' <summary>(1) "Y" when the menu is a child (names a parent menu for its operations), else "N".</summary>
        Public Function Fn_Lon_sChkChild(ByVal strKey As String, ByVal strMnuID As String) As String()
            Return New String() {"-1", If(CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM SAM_tMnuOprtn WHERE MnuID=@p0 AND COALESCE(ParentMnuID,'')<>''", strMnuID)) > 0, "Y", "N"), ""}
        End Function

        ''' <summary>"-1" with (1) the parent menu of the product's operations; "0" when none names one.</summary>
        Public Function Fn_SAM_sGetParentMnuID(ByVal strKey As String, ByVal strPrdID As String) As String()
            Dim obj As Object = objTxn.FnExecScalar(strKey, "SELECT m.ParentMnuID FROM SAM_tMnuOprtn m JOIN SAM_tOprtnMst o ON o.OprtnID=m.OprtnID WHERE o.PrdID=@p0 AND COALESCE(m.ParentMnuID,'')<>'' LIMIT 1", strPrdID)
            Return New String() {If(obj Is Nothing, "0", "-1"), Convert.ToString(obj), ""}
        End Function

        ''' <summary>The parent's change waiting under its menu for the key "BrID|PrdID|AcctID", as TTUnAuthorized.FnFetchFrmUnAuth gives it.</summary>
        Public Function Fn_SAM_sParentAppr1(ByVal strKey As String, ByVal strParentMnuID As String, ByVal strScrMnVal As String, ByVal strBrID As String) As String()
            Return New TTUnAuthorized().FnFetchFrmUnAuth(strKey, strParentMnuID, strScrMnVal, strBrID)
        End Function

        ''' <summary>"-1" with (1) the opening operation of the product (OprtnID, OprtnName) and the group it already has for the account on the date (InsGrpID, 0 when none).</summary>
        Public Function Fn_Dep_sSelOprtnIDFrmPrnt(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT o.OprtnID, o.OprtnName, COALESCE((SELECT MAX(h.InsGrpID) FROM DEP_tInstLdgrHdr h WHERE h.OprID=o.OprtnID AND h.BrID=@p0 AND h.PrdID=@p1 AND h.AcctID=@p2 AND h.BusnDt=@p3),0) AS InsGrpID " &
                "FROM SAM_tOprtnMst o WHERE o.PrdID=@p1 AND o.OprtnType='OPENING' LIMIT 1", strBrID, strPrdID, strAcctID, StrManip.FnIsoDate(strBusnDt)))
        End Function

        ''' <summary>The status of an account for an opening or a receipt: see FnAcctStatus.</summary>
        Public Function Fn_Dep_sValdAcctStat(ByVal strKey As String, ByVal strOprID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Return FnAcctStatus(strKey, strBrID, strPrdID, strAcctID, "AcctID", "", "")
        End Function

        ''' <summary>
        ''' "-1" with (1) the amount a deposit takes (an RD's instalment, an FD's deposit; "" for others) when the account
        ''' may be posted to: it is stored, authorised and not closed (an authorised closure posted); for a closure
        ''' (strOprtnType) also not frozen and, for CLOSURE, matured by strBusnDt. Else "0" with (1) a row ERRORNO, CTRL
        ''' (strCtrl), VALUE (the account).
        ''' </summary>
        Friend Function FnAcctStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCtrl As String, ByVal strOprtnType As String, ByVal strBusnDt As String) As String()
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT COALESCE(a.Approve,'N') AS Approve, COALESCE(a.Freezed,'N') AS Freezed, COALESCE(a.MatDt,'') AS MatDt, COALESCE(p.PrdGrpID,'') AS PrdGrpID, " &
                "COALESCE(NULLIF(a.InstallAmt,0), a.DepAmt, '') AS Inst, COALESCE(a.DepAmt,'') AS DepAmt, (SELECT COUNT(*) FROM DEP_tInstLdgrDetl d JOIN SAM_tOprtnMst o ON o.OprtnID=d.OprID " &
                "WHERE d.BrID=a.BrID AND d.PrdID=a.PrdID AND d.AcctID=a.AcctID AND d.Approve='Y' AND o.OprtnType IN ('CLOSURE','PRECLOSURE','PRECLOSUREWD')) AS Closed " &
                "FROM DEP_tDepAcctMst a LEFT JOIN SAM_tProductMst p ON p.PrdID=a.PrdID WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID).Tables(0)
            Dim strCode As String = ""
            If dt.Rows.Count = 0 Then
                strCode = "V830"
            ElseIf dt.Rows(0)("Approve") <> "Y" Then
                strCode = "V831"
            ElseIf CLng(dt.Rows(0)("Closed")) > 0 Then
                strCode = "V832"
            ElseIf Array.IndexOf(Closures, UCase(strOprtnType)) >= 0 AndAlso dt.Rows(0)("Freezed") = "Y" Then
                strCode = "V836"
            ElseIf UCase(strOprtnType) = "CLOSURE" AndAlso String.CompareOrdinal(StrManip.FnIsoDate(dt.Rows(0)("MatDt")), StrManip.FnIsoDate(strBusnDt)) > 0 Then
                strCode = "V837"
            End If
            If strCode <> "" Then Return New String() {"0", FnErrRows(New String() {strCode, strCtrl, strAcctID}), ""}
            Select Case dt.Rows(0)("PrdGrpID")
                Case "RD" : Return New String() {"-1", Convert.ToString(dt.Rows(0)("Inst")), ""}
                Case "FD" : Return New String() {"-1", Convert.ToString(dt.Rows(0)("DepAmt")), ""}
            End Select
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Message rows ERRORNO, CTRL, VALUE, three strings each.</summary>
        Friend Function FnErrRows(ByVal ParamArray Rows()() As String) As String
            Dim ds As New DataSet
            Dim dt As DataTable = ds.Tables.Add("Table")
            For Each strCol As String In {"ERRORNO", "CTRL", "VALUE"}
                dt.Columns.Add(strCol)
            Next
            For Each r As String() In Rows
                dt.Rows.Add(r)
            Next
            Return objManip.FnDSToXML(ds)
        End Function

        Public Function FnGetCusID(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(CusID,'') AS CusID FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) BrName, AccountName and HasLien of the account: "Y" while an authorised lien marked on it (SAM_tLienRefDet) is not cancelled.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(b.BrName,'') AS BrName, COALESCE(a.ApplntLName,'') AS AccountName, " &
                "CASE WHEN EXISTS (SELECT 1 FROM SAM_tLienRefDet l WHERE l.GroupID='DEP' AND l.BrID=a.BrID AND l.PrdID=a.PrdID AND l.AcctID=a.AcctID AND l.Approve='Y' AND COALESCE(l.LienCancDt,'')='') THEN 'Y' ELSE 'N' END AS HasLien " &
                "FROM DEP_tDepAcctMst a LEFT JOIN ADM_tBranchMst b ON b.BrID=a.BrID WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) one row, Msg: the other accounts of the account's customer (PrdID/AcctID, comma-separated).</summary>
        Public Function FnDEP_sLinkedAccts(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(group_concat(o.PrdID || '/' || o.AcctID, ', '),'') AS Msg FROM DEP_tDepAcctMst a JOIN DEP_tDepAcctMst o ON o.CusID=a.CusID AND o.AcctBrID=a.AcctBrID " &
                "AND NOT (o.BrID=a.BrID AND o.PrdID=a.PrdID AND o.AcctID=a.AcctID) WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) the RD penalty due on the date as a dues row (OptnTypeID 8, BrID, PrdID, AcctID, OverDueAmt, PendAmt, CurrDueAmt, CurrPendingAmt, PrevDueAmt, PrevPendingAmt); "0" when none is due.</summary>
        Public Function FnDEP_sGetPenalAmt(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Dim dblPenal As Double = FnDues(strKey, strBrID, strPrdID, strAcctID, strBusnDt, "")("Penal")
            If dblPenal <= 0 Then Return New String() {"0", "", ""}
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT '8' AS OptnTypeID, @p0 AS BrID, @p1 AS PrdID, @p2 AS AcctID, @p3 AS OverDueAmt, @p3 AS PendAmt, @p3 AS CurrDueAmt, @p3 AS CurrPendingAmt, 0 AS PrevDueAmt, 0 AS PrevPendingAmt", strBrID, strPrdID, strAcctID, dblPenal))
        End Function

        ''' <summary>
        ''' What a deposit account owes on a date, as it stood before the ledger postings of one group (RefID strExclRef): Baln its
        ''' balance and Paid its credits; for an RD (PrdGrpID RD, instalment InstallAmt or DepAmt a month from DepEffDt for
        ''' PerdMnth months) CurrDue the instalment falling due in the month of the date and PrevDue those before it,
        ''' CurrPend and PrevPend what of them is unpaid (credits meet the oldest first), and Penal: PenalPer100 of each 100 of
        ''' an unpaid instalment for each full month it is late (SAM_tRDPenalParam). Amounts are rounded to 2 places.
        ''' </summary>
        Friend Function FnDues(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String, ByVal strExclRef As String) As Dictionary(Of String, Double)
            Dim strDt As String = StrManip.FnIsoDate(strDate)
            Dim Dues As New Dictionary(Of String, Double) From {{"Baln", 0}, {"Paid", 0}, {"CurrDue", 0}, {"PrevDue", 0}, {"CurrPend", 0}, {"PrevPend", 0}, {"Penal", 0}}
            Dim dtSum As DataTable = objTxn.FnExecQuery(strKey, "SELECT COALESCE(SUM(CASE WHEN DrCr='C' THEN Amount ELSE -Amount END),0), COALESCE(SUM(CASE WHEN DrCr='C' THEN Amount ELSE 0 END),0) FROM DEP_tAcctLdgr " &
                "WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND TxnDt<=@p3 AND TxnSlNo<COALESCE((SELECT MIN(TxnSlNo) FROM DEP_tAcctLdgr WHERE RefID=@p4 AND @p4<>''),9E18)", strBrID, strPrdID, strAcctID, strDt, If(strExclRef, "")).Tables(0)
            Dues("Baln") = Math.Round(CDbl(dtSum.Rows(0)(0)), 2)
            Dues("Paid") = Math.Round(CDbl(dtSum.Rows(0)(1)), 2)
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT COALESCE(NULLIF(a.DepEffDt,''), a.DepDt, '') AS EffDt, COALESCE(NULLIF(a.InstallAmt,0), a.DepAmt, 0) AS Inst, COALESCE(a.PerdMnth,0) AS PerdMnth, " &
                "COALESCE(r.PenalPer100,0) AS Penal FROM DEP_tDepAcctMst a JOIN SAM_tProductMst p ON p.PrdID=a.PrdID AND p.PrdGrpID='RD' LEFT JOIN SAM_tRDPenalParam r ON r.PrdID=a.PrdID " &
                "WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID).Tables(0)
            Dim d0, d As Date
            If dt.Rows.Count = 0 OrElse Not Date.TryParseExact(StrManip.FnIsoDate(dt.Rows(0)("EffDt")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d0) OrElse
               Not Date.TryParseExact(strDt, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse d < d0 Then Return Dues
            Dim dblInst As Double = CDbl(dt.Rows(0)("Inst")), intPerd As Integer = CInt(dt.Rows(0)("PerdMnth"))
            Dim FullMonths As Func(Of Date, Integer) = Function(a) (d.Year - a.Year) * 12 + d.Month - a.Month - If(a.AddMonths((d.Year - a.Year) * 12 + d.Month - a.Month) > d, 1, 0)
            Dim intDue As Integer = FullMonths(d0) + 1
            If intPerd > 0 AndAlso intDue > intPerd Then intDue = intPerd
            Dues("CurrDue") = If(intPerd = 0 OrElse FullMonths(d0) < intPerd, dblInst, 0)
            Dues("PrevDue") = Math.Round(intDue * dblInst - Dues("CurrDue"), 2)
            Dues("PrevPend") = Math.Max(0, Math.Round(Dues("PrevDue") - Dues("Paid"), 2))
            Dues("CurrPend") = Math.Max(0, Math.Round(Dues("CurrDue") - Math.Max(0, Dues("Paid") - Dues("PrevDue")), 2))
            Dim intPaid As Integer = If(dblInst > 0, CInt(Math.Floor(Dues("Paid") / dblInst + 0.000001)), intDue)
            For k As Integer = intPaid To intDue - 1
                Dues("Penal") += dblInst * CDbl(dt.Rows(0)("Penal")) / 100 * FullMonths(d0.AddMonths(k))
            Next
            Dues("Penal") = Math.Round(Dues("Penal"), 2)
            Return Dues
        End Function

        ''' <summary>"-1" with (1) the BrId, PrdID and AcctID of the operation's group; "0" when there is no such group.</summary>
        Public Function FnGetKeyRecs(ByVal strKey As String, ByVal strOprID As String, ByVal strOprBrID As String, ByVal strInsGrpID As String, ByVal strBusnDt As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT BrID AS BrId, PrdID, AcctID FROM DEP_tInstLdgrHdr WHERE " & GrpWhere & " AND OprID=@p3", strOprBrID, StrManip.FnIsoDate(strBusnDt), strInsGrpID, strOprID))
        End Function

        ''' <summary>Stamps a change to a waiting group on its queue row (key XML as TTUnAuthorized's *TXN members take it). "-1".</summary>
        Public Function FnUpdateUnauthTxn(ByVal strKey As String, ByVal strKeyXML As String) As String()
            Dim k As DataRow = objManip.FnXMLToDS(strKeyXML, "").Tables(0).Rows(0)
            objTxn.FnExecNonQuery(strKey, "UPDATE FRW_tUnAuthTxn SET LstModBy=@p3, LstModDt=@p4 WHERE BrID=@p0 AND InsGrpID=@p1 AND BusnDt=@p2", k("BrID"), k("InsGrpID"), StrManip.FnIsoDate(k("BusnDt")), k("CrtdBy"), k("CrtdDt"))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" with (1) the group's SendToEdit, LstModBy and LstModDt; "0" when there is no such group.</summary>
        Public Function Func_DEP_sFetchRecdStat(ByVal strKey As String, ByVal strOprBrID As String, ByVal intInsGrpID As Integer, ByVal strBusnDt As String, ByVal strIDH As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'N') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM DEP_tInstLdgrHdr WHERE " & GrpWhere, strOprBrID, StrManip.FnIsoDate(strBusnDt), intInsGrpID))
        End Function

        ''' <summary>
        ''' "-1" with (1) the group's lines (Table: one row per grid row and head, with the names the screen reads) and its
        ''' grid rows (Table1: insgrpSlno). strMode "N" reads a waiting group, "V" the group as it is, "Y" its latest history.
        ''' "0" with no tables when there are no such lines.
        ''' </summary>
        Public Function Func_DEP_sInstLdgr_SEL(ByVal strKey As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strInsGrpID As String, ByVal strMode As String, ByVal strJVNo As String, ByVal strIDH As String) As String()
            Dim strH As String = If(strMode = "Y", "_H", "")
            Dim strWhere As String = "d.OprBrID=@p0 AND d.BusnDt=@p1 AND d.InsGrpID=@p2"
            If strMode = "Y" Then
                strWhere &= " AND d.LnkID=(SELECT MAX(LnkID) FROM DEP_tInstLdgrDetl_H WHERE " & GrpWhere & ")"
            ElseIf strMode = "N" Then
                strWhere &= " AND COALESCE(d.Approve,'N')<>'Y' AND COALESCE(d.Reject,'N')<>'Y'"
            End If
            Dim Args() As Object = {strOprBrID, StrManip.FnIsoDate(strBusnDt), strInsGrpID}
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "Table", "SELECT d.InsGrpSlNo, COALESCE(h.VchNo,'') AS TxnJVNo, d.AcctID, d.BrID, d.PrdID, d.CyID, COALESCE(a.ApplntLName,'') AS AcctName, " &
                "COALESCE(s.SetlmntName,d.SetGLHeadID) AS SetlmntName, d.TxnBrID, d.TxnPrdID, d.TxnAcctNo, d.InstrNo, d.ChequeType, d.MICRNo, d.DrawnBnk, d.DrawnBr, d.InFavourOf, d.GLHeadIdCD, d.GLHead, " &
                "d.InstrDt, d.ValueDt, d.AvailDt, d.Narration, d.SetGLHeadID, d.PK_ID, d.IDHID, d.AutoCr, d.GLHeadGrp, d.VchType, d.AOprtnID, COALESCE(ao.OprtnName,'') AS DTXTAOprtnID, " &
                "COALESCE(tp.PrdDesc,'') AS DLTXTTrnProduct, COALESCE(ta.ApplntLName,'') AS DLTXTTrnACNo, COALESCE(tb.BrName,'') AS DLTXTTrnBranchName, d.BRDID, d.IsIDH, '' AS GrdRecStatus, " &
                "COALESCE(d.TokenNo,0) AS TokenNo, d.Purpose, d.ChargeID, d.OprID, d.DDCID, d.TxnID, d.FASTxnID, d.TmpVch, d.GLHeadName, d.TxnAmt, d.OptnTypeID, COALESCE(d.Approve,'N') AS Approve, " &
                "COALESCE(d.Reject,'N') AS Reject, COALESCE(f.IFSC,'') AS IFSC, COALESCE(f.BankName,'') AS BankName, COALESCE(f.BranchName,'') AS BranchName FROM DEP_tInstLdgrDetl" & strH & " d " &
                "LEFT JOIN DEP_tInstLdgrHdr h ON h.OprBrID=d.OprBrID AND h.BusnDt=d.BusnDt AND h.InsGrpID=d.InsGrpID LEFT JOIN DEP_tDepAcctMst a ON a.BrID=d.BrID AND a.PrdID=d.PrdID AND a.AcctID=d.AcctID " &
                "LEFT JOIN SAM_tSetlmntMst s ON s.SetlmntID=d.SetGLHeadID LEFT JOIN SAM_tOprtnMst ao ON ao.OprtnID=d.AOprtnID LEFT JOIN SAM_tProductMst tp ON tp.PrdID=d.TxnPrdID " &
                "LEFT JOIN DEP_tDepAcctMst ta ON ta.BrID=d.TxnBrID AND ta.PrdID=d.TxnPrdID AND ta.AcctID=d.TxnAcctNo LEFT JOIN ADM_tBranchMst tb ON tb.BrID=d.TxnBrID LEFT JOIN DEP_tAcctIFSC f ON f.AcctID=d.AcctID " &
                "WHERE " & strWhere & " ORDER BY d.InsGrpSlNo, d.PK_ID", Args)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            objTxn.FnFillTable(strKey, ds, "Table1", "SELECT DISTINCT d.InsGrpSlNo AS insgrpSlno FROM DEP_tInstLdgrDetl" & strH & " d WHERE " & strWhere & " ORDER BY 1", Args)
            Return New String() {"-1", objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>(1) the number of grid-row headers of the group (its highest HdrUnqID); "" when it has none.</summary>
        Public Function Func_DEP_sSelHdrCntForInsGrpID(ByVal strKey As String, ByVal strOprBrID As String, ByVal intInsGrpID As Integer, ByVal strBusnDt As String) As String()
            Dim obj As Object = objTxn.FnExecScalar(strKey, "SELECT MAX(CAST(HdrUnqID AS INTEGER)) FROM DEP_tInstLdgrDetl WHERE " & GrpWhere, strOprBrID, StrManip.FnIsoDate(strBusnDt), intInsGrpID)
            Return New String() {If(obj Is Nothing, "0", "-1"), Convert.ToString(obj), ""}
        End Function

        ''' <summary>"-1" with (1) the InsGrpID and OprID of a queued group; "0" when the queue has no such row.</summary>
        Public Function Func_DEP_sSelUNAuthorisedRec(ByVal strKey As String, ByVal strPKID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT InsGrpID, OprtnID AS OprID FROM FRW_tUnAuthTxn WHERE HDU_PK_ID=@p0", strPKID))
        End Function

        ''' <summary>Keeps the group as it stands (header and lines) in the history under a new LnkID: "-1" with (1) the LnkID; "0" when there is no such group.</summary>
        Public Function Func_DEP_sINSInstLdgr_H(ByVal strOprBrID As String, ByVal intInsGrpID As Integer, ByVal strBusnDt As String, ByVal strKey As String) As String()
            Dim Args() As Object = {strOprBrID, StrManip.FnIsoDate(strBusnDt), intInsGrpID}
            If objTxn.FnExecScalar(strKey, "SELECT InsGrpID FROM DEP_tInstLdgrHdr WHERE " & GrpWhere, Args) Is Nothing Then Return New String() {"0", "", ""}
            Dim lngLnk As Long = CLng(If(objTxn.FnExecScalar(strKey, "SELECT MAX(LnkID) FROM DEP_tInstLdgrHdr_H"), 0)) + 1
            objTxn.FnCopyToHist(strKey, "DEP_tInstLdgrHdr", lngLnk, GrpWhere, Args)
            objTxn.FnCopyToHist(strKey, "DEP_tInstLdgrDetl", lngLnk, GrpWhere, Args)
            Return New String() {"-1", lngLnk, ""}
        End Function

        ''' <summary>Marks a waiting group rejected (header and lines): "-1"; "0" when no such group waits.</summary>
        Public Function Func_DEP_sInstLdgr_RJT(ByVal strKey As String, ByVal strOprBrID As String, ByVal intInsGrpID As Integer, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
            Dim Args() As Object = {strOprBrID, StrManip.FnIsoDate(strBusnDt), intInsGrpID}
            Dim intRows As Integer = 0
            For Each strTable As String In {"DEP_tInstLdgrHdr", "DEP_tInstLdgrDetl"}
                intRows += objTxn.FnExecNonQuery(strKey, "UPDATE " & strTable & " SET Reject='Y', SendToEdit='N' WHERE " & GrpWhere & " AND COALESCE(Approve,'N')<>'Y'", Args)
            Next
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>"0" when the DDC number is on another group of the branch that was not rejected, else "-1".</summary>
        Public Function FunDDCNoChk(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String) As String()
            Return New String() {If(CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM DEP_tInstLdgrHdr WHERE BrID=@p0 AND DDCID=@p1 AND COALESCE(Reject,'N')<>'Y'", strBrID, strDDCID)) > 0, "0", "-1"), "", ""}
        End Function

        ''' <summary>Keeps the bank an account's remittances go to (DEP_tAcctIFSC). "-1".</summary>
        Public Function FunUpdIfsc(ByVal strKey As String, ByVal strIFSC As String, ByVal strAcctID As String, ByVal strBankName As String, ByVal strBranchName As String) As String()
            objTxn.FnExecNonQuery(strKey, "INSERT OR REPLACE INTO DEP_tAcctIFSC (AcctID, IFSC, BankName, BranchName) VALUES (@p0, @p1, @p2, @p3)", strAcctID, strIFSC, strBankName, strBranchName)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" with (1) the challan rows of a grid (BOXML): BrID, PrdID, AcctID, AcctName, OprtnName, TxnAmount, Narration; "0" when it has none.</summary>
        Public Function Fn_Dep_sGrtRecForChalln(ByVal strKey As String, ByVal strOprID As String, ByVal strBOXml As String) As String()
            Dim dsGrid As DataSet = objManip.FnXMLToDS(strBOXml, "")
            Dim ds As New DataSet
            Dim dt As DataTable = ds.Tables.Add("Table")
            For Each strCol As String In {"BrID", "PrdID", "AcctID", "AcctName", "OprtnName", "TxnAmount", "Narration"}
                dt.Columns.Add(strCol)
            Next
            Dim strOprtn As String = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT OprtnName FROM SAM_tOprtnMst WHERE OprtnID=@p0", strOprID))
            For Each r As DataRow In If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select())
                Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(r, c)
                dt.Rows.Add(Cell("BrID"), Cell("PrdID"), Cell("AcctID"), Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT ApplntLName FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", Cell("BrID"), Cell("PrdID"), Cell("AcctID"))),
                            strOprtn, Cell("TxnAmount"), Cell("Narration"))
            Next
            Return DAL_SAMCommon.FnRet(ds)
        End Function
    End Class
End Namespace

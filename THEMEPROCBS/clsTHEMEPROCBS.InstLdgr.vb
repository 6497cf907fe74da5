Imports System.Globalization
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS.DAL_THEMEPROCBS
    Partial Public Class clsTHEMEPROCBS
        ''' <summary>
        ''' Sets the record-status event values of an instalment group shown (key XML as TTUnAuthorized's *TXN members take
        ''' it): evRecAuthStatus "A" when it is posted (strApprove "Y"), else "U"; evRecPending "Y" while it waits in the
        ''' transaction queue; evRecRejected "Y" when it was turned down.
        ''' </summary>
        Public Sub FnReturnRecStatusTxn(ByVal strKey As String, ByVal strLang As String, ByVal strKeyXML As String, ByRef colnEntVar() As Collection, ByVal strApprove As String, ByVal strReject As String)
            Dim k As DataRow = New StrManip().FnXMLToDS(strKeyXML, "").Tables(0).Rows(0)
            Dim objCount As Object = objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM FRW_tUnAuthTxn WHERE BrID=@p0 AND InsGrpID=@p1 AND BusnDt=@p2", k("BrID"), k("InsGrpID"), StrManip.FnIsoDate(k("BusnDt")))
            objGen.FnChngEntColValues(colnEntVar, "evRecAuthStatus", If(strApprove = "Y", "A", "U"))
            objGen.FnChngEntColValues(colnEntVar, "evRecPending", If(CLng(objCount) > 0, "Y", "N"))
            objGen.FnChngEntColValues(colnEntVar, "evRecRejected", If(strReject = "Y", "Y", "N"))
        End Sub

        ''' <summary>
        ''' The product charges the operation collects from the account (heads naming a ChrgID the account carries, with the
        ''' product's authorised charge set): XML rows PrdChrgID, Amt (the deposit), Yrs, Mnths, Days (the account's age on
        ''' the date) and CalcDays (the same in days); "" when there are none.
        ''' </summary>
        Public Function Fn_SAM_sGetChrgs(ByVal strKey As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strSetGLHeadID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT h.PrdChrgID, COALESCE(a.DepAmt,0) AS Amt, COALESCE(NULLIF(a.DepEffDt,''), a.DepDt, '') AS EffDt FROM SAM_tOprtnOptn o " &
                "JOIN Dep_tAcctCharges c ON c.ChargeID=o.ChrgID AND c.BrID=@p1 AND c.PrdID=@p2 AND c.AcctID=@p3 JOIN SAM_tPrdChrgHdr h ON h.PrdID=c.PrdID AND h.ChrgID=c.ChargeID AND h.Approve='Y' " &
                "JOIN DEP_tDepAcctMst a ON a.BrID=c.BrID AND a.PrdID=c.PrdID AND a.AcctID=c.AcctID WHERE o.OprtnID=@p0", strOprID, strBrID, strPrdID, strAcctID)
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count = 0 Then Return ""
            For Each strCol As String In {"Yrs", "Mnths", "Days", "CalcDays"}
                dt.Columns.Add(strCol, GetType(Integer))
            Next
            Dim d As Date = Date.ParseExact(StrManip.FnIsoDate(strBusnDt), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            For Each r As DataRow In dt.Rows
                Dim d0 As Date = Date.ParseExact(StrManip.FnIsoDate(r("EffDt")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                Dim intMns As Integer = (d.Year - d0.Year) * 12 + d.Month - d0.Month - If(d.Day < d0.Day, 1, 0)
                r("Yrs") = intMns \ 12
                r("Mnths") = intMns Mod 12
                r("Days") = (d - d0.AddMonths(intMns)).Days
                r("CalcDays") = (d - d0).Days
            Next
            Return New StrManip().FnDSToXML(ds)
        End Function

        ''' <summary>"-1" with (1) the account a line of a group was transferred with (TxnPrdID, TxnAcctNo); "0" when the line names none.</summary>
        Public Function FnSAM_sGetAcctFrmIDH(ByVal strKey As String, ByVal strOprBrID As String, ByVal intInsGrpID As Integer, ByVal strBusnDt As String, ByVal strInsGrpSlNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT TxnPrdID, TxnAcctNo FROM DEP_tInstLdgrDetl WHERE OprBrID=@p0 AND BusnDt=@p1 AND InsGrpID=@p2 AND InsGrpSlNo=@p3 AND COALESCE(TxnAcctNo,'')<>'' LIMIT 1",
                                                         strOprBrID, StrManip.FnIsoDate(strBusnDt), intInsGrpID, strInsGrpSlNo))
        End Function
    End Class
End Namespace

Imports System.Globalization
Imports THEMEPROCBS.FAS

Namespace THEMEPROCBS
    ''' <summary>
    ''' The interest routines of OM_IntRoutine on the open accounts (DAL_IntRoutines.OpenAccts): interest calculated to a
    ''' date (FnIntRoutine), capitalised or reversed (FnCapitaliseRoutine), charges of DDC accounts (FnChrgRoutine). What a
    ''' routine computes is a row of DEP_tIntRoutineDetl per account and date; what it posts goes to the accounts (FnPost,
    ''' RefType INTROUTINE, RefID the row) and to the GL in a voucher per row (FnPostRow). Each returns {"-1", "", ""} when
    ''' done, else {"0", the message code, ""}.
    ''' </summary>
    Partial Public Class clsIRC_IntRoutine
        Private ReadOnly objVch As New clsDAL_VoucherEntry
        Private ReadOnly objDAL As New DAL_IntRoutines

        ''' <summary>
        ''' The interest due of one account, or of the product's accounts in a branch or ("" for either) in every branch,
        ''' reckoned by FnAcctInterest to strCalcDt: a row of type strCalcType per account with interest due (Status N, to be
        ''' capitalised), replacing its earlier one; for REPORTS the figures only (Status I, replacing those of the date).
        ''' V900 when no open account is in reach.
        ''' </summary>
        Public Function FnIntRoutine(ByVal strKey As String, ByVal strCalcType As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCalcDt As String, ByVal strValueDt As String, ByVal strTxnDt As String, ByVal strUsrID As String) As String()
            Dim strDt As String = FnIso(strCalcDt)
            Dim dtAccts As DataTable = FnOpenAccts(strKey, strDt, strPrdID, strBrID, strAcctID)
            If dtAccts.Rows.Count = 0 Then Return FnFailed("V900")
            Dim strStatus As String = If(UCase(strCalcType) = "REPORTS", "I", "N")
            For Each a As DataRow In dtAccts.Rows
                Dim Keys() As Object = {a("BrID"), a("PrdID"), a("AcctID")}
                objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tIntRoutineDetl WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND Status=@p3 AND (@p3='N' OR CalcToDt=@p4)", Keys.Concat({strStatus, strDt}).ToArray())
                Dim i As DataRow = FnAcctInterest(strKey, Keys(0), Keys(1), Keys(2), strDt).Rows(0)
                If Val(i("DUE")) > 0 Then FnAddRow(strKey, Keys, strCalcType, strStatus, strUsrID, "FromDt", a("FromDt"), "CalcToDt", strDt, "ValueDt", FnIso(strValueDt), "Principal", i("PRINCIPAL"), "ROI", i("ROI"), "Amount", Val(i("DUE")))
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>The interest of the product's accounts in a branch ("" every branch); as the one-account form.</summary>
        Public Function FnIntRoutine(ByVal strKey As String, ByVal strCalcType As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strCalcDt As String, ByVal strValueDt As String, ByVal strTxnDt As String, ByVal strUsrID As String) As String()
            Return FnIntRoutine(strKey, strCalcType, strBrID, strPrdID, "", strCalcDt, strValueDt, strTxnDt, strUsrID)
        End Function

        ''' <summary>The interest of the product's accounts in every branch; as the one-account form.</summary>
        Public Function FnIntRoutine(ByVal strKey As String, ByVal strCalcType As String, ByVal strPrdID As String, ByVal strCalcDt As String, ByVal strValueDt As String, ByVal strTxnDt As String, ByVal strUsrID As String) As String()
            Return FnIntRoutine(strKey, strCalcType, "", strPrdID, "", strCalcDt, strValueDt, strTxnDt, strUsrID)
        End Function

        ''' <summary>
        ''' CAPITALISE: credits the interest calculated up to strCalcDt and not capitalised (rows Status N) of the product's
        ''' accounts (of the branch and account when given) to each account on strTxnDt, the product's interest head debited
        ''' (Status C); V901 when there is none. REVERSAL: takes back what was capitalised on strTxnDt (Status R); V902 when
        ''' nothing was. V904 when the product has no interest head (SAM_tPrdIntGL).
        ''' </summary>
        Public Function FnCapitaliseRoutine(ByVal strKey As String, ByVal strCalcType As String, ByVal strPrdID As String, ByVal strCalcDt As String, ByVal strValueDt As String, ByVal strTxnDt As String, ByVal strUsrID As String, ByVal strBrID As String, ByVal strAcctID As String) As String()
            Dim blnRev As Boolean = UCase(strCalcType) = "REVERSAL"
            Dim strDt As String = FnIso(strTxnDt)
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT r.PKID, r.BrID, r.PrdID, r.AcctID, r.Amount, COALESCE(p.PrdGLHeadID,'') AS PrdGL, COALESCE(g.IntExpGLHeadID,'') AS ExpGL FROM DEP_tIntRoutineDetl r " &
                "JOIN SAM_tProductMst p ON p.PrdID=r.PrdID LEFT JOIN SAM_tPrdIntGL g ON g.PrdID=r.PrdID WHERE r.PrdID=@p0 AND (@p1='' OR r.BrID=@p1) AND (@p2='' OR r.AcctID=@p2) AND " &
                If(blnRev, "r.Status='C' AND r.PostDt=@p4", "r.Status='N' AND r.CalcToDt<=@p3") & " ORDER BY r.PKID", strPrdID, strBrID, strAcctID, FnIso(strCalcDt), strDt).Tables(0)
            If dt.Rows.Count = 0 Then Return FnFailed(If(blnRev, "V902", "V901"))
            For Each r As DataRow In dt.Rows
                If r("ExpGL") = "" Then Return FnFailed("V904")
                Dim Keys() As Object = {r("BrID"), r("PrdID"), r("AcctID")}
                FnPostRow(strKey, r("PKID"), r("BrID"), strDt, CDbl(r("Amount")), If(blnRev, "Capitalised interest reversed", "Interest capitalised"), If(blnRev, "R", "C"), strUsrID,
                          {r("ExpGL"), If(blnRev, "C", "D"), Nothing, ""}, {r("PrdGL"), If(blnRev, "D", "C"), Keys, "INT"})
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' Charges on the product's DDC accounts of the branch on strTxnDt, once a date per type: for each account charged
        ''' (Dep_tAcctCharges with the product's authorised charge set) the amount of the set's slab (clsDmdChrgCalc) holding
        ''' the amount strAmtProc gives since the account was last charged (none: skipped) and the days strDaysProc gives (""
        ''' the days since it opened), debited to the account and credited to the GL head strCreditGLId (V905 when it is not
        ''' in FAS_tGLHeadMst). The procedures are SQL of DAL_IntRoutines.Procs. V900 when the product has no DDC account.
        ''' </summary>
        Public Function FnChrgRoutine(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strTxnDt As String, ByVal strUsrID As String, ByVal strCalcType As String, ByVal strCreditGLId As String,
                                      ByVal strAcctsProc As String, ByVal strAmtProc As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strDaysProc As String) As String()
            Dim strDt As String = FnIso(strTxnDt)
            If objTxn.FnExecScalar(strKey, "SELECT GLHeadID FROM FAS_tGLHeadMst WHERE GLHeadID=@p0", strCreditGLId) Is Nothing Then Return FnFailed("V905")
            Dim dtAccts As DataTable = objTxn.FnExecQuery(strKey, DAL_IntRoutines.Procs(strAcctsProc), strDt, strPrdID, strBrID, "", "", UCase(strCalcType)).Tables(0)
            If dtAccts.Rows.Count = 0 Then Return FnFailed("V900")
            Dim objChrg As New clsDmdChrgCalc
            For Each a As DataRow In dtAccts.Rows.Cast(Of DataRow).Where(Function(r) String.CompareOrdinal(r("LastChrgDt"), strDt) < 0)
                Dim Keys() As Object = {a("BrID"), a("PrdID"), a("AcctID")}
                Dim Args() As Object = Keys.Concat({a("LastChrgDt"), strDt}).ToArray()
                Dim dblBasis As Double = Val(Convert.ToString(objTxn.FnExecScalar(strKey, DAL_IntRoutines.Procs(strAmtProc), Args)))
                If dblBasis <= 0 Then Continue For
                Dim dtFrom As Date = FnDate(a("DepEffDt")), dtTo As Date = FnDate(strDt)
                Dim intMns As Integer = Math.Max(0, DateDiff(DateInterval.Month, dtFrom, dtTo) - If(dtTo.Day < dtFrom.Day, 1, 0))
                Dim intDays As Integer = If(strDaysProc <> "", CInt(objTxn.FnExecScalar(strKey, DAL_IntRoutines.Procs(strDaysProc), Args)), (dtTo - dtFrom).Days)
                For Each c As DataRow In objTxn.FnExecQuery(strKey, "SELECT h.PrdChrgID, h.ChrgID FROM Dep_tAcctCharges c JOIN SAM_tPrdChrgHdr h ON h.PrdID=c.PrdID AND h.ChrgID=c.ChargeID AND h.Approve='Y' " &
                                                                    "WHERE c.BrID=@p0 AND c.PrdID=@p1 AND c.AcctID=@p2 ORDER BY h.ChrgID", Keys).Tables(0).Rows
                    Dim dblChrg As Double = Val(objChrg.FnChrgRoutine(strKey, Keys(1), c("PrdChrgID"), dblBasis, intMns \ 12, intMns Mod 12, (dtTo - dtFrom.AddMonths(intMns)).Days, intDays).Tables(0).Rows(0)("ChrgAmt"))
                    If dblChrg <= 0 Then Continue For
                    Dim lngRow As Long = FnAddRow(strKey, Keys, strCalcType, "", strUsrID, "FromDt", a("LastChrgDt"), "CalcToDt", strDt, "Principal", dblBasis, "Amount", dblChrg, "RefID", c("ChrgID"), "Remarks", intDays & " days")
                    FnPostRow(strKey, lngRow, a("BrID"), strDt, dblChrg, "Charge " & c("ChrgID"), "Y", strUsrID, {a("PrdGL"), "D", Keys, "CHRG"}, {strCreditGLId, "C", Nothing, ""})
                Next
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>The open accounts (DAL_IntRoutines.OpenAccts) on the date (yyyy-MM-dd) of the product, branch, account and currency ("" any).</summary>
        Friend Function FnOpenAccts(ByVal strKey As String, ByVal strDt As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strAcctID As String, Optional ByVal strCyID As String = "") As DataTable
            Return objTxn.FnExecQuery(strKey, DAL_IntRoutines.OpenAccts, strDt, If(strPrdID, ""), If(strBrID, ""), If(strAcctID, ""), If(strCyID, "")).Tables(0)
        End Function

        ''' <summary>A row of DEP_tIntRoutineDetl for the account (Keys: BrID, PrdID, AcctID) with the columns given in name/value pairs; its PKID.</summary>
        Friend Function FnAddRow(ByVal strKey As String, ByVal Keys() As Object, ByVal strCalcType As String, ByVal strStatus As String, ByVal strUsrID As String, ByVal ParamArray NameValues() As Object) As Long
            Return objTxn.FnInsertRow(strKey, "DEP_tIntRoutineDetl", Nothing, New Object() {"BrID", Keys(0), "PrdID", Keys(1), "AcctID", Keys(2), "CalcType", UCase(strCalcType), "Status", strStatus, "CrtdBy", strUsrID,
                                      "CrtdDt", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}.Concat(NameValues).ToArray())
        End Function

        ''' <summary>
        ''' Posts row lngRow of DEP_tIntRoutineDetl on strDt (yyyy-MM-dd): dblAmt on each line {GL head, "D"/"C", the account
        ''' it names and posts to (FnPost) or Nothing, its TxnType}, in one voucher of the branch with its day-book entry; the
        ''' row takes strStatus, the branch's next transaction number, the voucher and the date.
        ''' </summary>
        Friend Sub FnPostRow(ByVal strKey As String, ByVal lngRow As Long, ByVal strBrID As String, ByVal strDt As String, ByVal dblAmt As Double, ByVal strNarr As String, ByVal strStatus As String, ByVal strUsrID As String, ByVal ParamArray Lines As Object()())
            Dim dtVch As DataTable = objVch.FnNewLines()
            For Each ln() As Object In Lines
                Dim Keys() As Object = If(ln(2), New Object() {"", "", ""})
                dtVch.Rows.Add(ln(0), ln(1), dblAmt, Keys(0), Keys(1), Keys(2))
                If ln(2) IsNot Nothing Then FnPost(strKey, Keys, strDt, ln(3), ln(1), dblAmt, strNarr, CStr(lngRow), strUsrID, True, "INTROUTINE")
            Next
            Dim lngVch As Long = objVch.FnPostVoucher(strKey, strBrID, strDt, "TR", strNarr, "INTROUTINE", CStr(lngRow), strUsrID, Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), dtVch)
            objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tIntRoutineDetl SET Status=@p1, TxnID=@p2, VchNo=@p3, PostDt=@p4 WHERE PKID=@p0", lngRow, strStatus, objDAL.FnNextTxnID(strKey, strBrID, strDt), lngVch, strDt)
        End Sub

        ''' <summary>The months between interest payouts of a frequency (MLY, QLY, HLY, YLY or a number of months); 0 for none (ONE: at maturity).</summary>
        Friend Shared Function FnFreqMonths(ByVal strFreq As String) As Integer
            Dim Months As New Dictionary(Of String, Integer) From {{"MLY", 1}, {"QLY", 3}, {"HLY", 6}, {"YLY", 12}}
            Return If(Months.ContainsKey(UCase(strFreq)), Months(UCase(strFreq)), CInt(Val(strFreq)))
        End Function

        ''' <summary>An empty BOXML grid: a table ITEMDET of the columns, in a DataSet NewDataSet.</summary>
        Friend Shared Function FnBOGrid(ByVal ParamArray Cols() As String) As DataTable
            Dim dt As DataTable = New DataSet("NewDataSet").Tables.Add("ITEMDET")
            For Each strCol As String In Cols
                dt.Columns.Add(strCol)
            Next
            Return dt
        End Function

        Friend Shared Function FnFailed(ByVal strCode As String) As String()
            Return New String() {"0", strCode, ""}
        End Function
    End Class
End Namespace

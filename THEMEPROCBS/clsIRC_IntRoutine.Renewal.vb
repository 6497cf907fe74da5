Imports System.Globalization

Namespace THEMEPROCBS
    ''' <summary>
    ''' The interest of one deposit account (FnAcctInterest), the screens' interest routine on it
    ''' (FnIntRoutineOnSCR) and the postings to an account's balance (DEP_tAcctBaln) and ledger
    ''' (DEP_tAcctLdgr). An FD with no balance row holds its deposit amount (DepAmt).
    ''' </summary>
    Partial Public Class clsIRC_IntRoutine
        ''' <summary>
        ''' The interest of one account up to a date, one row (none when the account is not stored):
        ''' PRINCIPAL (DepAmt); ROI, % a year: the rate the account was given (DEP_tAcctRateDetl) in
        ''' force on its DepEffDt, else the product's (clsintparam.FnGetROI); EARNED, the interest on
        ''' PRINCIPAL from DepEffDt to the date or to MatDt, whichever is first, by the account's
        ''' interest parameters (else the product's) as FnCalcMatAmt reckons it (whole months / 12 +
        ''' days / 365 years); CREDITED, the TotIntDueTo of its balance; DUE, EARNED less CREDITED
        ''' (not below 0); ODDAYS, the days the date is past MatDt; ODINT, simple interest at ROI on
        ''' PRINCIPAL + EARNED for ODDAYS. Amounts rounded to 2 places.
        ''' </summary>
        Public Function FnAcctInterest(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDt As String) As DataTable
            Dim dt As New DataTable("Table")
            For Each strCol As String In {"BrID", "PrdID", "AcctID", "MatDt", "PRINCIPAL", "ROI", "EARNED", "CREDITED", "DUE", "ODDAYS", "ODINT"}
                dt.Columns.Add(strCol)
            Next
            Dim dtAcct As DataTable = objTxn.FnExecQuery(strKey, "SELECT a.*, COALESCE(b.TotIntDueTo,0) AS CREDITED FROM DEP_tDepAcctMst a LEFT JOIN DEP_tAcctBaln b ON b.BrID=a.BrID AND b.PrdID=a.PrdID AND b.AcctID=a.AcctID " &
                                                       "WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID).Tables(0)
            If dtAcct.Rows.Count = 0 Then Return dt
            Dim acct As DataRow = dtAcct.Rows(0)
            Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(acct, c)
            Dim objParam As New clsintparam
            Dim strROI() As String = objParam.FnGetAcctROI(strKey, strBrID, strPrdID, strAcctID, Cell("DepEffDt"))
            If strROI(0) <> "-1" Then strROI = objParam.FnGetROI(strKey, strPrdID, Cell("DepEffDt"), "0", Cell("PerdMnth"), Cell("PerdDays"), Cell("DepAmt"), Cell("IntDev"), Cell("IntDevPerc"), Cell("PrdSplRateID"))
            Dim dblROI As Double = If(strROI(0) = "-1", Val(objManip.FnXMLToDS(strROI(1), "").Tables(0).Rows(0)("NETROI")), 0)
            Dim strPrm() As String = objParam.FnGetActIntParam(strKey, strBrID, strPrdID, strAcctID)
            If strPrm(0) <> "-1" Then strPrm = objParam.FnGetActIntParam(strKey, strBrID, strPrdID, "")
            Dim prm As DataRow = If(strPrm(0) = "-1", objManip.FnXMLToDS(strPrm(1), "").Tables(0).Rows(0), Nothing)
            Dim Param As Func(Of String, String) = Function(c) If(prm Is Nothing, "", UCase(BL_ProductEntity.FnCell(prm, c)))
            Dim dtFrom As Date = FnDate(If(Cell("DepEffDt") <> "", Cell("DepEffDt"), Cell("DepDt")))
            Dim dtUpto As Date = FnDate(strUptoDt)
            Dim dtEnd As Date = If(Cell("MatDt") <> "" AndAlso FnDate(Cell("MatDt")) < dtUpto, FnDate(Cell("MatDt")), dtUpto)
            Dim intMns As Integer = Math.Max(0, DateDiff(DateInterval.Month, dtFrom, dtEnd))
            If intMns > 0 AndAlso dtFrom.AddMonths(intMns) > dtEnd Then intMns -= 1
            Dim intDays As Integer = Math.Max(0, (dtEnd - dtFrom.AddMonths(intMns)).Days)
            Dim dblAmt As Double = Val(Cell("DepAmt"))
            Dim dblEarned As Double = Math.Round(FnInterest(dblAmt, dblROI, Param("IntCalcType"), Param("IntCmpFreq"), intMns / 12 + intDays / 365), 2)
            Dim intOD As Integer = If(Cell("MatDt") <> "", Math.Max(0, (dtUpto - FnDate(Cell("MatDt"))).Days), 0)
            Dim dblCredited As Double = Val(Cell("CREDITED"))
            dt.Rows.Add(strBrID, strPrdID, strAcctID, Cell("MatDt"), dblAmt, dblROI, dblEarned, dblCredited, Math.Max(0, Math.Round(dblEarned - dblCredited, 2)), intOD,
                        Math.Round((dblAmt + dblEarned) * dblROI / 100 * intOD / 365, 2))
            Return dt
        End Function

        ''' <summary>
        ''' The interest routine of a screen on one account, reckoned to strToDt by FnAcctInterest;
        ''' Tables(0) is its row with INTEREST added: for "CLSWODINT" the overdue interest (ODINT),
        ''' for "CLSWODINTUPD" the same, then credited to the account on strValueDt; for any other
        ''' type ("DEMAND") the interest due (DUE). No row when the account is not stored. The amount
        ''' the caller passes (objAmount) is not needed: the dues are reckoned from the account.
        ''' </summary>
        Public Function FnIntRoutineOnSCR(ByVal strKey As String, ByVal strCalcType As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strValueDt As String, ByVal strUsrID As String, ByVal objAmount As Object) As DataSet
            Dim ds As New DataSet
            Dim dt As DataTable = FnAcctInterest(strKey, strBrID, strPrdID, strAcctID, strToDt)
            ds.Tables.Add(dt)
            dt.Columns.Add("INTEREST")
            If dt.Rows.Count = 0 Then Return ds
            Dim blnOD As Boolean = UCase(strCalcType).StartsWith("CLSWODINT")
            dt.Rows(0)("INTEREST") = dt.Rows(0)(If(blnOD, "ODINT", "DUE"))
            If UCase(strCalcType) = "CLSWODINTUPD" AndAlso Val(dt.Rows(0)("ODINT")) > 0 Then FnPost(strKey, {strBrID, strPrdID, strAcctID}, strValueDt, "ODINT", "C", Val(dt.Rows(0)("ODINT")), "Overdue interest", "", strUsrID)
            Return ds
        End Function

        ''' <summary>Interest on dblAmt at dblROI % a year for dblYears: simple, or compound (IntCalcType "CMP") as often as strCmpFreq says (MLY, QLY, HLY, YLY or a number of months; otherwise yearly).</summary>
        Friend Shared Function FnInterest(ByVal dblAmt As Double, ByVal dblROI As Double, ByVal strCalcType As String, ByVal strCmpFreq As String, ByVal dblYears As Double) As Double
            Dim Periods As New Dictionary(Of String, Integer) From {{"MLY", 12}, {"QLY", 4}, {"HLY", 2}, {"YLY", 1}}
            Dim dblN As Double = If(Periods.ContainsKey(UCase(strCmpFreq)), Periods(UCase(strCmpFreq)), If(Val(strCmpFreq) > 0, 12 / Val(strCmpFreq), 1))
            Return If(UCase(strCalcType) = "CMP", dblAmt * ((1 + dblROI / 100 / dblN) ^ (dblN * dblYears) - 1), dblAmt * dblROI / 100 * dblYears)
        End Function

        ''' <summary>The cleared balance of an account: its DEP_tAcctBaln row's, else an FD's DepAmt, else 0.</summary>
        Friend Function FnClrBaln(ByVal strKey As String, ByVal Keys() As Object) As Double
            Return Val(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT COALESCE((SELECT ClrBaln FROM DEP_tAcctBaln WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2), " &
                                                               "(SELECT a.DepAmt FROM DEP_tDepAcctMst a JOIN SAM_tProductMst p ON p.PrdID=a.PrdID AND p.PrdGrpID='FD' WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2), 0)", Keys)))
        End Function

        ''' <summary>
        ''' Posts an amount to an account (Keys: BrID, PrdID, AcctID): a ledger row, and the balance
        ''' (opened as FnClrBaln reckons it when it has none) moved by it unless blnMoves is False (the row
        ''' only records what the opening balance holds). Interest (a TxnType ending in INT) also moves
        ''' TotIntDueTo, a credit reckoning interest to the date. strRefType names what posted it.
        ''' </summary>
        Friend Sub FnPost(ByVal strKey As String, ByVal Keys() As Object, ByVal strDate As String, ByVal strTxnType As String, ByVal strDrCr As String, ByVal dblAmt As Double, ByVal strNarration As String, ByVal strRefID As String, ByVal strUsrID As String, Optional ByVal blnMoves As Boolean = True, Optional ByVal strRefType As String = "RENEWAL")
            Dim strDt As String = FnIso(strDate)
            objTxn.FnExecNonQuery(strKey, "INSERT OR IGNORE INTO DEP_tAcctBaln (BrID, PrdID, AcctID, ClrBaln, IntCalcUptoDt) SELECT BrID, PrdID, AcctID, @p3, DepEffDt FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", Keys.Concat({FnClrBaln(strKey, Keys)}).ToArray())
            Dim blnInt As Boolean = UCase(strTxnType).EndsWith("INT")
            If blnMoves Then objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tAcctBaln SET ClrBaln=ClrBaln+@p3, TotIntDueTo=TotIntDueTo+@p4, IntCalcUptoDt=CASE WHEN @p4>0 THEN @p5 ELSE IntCalcUptoDt END, LstTxnDt=@p5 " &
                                                                 "WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", Keys.Concat({If(strDrCr = "D", -dblAmt, dblAmt), If(blnInt, If(strDrCr = "D", -dblAmt, dblAmt), 0), strDt}).ToArray())
            objTxn.FnExecNonQuery(strKey, "INSERT INTO DEP_tAcctLdgr (BrID, PrdID, AcctID, TxnDt, ValueDt, TxnType, DrCr, Amount, Narration, RefType, RefID, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p3, @p4, @p5, @p6, @p7, @p10, @p8, @p9, @p3)",
                                  Keys.Concat({strDt, strTxnType, strDrCr, dblAmt, strNarration, strRefID, strUsrID, strRefType}).ToArray())
        End Sub

        ''' <summary>A date the screens write: yyyy-MM-dd (with a time or not), dd-MM-yyyy, or the short date of the current culture.</summary>
        Friend Shared Function FnDate(ByVal strDate As String) As Date
            Dim dtValue As Date
            If Date.TryParseExact(Trim(strDate), {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "dd-MM-yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) Then Return dtValue
            Return Date.Parse(strDate, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>The date as the database keeps it (yyyy-MM-dd); "" for an empty one.</summary>
        Friend Shared Function FnIso(ByVal strDate As String) As String
            Return If(Trim(strDate) = "", "", FnDate(strDate).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>
    ''' Interest payouts of deposit accounts whose interest is paid out periodically (IntRepayFreq of the account, else of the
    ''' product: MLY, QLY, HLY, YLY or months). A payout is due each period from DepEffDt up to maturity; it credits the
    ''' interest of the period to the account and pays it out to where DEP_tAcctPayOut says: a deposit account, a GL head,
    ''' else the product's interest payable head. A row of DEP_tIntRoutineDetl (PAYOUT, Status Y) per payout.
    ''' </summary>
    Public Class clsDALPayOuts
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objInt As New clsIRC_IntRoutine
        Private ReadOnly objManip As New StrManip

        ''' <summary>
        ''' Pays the payouts due by strTxnDt of the branch's open accounts in the currency, posted on strTxnDt: the product's
        ''' interest head debited, the account credited the interest (INT) and debited the payout (PAYOUT, TotIntPaid), the
        ''' target credited. "-1" with (1) the BOXML of the payouts (ITEMDET rows); "0" with V904 when a product has no interest head.
        ''' </summary>
        Public Function FnReturnBOXML(ByVal strKey As String, ByVal strTxnDt As String, ByVal strBrID As String, ByVal strCyID As String, ByVal strUsrID As String, ByVal strLang As String) As String()
            Dim strDt As String = clsIRC_IntRoutine.FnIso(strTxnDt)
            Dim dtOut As DataTable = clsIRC_IntRoutine.FnBOGrid("BrID", "PrdID", "AcctID", "DueDt", "TxnAmount", "TxnBranch", "TxnProduct", "TxnACNo", "GLHead")
            For Each a As DataRow In objInt.FnOpenAccts(strKey, strDt, "", strBrID, "", strCyID).Rows
                Dim intMns As Integer = clsIRC_IntRoutine.FnFreqMonths(a("RepayFreq"))
                If intMns <= 0 Then Continue For
                Dim Keys() As Object = {a("BrID"), a("PrdID"), a("AcctID")}
                Dim strLast As String = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT MAX(CalcToDt) FROM DEP_tIntRoutineDetl WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND CalcType='PAYOUT' AND Status='Y'", Keys))
                Dim dtEff As Date = clsIRC_IntRoutine.FnDate(a("DepEffDt")), k As Integer = 1
                Do While strLast <> "" AndAlso dtEff.AddMonths(k * intMns) <= clsIRC_IntRoutine.FnDate(strLast)
                    k += 1
                Loop
                Dim dtTo As DataTable = objTxn.FnExecQuery(strKey, "SELECT i.ToBrID, i.ToPrdID, i.ToAcctID, COALESCE(i.GLHeadID,'') AS GLHeadID, COALESCE(p.PrdGLHeadID,'') AS ToPrdGL FROM DEP_tAcctPayOut i " &
                                                          "LEFT JOIN SAM_tProductMst p ON p.PrdID=i.ToPrdID WHERE i.BrID=@p0 AND i.PrdID=@p1 AND i.AcctID=@p2", Keys).Tables(0)
                Dim ToKeys() As Object = If(dtTo.Rows.Count > 0 AndAlso BL_ProductEntity.FnCell(dtTo.Rows(0), "ToAcctID") <> "", New Object() {dtTo.Rows(0)("ToBrID"), dtTo.Rows(0)("ToPrdID"), dtTo.Rows(0)("ToAcctID")}, Nothing)
                Dim strToGL As String = If(ToKeys IsNot Nothing, dtTo.Rows(0)("ToPrdGL"), If(dtTo.Rows.Count > 0 AndAlso dtTo.Rows(0)("GLHeadID") <> "", dtTo.Rows(0)("GLHeadID"), a("PrvGL")))
                Dim dtDue As Date = dtEff.AddMonths(k * intMns)
                Do While dtDue <= clsIRC_IntRoutine.FnDate(strDt) AndAlso (a("MatDt") = "" OrElse dtDue <= clsIRC_IntRoutine.FnDate(a("MatDt")))
                    Dim strDue As String = dtDue.ToString("yyyy-MM-dd")
                    Dim dblAmt As Double = Val(objInt.FnAcctInterest(strKey, Keys(0), Keys(1), Keys(2), strDue).Rows(0)("DUE"))
                    k += 1
                    dtDue = dtEff.AddMonths(k * intMns)
                    If dblAmt <= 0 Then Continue Do
                    If a("ExpGL") = "" Then Return clsIRC_IntRoutine.FnFailed("V904")
                    Dim lngRow As Long = objInt.FnAddRow(strKey, Keys, "PAYOUT", "", strUsrID, "FromDt", If(strLast <> "", strLast, a("DepEffDt")), "CalcToDt", strDue, "Amount", dblAmt, "RefID", If(ToKeys Is Nothing, strToGL, String.Join("|", ToKeys)))
                    objInt.FnPostRow(strKey, lngRow, a("BrID"), strDt, dblAmt, "Interest payout", "Y", strUsrID, {a("ExpGL"), "D", Nothing, ""}, {a("PrdGL"), "C", Keys, "INT"}, {a("PrdGL"), "D", Keys, "PAYOUT"}, {strToGL, "C", ToKeys, "PAYOUT"})
                    objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tAcctBaln SET TotIntPaid=COALESCE(TotIntPaid,0)+@p3 WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", Keys.Concat({dblAmt}).ToArray())
                    dtOut.Rows.Add(Keys(0), Keys(1), Keys(2), strDue, dblAmt, If(ToKeys Is Nothing, "", ToKeys(0)), If(ToKeys Is Nothing, "", ToKeys(1)), If(ToKeys Is Nothing, "", ToKeys(2)), strToGL)
                    strLast = strDue
                Loop
            Next
            Return New String() {"-1", objManip.FnDSToXML(dtOut.DataSet), ""}
        End Function
    End Class
End Namespace

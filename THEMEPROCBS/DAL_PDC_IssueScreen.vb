Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS.DAL_Deposits
    ''' <summary>
    ''' Lots of post-dated cheques given for a deposit account (SAM_tPDC, key BrID, PrdID, AcctID,
    ''' PDCReceiptRefNo; a lot is found by BrID, AcctID and PDCReceiptRefNo, its number being one per
    ''' branch) and their cheques (SAM_tPDCDetl), with their history (_H, one LnkID per authorised
    ''' change). Writes take the screen XML with its grid written inline: TBLCONTROL.Details_GrdXml,
    ''' ITEMDET rows ChequeNo, ChequeDt, Amount, MICRNO, BankName, DraweeBranch, ChequeStatus, the
    ''' lot's whole cheque list. A lot's bank rows (BankDetails_GrdXml) are its cheques by bank.
    ''' </summary>
    Public Class DAL_PDC_IssueScreen
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip
        Private Const LotWhere As String = "BrID=@p0 AND AcctID=@p1 AND PDCReceiptRefNo=@p2"
        Private Const ChqColumns As String = "ChequeNo, ChequeDt, Amount, MICRNO, BankName, DraweeBranch, ChequeStatus"

        Public Property ScrXmlSchema As String

        ''' <summary>"-1" when the account of the branch and product with the number is authorised, of an RD product (PrdGrpID RD) and not frozen; "0" otherwise.</summary>
        Public Function Fn_checkValidacct(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT a.BrID, a.PrdID, a.AcctID FROM DEP_tDepAcctMst a JOIN SAM_tProductMst p ON p.PrdID=a.PrdID " &
                                                          "WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2 AND a.Approve='Y' AND p.PrdGrpID='RD' AND COALESCE(a.Freezed,'')<>'Y'", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) the instalment of the lot's account (InstallAmt) and the total of its cheques still pending (TotalPDCChequeAmount); "0" when the account is not stored.</summary>
        Public Function FnGetPDCAmt(ByVal strKey As String, ByVal strBrID As String, ByVal strXML As String) As String()
            Dim dr As DataRow = objManip.FnXMLToDS(strXML, "").Tables("SAM_tPDC").Rows(0)
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT a.InstallAmt, (SELECT COALESCE(SUM(d.Amount),0) FROM SAM_tPDCDetl d WHERE d.BrID=a.BrID AND d.PrdID=a.PrdID AND d.AcctID=a.AcctID AND d.ChequeStatus='PENDING') AS TotalPDCChequeAmount " &
                                                          "FROM DEP_tDepAcctMst a WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, dr("PrdID"), dr("AcctID")))
        End Function

        ''' <summary>"-1" with (1) the branch the lots are taken at (BrID, BrName); "0" when the branch is not known.</summary>
        Public Function FngetPdc(ByVal strKey As String, ByVal strBrID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT BrID, BrName FROM ADM_tBranchMst WHERE BrID=@p0", strBrID))
        End Function

        ''' <summary>
        ''' N: the cheque schedule of a new lot, "-1" with (1) its cheques (ITEMDET), "0" when the lot gives
        ''' none. Each bank row (the lot itself with SAM_tMICRTEST.MICRNO, or with TBLCONTROL.Multi_Bank "Y"
        ''' the rows of BankDetails_GrdXml) gives the cheques FromChequeNo..ToChequeNo of Amount each, the
        ''' first dated ChequeDt and each next one a month later.
        ''' A: authorises the lot with the grid's cheques (its stored details stay), the authorised state
        ''' it replaces kept in the history first; the XML's CrtdBy and CrtdDt are the checker's. R: ends a turned-down change; a lot never authorised is
        ''' marked rejected. A and R: "-1", or "0" when the lot is not stored.
        ''' </summary>
        Public Function FnInsertPDC1(ByVal strKey As String, ByVal strBrID As String, ByVal strXML As String, ByVal strMode As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim dr As DataRow = ds.Tables("SAM_tPDC").Rows(0)
            Dim Keys() As Object = {strBrID, dr("AcctID"), dr("PDCReceiptRefNo")}
            Dim n As Integer
            Select Case strMode
                Case "N"
                    Dim dsChq As DataSet = FnSchedule(ds)
                    Return New String() {If(dsChq.Tables(0).Rows.Count > 0, "-1", "0"), objManip.FnDSToXML(dsChq), ""}
                Case "A"
                    If Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT Approve FROM SAM_tPDC WHERE " & LotWhere, Keys)) = "Y" Then
                        Dim strLnk As String = New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", "")
                        objTxn.FnCopyToHist(strKey, "SAM_tPDC", strLnk, LotWhere, Keys)
                        objTxn.FnCopyToHist(strKey, "SAM_tPDCDetl", strLnk, LotWhere, Keys)
                    End If
                    n = objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tPDC SET Approve='Y', Reject='N', SendToEdit='N', LstApprvdBy=@p3, LstApprvdDt=@p4, TotalChequeAmount=@p5 WHERE " & LotWhere,
                                              strBrID, dr("AcctID"), dr("PDCReceiptRefNo"), dr("CrtdBy"), dr("CrtdDt"), FnSaveCheques(strKey, ds, strBrID))
                Case "R"
                    n = objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tPDC SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & LotWhere, Keys)
            End Select
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>
        ''' Stores a new lot and its cheques with the audit columns the XML's SAM_tPDC carries. "-1";
        ''' "0", storing nothing, when a cheque is dated more than six months after the day of the save (CrtdDt).
        ''' </summary>
        Public Function FnUpdate(ByVal strKey As String, ByVal strXML As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim dr As DataRow = ds.Tables("SAM_tPDC").Rows(0)
            Dim dtLimit As Date = FnDate(Left(dr("CrtdDt"), 10)).AddMonths(6)
            If FnGrid(ds).Rows.Cast(Of DataRow)().Any(Function(c) FnDate(c("ChequeDt")) > dtLimit) Then Return New String() {"0", "", ""}
            objTxn.FnInsertRow(strKey, "SAM_tPDC", dr, "TotalChequeAmount", FnSaveCheques(strKey, ds, dr("BrID")))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Marks the stored lot as having a change waiting for a checker (SendToEdit "Y"). "-1"; "0" when it is not stored.</summary>
        Public Function FnupdatePDC(ByVal strKey As String, ByVal strBrID As String, ByVal strXML As String, ByVal strMode As String) As String()
            Dim dr As DataRow = objManip.FnXMLToDS(strXML, "").Tables("SAM_tPDC").Rows(0)
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tPDC SET SendToEdit='Y' WHERE " & LotWhere, strBrID, dr("AcctID"), dr("PDCReceiptRefNo"))
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>"-1" with (1) the lot when it is stored; "0" otherwise.</summary>
        Public Function FnChckVald(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT * FROM SAM_tPDC WHERE " & LotWhere & " AND PrdID=@p3", strBrID, strAcctID, strRefNo, strPrdID))
        End Function

        ''' <summary>"-1" when the lot may be changed: stored, not rejected, its cheques not yet presented (ChequeStatus PENDING); "0" otherwise.</summary>
        Public Function FnPDCchk_ForModify(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String
            Return FnLotIs(strKey, "COALESCE(Reject,'')<>'Y' AND ChequeStatus='PENDING'", strBrID, strPrdID, strAcctID, strRefNo)
        End Function

        ''' <summary>"-1" when the lot is stored and authorised; "0" otherwise.</summary>
        Public Function FnPDCchk_ForView(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String
            Return FnLotIs(strKey, "Approve='Y'", strBrID, strPrdID, strAcctID, strRefNo)
        End Function

        ''' <summary>"-1" with (1) the lot's bank rows: MICRNO, BankName, DraweeBranch, FromChequeNo, ToChequeNo, ChequeDt (the first), Amount, NoOfCheques; "0" when it has no cheques.</summary>
        Public Function Fnfetchdata(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT MICRNO, BankName, DraweeBranch, MIN(ChequeNo) AS FromChequeNo, MAX(ChequeNo) AS ToChequeNo, MIN(ChequeDt) AS ChequeDt, Amount, COUNT(*) AS NoOfCheques " &
                                                          "FROM SAM_tPDCDetl WHERE " & LotWhere & " GROUP BY MICRNO, BankName, DraweeBranch, Amount ORDER BY MIN(ChequeNo)", strBrID, strAcctID, strRefNo))
        End Function

        ''' <summary>"-1" with (1) the lot's cheques in number order; "0" when it has none.</summary>
        Public Function Fnfetchvwdata(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT " & ChqColumns & " FROM SAM_tPDCDetl WHERE " & LotWhere & " ORDER BY ChequeNo", strBrID, strAcctID, strRefNo))
        End Function

        ''' <summary>The lot's bank rows as the maker changes them: those of Fnfetchdata.</summary>
        Public Function Fnmoddata(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String()
            Return Fnfetchdata(strKey, strBrID, strAcctID, strRefNo)
        End Function

        ''' <summary>The lot's cheques as the maker changes them: those of Fnfetchvwdata.</summary>
        Public Function Fnmodvwdata(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String()
            Return Fnfetchvwdata(strKey, strBrID, strAcctID, strRefNo)
        End Function

        ''' <summary>
        ''' "-1" with (1) the lot as the history entry HDU_PK_ID kept it (first table) and TBLCONTROL with
        ''' Details_GrdXml, its cheques of the same change; "1" when there is no such entry.
        ''' </summary>
        Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tPDC", "SELECT * FROM SAM_tPDC_H WHERE HDU_PK_ID=@p0", strPKID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"1", "", ""}
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim dsChq As DataSet = objTxn.FnFillTable(strKey, New DataSet("NewDataSet"), "ITEMDET", "SELECT " & ChqColumns & " FROM SAM_tPDCDetl_H WHERE " & LotWhere & " AND LnkID=@p3 ORDER BY ChequeNo",
                                                      dr("BrID"), dr("AcctID"), dr("PDCReceiptRefNo"), dr("LnkID"))
            Dim dt As DataTable = ds.Tables.Add("TBLCONTROL")
            dt.Columns.Add("Details_GrdXml")
            dt.Rows.Add(objManip.FnXMLInAttrFrmt(dsChq))
            Return New String() {"-1", objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>
        ''' Deletes the lots of the account strScrMVal names (BrID|PrdID|AcctID) whose cheques are not yet
        ''' presented: their cheques, and with strDelMst "Y" the lots themselves. The caller's transaction
        ''' holds the work (strTrans is not used). "-1" when there was such a lot; "0" otherwise.
        ''' </summary>
        Public Function FndeleteAst(ByVal strKey As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strDelMst As String, ByVal strTrans As String) As String()
            Dim Acct() As String = strScrMVal.Split("|"c)
            Dim strLots As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND PDCReceiptRefNo IN (SELECT PDCReceiptRefNo FROM SAM_tPDC WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND ChequeStatus='PENDING')"
            objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tPDCDetl WHERE " & strLots, Acct(0), Acct(1), Acct(2))
            Dim n As Integer = CInt(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM SAM_tPDC WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND ChequeStatus='PENDING'", Acct(0), Acct(1), Acct(2)))
            If strDelMst = "Y" Then objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tPDC WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND ChequeStatus='PENDING'", Acct(0), Acct(1), Acct(2))
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        Private Function FnLotIs(ByVal strKey As String, ByVal strCond As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRefNo As String) As String
            Return If(objTxn.FnExecScalar(strKey, "SELECT 1 FROM SAM_tPDC WHERE " & LotWhere & " AND PrdID=@p3 AND " & strCond, strBrID, strAcctID, strRefNo, strPrdID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>Replaces the lot's cheques by the grid's rows; returns their total amount.</summary>
        Private Function FnSaveCheques(ByVal strKey As String, ByVal ds As DataSet, ByVal strBrID As String) As Decimal
            Dim dr As DataRow = ds.Tables("SAM_tPDC").Rows(0)
            objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tPDCDetl WHERE " & LotWhere, strBrID, dr("AcctID"), dr("PDCReceiptRefNo"))
            Dim decTotal As Decimal = 0
            For Each c As DataRow In FnGrid(ds).Rows
                objTxn.FnInsertRow(strKey, "SAM_tPDCDetl", c, "BrID", strBrID, "PrdID", dr("PrdID"), "AcctID", dr("AcctID"), "PDCReceiptRefNo", dr("PDCReceiptRefNo"))
                decTotal += Val(c("Amount"))
            Next
            Return decTotal
        End Function

        ''' <summary>The rows of TBLCONTROL.Details_GrdXml (an empty table when there are none).</summary>
        Private Function FnGrid(ByVal ds As DataSet) As DataTable
            Dim dsGrd As DataSet = objManip.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml"), "")
            Return If(dsGrd.Tables.Contains("ITEMDET"), dsGrd.Tables("ITEMDET"), New DataTable("ITEMDET"))
        End Function

        Private Function FnSchedule(ByVal ds As DataSet) As DataSet
            Dim banks As DataTable = ds.Tables("SAM_tPDC").Copy()
            If Convert.ToString(ds.Tables("TBLCONTROL").Rows(0)("Multi_Bank")) = "Y" Then
                banks = objManip.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("BankDetails_GrdXml"), "").Tables("ITEMDET")
            Else
                banks.Columns.Add("MICRNO")
                banks.Rows(0)("MICRNO") = ds.Tables("SAM_tMICRTEST").Rows(0)("MICRNO")
            End If
            Dim dsOut As New DataSet("NewDataSet")
            Dim dt As DataTable = dsOut.Tables.Add("ITEMDET")
            For Each strCol As String In ChqColumns.Split(","c)
                dt.Columns.Add(strCol.Trim())
            Next
            If banks Is Nothing Then Return dsOut
            For Each b As DataRow In banks.Rows
                Dim strFrom As String = b("FromChequeNo"), strTo As String = b("ToChequeNo"), dtFirst As Date
                If Not (IsNumeric(strFrom) AndAlso IsNumeric(strTo) AndAlso Date.TryParseExact(b("ChequeDt"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, dtFirst)) Then Continue For
                For lngNo As Long = CLng(strFrom) To CLng(strTo)
                    dt.Rows.Add(CStr(lngNo).PadLeft(strFrom.Length, "0"c), dtFirst.AddMonths(CInt(lngNo - CLng(strFrom))).ToString("yyyy-MM-dd"), b("Amount"), b("MICRNO"), b("BankName"), b("DraweeBranch"), "PENDING")
                Next
            Next
            Return dsOut
        End Function

        Private Shared Function FnDate(ByVal strDate As String) As Date
            Return Date.ParseExact(strDate, "yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS
    ''' <summary>
    ''' The business checks of an instalment group before it is posted. Checks answer "-1" when they pass, else "0" with
    ''' (1) rows ERRORNO (message code), CTRL (the field it is about), VALUE (the value found).
    ''' </summary>
    Public Class clsDALBusnValidation
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objDal As New DAL_DepInstLdgr

        ''' <summary>"-1" when the menu posts the operation on the branch (SAM_tMnuOprtn, BrID '' for every branch), else "0".</summary>
        Public Function Fn_SAM_sCHKOperation(ByVal strKey As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String) As String()
            Return New String() {If(CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM SAM_tMnuOprtn WHERE MnuID=@p0 AND OprtnID=@p1 AND BrID IN ('', @p2)", strMnuID, strOprID, If(strOprBrID, ""))) > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>The status of an account for a closure of the operation's type on the business date (DAL_DepInstLdgr.FnAcctStatus).</summary>
        Public Function Fn_SAM_sValdnAcctStatus_Clsr(ByVal strKey As String, ByVal strOprID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Return objDal.FnAcctStatus(strKey, strBrID, strPrdID, strAcctID, "AcctID", objDal.Fn_SAM_sSelOprtnType(strKey, strOprID), strBusnDt)
        End Function

        ''' <summary>
        ''' Checks each row of a grid (BOXML ITEMDET rows, GrdRecStatus "D" left out): its account may be posted to; its
        ''' TxnAmount is above zero and the sum of its heads (the columns named by its operation's GLHeadNames); the other
        ''' side is an account that may be posted to (TxnACNo) or a settlement that is set up (Option).
        ''' </summary>
        Public Function Fn_SAM_sBusnsValdn(ByVal strKey As String, ByVal strBOXml As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Dim dsGrid As DataSet = objManip.FnXMLToDS(strBOXml, "")
            Dim dsErr As New DataSet
            dsErr.Tables.Add("Table")
            Dim Fail = Sub(strStatus As String())
                           If strStatus(0) <> "-1" Then dsErr.Merge(objManip.FnXMLToDS(strStatus(1), ""))
                       End Sub
            For Each r As DataRow In If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select())
                Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(r, c)
                If Cell("GrdRecStatus") = "D" Then Continue For
                Fail(objDal.FnAcctStatus(strKey, Cell("BrID"), Cell("PrdID"), Cell("AcctID"), "AcctID", "", ""))
                Dim dblHeads As Double = 0
                For Each opt As DataRow In objTxn.FnExecQuery(strKey, "SELECT GLHeadName FROM SAM_tOprtnOptn WHERE OprtnID=@p0", Cell("OprID")).Tables(0).Rows
                    dblHeads += Val(Cell(opt("GLHeadName")))
                Next
                If Val(Cell("TxnAmount")) <= 0 Then
                    Fail(New String() {"0", objDal.FnErrRows({"V833", "TxnAmount", Cell("TxnAmount")})})
                ElseIf Math.Round(dblHeads - Val(Cell("TxnAmount")), 2) <> 0 Then
                    Fail(New String() {"0", objDal.FnErrRows({"V834", "TxnAmount", Cell("TxnAmount")})})
                End If
                If Cell("TxnACNo") <> "" Then
                    Fail(objDal.FnAcctStatus(strKey, Cell("TxnBranch"), Cell("TxnProduct"), Cell("TxnACNo"), "TxnACNo", "", ""))
                ElseIf objTxn.FnExecScalar(strKey, "SELECT SetlmntID FROM SAM_tSetlmntMst WHERE SetlmntID=@p0", Cell("Option")) Is Nothing Then
                    Fail(New String() {"0", objDal.FnErrRows({"V835", "Option", Cell("Option")})})
                End If
            Next
            Return New String() {If(dsErr.Tables(0).Rows.Count = 0, "-1", "0"), objManip.FnDSToXML(dsErr), ""}
        End Function
    End Class
End Namespace

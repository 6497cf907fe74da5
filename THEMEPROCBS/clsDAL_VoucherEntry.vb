Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS.FAS
    ''' <summary>
    ''' Vouchers of the general ledger (FAS_tVchHdr, lines FAS_tVchDetl on the heads of FAS_tGLHeadMst) and the day book
    ''' (FAS_tDayBook, an entry per voucher), for every screen that posts money. A line that posts to a deposit account
    ''' names it (AcctBrID, PrdID, AcctID).
    ''' </summary>
    Partial Public Class clsDAL_VoucherEntry
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>An empty table of voucher lines: GLHeadID, DrCr ("D" or "C"), Amount, AcctBrID, PrdID, AcctID.</summary>
        Public Function FnNewLines() As DataTable
            Dim dt As New DataTable("Lines")
            For Each strCol As String In {"GLHeadID", "DrCr", "Amount", "AcctBrID", "PrdID", "AcctID"}
                dt.Columns.Add(strCol)
            Next
            Return dt
        End Function

        ''' <summary>Writes a voucher of the lines (debits equal to credits) dated strVchDt, with its day-book entry; returns its number.</summary>
        Public Function FnPostVoucher(ByVal strKey As String, ByVal strBrID As String, ByVal strVchDt As String, ByVal strVchType As String, ByVal strNarration As String, ByVal strRefType As String, ByVal strRefID As String,
                                      ByVal strUsrID As String, ByVal strDateTime As String, ByVal dtLines As DataTable) As Long
            Dim lngVch As Long = objTxn.FnInsertRow(strKey, "FAS_tVchHdr", Nothing, "BrID", strBrID, "VchDt", strVchDt, "VchType", strVchType, "Narration", strNarration, "RefType", strRefType, "RefID", strRefID, "CrtdBy", strUsrID, "CrtdDt", strDateTime)
            Dim dblTotal As Double = 0
            For i As Integer = 0 To dtLines.Rows.Count - 1
                objTxn.FnInsertRow(strKey, "FAS_tVchDetl", dtLines.Rows(i), "VchNo", lngVch, "SlNo", i + 1)
                If dtLines.Rows(i)("DrCr") = "D" Then dblTotal += Val(dtLines.Rows(i)("Amount"))
            Next
            objTxn.FnInsertRow(strKey, "FAS_tDayBook", Nothing, "VchNo", lngVch, "BrID", strBrID, "BookDt", strVchDt, "VchType", strVchType, "Amount", dblTotal, "Narration", strNarration)
            Return lngVch
        End Function
    End Class
End Namespace

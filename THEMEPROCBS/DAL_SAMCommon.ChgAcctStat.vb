Imports THEMEPROCBSFRW.FRW.TTUnAuthorized

Namespace THEMEPROCBS
    Partial Public Class DAL_SAMCommon
        Private Const ChgAcctWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2"

        ''' <summary>
        ''' A servicing change (status, rate) of the account of the row mst, as strMode asks: "R" ends a
        ''' rejected change; "Y" on a menu that needs a checker marks the change pending; otherwise it is
        ''' applied: with blnHist the authorised account and the tables History name are kept in their _H
        ''' tables first under one new LnkID, then NameValues are set with the approval stamps (the checker's
        ''' LSTAPPRVDBY, LSTAPPRVDDT of the row for strMode "N"; "Auto" and strDateTime for a direct change)
        ''' and Applied (when given) is run. The number of account rows changed.
        ''' </summary>
        Friend Function FnChgAcct(ByVal strKey As String, ByVal strMnuID As String, ByVal strMode As String, ByVal mst As DataRow, ByVal strUsrID As String, ByVal strDateTime As String,
                                  ByVal blnHist As Boolean, ByVal History() As String, ByVal Applied As Action, ByVal ParamArray NameValues() As Object) As Integer
            Dim Keys() As Object = {mst("BrID"), mst("PrdID"), mst("AcctID")}
            If strMode = "R" Then Return objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='N' WHERE " & ChgAcctWhere, Keys)
            If strMode = "Y" AndAlso New TTUnAuthorized().FnChkApprv(strKey, strMnuID)(0) <> "0" Then
                Return objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='Y', LstModBy=@p3, LstModDt=@p4 WHERE " & ChgAcctWhere, Keys.Concat({strUsrID, strDateTime}).ToArray())
            End If
            If blnHist AndAlso FnIsApprovedAcct(strKey, Keys(0), Keys(1), Keys(2)) Then
                Dim strLnk As String = New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", "")
                For Each strTable As String In {"DEP_tDepAcctMst"}.Concat(History)
                    objTxn.FnCopyToHist(strKey, strTable, strLnk, ChgAcctWhere, Keys)
                Next
            End If
            Dim blnAppr As Boolean = strMode = "N"
            Dim Stamps() As Object = {"BrID", Keys(0), "PrdID", Keys(1), "AcctID", Keys(2), "SendToEdit", "N", "LstApprvdBy", If(blnAppr, BL_ProductEntity.FnCell(mst, "LSTAPPRVDBY"), "Auto"),
                                      "LstApprvdDt", If(blnAppr, BL_ProductEntity.FnCell(mst, "LSTAPPRVDDT"), strDateTime)}
            If Not blnAppr Then Stamps = Stamps.Concat({"LstModBy", strUsrID, "LstModDt", strDateTime}).ToArray()
            Dim n As Integer = objTxn.FnUpdateRow(strKey, "DEP_tDepAcctMst", Nothing, {"BrID", "PrdID", "AcctID"}, Stamps.Concat(NameValues).ToArray())
            If n > 0 AndAlso Applied IsNot Nothing Then Applied()
            Return n
        End Function
    End Class
End Namespace

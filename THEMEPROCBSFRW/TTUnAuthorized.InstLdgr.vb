Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBSFRW.FRW.TTUnAuthorized
    ''' <summary>
    ''' The transaction queue (FRW_tUnAuthTxn): posted groups waiting for a checker. A group is named by a key XML, one
    ''' HeaderDetail row: ScrID (the menu), OprtnID, BrID (operating branch), InsGrpID, BusnDt, TxnSrc, CrtdDt and CrtdBy
    ''' (the user acting).
    ''' </summary>
    Partial Public Class TTUnAuthorized
        Private Const TxnWhere As String = "BrID=@p0 AND InsGrpID=@p1 AND BusnDt=@p2"

        ''' <summary>(0) "-1" when the key's menu needs a checker, "0" when its groups are posted directly.</summary>
        Public Function FnChkApprvTXN(ByVal strKey As String, ByVal strKeyXML As String) As String()
            Return FnChkApprv(strKey, FnTxnKey(strKeyXML)("ScrID"))
        End Function

        ''' <summary>Queues the group; "-1" with (1) the new HDU_PK_ID.</summary>
        Public Function FnInsertUnauthTxn(ByVal strKey As String, ByVal strKeyXML As String) As String()
            Dim k As DataRow = FnTxnKey(strKeyXML)
            Return FnRet("-1", objTxn.FnInsertRow(strKey, "FRW_tUnAuthTxn", k, "MnuID", k("ScrID"), "BusnDt", StrManip.FnIsoDate(k("BusnDt"))))
        End Function

        ''' <summary>"1" when the group waits and the key's user may approve it; "2" when that user made or last changed it; "4" when it does not wait.</summary>
        Public Function FnApproveTXN(ByVal strKey As String, ByVal strKeyXML As String) As String()
            Dim k As DataRow = FnTxnKey(strKeyXML)
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT CrtdBy, COALESCE(LstModBy,'') AS LstModBy FROM FRW_tUnAuthTxn WHERE " & TxnWhere, FnTxnArgs(k)).Tables(0)
            If dt.Rows.Count = 0 Then Return FnRet("4", "")
            If UCase(If(dt.Rows(0)("LstModBy") <> "", dt.Rows(0)("LstModBy"), dt.Rows(0)("CrtdBy"))) = UCase(k("CrtdBy")) Then Return FnRet("2", "")
            Return FnRet("1", "")
        End Function

        ''' <summary>A checker turns the group down: it leaves the queue. "-1"; "0" when it did not wait.</summary>
        Public Function FnRejectTXN(ByVal strKey As String, ByVal strKeyXML As String) As String()
            Return FnDeleteUnAuthTXN(strKey, strKeyXML)
        End Function

        Public Function FnDeleteUnAuthTXN(ByVal strKey As String, ByVal strKeyXML As String) As String()
            Return FnRet(If(objTxn.FnExecNonQuery(strKey, "DELETE FROM FRW_tUnAuthTxn WHERE " & TxnWhere, FnTxnArgs(FnTxnKey(strKeyXML))) > 0, "-1", "0"), "")
        End Function

        ''' <summary>"-1" with (1) the queue row HDU_PK_ID names (MnuID, OprtnID, BrID, InsGrpID, BusnDt); "0" when there is none.</summary>
        Public Function FnGETUnAuthTXN(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT HDU_PK_ID, MnuID, OprtnID, BrID, InsGrpID, BusnDt FROM FRW_tUnAuthTxn WHERE HDU_PK_ID=@p0", strPKID)
            Return FnRet(If(ds.Tables(0).Rows.Count = 0, "0", "-1"), objManip.FnDSToXML(ds))
        End Function

        Private Function FnTxnKey(ByVal strKeyXML As String) As DataRow
            Return objManip.FnXMLToDS(strKeyXML, "").Tables(0).Rows(0)
        End Function

        Private Shared Function FnTxnArgs(ByVal k As DataRow) As Object()
            Return New Object() {k("BrID"), k("InsGrpID"), StrManip.FnIsoDate(k("BusnDt"))}
        End Function
    End Class
End Namespace

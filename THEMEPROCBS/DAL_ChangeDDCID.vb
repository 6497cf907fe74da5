Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' The collector of a deposit account: DEP_tDepAcctMst.DDCNo, shown to the screen as the DDCID of its
    ''' DEP_tInstLdgrHdr row (BrID, PrdID, AcctID; InsGrpID and BusnDt are the screen's and are handed back
    ''' as given). A change of collector, once applied, keeps the account as it was in the account history.
    ''' </summary>
    Public Class DAL_ChangeDDCID
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private Const KeyWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2"

        Public Property ScrXmlSchema As String

        ''' <summary>"-1" with (1) the PrdID the menu names; "0" when it names none.</summary>
        Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
            Return New DAL_DepAcctCreation().FnGetPrdID(strKey, strMnuID)
        End Function

        ''' <summary>"-1" with (1) the account's row DEP_tInstLdgrHdr (BrID, PrdID, AcctID, InsGrpID, BusnDt, DDCID); "0" when the account is not stored.</summary>
        Public Function FnViewDDCDetls(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String, ByVal strInsGrpID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tInstLdgrHdr", "SELECT BrID, PrdID, AcctID, @p3 AS InsGrpID, @p4 AS BusnDt, COALESCE(DDCNo,'') AS DDCID FROM DEP_tDepAcctMst WHERE " & KeyWhere, strBrID, strPrdID, strAcctID, strInsGrpID, strBusnDt))
        End Function

        ''' <summary>As FnViewDDCDetls: the account's collector to be changed.</summary>
        Public Function FnFetchDDCDetls(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String, ByVal strInsGrpID As String) As String()
            Return FnViewDDCDetls(strKey, strBrID, strPrdID, strAcctID, strBusnDt, strInsGrpID)
        End Function

        ''' <summary>"-1" with (1) the row DEP_tInstLdgrHdr of the account history entry strPKID (its collector then); "0" when there is none.</summary>
        Public Function FnSelDDCDetls_H(ByVal strKey As String, ByVal strPKID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tInstLdgrHdr", "SELECT BrID, PrdID, AcctID, '' AS InsGrpID, '' AS BusnDt, COALESCE(DDCNo,'') AS DDCID FROM DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0", strPKID))
        End Function

        ''' <summary>"-1" with (1) the account's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String, ByVal strInsGrpID As String) As String()
            Return New DAL_DepAcctCreation().FnFetchRecStatus(strKey, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' Changes the collector of the account of the XML's DEP_tInstLdgrHdr row. strEdit "Y": a change
        ''' waits for a checker (SendToEdit "Y"); "N": DDCID becomes the account's collector, approved by
        ''' strUsrID (or AUTO, as the row says), the account as it was kept in its history; any other
        ''' value ends the pending change without applying it (a reject), and a delete (evOprtnTag "D")
        ''' also takes it out of the queue: "0" with V038 when none is pending. "-1" with (1) the screen
        ''' XML and its messages (P002 for a delete); "0" with V017 when the account is not stored.
        ''' </summary>
        Public Function FnUpdDDCID(ByVal strKey As String, ByVal strXML As String, ByVal strDateTime As String, ByVal strUsrID As String, ByVal strEdit As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("DEP_tInstLdgrHdr").Rows(0)
            Dim Keys() As Object = {dr("BrID"), dr("PrdID"), dr("AcctID")}
            Dim dtStatus As DataTable = objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'N') FROM DEP_tDepAcctMst WHERE " & KeyWhere, Keys).Tables(0)
            If dtStatus.Rows.Count = 0 Then Return New String() {"0", DDCCommon.FnReply(coln, ds, strErr, "V017"), ""}
            Dim strCode As String = ""
            Dim strModBy As String = If(BL_ProductEntity.FnCell(dr, "LSTMODBY") <> "", BL_ProductEntity.FnCell(dr, "LSTMODBY"), strUsrID)
            If strEdit = "Y" Then
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='Y', LstModBy=@p3, LstModDt=@p4 WHERE " & KeyWhere, Keys.Concat({strModBy, strDateTime}).ToArray())
            ElseIf strEdit = "N" Then
                Dim strLnk As String = New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", "")
                For Each strTable As String In {"DEP_tDepAcctMst", "DEP_tAcctGuardLnk", "DEP_tAcctNominLnk", "Dep_tAcctCharges"}
                    objTxn.FnCopyToHist(strKey, strTable, strLnk, KeyWhere, Keys)
                Next
                Dim strApprBy As String = If(UCase(BL_ProductEntity.FnCell(dr, "LSTAPPRVDBY")) = "AUTO", "AUTO", strUsrID)
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET DDCNo=@p3, SendToEdit='N', LstModBy=@p4, LstModDt=@p5, LstApprvdBy=@p6, LstApprvdDt=@p5 WHERE " & KeyWhere, Keys.Concat({dr("DDCID"), strModBy, strDateTime, strApprBy}).ToArray())
            Else
                If objGen.FnRtnEntColValue(coln, "evOprtnTag") = "D" Then
                    If dtStatus.Rows(0)(0) <> "Y" Then Return New String() {"0", DDCCommon.FnReply(coln, ds, strErr, "V038"), ""}
                    Call New TTUnAuthorized().FnDelUnAuthRecs(strKey, objGen.FnRtnEntColValue(coln, "evMnuId"), String.Join("|", Keys), "")
                    strCode = "P002"
                End If
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='N' WHERE " & KeyWhere, Keys)
            End If
            Return New String() {"-1", DDCCommon.FnReply(coln, ds, strErr, strCode), ""}
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DAL_Deposits
    ''' <summary>
    ''' The rate of interest of a deposit account: the rate it is given from each date (DEP_tAcctRateDetl)
    ''' and its maturity amount. An authorised change keeps the account and its rates as they were in
    ''' DEP_tDepAcctMst_H and DEP_tAcctRateDetl_H under one LnkID (list DepAcctHist), unless the screen
    ''' and menu keep no history (FRW_tHistReq). Writes take the screen's tables, DEP_tDepAcctMst first.
    ''' </summary>
    Public Class DAL_ChangeROI
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private Const RateOf As String = " FROM DEP_tAcctRateDetl{0} r WHERE r.BrID=a.BrID AND r.PrdID=a.PrdID AND r.AcctID=a.AcctID{1} ORDER BY r.EffDate DESC LIMIT 1)"

        ''' <summary>The product's group (PrdGrpID: SB, NOSB, FD, RD); "" when the product is not stored.</summary>
        Public Function FnGetPrdType(ByVal strKey As String, ByVal strPrdID As String) As String
            Return Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT PrdGrpID FROM SAM_tProductMst WHERE PrdID=@p0", strPrdID))
        End Function

        ''' <summary>"-1" with (1) GroupID, the product's group; "0" when the product is not stored.</summary>
        Public Function FnGetGroupID(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT PrdGrpID AS GroupID FROM SAM_tProductMst WHERE PrdID=@p0", strPrdID))
        End Function

        ''' <summary>"Y" when the screen's authorised changes on the menu keep history (no FRW_tHistReq row says "N"), else "N".</summary>
        Public Function FnIsHistoryReq(ByVal strKey As String, ByVal strScrID As String, ByVal strMnuID As String) As String
            Return If(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT IsHistReq FROM FRW_tHistReq WHERE ScrID=@p0 AND MnuID=@p1", strScrID, strMnuID)) = "N", "N", "Y")
        End Function

        ''' <summary>
        ''' "-1" with (1) table TBLCONTROL: the authorised account's dates, amounts, period (PerdYrs its whole
        ''' years), special rate, currency, name, its interest repayment frequency and its rate now (OldROI);
        ''' "0" when there is no such authorised account.
        ''' </summary>
        Public Function FnGetData(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "TBLCONTROL", "SELECT a.DepEffDt, (SELECT r.NETROI" & String.Format(RateOf, "", "") & " AS OldROI, a.MatDt, a.ApplntLName, p.IntRepayFreq, a.LstApprvdDt, a.DepDt, a.DepAmt, a.InstallAmt, " &
                                                          "a.PerdDays, a.PerdMnth, CAST(COALESCE(a.PerdMnth,0)/12 AS INTEGER) AS PerdYrs, a.PrdSplRateID, a.AcctCyID FROM DEP_tDepAcctMst a LEFT JOIN DEP_tAcctIntParam p ON p.BrID=a.BrID AND p.PrdID=a.PrdID AND p.AcctID=a.AcctID " &
                                                          "WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2 AND a.Approve='Y'", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) the account's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New DAL_DepAcctCreation().FnFetchRecStatus(strKey, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' "-1" with (1) the account of a product of the type as the history entry HDU_PK_ID kept it
        ''' (DEP_tDepAcctMst) and its rate then (TBLCONTROL NetROI, GROSSROI); "0" when there is no such entry.
        ''' </summary>
        Public Function FnGetHist(ByVal strKey As String, ByVal strPrdType As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "DEP_tDepAcctMst", "SELECT a.BrID, a.PrdID, a.AcctID, a.ApplntLName AS DAcctID, a.DepDt, a.DepEffDt, a.DepAmt, a.InstallAmt, a.PerdMnth, a.PerdDays, a.MatDt, a.MatAmt, a.IntDev, a.IntDevPerc, a.PrdSplRateID " &
                                                   "FROM DEP_tDepAcctMst_H a JOIN SAM_tProductMst p ON p.PrdID=a.PrdID WHERE a.HDU_PK_ID=@p0 AND p.PrdGrpID=@p1", strPKID, strPrdType)
            Dim Lnk As String = " AND r.LnkID=(SELECT LnkID FROM DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0)"
            objTxn.FnFillTable(strKey, ds, "TBLCONTROL", "SELECT (SELECT r.NETROI" & String.Format(RateOf, "_H", Lnk) & " AS NetROI, (SELECT COALESCE(r.IntRate,0)+COALESCE(r.SplRate,0)" & String.Format(RateOf, "_H", Lnk) & " AS GROSSROI " &
                               "FROM DEP_tDepAcctMst_H a WHERE a.HDU_PK_ID=@p0", strPKID)
            Return DAL_SAMCommon.FnRet(ds)
        End Function

        ''' <summary>
        ''' Writes a rate change of the account the XML names, as DAL_SAMCommon.FnChgAcct does (strMode "Y"
        ''' the maker's, "N" the checker's approval, "R" a rejection; history when strHistReq is "Y"). Applied,
        ''' the account takes MatAmt, DepAmt, IntDev, IntDevPerc and PrdSplRateID, and the rate of TBLCONTROL.ROI
        ''' (as clsintparam.FnGetROI gives it; none is written when it is "0.00", no rate found) is its rate from
        ''' the date of the change. "-1"; "0" with (1) V017 when the account is not stored.
        ''' </summary>
        Public Function FnupdInstEnt(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDateTime As String, ByVal strUsrID As String, ByVal strMode As String,
                                     ByVal strHistReq As String, ByVal strOprtn As String, ByVal strLang As String, ByVal AllowOverride As Boolean, ByVal strCaption As String, ByVal strLogDt As String,
                                     ByVal strLogUsr As String, ByVal strScrID As String, ByVal strOprBrID As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(mst, c)
            Dim strROI As String = BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "ROI")
            Dim dsROI As DataSet = objManip.FnXMLToDS(If(strROI = "0.00", "", strROI), "")
            Dim Keys() As Object = {mst("BrID"), mst("PrdID"), mst("AcctID"), Left(strDateTime, 10)}
            Dim n As Integer = New DAL_SAMCommon().FnChgAcct(strKey, strMnuID, strMode, mst, strUsrID, strDateTime, strHistReq = "Y", {"DEP_tAcctRateDetl"},
                                                             Sub()
                                                                 If dsROI.Tables.Count = 0 OrElse dsROI.Tables(0).Rows.Count = 0 Then Return
                                                                 objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tAcctRateDetl WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND EffDate=@p3", Keys)
                                                                 objTxn.FnInsertRow(strKey, "DEP_tAcctRateDetl", dsROI.Tables(0).Rows(0), "BrID", Keys(0), "PrdID", Keys(1), "AcctID", Keys(2), "EffDate", Keys(3), "CyID", Cell("AcctCyID"),
                                                                                    "PrdSplRateID", Cell("PrdSplRateID"), "IntDev", Cell("IntDev"), "Approve", "Y", "Reject", "N", "SendToEdit", "N", "LstApprvdBy", strUsrID, "LstApprvdDt", strDateTime)
                                                             End Sub,
                                                             "MatAmt", Cell("MatAmt"), "DepAmt", Cell("DepAmt"), "IntDev", Cell("IntDev"), "IntDevPerc", Cell("IntDevPerc"), "PrdSplRateID", Cell("PrdSplRateID"))
            If n > 0 Then Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V017", "VALIDATION", objManip.FNReadResource("V017", strLang, "MSG")), ""}
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Renewals of matured deposits. A renewal is a new account (DEP_tDepAcctMst) of the renewal product
    ''' (TBLCONTROL.RPrdID) that names the deposit it renews in OldPrdID and OldAcctID; its holder
    ''' (CusID, AcctBrID ...) is the old deposit's. The screen shows it under the old deposit's key:
    ''' DEP_tDepAcctMst.PrdID is the old product there, TBLCONTROL.OldAcctID the old account, AcctID the
    ''' new one. When a renewal is first authorised the old deposit is closed into it: the interest it
    ''' earned and was not credited is credited to it, and its whole balance leaves it, the new account
    ''' opening with DepAmt (DEP_tAcctBaln, DEP_tAcctLdgr); the new account is given its rate
    ''' (DEP_tAcctRateDetl). Each authorised change of an authorised renewal keeps what it replaced in
    ''' DEP_tDepAcctMst_H and DEP_tAcctIntParam_H under one LnkID. Reads answer "-1" (found) or "0".
    ''' </summary>
    Public Class DAL_RenewalDetails
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objParam As New clsintparam
        Private ReadOnly objInt As New clsIRC_IntRoutine
        Private Const KeyWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2"
        ' A renewal of the old deposit (BrID, PrdID, AcctID = @p0..@p2) that was not turned down.
        Private Const RenWhere As String = "BrID=@p0 AND OldPrdID=@p1 AND OldAcctID=@p2 AND COALESCE(Reject,'N')<>'Y'"
        ' A renewal in the screen's form.
        Private Const ScrColumns As String = "BrID, OldPrdID AS PrdID, AcctID, AccType, ApplntLName, AcctCyID, CusID, DepDt, DepEffDt, PerdMnth, PerdDays, DepAmt, MatAmt, MatDt, IntDev, IntDevPerc, PrdSplRateID, " &
            "RenwlPenalAmt, ODInterest, COALESCE(IsODReq,'N') AS IsODReq, OldAcctID"
        ' What the new account takes over from the deposit it renews.
        Private ReadOnly HolderColumns() As String = {"CusID", "AcctBrID", "AltID", "AutoRenwl", "onMaturity", "AcctLvlAddr", "PayModeID", "SplAcctType", "NoofAllowPersn", "SettlemntPur", "DeliveryMode"}

        ''' <summary>"-1" with (1) ODIntAllowPerd, the days past maturity within which a renewal of the product's deposits runs from maturity; "0" when none is set.</summary>
        Public Function FnSelODIntPeriod(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(ODIntAllowPerd,0) AS ODIntAllowPerd FROM DEP_tPrdRenwlParam WHERE PrdID=@p0", strPrdID))
        End Function

        ''' <summary>"-1" with (1) oprtnID, the operation that closes the product's deposits; "0" when none is set.</summary>
        Public Function FnSeloprtnID(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT OprtnID AS oprtnID FROM DEP_tPrdRenwlParam WHERE PrdID=@p0 AND COALESCE(OprtnID,'')<>''", strPrdID))
        End Function

        ''' <summary>"-1" with (1) the deposit to renew (table DEP_tDepAcctMst, with the screen's empty TXTURNNO, TXTUINO, TXTMICR); "0" when it is not stored.</summary>
        Public Function FnsDEPSelAcctMst(ByVal strKey As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPKID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tDepAcctMst", "SELECT BrID, PrdID, AcctID, AccType, ApplntLName, COALESCE(PerdMnth,0) AS PerdMnth, COALESCE(PerdDays,0) AS PerdDays, AcctCyID, " &
                                                          "'' AS TXTURNNO, '' AS TXTUINO, '' AS TXTMICR, DepAmt, DepEffDt, MatDt, CusID FROM DEP_tDepAcctMst WHERE " & KeyWhere, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) the BrName of the branch; "0" when the branch is not known.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New DAL_DepAcctCreation().FnGetDescFld(strKey, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The interest a renewal earns by maturity (clsIRC_IntRoutine.FnCalcMatAmt).</summary>
        Public Function FnCalcMatAmt(ByVal strKey As String, ByVal strXML As String, ByVal strMatDt As String, ByVal strCalcDt As String, ByVal strValueDt As String, ByVal strUsrID As String, ByVal strMode As String) As DataSet
            Return objInt.FnCalcMatAmt(strKey, strXML, strMatDt, strCalcDt, strValueDt, strUsrID, strMode)
        End Function

        ''' <summary>"-1" with (1) the rate (NETROI and its parts) of a deposit of the product from the date (clsintparam.FnGetROI); "0" when no slab holds it.</summary>
        Public Function FnGetROI_Renewal(ByVal strKey As String, ByVal strPrdID As String, ByVal strDate As String, ByVal strLevel As String, ByVal strMonths As String, ByVal strDays As String, ByVal strAmount As String,
                                         ByVal strIntDev As String, ByVal strIntDevPerc As String, ByVal strSplRateID As String, ByVal strXML As String) As String()
            Return objParam.FnGetROI(strKey, strPrdID, clsIRC_IntRoutine.FnIso(strDate), "0", strMonths, strDays, strAmount, strIntDev, strIntDevPerc, strSplRateID)
        End Function

        ''' <summary>"1" with (1) the product's rate table in force on the date (IRHDR, IRDET); "0" when there is none.</summary>
        Public Function FnGetROI_REW(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strDate As String) As String()
            Return objParam.FnFetchIntDetl(strKey, strPrdID, strCyID, strIRType, clsIRC_IntRoutine.FnIso(strDate))
        End Function

        ''' <summary>Stores the rate the renewal is given from strDate out of the rate table of the XML (clsintparam.FnINSRateDetl). "-1".</summary>
        Public Function FnINSRateDetl_REW(ByVal strKey As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCyID As String, ByVal strIntDev As String, ByVal strIntDevPerc As String,
                                          ByVal strSplRateID As String, ByVal strIntRateType As String, ByVal strDate As String, ByVal strLevel As String, ByVal strMonths As String, ByVal strDays As String, ByVal strAmount As String,
                                          ByVal strApprDt As String, ByVal strApprBy As String) As String()
            Return objParam.FnINSRateDetl(strKey, strXML, strBrID, strPrdID, strAcctID, strCyID, strIntDev, strIntDevPerc, strSplRateID, strIntRateType, clsIRC_IntRoutine.FnIso(strDate), strLevel, strMonths, strDays, strAmount, strApprDt, strApprBy)
        End Function

        ''' <summary>"-1" with (1) DemAmt, the overdue interest of the deposit on the date.</summary>
        Public Function FnSelDemandAmt(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String) As String()
            Dim dt As DataTable = objInt.FnIntRoutineOnSCR(strKey, "CLSWODINT", strBrID, strPrdID, strAcctID, strDate, strDate, strDate, "", 0).Tables(0)
            dt.Columns("INTEREST").ColumnName = "DemAmt"
            Return DAL_SAMCommon.FnRet(dt.DataSet)
        End Function

        ''' <summary>"-1" with (1) the renewal of the old deposit (table DEP_tDepAcctMst in the screen's form); "0" when it has none.</summary>
        Public Function FnsDEPSelAcctRenwal(ByVal strKey As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOldAcctID As String, ByVal strPKID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tDepAcctMst", "SELECT " & ScrColumns & " FROM DEP_tDepAcctMst WHERE " & RenWhere, strBrID, strPrdID, strOldAcctID))
        End Function

        ''' <summary>"-1" with (1) SendToEdit, LstModBy and LstModDt of the renewal AcctID of the old product; "0" when it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnStatus(strKey, "BrID=@p0 AND OldPrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>"-1" with (1) SendToEdit, LstModBy, LstModDt and Approve of the renewal of the old deposit; "0" when it has none.</summary>
        Public Function FnFetchViewRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOldAcctID As String) As String()
            Return FnStatus(strKey, RenWhere, strBrID, strPrdID, strOldAcctID)
        End Function

        ''' <summary>"-1" with (1) a renewal as the history entry strPKID kept it (table DEP_tDepAcctMst); "0" when there is no such renewal entry.</summary>
        Public Function FnsDEPSelRenewalHist(ByVal strKey As String, ByVal strPKID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tDepAcctMst", "SELECT " & ScrColumns & " FROM DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0 AND COALESCE(OldAcctID,'')<>''", strPKID))
        End Function

        ''' <summary>The LnkID of an account history entry (first cell of the table).</summary>
        Public Function FnselLnkID(ByVal strKey As String, ByVal strPKID As String) As DataSet
            Return objTxn.FnExecQuery(strKey, "SELECT LnkID FROM DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0", strPKID)
        End Function

        ''' <summary>"-1" when the renewal AcctID of the old product was never authorised (it may be deleted), else "0".</summary>
        Public Function FnsRenewalApproveChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT AcctID FROM DEP_tDepAcctMst WHERE BrID=@p0 AND OldPrdID=@p1 AND AcctID=@p2 AND COALESCE(Approve,'N')<>'Y' AND COALESCE(Reject,'N')<>'Y'", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" when a change to the authorised renewal waits for a checker (its pending change may be deleted), else "0".</summary>
        Public Function FnsRenewalSendtoEditChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT AcctID FROM DEP_tDepAcctMst r WHERE BrID=@p0 AND OldPrdID=@p1 AND AcctID=@p2 AND Approve='Y' AND (SendToEdit='Y' OR " &
                                                          "EXISTS (SELECT 1 FROM FRW_tUnAuth WHERE ScrMnVal=r.BrID || '|' || r.OldPrdID || '|' || r.OldAcctID))", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>
        ''' Deletes a renewal never authorised, with its interest parameters and rate; of an authorised
        ''' one only the pending change (SendToEdit) goes. "-1"; "0" with (1) V573 when there is no such renewal.
        ''' </summary>
        Public Function FnsDEPRenewalDel(ByVal strKey As String, ByVal strXML As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOldAcctID As String, ByVal strScrMVal As String, ByVal strOprtn As String, ByVal strLang As String) As String()
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT PrdID, COALESCE(Approve,'N') AS Approve FROM DEP_tDepAcctMst WHERE " & RenWhere & " AND AcctID=@p3", strBrID, strPrdID, strOldAcctID, strAcctID).Tables(0)
            If dt.Rows.Count = 0 Then Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V573", "VALIDATION", objManip.FNReadResource("V573", strLang, "MSG")), ""}
            Dim Keys() As Object = {strBrID, dt.Rows(0)("PrdID"), strAcctID}
            If dt.Rows(0)("Approve") = "Y" Then
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='N' WHERE " & KeyWhere, Keys)
            Else
                For Each strTable As String In {"DEP_tAcctIntParam", "DEP_tAcctRateDetl", "DEP_tDepAcctMst"}
                    objTxn.FnExecNonQuery(strKey, "DELETE FROM " & strTable & " WHERE " & KeyWhere, Keys)
                Next
            End If
            Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
        End Function

        ''' <summary>A checker turns a pending renewal down: a renewal never authorised becomes rejected, an authorised one keeps its state. "-1" with (1) the messages the XML carried; "0" when it is not stored.</summary>
        Public Function FnsDEPUpdAcctMstReject(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnKeys(strXML, coln, ds, strErr)
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & KeyWhere, Keys)
            Return New String() {If(n > 0, "-1", "0"), strErr, ""}
        End Function

        ''' <summary>Stores a new renewal, or applies a change to a stored one, as the XML is stamped (FnSave).</summary>
        Public Function FnAutoRenewal(ByVal strKey As String, ByVal strXML As String, ByVal strMode As String, ByVal AllowOverride As Boolean) As String()
            Return FnSave(strKey, strXML)
        End Function

        ''' <summary>Applies a renewal a checker authorised (FnSave).</summary>
        Public Function FnAutoRenewalApp(ByVal strKey As String, ByVal strXML As String, ByVal strMode As String, ByVal AllowOverride As Boolean) As String()
            Return FnSave(strKey, strXML)
        End Function

        ''' <summary>
        ''' Writes a renewal from the screen XML: a new one is inserted with the old deposit's holder and
        ''' the stamps it carries; a stored one is updated, an authorised one keeping its state in the
        ''' history first when the change is authorised (APPROVE "Y"). A renewal authorised for the
        ''' first time closes the old deposit into the new account. Dates are kept as yyyy-MM-dd. "-1"
        ''' with (1) the messages the XML carried and (2) the Approve flag.
        ''' </summary>
        Friend Function FnSave(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnKeys(strXML, coln, ds, strErr)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(mst, c)
            Dim OldKeys() As Object = {Keys(0), Cell("PrdID"), BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "OldAcctID")}
            Dim blnAppr As Boolean = UCase(Cell("APPROVE")) = "Y"
            Dim strWas As String = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT COALESCE(Approve,'N') FROM DEP_tDepAcctMst WHERE " & KeyWhere, Keys))
            Dim Pairs As New List(Of Object) From {"PrdID", Keys(1), "OldPrdID", OldKeys(1), "OldAcctID", OldKeys(2), "IsODReq", BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "IsODReq")}
            For Each strCol As String In {"DepDt", "DepEffDt", "MatDt"}
                Pairs.AddRange({strCol, clsIRC_IntRoutine.FnIso(Cell(strCol))})
            Next
            If blnAppr Then Pairs.AddRange({"Approve", "Y", "Reject", "N", "SendToEdit", "N"})
            If strWas = "" Then
                Dim dtOld As DataTable = objTxn.FnExecQuery(strKey, "SELECT " & String.Join(", ", HolderColumns) & " FROM DEP_tDepAcctMst WHERE " & KeyWhere, OldKeys).Tables(0)
                For Each dc As DataColumn In dtOld.Columns
                    Pairs.AddRange({dc.ColumnName, dtOld.Rows(0)(dc)})
                Next
                objTxn.FnInsertRow(strKey, "DEP_tDepAcctMst", mst, Pairs.ToArray())
            Else
                If blnAppr AndAlso strWas = "Y" Then
                    Dim strLnk As String = New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", "")
                    objTxn.FnCopyToHist(strKey, "DEP_tDepAcctMst", strLnk, KeyWhere, Keys)
                    objTxn.FnCopyToHist(strKey, "DEP_tAcctIntParam", strLnk, KeyWhere, Keys)
                End If
                objTxn.FnUpdateRow(strKey, "DEP_tDepAcctMst", mst, {"BrID", "PrdID", "AcctID"}, Pairs.ToArray())
            End If
            If blnAppr AndAlso strWas <> "Y" Then FnCloseIntoRenewal(strKey, coln, ds, Keys, OldKeys)
            Return New String() {"-1", strErr, If(blnAppr, "Y", "N")}
        End Function

        ''' <summary>
        ''' Closes the old deposit into its renewal on the business date: credits the interest it earned
        ''' and was not credited, takes its whole balance out, opens the new account with DepAmt, and
        ''' gives the new account its rate from DepEffDt.
        ''' </summary>
        Private Sub FnCloseIntoRenewal(ByVal strKey As String, ByVal coln() As Collection, ByVal ds As DataSet, ByVal Keys() As Object, ByVal OldKeys() As Object)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(mst, c)
            Dim strDate As String = If(objGen.FnRtnEntColValue(coln, "evBusnsDt") <> "", objGen.FnRtnEntColValue(coln, "evBusnsDt"), Cell("DepDt"))
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId")
            Dim dtInt As DataTable = objInt.FnAcctInterest(strKey, OldKeys(0), OldKeys(1), OldKeys(2), strDate)
            If dtInt.Rows.Count > 0 AndAlso Val(dtInt.Rows(0)("DUE")) > 0 Then objInt.FnPost(strKey, OldKeys, strDate, "INT", "C", Val(dtInt.Rows(0)("DUE")), "Interest to maturity", Keys(2), strUsr)
            objInt.FnPost(strKey, OldKeys, strDate, "RENEWAL", "D", objInt.FnClrBaln(strKey, OldKeys), "Renewed into " & Keys(1) & " " & Keys(2), Keys(2), strUsr)
            objInt.FnPost(strKey, Keys, strDate, "RENEWAL", "C", Val(Cell("DepAmt")), "Renewal of " & OldKeys(1) & " " & OldKeys(2), OldKeys(2), strUsr, False)
            Dim strRate() As String = objParam.FnFetchIntDetl(strKey, Keys(1), Cell("AcctCyID"), "CRDT", clsIRC_IntRoutine.FnIso(Cell("DepEffDt")))
            Dim strPrm() As String = objParam.FnGetActIntParam(strKey, Keys(0), Keys(1), Keys(2))
            Dim strRateType As String = If(strPrm(0) = "-1", BL_ProductEntity.FnCell(objManip.FnXMLToDS(strPrm(1), "").Tables(0).Rows(0), "IntRateType"), "")
            If strRate(0) = "1" Then objParam.FnINSRateDetl(strKey, strRate(1), Keys(0), Keys(1), Keys(2), Cell("AcctCyID"), Cell("IntDev"), Cell("IntDevPerc"), Cell("PrdSplRateID"), strRateType,
                                                            clsIRC_IntRoutine.FnIso(Cell("DepEffDt")), "0", Cell("PerdMnth"), Cell("PerdDays"), Cell("DepAmt"), objGen.FnRtnEntColValue(coln, "evDateTime"), strUsr)
        End Sub

        ''' <summary>Splits the screen XML; the renewal's key (BrID, RPrdID, AcctID).</summary>
        Private Function FnKeys(ByVal strXML As String, ByRef coln() As Collection, ByRef ds As DataSet, ByRef strErr As String) As Object()
            objXml.FuncGetXMLString(strXML, coln, ds, strErr)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            Return {BL_ProductEntity.FnCell(mst, "BrID"), BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "RPrdID"), BL_ProductEntity.FnCell(mst, "AcctID")}
        End Function

        Private Function FnStatus(ByVal strKey As String, ByVal strWhere As String, ByVal ParamArray Values() As Object) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt, COALESCE(Approve,'N') AS Approve FROM DEP_tDepAcctMst WHERE " & strWhere, Values))
        End Function
    End Class
End Namespace

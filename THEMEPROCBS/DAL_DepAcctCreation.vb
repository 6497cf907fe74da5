Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Deposit accounts (DEP_tDepAcctMst, key BrID, PrdID, AcctID) with their links: the guardian of
    ''' a minor's account, the nominees (TBLCONTROL.NominDtls_GrdXml, ITEMDET rows), the charges; their
    ''' history (_H tables, one LnkID per applied change); the product, menu, branch and customer facts
    ''' the account screen reads; receipt numbering. Writes take the screen XML. Reads and checks answer
    ''' "-1" (found, passes) or "0"; the child checks answer "0" with rows ERRORNO, VALUE.
    ''' </summary>
    Public Class DAL_DepAcctCreation
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objPrd As New DAL_ProductEntity
        Private Const KeyWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2"
        Private ReadOnly KeyCols() As String = {"BrID", "PrdID", "AcctID"}
        Private Const AcctColumns As String = "BrID, PrdID, AcctID, AcctBrID, AcctCyID, CusID, AccType, ApplntLName, AltID, DepDt, DepEffDt, PerdMnth, PerdDays, DepAmt, InstallAmt, MatAmt, MatDt, " &
            "IntDev, IntDevPerc, PrdSplRateID, AutoRenwl, onMaturity, AcctLvlAddr, PayModeID, SplAcctType, NoofAllowPersn, DDCNo, AreaCd, SettlemntPur, DeliveryMode, Remarks"
        Private ReadOnly LinkTables() As String = {"DEP_tAcctGuardLnk", "DEP_tAcctNominLnk", "Dep_tAcctCharges"}

        Public Property ScrXmlCaption As String

        ''' <summary>"-1" with (1) the PrdID the menu opens accounts of; "0" when it names none.</summary>
        Public Function FnGetPrdID(ByVal strKey As String, ByVal strMnuID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT PrdID FROM FRW_tMenuMst WHERE MnuID=@p0 AND COALESCE(PrdID,'')<>''", strMnuID))
        End Function

        ''' <summary>"-1" with (1) the GroupID (SB, NOSB, FD, RD: the PrdGrpID of its products) of the screen; "0" when no menu names the screen.</summary>
        Public Function FnGetGroupID(ByVal strKey As String, ByVal strScrID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT p.PrdGrpID AS GroupID FROM FRW_tMenuMst m JOIN SAM_tProductMst p ON p.PrdID=m.PrdID WHERE m.ScrID=@p0 LIMIT 1", strScrID))
        End Function

        Public Function FnChkDecimalReq(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnPrdFlag(strKey, strPrdID, "IsDecimalReq")
        End Function

        Public Function FnChkMaturityReq(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnPrdFlag(strKey, strPrdID, "IsMaturityReq")
        End Function

        Public Function FnGetDDCNo(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnPrdFlag(strKey, strPrdID, "IsDDCReq")
        End Function

        Public Function Fn_sSelOdAllowed(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnPrdFlag(strKey, strPrdID, "IsODAllowed")
        End Function

        ''' <summary>"-1" with (1) PerdAllowOverride and the product's period LnPeriodMns, LnPeriodDays; "0" when the product has no parameters.</summary>
        Public Function FnCheckoverride(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(PerdAllowOverride,'N') AS PerdAllowOverride, COALESCE(LnPeriodMns,0) AS LnPeriodMns, COALESCE(LnPeriodDays,0) AS LnPeriodDays FROM SAM_tPrdParams WHERE PrdID=@p0", strPrdID))
        End Function

        ''' <summary>"-1" when an account may deviate from the product's rate: its rate table in force is revisable at account level (IsRevActLvl 'Y').</summary>
        Public Function FnGetIntdev(ByVal strKey As String, ByVal strPrdID As String) As String()
            Dim obj As Object = objTxn.FnExecScalar(strKey, "SELECT IsRevActLvl FROM SAM_tPrdIRHdr WHERE PrdID=@p0 AND IRType='CRDT' AND Approve='Y' ORDER BY EffDate DESC LIMIT 1", strPrdID)
            Return New String() {If(Convert.ToString(obj) = "Y", "-1", "0"), "", ""}
        End Function

        ''' <summary>"-1" with (1) the product's ChargeID (its authorised charge sets) in column 0; "0" when it has none.</summary>
        Public Function FnSelcharges(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT DISTINCT ChrgID AS ChargeID FROM SAM_tPrdChrgHdr WHERE PrdID=@p0 AND Approve='Y' ORDER BY ChrgID", strPrdID))
        End Function

        ''' <summary>"-1" with (1) the BrName of the branch; "0" when the branch is not known.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT BrName FROM ADM_tBranchMst WHERE BrID=@p0", strBrID))
        End Function

        ''' <summary>"-1" with (1) the names of the account's branch (column AcctBrID) and of the nominee's (Nomin_BrID); "0" when the account's branch is not known.</summary>
        Public Function FnGetAcctbrDescFld(ByVal strKey As String, ByVal strAcctBrID As String, ByVal strNominBrID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT BrName AS AcctBrID, COALESCE((SELECT BrName FROM ADM_tBranchMst WHERE BrID=@p1),'') AS Nomin_BrID FROM ADM_tBranchMst WHERE BrID=@p0", strAcctBrID, strNominBrID))
        End Function

        ''' <summary>"-1" with (1) the customer's name (ApplntLName), DOB and PANNo; "0" when the branch has no such customer.</summary>
        Public Function FnSelFrmCustmr(ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(MemLName,'') AS ApplntLName, COALESCE(DOB,'') AS DOB, COALESCE(PANNo,'') AS PANNo FROM CUS_tCusMst WHERE BrID=@p0 AND CusID=@p1", strBrID, strCusID))
        End Function

        ''' <summary>"-1" with (1) Title, initial and ApplnLName of a stored nominee; "0" when there is none.</summary>
        Public Function FnSelFrmNominee(ByVal strKey As String, ByVal strNominID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(Title_DEP_tApplntNomneeDetl,'') AS Title, COALESCE(Initial_DEP_tApplntNomneeDetl,'') AS initial, COALESCE(ApplnLName,'') AS ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID=@p0", strNominID))
        End Function

        ''' <summary>"-1" (the account is refused) when the customer already holds an account of the product in the branch.</summary>
        Public Function FnchkCustomer(ByVal strKey As String, ByVal strAcctBrID As String, ByVal strPrdID As String, ByVal strCusID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT AcctID FROM DEP_tDepAcctMst WHERE AcctBrID=@p0 AND PrdID=@p1 AND CusID=@p2 AND COALESCE(Reject,'N')<>'Y'", strAcctBrID, strPrdID, strCusID))
        End Function

        ''' <summary>"-1" with (1) the account's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM DEP_tDepAcctMst WHERE " & KeyWhere, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>The LnkID of an account history entry (first cell of the table).</summary>
        Public Function FnselLnkID(ByVal strKey As String, ByVal strPKID As String) As DataSet
            Return objTxn.FnExecQuery(strKey, "SELECT LnkID FROM DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0", strPKID)
        End Function

        ''' <summary>
        ''' "-1" with (1) the account: DEP_tDepAcctMst, Cus_tCusMst (the guardian's name MemLName, the
        ''' customer's DOB and PANNo), DEP_tAcctGuardLnk and the nominees (DEP_tApplntNomneeDetl with the
        ''' nominee's guardian, and DEP_tAcctNominLnk in the same order) when it has them, Dep_tAcctCharges.
        ''' strOprtn "H" reads the history entry strPKID instead; otherwise the nominee rows carry
        ''' an empty NomAddr and GrdRecStatus for the screen. "0" when there is no such account or entry.
        ''' </summary>
        Public Function FnsDEPSelAcctMst(ByVal strKey As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPKID As String) As String()
            Dim strH As String = If(strOprtn = "H", "_H", "")
            Dim strWhere As String = KeyWhere
            Dim Args() As Object = {strBrID, strPrdID, strAcctID}
            If strH <> "" Then
                Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT BrID, PrdID, AcctID, LnkID FROM DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0", strPKID).Tables(0)
                If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
                Args = dt.Rows(0).ItemArray
                strWhere &= " AND LnkID=@p3"
            End If
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "DEP_tDepAcctMst", "SELECT " & AcctColumns & " FROM DEP_tDepAcctMst" & strH & " WHERE " & strWhere & " ORDER BY " & If(strH = "", "BrID", "HDU_PK_ID DESC") & " LIMIT 1", Args)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            objTxn.FnFillTable(strKey, ds, "Cus_tCusMst", "SELECT COALESCE((SELECT g.MemLName FROM DEP_tAcctGuardLnk l JOIN CUS_tCusMst g ON g.BrID=l.GuardBrID AND g.CusID=l.GuardID_DEP_tAcctGuardLnk WHERE l.BrID=@p0 AND l.PrdID=@p1 AND l.AcctID=@p2),'') AS MemLName, " &
                               "COALESCE(c.DOB,'') AS DOB_CUS_tCusMst, COALESCE(c.PANNo,'') AS PANNo FROM DEP_tDepAcctMst a LEFT JOIN CUS_tCusMst c ON c.BrID=a.AcctBrID AND c.CusID=a.CusID WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", Args.Take(3).ToArray())
            objTxn.FnFillTable(strKey, ds, "DEP_tAcctGuardLnk", "SELECT GuardBrID, GuardID_DEP_tAcctGuardLnk, GuardnReln FROM DEP_tAcctGuardLnk" & strH & " WHERE " & strWhere, Args)
            objTxn.FnFillTable(strKey, ds, "DEP_tApplntNomneeDetl", "SELECT n.Nomin_BrID, n.NominID, n.IsMinor, n.Title_DEP_tApplntNomneeDetl, n.Initial_DEP_tApplntNomneeDetl, n.ApplnLName, n.DOB_DEP_tApplntNomneeDetl, " &
                               "g.GuardBr_ID, g.GuardID_DEP_tNominGuardnLnk, g.RelnID" & If(strH = "", ", '' AS NomAddr, '' AS GrdRecStatus", "") & " FROM DEP_tAcctNominLnk" & strH & " l JOIN DEP_tApplntNomneeDetl n ON n.NominID=l.NominID " &
                               "LEFT JOIN DEP_tNominGuardnLnk g ON g.NominID=l.NominID WHERE " & strWhere & " ORDER BY l.NominID", Args)
            objTxn.FnFillTable(strKey, ds, "DEP_tAcctNominLnk", "SELECT NominID, NominReln, IfExists FROM DEP_tAcctNominLnk" & strH & " WHERE " & strWhere & " ORDER BY NominID", Args)
            objTxn.FnFillTable(strKey, ds, "Dep_tAcctCharges", "SELECT ChargeID FROM Dep_tAcctCharges" & strH & " WHERE " & strWhere & " ORDER BY ChargeID", Args)
            For Each strTable As String In {"DEP_tAcctGuardLnk", "DEP_tApplntNomneeDetl", "DEP_tAcctNominLnk"}
                If ds.Tables(strTable).Rows.Count = 0 Then ds.Tables.Remove(strTable)
            Next
            Return DAL_SAMCommon.FnRet(ds)
        End Function

        ''' <summary>
        ''' Stores a new account from the screen XML: the master row and the guardian link with the
        ''' stamps they carry, the nominee grid (a new nominee, IfExists "N", into the nominee master
        ''' too) and the charge rows. "-1" with (1) the messages the XML carried and (2) the Approve
        ''' flag stored; "0" when the account is stored already.
        ''' </summary>
        Public Function FnsDEPInsAcctMst(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnAcct(strXML, coln, ds, strErr)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            If FnFetchRecStatus(strKey, Keys(0), Keys(1), Keys(2))(0) = "-1" Then Return New String() {"0", strErr, ""}
            objTxn.FnInsertRow(strKey, "DEP_tDepAcctMst", mst)
            FnSaveLinks(strKey, ds, Keys, False)
            Return New String() {"-1", strErr, BL_ProductEntity.FnCell(mst, "APPROVE")}
        End Function

        ''' <summary>
        ''' Updates a stored account from the screen XML. evOprtnTag "R" ends a rejected change (a never
        ''' authorised account stays rejected). A master row stamped APPROVE "Y" is applied with its
        ''' links: the authorised state it replaces is kept in the history first when the change was
        ''' pending or is made directly (no LSTAPPRVDBY stamp). Any other row only marks a change as
        ''' pending (SendToEdit "Y"). "-1" with (1) the messages the XML carried and (2) "Y" when the
        ''' change was applied; "0" when the account is not stored.
        ''' </summary>
        Public Function FnsDEPUpdAcctMst(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnAcct(strXML, coln, ds, strErr)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT COALESCE(Approve,'N') AS Approve, COALESCE(SendToEdit,'N') AS SendToEdit FROM DEP_tDepAcctMst WHERE " & KeyWhere, Keys).Tables(0)
            If dt.Rows.Count = 0 Then Return New String() {"0", strErr, ""}
            If objGen.FnRtnEntColValue(coln, "evOprtnTag") = "R" Then
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & KeyWhere, Keys)
                Return New String() {"-1", strErr, "N"}
            End If
            If BL_ProductEntity.FnCell(mst, "APPROVE") <> "Y" Then
                objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='Y', LstModBy=@p3, LstModDt=@p4 WHERE " & KeyWhere, Keys.Concat({objGen.FnRtnEntColValue(coln, "evUsrId"), objGen.FnRtnEntColValue(coln, "evDateTime")}).ToArray())
                Return New String() {"-1", strErr, "N"}
            End If
            If dt.Rows(0)("Approve") = "Y" AndAlso (dt.Rows(0)("SendToEdit") = "Y" OrElse Not mst.Table.Columns.Contains("LSTAPPRVDBY")) Then
                Dim strLnk As String = objPrd.FnSetID(strKey, "", "HISLNK", "")
                For Each strTable As String In {"DEP_tDepAcctMst"}.Concat(LinkTables)
                    objTxn.FnCopyToHist(strKey, strTable, strLnk, KeyWhere, Keys)
                Next
            End If
            objTxn.FnUpdateRow(strKey, "DEP_tDepAcctMst", mst, KeyCols, "Approve", "Y", "Reject", "N", "SendToEdit", "N")
            FnSaveLinks(strKey, ds, Keys, True)
            Return New String() {"-1", strErr, "Y"}
        End Function

        ''' <summary>
        ''' Replaces the account's links with those of the screen XML: the guardian (when one is named),
        ''' the nominee grid rows and their guardians, the charges. A nominee's own row goes into the
        ''' nominee master when the change is applied or the nominee is new (IfExists "N").
        ''' </summary>
        Private Sub FnSaveLinks(ByVal strKey As String, ByVal ds As DataSet, ByVal Keys() As Object, ByVal blnApply As Boolean)
            Dim Pairs() As Object = {"BrID", Keys(0), "PrdID", Keys(1), "AcctID", Keys(2)}
            For Each strTable As String In LinkTables
                objTxn.FnExecNonQuery(strKey, "DELETE FROM " & strTable & " WHERE " & KeyWhere, Keys)
            Next
            For Each dr As DataRow In FnRows(ds, "DEP_tAcctGuardLnk").Where(Function(r) BL_ProductEntity.FnCell(r, "GuardID_DEP_tAcctGuardLnk") <> "")
                objTxn.FnInsertRow(strKey, "DEP_tAcctGuardLnk", dr, Pairs)
            Next
            Dim strGrid As String = If(ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Rows.Count > 0, BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "NominDtls_GrdXml"), "")
            For Each dr As DataRow In FnRows(objManip.FnXMLToDS(strGrid, ""), Nothing).Where(Function(r) BL_ProductEntity.FnCell(r, "NominID") <> "")
                If blnApply OrElse BL_ProductEntity.FnCell(dr, "IfExists") = "N" Then FnUpsert(strKey, "DEP_tApplntNomneeDetl", dr)
                objTxn.FnInsertRow(strKey, "DEP_tAcctNominLnk", dr, Pairs)
                If BL_ProductEntity.FnCell(dr, "GuardID_DEP_tNominGuardnLnk") <> "" Then FnUpsert(strKey, "DEP_tNominGuardnLnk", dr)
            Next
            For Each dr As DataRow In FnRows(ds, "Dep_tAcctCharges").Where(Function(r) BL_ProductEntity.FnCell(r, "ChargeID") <> "")
                objTxn.FnInsertRow(strKey, "Dep_tAcctCharges", dr, Pairs)
            Next
        End Sub

        ''' <summary>Splits the screen XML; the account key (BrID, PrdID, AcctID) of its DEP_tDepAcctMst row.</summary>
        Private Function FnAcct(ByVal strXML As String, ByRef coln() As Collection, ByRef ds As DataSet, ByRef strErr As String) As Object()
            objXml.FuncGetXMLString(strXML, coln, ds, strErr)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            Return KeyCols.Select(Function(c) mst(c)).ToArray()
        End Function

        Private Sub FnUpsert(ByVal strKey As String, ByVal strTable As String, ByVal dr As DataRow)
            If objTxn.FnUpdateRow(strKey, strTable, dr, {"NominID"}) = 0 Then objTxn.FnInsertRow(strKey, strTable, dr)
        End Sub

        ''' <summary>"-1" when the account is authorised (its links must then be checked before a delete), else "0".</summary>
        Public Function FnDepAcctMstAppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(New DAL_SAMCommon().FnIsApprovedAcct(strKey, strBrID, strPrdID, strAcctID), "-1", "0")
        End Function

        ''' <summary>"-1" when nothing hangs on the account; "0" with a row (V744, the receipt number) per receipt printed for it.</summary>
        Public Function FnDEPChkChildexist(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnErrRows(objTxn.FnExecQuery(strKey, "SELECT 'V744' AS ERRORNO, RcptNo AS VALUE FROM DEP_tRcptDetl WHERE " & KeyWhere, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>
        ''' Deletes the account with its links, interest parameters, rate, own address and whatever it
        ''' has pending in the queue. "-1"; "0" with (1) the messages plus V573 when it was not stored.
        ''' </summary>
        Public Function FnDelDepAcctMst(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strScrMVal As String, ByVal strLang As String) As String()
            For Each strTable As String In LinkTables.Concat({"DEP_tAcctIntParam", "DEP_tAcctRateDetl"})
                objTxn.FnExecNonQuery(strKey, "DELETE FROM " & strTable & " WHERE " & KeyWhere, strBrID, strPrdID, strAcctID)
            Next
            objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tAddDetl WHERE PURPOSE='DepCus' AND ID=@p0", strScrMVal)
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tDepAcctMst WHERE " & KeyWhere, strBrID, strPrdID, strAcctID)
            Call New TTUnAuthorized().FnDelUnAuthRecs(strKey, strMnuID, strScrMVal, strLang)
            If n > 0 Then Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V573", "VALIDATION", objManip.FNReadResource("V573", strLang, "MSG")), ""}
        End Function

        ''' <summary>"-1" when no other screen's change to the account waits in the queue; "0" with a row (V742, the menu) per such change.</summary>
        Public Function FnsDEPChkChildApprove(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnErrRows(objTxn.FnExecQuery(strKey, "SELECT 'V742' AS ERRORNO, MnuID AS VALUE FROM FRW_tUnAuth WHERE ScrMnVal=@p0 AND MnuID NOT IN (SELECT MnuID FROM FRW_tMenuMst WHERE PrdID=@p1)", strBrID & "|" & strPrdID & "|" & strAcctID, strPrdID))
        End Function

        ''' <summary>"-1" when the account's links are authorised; "0" with a row (V743, the link) per link that is not.</summary>
        Public Function FnDepChkBOChildApproval(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnsDt As String) As String()
            Return FnErrRows(objTxn.FnExecQuery(strKey, String.Join(" UNION ALL ", {"'guardian'", "'nominee ' || NominID", "'charge ' || ChargeID"}.Zip(LinkTables, Function(v, t) "SELECT 'V743' AS ERRORNO, " & v & " AS VALUE FROM " & t & " WHERE " & KeyWhere & " AND COALESCE(Approve,'N')<>'Y'")), strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>
        ''' Takes the change just queued for the record out of the queue, authorised at once: "1" with
        ''' (1) one row, the queued screen XML and the stamps LSTAPPRVDBY ("Auto"), LSTAPPRVDDT; "4" when
        ''' nothing is queued.
        ''' </summary>
        Public Function FnApproveAuto(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String, ByVal strOprBrID As String, ByVal strUsrID As String, ByVal strDateTime As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT ScrXML, 'Auto' AS LSTAPPRVDBY, @p2 AS LSTAPPRVDDT FROM FRW_tUnAuth WHERE MnuID=@p0 AND ScrMnVal=@p1", strMnuID, strScrMVal, strDateTime)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"4", "", ""}
            Call New TTUnAuthorized().FnDeleteUnAuth(strKey, strMnuID, strScrMVal, strOprBrID)
            Return New String() {"1", objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>
        ''' Saves the account's own address (PURPOSE DepCus, ID BrID|PrdID|AcctID, SUBID 1): the rows of
        ''' the applicant address XML that are the account's (STATUS "U"), through DAL_Address.FuncSetToDB.
        ''' </summary>
        Public Function FuncSetToDBDEP(ByVal strKey As String, ByVal strXML As String, ByVal strApprove As String, ByVal strScrMVal As String, ByVal strMode As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            If ds.Tables.Count = 0 Then Return New String() {"-1", "", ""}
            Dim dt As DataTable = ds.Tables(0)
            For Each dr As DataRow In dt.Select().Where(Function(r) BL_ProductEntity.FnCell(r, "STATUS") <> "U")
                dt.Rows.Remove(dr)
            Next
            If dt.Rows.Count = 0 Then Return New String() {"-1", "", ""}
            For Each pair As String() In {New String() {"PURPOSE", "DepCus"}, New String() {"ID", strScrMVal}, New String() {"SUBID", "1"}}
                If Not dt.Columns.Contains(pair(0)) Then dt.Columns.Add(pair(0))
                For Each dr As DataRow In dt.Rows
                    dr(pair(0)) = pair(1)
                Next
            Next
            Return New DAL_Address().FuncSetToDB(strKey, objManip.FnXMLInAttrFrmt(ds), strApprove, strMode)
        End Function

        ''' <summary>"-1" with (1) table "Table", column Column1: the next receipt number of the branch and print type.</summary>
        Public Function FnGetReceiptNo(ByVal strKey As String, ByVal strBrID As String, ByVal strType As String) As String()
            Return New String() {"-1", objManip.FnDSToXML(objTxn.FnExecQuery(strKey, "SELECT COALESCE(MAX(LastRcptNo),0)+1 AS Column1 FROM DEP_tRcptParam WHERE BrID=@p0 AND PrintType=@p1", strBrID, strType)), ""}
        End Function

        ''' <summary>Takes the receipt number: it becomes the last one given.</summary>
        Public Function FnSetReceiptNo(ByVal strKey As String, ByVal strBrID As String, ByVal strType As String, ByVal strRcptNo As String) As String()
            Return FnRcptParam(strKey, strBrID, strType, "LastRcptNo", strRcptNo)
        End Function

        ''' <summary>Records the number of the original receipt last printed.</summary>
        Public Function FnUpdateParamOrg(ByVal strKey As String, ByVal strBrID As String, ByVal strType As String, ByVal strRcptNo As String) As String()
            Return FnRcptParam(strKey, strBrID, strType, "OrgRcptNo", strRcptNo)
        End Function

        ''' <summary>Records a refused reprint (a duplicate) and its number, when it has one.</summary>
        Public Function FnUpdateParamDup(ByVal strKey As String, ByVal strBrID As String, ByVal strType As String, ByVal strRcptNo As String) As String()
            Return FnRcptParam(strKey, strBrID, strType, "DupRcptNo", strRcptNo)
        End Function

        ''' <summary>Records a receipt printed for the account. "-1".</summary>
        Public Function FnInsertReceiptDet(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRcptNo As String, ByVal strUsrID As String, ByVal strDate As String) As String()
            objTxn.FnExecNonQuery(strKey, "INSERT INTO DEP_tRcptDetl (BrID, PrdID, AcctID, RcptNo, PrintedBy, PrintDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", strBrID, strPrdID, strAcctID, strRcptNo, strUsrID, strDate)
            Return New String() {"-1", "", ""}
        End Function

        Private Function FnRcptParam(ByVal strKey As String, ByVal strBrID As String, ByVal strType As String, ByVal strColumn As String, ByVal strValue As String) As String()
            objTxn.FnExecNonQuery(strKey, "INSERT OR IGNORE INTO DEP_tRcptParam (BrID, PrintType, LastRcptNo) VALUES (@p0, @p1, 0); UPDATE DEP_tRcptParam SET " & strColumn & "=@p2 WHERE BrID=@p0 AND PrintType=@p1", strBrID, strType, strValue)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" when the product's flag is "Y", else "0"; (1) the flag (absent: "N") in a row when the product has parameters.</summary>
        Private Function FnPrdFlag(ByVal strKey As String, ByVal strPrdID As String, ByVal strFlag As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT COALESCE(" & strFlag & ",'N') AS " & strFlag & " FROM SAM_tPrdParams WHERE PrdID=@p0", strPrdID)
            Return New String() {If(ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)(0) = "Y", "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        Private Shared Function FnRows(ByVal ds As DataSet, ByVal strTable As String) As IEnumerable(Of DataRow)
            If strTable Is Nothing Then Return If(ds.Tables.Count = 0, New DataRow() {}, ds.Tables(0).Select())
            Return If(ds.Tables.Contains(strTable), ds.Tables(strTable).Select(), New DataRow() {})
        End Function

        Private Function FnErrRows(ByVal ds As DataSet) As String()
            Return New String() {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function
    End Class
End Namespace

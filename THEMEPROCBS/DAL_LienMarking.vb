Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEP_DAL
    ''' <summary>
    ''' Liens (SAM_tLienRefDet, key LienID) on an account of a screen group: DEP and SHR mark them on a
    ''' deposit account (DEP_tDepAcctMst) held for a loan, LON and INT on a loan account (LON_tLoanAcctMst)
    ''' held for a deposit. The screen posts the liens of one account (SAM_tLienRefDet BrID, PrdID, AcctID)
    ''' as the grid TBLCONTROL.GrdLienDetails_GrdXml: ITEMDET rows LienID, LienBrID, LienPrdID, LienAcctID,
    ''' LienAmt, LienMrkDt, LienCancDt, GrdRecStatus. Reads answer "-1" (found) or "0" unless said otherwise.
    ''' </summary>
    Public Class DAL_LienMarking
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private Const AcctWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND GroupID=@p3"
        Private Const Live As String = " AND COALESCE(Reject,'N')<>'Y'"

        Public Property ScrXmlSchema As String

        ''' <summary>The group a screen serves: the prefix of its id (DEP_sLienMrk gives DEP) when it is DEP, SHR, LON or INT; else "".</summary>
        Public Function FnFetchGroupID(ByVal strKey As String, ByVal strScrID As String) As String
            Dim strGroup As String = UCase(Split(If(strScrID, ""), "_")(0))
            Return If(Array.IndexOf({"DEP", "SHR", "LON", "INT"}, strGroup) >= 0, strGroup, "")
        End Function

        ''' <summary>"-1" with (1) BrName, Prddesc and AccountName of the group's account; "0" when it is not stored.</summary>
        Public Function FnGetDesc(ByVal strKey As String, ByVal strGroup As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim Acct() As String = If(FnIsLoan(strGroup), {"LON_tLoanAcctMst", "AcctName"}, {"DEP_tDepAcctMst", "ApplntLName"})
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(b.BrName,'') AS BrName, COALESCE(p.PrdDesc,'') AS Prddesc, COALESCE(a." & Acct(1) & ",'') AS AccountName FROM " & Acct(0) & " a " &
                                                        "LEFT JOIN ADM_tBranchMst b ON b.BrID=a.BrID LEFT JOIN SAM_tProductMst p ON p.PrdID=a.PrdID WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>Names of the lien account (a loan, else a deposit): always one row BrName, Prddesc, AccountName ("" when unknown); "-1" when the account is stored.</summary>
        Public Function FnGetLienDesc(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT COALESCE((SELECT BrName FROM ADM_tBranchMst WHERE BrID=@p0),'') AS BrName, COALESCE((SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID=@p1),'') AS Prddesc, " &
                                                   "COALESCE((SELECT AcctName FROM LON_tLoanAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2), (SELECT ApplntLName FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2)) AS AccountName", strBrID, strPrdID, strAcctID)
            Dim blnFound As Boolean = Not IsDBNull(ds.Tables(0).Rows(0)("AccountName"))
            Return New String() {If(blnFound, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>The amount and maturity (DepAmt, MatDt) of the group's account; note: "-1" when it is NOT stored, "0" with (1) the row when it is.</summary>
        Public Function FnFetchDepAmt(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String) As String()
            Return FnAmount(strKey, FnIsLoan(strGroup), strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>As FnFetchDepAmt, for the deposit a loan's lien is held on (the lien account of a LON or INT screen).</summary>
        Public Function FnFetchLienDepAmt(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String) As String()
            Return FnAmount(strKey, False, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' "-1" with (1) the authorised liens of the account in three tables, row i of each for lien i:
        ''' Table (the grid columns, GrdRecStatus empty), Table1 (DepAmt, MatDt of the deposit) and Table2
        ''' (LnAmt, ExpiryDt of the loan); "0" when the account has none.
        ''' </summary>
        Public Function FnDEP_sLienDet_Sel(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String) As String()
            Return FnLiens(strKey, strGroup, "", "l.BrID=@p0 AND l.PrdID=@p1 AND l.AcctID=@p2 AND l.GroupID=@p3 AND l.Approve='Y'", strBrID, strPrdID, strAcctID, strGroup)
        End Function

        ''' <summary>As FnDEP_sLienDet_Sel, the liens the history entry HDU_PK_ID kept (all rows of its change).</summary>
        Public Function FnDEP_sLienDet_Sel_H(ByVal strKey As String, ByVal strPKID As String, ByVal strGroup As String) As String()
            Return FnLiens(strKey, strGroup, "_H", "l.LnkID=(SELECT LnkID FROM SAM_tLienRefDet_H WHERE HDU_PK_ID=@p0) AND l.GroupID=@p1", strPKID, strGroup)
        End Function

        ''' <summary>
        ''' A maker's liens: a grid row of a new LienID is stored with the stamps it carries (Approve "Y" when
        ''' the menu needs no checker, else "N" with SendToEdit "Y"); a stored lien only gets its change marked
        ''' pending (SendToEdit "Y"), its authorised values kept. "-1" with (1) the messages the XML carried.
        ''' </summary>
        Public Function FnDEP_sLienDet_Ins(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As Boolean, ByVal strGroup As String) As String()
            Return FnSave(strKey, strXML, strGroup, Function(dr, Keys, coln)
                                                          If objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tLienRefDet SET SendToEdit='Y', LstModBy=@p0, LstModDt=@p1 WHERE LienID=@p2",
                                                                                   objGen.FnRtnEntColValue(coln, "evUsrId"), objGen.FnRtnEntColValue(coln, "evDateTime"), dr("LienID")) = 0 Then objTxn.FnInsertRow(strKey, "SAM_tLienRefDet", dr, Keys)
                                                          Return 1
                                                      End Function)
        End Function

        ''' <summary>
        ''' Applies the grid's liens as authorised (a new LienID inserted), the authorised liens of the account
        ''' kept in the history first; stamped LstApprvdBy/LstApprvdDt by the checker ("Auto" and the event
        ''' time when the rows carry none). Rows stamped Reject "Y" instead end a rejected change: a lien never
        ''' authorised stays rejected. "-1" with (1) the messages the XML carried; "0" when no lien was stored.
        ''' </summary>
        Public Function FnDEP_sLienDet_Upd(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As Boolean, ByVal strGroup As String) As String()
            Dim blnHist As Boolean = True
            Return FnSave(strKey, strXML, strGroup, Function(dr, Keys, coln)
                                                          If BL_ProductEntity.FnCell(dr, "Reject") = "Y" Then Return objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tLienRefDet SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE LienID=@p0", dr("LienID"))
                                                          If blnHist AndAlso FnCount(strKey, "Approve='Y'", Keys(3), Keys(5), Keys(7), strGroup) > 0 Then
                                                              objTxn.FnCopyToHist(strKey, "SAM_tLienRefDet", New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", ""), AcctWhere & " AND Approve='Y'", Keys(3), Keys(5), Keys(7), strGroup)
                                                          End If
                                                          blnHist = False
                                                          Dim Stamps() As Object = Keys.Concat({"Approve", "Y", "Reject", "N", "SendToEdit", "N",
                                                                                                "LstApprvdBy", If(BL_ProductEntity.FnCell(dr, "LstApprvdBy") <> "", BL_ProductEntity.FnCell(dr, "LstApprvdBy"), "Auto"),
                                                                                                "LstApprvdDt", If(BL_ProductEntity.FnCell(dr, "LstApprvdDt") <> "", BL_ProductEntity.FnCell(dr, "LstApprvdDt"), objGen.FnRtnEntColValue(coln, "evDateTime"))}).ToArray()
                                                          If objTxn.FnUpdateRow(strKey, "SAM_tLienRefDet", dr, {"LienID"}, Stamps) = 0 Then objTxn.FnInsertRow(strKey, "SAM_tLienRefDet", dr, Stamps)
                                                          Return 1
                                                      End Function)
        End Function

        ''' <summary>"1" with (1) SendToEdit ("Y" when a change of the account's liens is pending), LstModBy and LstModDt; "0" when it has none.</summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM SAM_tLienRefDet WHERE " & AcctWhere & Live &
                                                   " ORDER BY COALESCE(SendToEdit,'')='Y' DESC, LstModDt DESC LIMIT 1", strBrID, strPrdID, strAcctID, strGroup)
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>"-1" with (1) the HDU_PK_ID of the change queued for the record; "0" when none is.</summary>
        Public Function FnGetUnAuthorizedId(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMVal As String) As String()
            Dim obj As Object = objTxn.FnExecScalar(strKey, "SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE MnuID=@p0 AND ScrMnVal=@p1", strMnuID, strScrMVal)
            Return New String() {If(obj Is Nothing, "0", "-1"), Convert.ToString(obj), ""}
        End Function

        ''' <summary>"-1" when none of the account's liens is authorised (they may be deleted), else "0".</summary>
        Public Function FnLienAppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String) As String
            Return If(FnCount(strKey, "Approve='Y'", strBrID, strPrdID, strAcctID, strGroup) = 0, "-1", "0")
        End Function

        ''' <summary>"-1" when a change of the account's liens is pending (it may be deleted), else "0".</summary>
        Public Function FnLienseditChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String) As String
            Return If(FnCount(strKey, "SendToEdit='Y'" & Live, strBrID, strPrdID, strAcctID, strGroup) > 0, "-1", "0")
        End Function

        ''' <summary>
        ''' Deletes what is not authorised of the account's liens: the liens never authorised, and the pending
        ''' mark of the others. "-1"; "0" with (1) V017 when there was nothing to delete.
        ''' </summary>
        Public Function FnDelLien(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGroup As String, ByVal strLang As String) As String()
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tLienRefDet WHERE " & AcctWhere & " AND COALESCE(Approve,'N')<>'Y'", strBrID, strPrdID, strAcctID, strGroup)
            n += objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tLienRefDet SET SendToEdit='N' WHERE " & AcctWhere & " AND SendToEdit='Y'", strBrID, strPrdID, strAcctID, strGroup)
            If n > 0 Then Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V017", "VALIDATION", objManip.FNReadResource("V017", strLang, "MSG")), ""}
        End Function

        ''' <summary>Runs Save on each grid row with a LienID, given the account's key as name/value pairs and the events. "-1" when one was stored, else "0"; (1) the messages.</summary>
        Private Function FnSave(ByVal strKey As String, ByVal strXML As String, ByVal strGroup As String, ByVal Save As Func(Of DataRow, Object(), Collection(), Integer)) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim mst As DataRow = ds.Tables("SAM_tLienRefDet").Rows(0)
            Dim Keys() As Object = {"GroupID", strGroup, "BrID", mst("BrID"), "PrdID", mst("PrdID"), "AcctID", mst("AcctID")}
            Dim dsGrid As DataSet = objManip.FnXMLToDS(BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "GrdLienDetails_GrdXml"), "")
            Dim n As Integer = 0
            For Each dr As DataRow In If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select()).Where(Function(r) BL_ProductEntity.FnCell(r, "LienID") <> "")
                n += Save(dr, Keys, coln)
            Next
            Return New String() {If(n > 0, "-1", "0"), strErr, ""}
        End Function

        ''' <summary>The liens FROM SAM_tLienRefDet (strH "_H": its history) WHERE strWhere, split into the three tables of FnDEP_sLienDet_Sel.</summary>
        Private Function FnLiens(ByVal strKey As String, ByVal strGroup As String, ByVal strH As String, ByVal strWhere As String, ByVal ParamArray Values() As Object) As String()
            Dim Dep As String = If(FnIsLoan(strGroup), "l.Lien", "l."), Loan As String = If(FnIsLoan(strGroup), "l.", "l.Lien")
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT l.LienID, l.LienBrID, l.LienPrdID, l.LienAcctID, l.LienAmt, l.LienMrkDt, l.LienCancDt, '' AS GrdRecStatus, d.DepAmt, d.MatDt, n.LnAmt, n.ExpiryDt FROM SAM_tLienRefDet" & strH & " l " &
                                                     "LEFT JOIN DEP_tDepAcctMst d ON d.BrID=" & Dep & "BrID AND d.PrdID=" & Dep & "PrdID AND d.AcctID=" & Dep & "AcctID " &
                                                     "LEFT JOIN LON_tLoanAcctMst n ON n.BrID=" & Loan & "BrID AND n.PrdID=" & Loan & "PrdID AND n.AcctID=" & Loan & "AcctID WHERE " & strWhere & " ORDER BY CAST(l.LienID AS INTEGER)", Values).Tables(0)
            Dim ds As New DataSet
            ds.Tables.Add(dt.DefaultView.ToTable("Table", False, "LienID", "LienBrID", "LienPrdID", "LienAcctID", "LienAmt", "LienMrkDt", "LienCancDt", "GrdRecStatus"))
            ds.Tables.Add(dt.DefaultView.ToTable("Table1", False, "DepAmt", "MatDt"))
            ds.Tables.Add(dt.DefaultView.ToTable("Table2", False, "LnAmt", "ExpiryDt"))
            Return DAL_SAMCommon.FnRet(ds)
        End Function

        Private Function FnAmount(ByVal strKey As String, ByVal blnLoan As Boolean, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, If(blnLoan, "SELECT LnAmt AS DepAmt, ExpiryDt AS MatDt FROM LON_tLoanAcctMst", "SELECT DepAmt, MatDt FROM DEP_tDepAcctMst") & " WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID)
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "0", "-1"), objManip.FnDSToXML(ds), ""}
        End Function

        Private Function FnCount(ByVal strKey As String, ByVal strCond As String, ByVal ParamArray Values() As Object) As Long
            Return CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM SAM_tLienRefDet WHERE " & AcctWhere & " AND " & strCond, Values))
        End Function

        ''' <summary>Whether the group's account is a loan (LON, INT) rather than a deposit.</summary>
        Private Shared Function FnIsLoan(ByVal strGroup As String) As Boolean
            Return strGroup = "LON" OrElse strGroup = "INT"
        End Function
    End Class
End Namespace

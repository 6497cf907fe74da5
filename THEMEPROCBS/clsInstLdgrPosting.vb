Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.FAS

Namespace THEMEPROCBS
    ''' <summary>
    ''' Stores and posts instalment groups. A group comes as the screen XML: the header DEP_tInstLdgrHdr (OprID, BrID,
    ''' PrdID, AcctID, CyID, DDCID, InsGrpID; 0 takes the next number of the operating branch and business date) and the
    ''' grid TBLCONTROL.BOXML, ITEMDET rows each holding an account (BrID, PrdID, AcctID), the amount of each head of the
    ''' operation in the column named by its GLHeadName and the other side: the account it is transferred from or to
    ''' (TxnBranch, TxnProduct, TxnACNo) or the settlement (Option) with its GL head (GLHead, else the settlement's). The
    ''' lines go to DEP_tInstLdgrDetl, one per row and head. Posting moves the money: each head with ToAcct 'Y' is credited
    ''' (closures: debited) to its deposit account (DEP_tAcctLdgr, DEP_tAcctBaln), the other side to the transfer account
    ''' or the GL, all in one voucher with its day-book entry. A group of a menu that needs no checker is posted as it is
    ''' stored, otherwise when it is approved. Replies: (0) "-1", (1) the group number, (2) the voucher number ("0" while
    ''' not posted), (4) the messages the XML carried; or (0) "0" with (1) the messages.
    ''' </summary>
    Public Class clsInstLdgrPosting
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objVch As New clsDAL_VoucherEntry
        Private ReadOnly objUnAuth As New TTUnAuthorized
        Private Const GrpWhere As String = DAL_DepInstLdgr.GrpWhere

        Public Property ScrXmlCaption As String

        Public Function FnInsertInstLdgrEntry(ByVal strKey As String, ByVal strXML As String, ByVal strModule As String, ByVal strSubModule As String, ByVal AllowOverride As Boolean, ByVal intMode As Integer) As String()
            Return FnStore(strKey, strXML, False)
        End Function

        ''' <summary>Replaces the lines of a waiting group with the grid's.</summary>
        Public Function FnUpdateInstLdgrEntry(ByVal strKey As String, ByVal strXML As String, ByVal strModule As String, ByVal strSubModule As String, ByVal AllowOverride As Boolean, ByVal intMode As Integer) As String()
            Return FnStore(strKey, strXML, True)
        End Function

        ''' <summary>Posts a waiting group (the header's InsGrpID of the operating branch and business date), stamped approved by the user.</summary>
        Public Function FnApproveInstLdgrEntry(ByVal strKey As String, ByVal strXML As String, ByVal strModule As String, ByVal strSubModule As String, ByVal AllowOverride As Boolean, ByVal intMode As Integer) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr)
            Dim Args() As Object = FnGrpArgs(coln, ds)
            Select Case FnState(strKey, Args)
                Case "" : Return FnFail(strErr, coln, "V017")
                Case "Y" : Return FnFail(strErr, coln, "P007")
            End Select
            Dim lngVch As Long = FnPost(strKey, Args, objGen.FnRtnEntColValue(coln, "evUsrId"), objGen.FnRtnEntColValue(coln, "evDateTime"))
            Return New String() {"-1", Args(2), lngVch, "", strErr}
        End Function

        ''' <summary>
        ''' Removes a waiting group's lines: "-1"; strAll "Y" removes the group itself and its queue row too. "0" with (1) the
        ''' message code when there is no such group (V017) or it is posted (V838).
        ''' </summary>
        Public Function FnDeleteInstLdgrEntry(ByVal strKey As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal intInsGrpID As Integer, ByVal strModule As String, ByVal strAll As String) As String()
            Dim Args() As Object = {strOprBrID, StrManip.FnIsoDate(strBusnDt), intInsGrpID}
            Select Case FnState(strKey, Args)
                Case "" : Return New String() {"0", "V017", ""}
                Case "Y" : Return New String() {"0", "V838", ""}
            End Select
            objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tInstLdgrDetl WHERE " & GrpWhere, Args)
            If strAll = "Y" Then
                objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tInstLdgrHdr WHERE " & GrpWhere, Args)
                objUnAuth.FnDeleteUnAuthTXN(strKey, "<NewDataSet><HeaderDetail><BrID>" & strOprBrID & "</BrID><InsGrpID>" & intInsGrpID & "</InsGrpID><BusnDt>" & Args(1) & "</BusnDt></HeaderDetail></NewDataSet>")
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Writes the group's header and lines from the screen XML; posts them when the menu needs no checker.</summary>
        Private Function FnStore(ByVal strKey As String, ByVal strXML As String, ByVal blnUpdate As Boolean) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr)
            Dim hdr As DataRow = ds.Tables("DEP_tInstLdgrHdr").Rows(0)
            Dim Args() As Object = FnGrpArgs(coln, ds)
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId"), strDt As String = objGen.FnRtnEntColValue(coln, "evDateTime")
            Dim strOprID As String = BL_ProductEntity.FnCell(hdr, "OprID")
            Dim strState As String = If(CLng(Args(2)) = 0, "", FnState(strKey, Args))
            If strState = "Y" Then Return FnFail(strErr, coln, "V838")
            If blnUpdate AndAlso strState = "" Then Return FnFail(strErr, coln, "V017")
            If CLng(Args(2)) = 0 Then Args(2) = CLng(If(objTxn.FnExecScalar(strKey, "SELECT MAX(InsGrpID) FROM DEP_tInstLdgrHdr WHERE OprBrID=@p0 AND BusnDt=@p1", Args), 0)) + 1
            Dim blnDirect As Boolean = objUnAuth.FnChkApprv(strKey, objGen.FnRtnEntColValue(coln, "evMnuId"))(0) = "0"
            Dim Stamps() As Object = {"OprBrID", Args(0), "BusnDt", Args(1), "InsGrpID", Args(2), "Approve", "N", "Reject", "N", "SendToEdit", If(blnDirect, "N", "Y"), "LstModBy", strUsr, "LstModDt", strDt}
            If strState = "" Then
                objTxn.FnInsertRow(strKey, "DEP_tInstLdgrHdr", hdr, Stamps.Concat({"CrtdBy", strUsr, "CrtdDt", strDt}).ToArray())
            Else
                objTxn.FnUpdateRow(strKey, "DEP_tInstLdgrHdr", hdr, {"OprBrID", "BusnDt", "InsGrpID"}, Stamps)
                objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tInstLdgrDetl WHERE " & GrpWhere, Args)
            End If
            Dim dsGrid As DataSet = objManip.FnXMLToDS(BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "BOXML"), "")
            Dim dtOpt As DataTable = objTxn.FnExecQuery(strKey, "SELECT GLHeadName, OptnTypeID FROM SAM_tOprtnOptn WHERE OprtnID=@p0 ORDER BY rowid", strOprID).Tables(0)
            Dim intSl As Integer = 0, intLines As Integer = 0
            For Each r As DataRow In If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select())
                Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(r, c)
                If Cell("GrdRecStatus") = "D" Then Continue For
                intSl += 1
                For Each opt As DataRow In dtOpt.Rows
                    If Val(Cell(opt("GLHeadName"))) = 0 Then Continue For
                    objTxn.FnInsertRow(strKey, "DEP_tInstLdgrDetl", r, Stamps.Concat({"InsGrpSlNo", intSl, "OprID", strOprID, "CyID", If(Cell("CyID") <> "", Cell("CyID"), BL_ProductEntity.FnCell(hdr, "CyID")),
                        "GLHeadName", opt("GLHeadName"), "OptnTypeID", opt("OptnTypeID"), "TxnAmt", Val(Cell(opt("GLHeadName"))), "SetGLHeadID", Cell("Option"), "TxnBrID", Cell("TxnBranch"), "TxnPrdID", Cell("TxnProduct"),
                        "TxnAcctNo", Cell("TxnACNo"), "InstrNo", Cell("TxnChqNo"), "ChequeType", Cell("CBOChequeType"), "MICRNo", Cell("TXTMICRNO"), "DrawnBnk", Cell("TxnDraweeBnk"), "DrawnBr", Cell("TxnDraweeBrn"),
                        "InFavourOf", Cell("TxnInFavour"), "InstrDt", Cell("TxnChqDt"), "GLHeadIdCD", Cell("GLType"), "BRDID", Cell("BRSID"), "DDCID", BL_ProductEntity.FnCell(hdr, "DDCID"), "CrtdBy", strUsr, "CrtdDt", strDt}).ToArray())
                    intLines += 1
                Next
            Next
            If intLines = 0 Then Return FnFail(strErr, coln, "V833", "TxnAmount")
            Dim lngVch As Long = If(blnDirect, FnPost(strKey, Args, "AUTO", strDt), 0)
            Return New String() {"-1", Args(2), lngVch, "", strErr}
        End Function

        ''' <summary>
        ''' Posts the group's lines: each head to its GL (the product's when the head names none) and, with ToAcct 'Y', to its
        ''' deposit account; the other side to the transfer account or the GL of the line's settlement; one voucher. Marks
        ''' the group posted and returns the voucher number.
        ''' </summary>
        Private Function FnPost(ByVal strKey As String, ByVal Args() As Object, ByVal strUsr As String, ByVal strDt As String) As Long
            Dim strRef As String = String.Join("|", Args)
            Dim hdr As DataRow = objTxn.FnExecQuery(strKey, "SELECT h.OprID, COALESCE(o.OprtnType,'') AS OprtnType, COALESCE(o.OprtnName,h.OprID) AS OprtnName FROM DEP_tInstLdgrHdr h LEFT JOIN SAM_tOprtnMst o ON o.OprtnID=h.OprID WHERE " & GrpWhere, Args).Tables(0).Rows(0)
            Dim strDrCr As String = If(Array.IndexOf(DAL_DepInstLdgr.Closures, UCase(hdr("OprtnType"))) >= 0, "D", "C")
            Dim strOther As String = If(strDrCr = "C", "D", "C")
            Dim strNarr As String = hdr("OprtnName") & " group " & Args(2)
            Dim dtVch As DataTable = objVch.FnNewLines()
            For Each l As DataRow In objTxn.FnExecQuery(strKey, "SELECT d.BrID, d.PrdID, d.AcctID, d.GLHeadName, d.TxnAmt, COALESCE(d.ValueDt,'') AS ValueDt, COALESCE(d.TxnBrID,'') AS TxnBrID, COALESCE(d.TxnPrdID,'') AS TxnPrdID, " &
                    "COALESCE(d.TxnAcctNo,'') AS TxnAcctNo, COALESCE(o.ToAcct,'N') AS ToAcct, COALESCE(NULLIF(o.GLHeadID,''), p.PrdGLHeadID, '') AS HeadGL, COALESCE(NULLIF(d.GLHead,''), s.GLHeadID, '') AS SetGL, COALESCE(tp.PrdGLHeadID,'') AS TrfGL " &
                    "FROM DEP_tInstLdgrDetl d LEFT JOIN SAM_tOprtnOptn o ON o.OprtnID=d.OprID AND o.GLHeadName=d.GLHeadName LEFT JOIN SAM_tProductMst p ON p.PrdID=d.PrdID LEFT JOIN SAM_tSetlmntMst s ON s.SetlmntID=d.SetGLHeadID " &
                    "LEFT JOIN SAM_tProductMst tp ON tp.PrdID=d.TxnPrdID WHERE d.OprBrID=@p0 AND d.BusnDt=@p1 AND d.InsGrpID=@p2 ORDER BY d.InsGrpSlNo, d.PK_ID", Args).Tables(0).Rows
                Dim dblAmt As Double = CDbl(l("TxnAmt"))
                Dim blnToAcct As Boolean = l("ToAcct") = "Y"
                dtVch.Rows.Add(l("HeadGL"), strDrCr, dblAmt, If(blnToAcct, l("BrID"), ""), If(blnToAcct, l("PrdID"), ""), If(blnToAcct, l("AcctID"), ""))
                If blnToAcct Then FnPostAcct(strKey, l("BrID"), l("PrdID"), l("AcctID"), Args(1), l("ValueDt"), l("GLHeadName"), strDrCr, dblAmt, strNarr, strRef, strUsr, strDt)
                If l("TxnAcctNo") <> "" Then
                    dtVch.Rows.Add(l("TrfGL"), strOther, dblAmt, l("TxnBrID"), l("TxnPrdID"), l("TxnAcctNo"))
                    FnPostAcct(strKey, l("TxnBrID"), l("TxnPrdID"), l("TxnAcctNo"), Args(1), l("ValueDt"), "TRF", strOther, dblAmt, strNarr, strRef, strUsr, strDt)
                Else
                    dtVch.Rows.Add(l("SetGL"), strOther, dblAmt, "", "", "")
                End If
            Next
            Dim lngVch As Long = objVch.FnPostVoucher(strKey, Args(0), Args(1), "TR", strNarr, "INSTLDGR", strRef, strUsr, strDt, dtVch)
            For Each strTable As String In {"DEP_tInstLdgrHdr", "DEP_tInstLdgrDetl"}
                objTxn.FnExecNonQuery(strKey, "UPDATE " & strTable & " SET Approve='Y', Reject='N', SendToEdit='N', LstApprvdBy=@p3, LstApprvdDt=@p4 WHERE " & GrpWhere, Args.Concat({strUsr, strDt}).ToArray())
            Next
            objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tInstLdgrHdr SET VchNo=@p3 WHERE " & GrpWhere, Args.Concat({lngVch}).ToArray())
            Return lngVch
        End Function

        ''' <summary>One posting to a deposit account: its ledger row and its balance.</summary>
        Private Sub FnPostAcct(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strTxnDt As String, ByVal strValueDt As String, ByVal strTxnType As String,
                               ByVal strDrCr As String, ByVal dblAmt As Double, ByVal strNarr As String, ByVal strRef As String, ByVal strUsr As String, ByVal strDt As String)
            objTxn.FnInsertRow(strKey, "DEP_tAcctLdgr", Nothing, "BrID", strBrID, "PrdID", strPrdID, "AcctID", strAcctID, "TxnDt", strTxnDt, "ValueDt", If(strValueDt = "", strTxnDt, StrManip.FnIsoDate(strValueDt)), "TxnType", strTxnType,
                               "DrCr", strDrCr, "Amount", dblAmt, "Narration", strNarr, "RefType", "INSTLDGR", "RefID", strRef, "CrtdBy", strUsr, "CrtdDt", strDt)
            objTxn.FnExecNonQuery(strKey, "INSERT OR IGNORE INTO DEP_tAcctBaln (BrID, PrdID, AcctID) VALUES (@p0, @p1, @p2)", strBrID, strPrdID, strAcctID)
            objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tAcctBaln SET ClrBaln=COALESCE(ClrBaln,0)+@p3, LstTxnDt=@p4 WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID, If(strDrCr = "C", dblAmt, -dblAmt), strTxnDt)
        End Sub

        ''' <summary>The group's key: operating branch (evBrId), business date (evBusnsDt, as yyyy-MM-dd) and the header's InsGrpID.</summary>
        Private Function FnGrpArgs(ByVal coln() As Collection, ByVal ds As DataSet) As Object()
            Return New Object() {objGen.FnRtnEntColValue(coln, "evBrId"), StrManip.FnIsoDate(objGen.FnRtnEntColValue(coln, "evBusnsDt")), CLng(Val(BL_ProductEntity.FnCell(ds.Tables("DEP_tInstLdgrHdr").Rows(0), "InsGrpID")))}
        End Function

        ''' <summary>The group's Approve flag; "" when there is no such group.</summary>
        Private Function FnState(ByVal strKey As String, ByVal Args() As Object) As String
            Return Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT COALESCE(Approve,'N') FROM DEP_tInstLdgrHdr WHERE " & GrpWhere, Args))
        End Function

        ''' <summary>A failure reply: "0" with the messages and the code's text (its "|" the caption of a header field).</summary>
        Private Function FnFail(ByVal strErr As String, ByVal coln() As Collection, ByVal strCode As String, Optional ByVal strField As String = "InsGrpID") As String()
            Dim strText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tInstLdgrHdr", strField), objManip.FNReadResource(strCode, objGen.FnRtnEntColValue(coln, "evUsrBrwLang"), "MSG"))
            Return New String() {"0", objXml.FuncAppendMessage(strErr, strCode, "ERROR", strText, ""), "", "", ""}
        End Function
    End Class
End Namespace

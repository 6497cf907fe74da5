Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Cancelled deposit receipts and certificates (DEP_tInstrCancDetl, key BrID, InvType, ReceiptNo):
    ''' the receipt's account (PrdID, AcctID, from TBLCONTROL), the cheque that replaces it
    ''' (CancelChkNo, the screen's TBLCONTROL.ChqNo), Reason and Remarks. A cancellation that was turned
    ''' down (Reject 'Y') makes way for a new one. Each authorised change of an authorised
    ''' cancellation keeps what it replaced in DEP_tInstrCancDetl_H under one LnkID. Checks and reads
    ''' answer "-1" (found) or "0".
    ''' </summary>
    Public Class DAL_CertCancel
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private Const KeyWhere As String = "BrID=@p0 AND InvType=@p1 AND ReceiptNo=@p2"
        Private ReadOnly KeyCols() As String = {"BrID", "InvType", "ReceiptNo"}
        Private Const Columns As String = "BrID, InvType, ReceiptNo, PrdID, AcctID, CancelChkNo, Reason, Remarks"

        Public Property ScrXmlSchema As String

        ''' <summary>"-1" when the receipt of the product already has a cancellation that was not turned down, else "0".</summary>
        Public Function FnChkcanchk(ByVal strKey As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strReceiptNo As String, ByVal strChqNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT ReceiptNo FROM DEP_tInstrCancDetl WHERE BrID=@p0 AND PrdID=@p1 AND ReceiptNo=@p2 AND COALESCE(Reject,'N')<>'Y'", strBrID, strPrdID, strReceiptNo))
        End Function

        ''' <summary>"-1" when the receipt was printed for the account (of the product TBLCONTROL.PrdID of the XML, when it names one), else "0".</summary>
        Public Function FnChkrcpvald(ByVal strKey As String, ByVal strXML As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strReceiptNo As String, ByVal strChqNo As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim strPrdID As String = If(ds.Tables.Contains("TBLCONTROL"), BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "PrdID"), "")
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT RcptNo FROM DEP_tRcptDetl WHERE BrID=@p0 AND AcctID=@p1 AND RcptNo=@p2 AND (@p3='' OR PrdID=@p3)", strBrID, strAcctID, strReceiptNo, strPrdID))
        End Function

        ''' <summary>
        ''' Stores a new cancellation from the screen XML: authorised at once (strApprove "Y") or waiting
        ''' for a checker. "-1" with (1) the messages the XML carried and (2) the Approve flag.
        ''' </summary>
        Public Function FnsDEPINSCertCancel(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strXML As String, ByVal strApprove As String, ByVal AllowOverride As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnKeys(strXML, coln, ds, strErr)
            Dim blnAppr As Boolean = UCase(strApprove) = "Y"
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId"), strDt As String = objGen.FnRtnEntColValue(coln, "evDateTime")
            objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tInstrCancDetl WHERE " & KeyWhere & " AND Reject='Y'", Keys)
            objTxn.FnInsertRow(strKey, "DEP_tInstrCancDetl", ds.Tables("DEP_tInstrCancDetl").Rows(0), "PrdID", strPrdID, "AcctID", strAcctID, "CancelChkNo", FnChqNo(ds),
                               "Approve", If(blnAppr, "Y", "N"), "Reject", "N", "SendToEdit", If(blnAppr, "N", "Y"), "CrtdBy", strUsr, "CrtdDt", strDt, "LstApprvdBy", If(blnAppr, "Auto", ""), "LstApprvdDt", If(blnAppr, strDt, ""))
            Return New String() {"-1", strErr, If(blnAppr, "Y", "N")}
        End Function

        ''' <summary>A change may be made while the receipt still belongs to the account the stored cancellation names: "-1"; else "0" with (1) the message V407.</summary>
        Public Function FuncupdateCancel(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strReceiptNo As String, ByVal strChqNo As String) As String()
            If objTxn.FnExecScalar(strKey, "SELECT 1 FROM DEP_tInstrCancDetl c JOIN DEP_tRcptDetl r ON r.BrID=c.BrID AND r.PrdID=c.PrdID AND r.AcctID=c.AcctID AND r.RcptNo=c.ReceiptNo WHERE c.BrID=@p0 AND c.ReceiptNo=@p1", strBrID, strReceiptNo) IsNot Nothing Then Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V407", "VALIDATION", objManip.FNReadResource("V407")), ""}
        End Function

        ''' <summary>
        ''' Updates a stored cancellation from the screen XML. strStatus "R": a checker turned the change
        ''' down (a cancellation never authorised stays rejected); "Y": a change now waits for a checker
        ''' (SendToEdit); "y" (a direct change) or "N" (one a checker authorised): the values are applied,
        ''' authorised, the authorised state they replace kept in the history first. "-1" with (1) the
        ''' messages the XML carried; "0" when it is not stored.
        ''' </summary>
        Public Function FuncupdCertCancel(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String, ByVal strStatus As String, ByVal strIsAppr As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnKeys(strXML, coln, ds, strErr)
            Dim strWas As String = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT COALESCE(Approve,'N') FROM DEP_tInstrCancDetl WHERE " & KeyWhere, Keys))
            If strWas = "" Then Return New String() {"0", strErr, ""}
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId"), strDt As String = objGen.FnRtnEntColValue(coln, "evDateTime")
            Select Case strStatus
                Case "R"
                    objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tInstrCancDetl SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & KeyWhere, Keys)
                Case "Y"
                    objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tInstrCancDetl SET SendToEdit='Y', LstModBy=@p3, LstModDt=@p4 WHERE " & KeyWhere, Keys.Concat({strUsr, strDt}).ToArray())
                Case Else
                    If strWas = "Y" Then objTxn.FnCopyToHist(strKey, "DEP_tInstrCancDetl", New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", ""), KeyWhere, Keys)
                    Dim Pairs As New List(Of Object) From {"Approve", "Y", "Reject", "N", "SendToEdit", "N"}
                    If ds.Tables.Contains("TBLCONTROL") Then Pairs.AddRange({"CancelChkNo", FnChqNo(ds)})
                    If strStatus = "y" Then Pairs.AddRange({"LstModBy", strUsr, "LstModDt", strDt})
                    objTxn.FnUpdateRow(strKey, "DEP_tInstrCancDetl", ds.Tables("DEP_tInstrCancDetl").Rows(0), KeyCols, Pairs.ToArray())
            End Select
            Return New String() {"-1", strErr, ""}
        End Function

        ''' <summary>"-1" with (1) the cancellation (BrID, InvType, ReceiptNo, PrdID, AcctID, CancelChkNo, Reason, Remarks) unless it was turned down; "0" when there is none.</summary>
        Public Function FnSelCertCancel(ByVal strKey As String, ByVal strBrID As String, ByVal strInvType As String, ByVal strReceiptNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tInstrCancDetl", "SELECT " & Columns & " FROM DEP_tInstrCancDetl WHERE " & KeyWhere & " AND COALESCE(Reject,'N')<>'Y'", strBrID, strInvType, strReceiptNo))
        End Function

        ''' <summary>"-1" with (1) the cancellation's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strInvType As String, ByVal strReceiptNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM DEP_tInstrCancDetl WHERE " & KeyWhere, strBrID, strInvType, strReceiptNo))
        End Function

        ''' <summary>"-1" with (1) a cancellation as the history entry strPKID kept it; "0" when there is no such entry.</summary>
        Public Function FuncSelCerCancel_H(ByVal strKey As String, ByVal strPKID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT " & Columns & " FROM DEP_tInstrCancDetl_H WHERE HDU_PK_ID=@p0", strPKID))
        End Function

        ''' <summary>
        ''' Deletes a cancellation never authorised, with what it has pending in the queue. "-1"; "0" with
        ''' (1) V099 when it is authorised, V573 when it is not stored.
        ''' </summary>
        Public Function FnDelCertCancel(ByVal strKey As String, ByVal strBrID As String, ByVal strInvType As String, ByVal strReceiptNo As String, ByVal strScrMnVal As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strMnuID As String) As String()
            Dim Keys() As Object = {strBrID, strInvType, strReceiptNo}
            Dim strWas As String = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT COALESCE(Approve,'N') FROM DEP_tInstrCancDetl WHERE " & KeyWhere, Keys))
            If strWas <> "N" Then Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, If(strWas = "", "V573", "V099"), "VALIDATION", objManip.FNReadResource(If(strWas = "", "V573", "V099"))), ""}
            objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tInstrCancDetl WHERE " & KeyWhere, Keys)
            Call New TTUnAuthorized().FnDelUnAuthRecs(strKey, strMnuID, strScrMnVal, "")
            Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
        End Function

        ''' <summary>Splits the screen XML; the cancellation's key (BrID, InvType, ReceiptNo).</summary>
        Private Function FnKeys(ByVal strXML As String, ByRef coln() As Collection, ByRef ds As DataSet, ByRef strErr As String) As Object()
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("DEP_tInstrCancDetl").Rows(0)
            Return KeyCols.Select(Function(c) CObj(BL_ProductEntity.FnCell(dr, c))).ToArray()
        End Function

        Private Shared Function FnChqNo(ByVal ds As DataSet) As String
            Return If(ds.Tables.Contains("TBLCONTROL"), BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "ChqNo"), "")
        End Function
    End Class
End Namespace

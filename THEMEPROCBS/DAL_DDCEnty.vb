Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Daily deposit collectors (DEP_tDDCEntity, key BrID, DDCNo): a customer of the branch registered
    ''' under the branch's DDC number, with the history of its authorised states. Writes take the
    ''' screen XML (table DEP_tDDCEntity with the stamps the screen put on it).
    ''' </summary>
    Public Class DAL_DDCEnty
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private Const Columns As String = "BrID, DDCNo, CusID, DDCLName"
        Private Const KeyWhere As String = "BrID=@p0 AND DDCNo=@p1"
        Private Const Live As String = " AND COALESCE(Deleted,'N')<>'Y'"

        Public Property ScrXmlSchema As String

        ''' <summary>"0" when the customer is a collector of the branch already (one not deleted nor rejected); else "-1".</summary>
        Public Function FnChkCusID(ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String) As String
            Return If(CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM DEP_tDDCEntity WHERE BrID=@p0 AND CusID=@p1 AND COALESCE(Reject,'N')<>'Y'" & Live, strBrID, strCusID)) > 0, "0", "-1")
        End Function

        ''' <summary>"-1" when the customer is a customer of the branch; "1" when not.</summary>
        Public Function FnchkCustomer(ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strPrdID As String) As String()
            Return New String() {If(FnSelFrmCustmr(strKey, strBrID, strCusID)(0) = "-1", "-1", "1"), "", ""}
        End Function

        ''' <summary>"-1" with (1) the customer's name (DDCLName); "0" when the branch has no such customer.</summary>
        Public Function FnSelFrmCustmr(ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(MemLName,'') AS DDCLName FROM CUS_tCusMst WHERE BrID=@p0 AND CusID=@p1", strBrID, strCusID))
        End Function

        ''' <summary>
        ''' Stores a new collector with the stamps its row carries. "-1" with (1) the messages the XML
        ''' carried and P001, or P006 when it waits for a checker (APPROVE not "Y"), and (2) its number;
        ''' "0" when the number is stored already.
        ''' </summary>
        Public Function FnsDEPInsDDCEnty(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
            If FnFetchRecStatus(strKey, dr("BrID"), dr("DDCNo"))(0) = "-1" Then Return New String() {"0", strErr, ""}
            objTxn.FnInsertRow(strKey, "DEP_tDDCEntity", dr)
            Return New String() {"-1", DDCCommon.FnReply(coln, New DataSet, strErr, If(BL_ProductEntity.FnCell(dr, "APPROVE") = "Y", "P001", "P006")), dr("DDCNo")}
        End Function

        ''' <summary>
        ''' Changes a stored collector as evOprtnTag says: "A" applies the row (stamped by the checker),
        ''' "MC" applies it when the menu needs no checker and else only marks a change as pending, "R"
        ''' ends a rejected change (a never authorised collector stays rejected), and any other tag (a
        ''' delete) marks the collector deleted and drops what it has pending. An applied change or a
        ''' delete keeps the authorised state it replaces in the history. "-1" with (1) the screen XML
        ''' and its messages (P001 or P006 for MC, P002 for a delete); "0" with V017 when the collector
        ''' is not stored.
        ''' </summary>
        Public Function FnsDEPUpdDDCEnty(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
            Dim Keys() As Object = {dr("BrID"), dr("DDCNo")}
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId"), strDt As String = objGen.FnRtnEntColValue(coln, "evDateTime")
            Dim strMnu As String = objGen.FnRtnEntColValue(coln, "evMnuId")
            If FnFetchRecStatus(strKey, Keys(0), Keys(1))(0) <> "-1" Then Return New String() {"0", DDCCommon.FnReply(coln, ds, strErr, "V017"), ""}
            Dim strCode As String = ""
            Select Case objGen.FnRtnEntColValue(coln, "evOprtnTag")
                Case "R"
                    objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDDCEntity SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & KeyWhere, Keys)
                Case "MC"
                    If New TTUnAuthorized().FnChkApprv(strKey, strMnu)(0) = "-1" Then
                        objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDDCEntity SET SendToEdit='Y', LstModBy=@p2, LstModDt=@p3 WHERE " & KeyWhere, Keys(0), Keys(1), strUsr, strDt)
                        strCode = "P006"
                    Else
                        FnApply(strKey, dr, Keys, "Auto", strDt)
                        strCode = "P001"
                    End If
                Case "A"
                    FnApply(strKey, dr, Keys, strUsr, strDt)
                Case Else
                    DDCCommon.FnToHist(strKey, "DEP_tDDCEntity", KeyWhere & " AND Approve='Y'", Keys)
                    objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDDCEntity SET Deleted='Y', SendToEdit='N', LstModBy=@p2, LstModDt=@p3 WHERE " & KeyWhere, Keys(0), Keys(1), strUsr, strDt)
                    Call New TTUnAuthorized().FnDelUnAuthRecs(strKey, strMnu, Keys(0) & "|" & Keys(1), "")
                    strCode = "P002"
            End Select
            Return New String() {"-1", DDCCommon.FnReply(coln, ds, strErr, strCode), ""}
        End Function

        ''' <summary>The row's values become the authorised collector, the authorised state they replace kept in the history.</summary>
        Private Sub FnApply(ByVal strKey As String, ByVal dr As DataRow, ByVal Keys() As Object, ByVal strBy As String, ByVal strDt As String)
            DDCCommon.FnToHist(strKey, "DEP_tDDCEntity", KeyWhere & " AND Approve='Y'", Keys)
            Dim Stamps As New List(Of Object) From {"Approve", "Y", "Reject", "N", "SendToEdit", "N"}
            If BL_ProductEntity.FnCell(dr, "LSTAPPRVDBY") = "" Then Stamps.AddRange({"LstApprvdBy", strBy, "LstApprvdDt", strDt})
            objTxn.FnUpdateRow(strKey, "DEP_tDDCEntity", dr, {"BrID", "DDCNo"}, Stamps.ToArray())
        End Sub

        ''' <summary>
        ''' "-1" with (1) the collector (DEP_tDDCEntity: BrID, DDCNo, CusID, DDCLName); strOprtn "H" reads
        ''' the history entry intPKID instead. "0" when there is no such collector or entry.
        ''' </summary>
        Public Function FnsDEPSelDDCEnty(ByVal strKey As String, ByVal strOprtn As String, ByVal strDDCNo As String, ByVal strBrID As String, ByVal intPKID As Integer) As String()
            If strOprtn = "H" Then Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tDDCEntity", "SELECT " & Columns & " FROM DEP_tDDCEntity_H WHERE HDU_PK_ID=@p0", intPKID))
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tDDCEntity", "SELECT " & Columns & " FROM DEP_tDDCEntity WHERE " & KeyWhere & Live, strBrID, strDDCNo))
        End Function

        ''' <summary>"-1" with (1) the collector's SendToEdit, LstModBy and LstModDt; "0" when it is not stored (or deleted).</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCNo As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM DEP_tDDCEntity WHERE " & KeyWhere & Live, strBrID, strDDCNo))
        End Function
    End Class
End Namespace

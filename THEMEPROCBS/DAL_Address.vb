Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>
    ''' Addresses (SAM_tAddDetl) of whatever a PURPOSE names: customers (Cus), nominees (NOM),
    ''' accounts (DepCus, ID BrID|PrdID|AcctID), authorised signatories ... PURPOSE is matched without
    ''' regard to case. One PURPOSE, ID and SUBID holds a set of rows (one per AddTypeID), written as a
    ''' whole; the history (SAM_tAddDetl_H) keeps each authorised set a later authorised one replaced,
    ''' LnkID numbering the versions of the PURPOSE and ID.
    ''' </summary>
    Partial Public Class DAL_Address
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip
        Private Const AddColumns As String = "PURPOSE, ID, AddTypeID, Addr1, Addr2, Addr3, City, State, PinCode, Country, Phone, EMail, 'U' AS STATUS"
        Private Const AddWhere As String = "PURPOSE=@p0 COLLATE NOCASE AND ID=@p1 AND (COALESCE(@p2,'')='' OR SUBID=@p2)"

        ''' <summary>"-1" with (1) the addresses (PURPOSE, ID, the address columns, STATUS "U") of strID; "0" when it has none. An empty SUBID reads every one.</summary>
        Public Function FuncFetchAddDetail(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT " & AddColumns & " FROM SAM_tAddDetl WHERE " & AddWhere & " ORDER BY rowid", strPurpose, strID, strSubID))
        End Function

        ''' <summary>As FuncFetchAddDetail, the addresses of one SUBID.</summary>
        Public Function FuncViewAddDetail(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Return FuncFetchAddDetail(strKey, strID, strPurpose, strSubID)
        End Function

        ''' <summary>As FuncFetchAddDetail, the addresses strID had before its latest authorised change; "0" when it had none.</summary>
        Public Function FuncFetchAddDetail_H(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT " & AddColumns & " FROM SAM_tAddDetl_H WHERE " & AddWhere & " AND LnkID=(SELECT MAX(LnkID) FROM SAM_tAddDetl_H WHERE " & AddWhere & ") ORDER BY HDU_PK_ID", strPurpose, strID, strSubID))
        End Function

        ''' <summary>
        ''' Writes address rows (attribute or element XML, each with PURPOSE, ID, SUBID and the stamps
        ''' it carries) set by set. A set is stored as authorised, the authorised set it replaces kept in
        ''' the history first, when its rows are stamped APPROVE "Y" (a create that needs no checker), on
        ''' an approval (strApprove "Y", strMode "A"), and on a change of signatories (strApprove "Y", no
        ''' strMode; PURPOSE AUTH) while all the person's links are authorised, none waiting for a checker.
        ''' Otherwise a set replaces one never authorised, and of an authorised set only SendToEdit
        ''' becomes "Y" (the change waits in the queue). "-1"; "0" when a row names no PURPOSE or ID.
        ''' </summary>
        Public Function FuncSetToDB(ByVal strKey As String, ByVal strXML As String, ByVal strApprove As String, ByVal strMode As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            If ds.Tables.Count = 0 Then Return New String() {"-1", "", ""}
            Dim Rows() As DataRow = ds.Tables(0).Select()
            If Rows.Any(Function(r) BL_ProductEntity.FnCell(r, "PURPOSE") = "" OrElse BL_ProductEntity.FnCell(r, "ID") = "") Then Return New String() {"0", "", ""}
            For Each grp In Rows.GroupBy(Function(r) Tuple.Create(UCase(BL_ProductEntity.FnCell(r, "PURPOSE")), BL_ProductEntity.FnCell(r, "ID"), BL_ProductEntity.FnCell(r, "SUBID")))
                Dim Keys() As Object = {grp.First()("PURPOSE"), grp.Key.Item2, grp.Key.Item3}
                ' Rows read back with no SUBID (as FuncFetchAddDetail gives them) rewrite the set stored for the PURPOSE and ID.
                If Keys(2) = "" Then Keys(2) = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT MIN(COALESCE(SUBID,'')) FROM SAM_tAddDetl WHERE PURPOSE=@p0 COLLATE NOCASE AND ID=@p1", Keys.Take(2).ToArray()))
                Dim strWhere As String = "PURPOSE=@p0 COLLATE NOCASE AND ID=@p1 AND COALESCE(SUBID,'')=@p2"
                Dim blnAppr As Boolean = grp.All(Function(r) UCase(BL_ProductEntity.FnCell(r, "APPROVE")) = "Y") OrElse (UCase(strApprove) = "Y" AndAlso (UCase(strMode) = "A" OrElse
                    Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT MIN(COALESCE(Approve,'N')='Y' AND COALESCE(SendToEdit,'N')<>'Y') FROM DEP_tAcctAuthLnk WHERE @p0='AUTH' COLLATE NOCASE AND AuthID=@p1", Keys)) = "1"))
                Dim blnStored As Boolean = CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM SAM_tAddDetl WHERE " & strWhere & " AND Approve='Y'", Keys)) > 0
                If blnStored AndAlso Not blnAppr Then
                    objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tAddDetl SET SendToEdit='Y' WHERE " & strWhere, Keys)
                    Continue For
                End If
                If blnStored Then
                    Dim objLnk As Object = objTxn.FnExecScalar(strKey, "SELECT COALESCE(MAX(LnkID),0)+1 FROM SAM_tAddDetl_H WHERE PURPOSE=@p0 COLLATE NOCASE AND ID=@p1", Keys)
                    objTxn.FnCopyToHist(strKey, "SAM_tAddDetl", Convert.ToString(objLnk), strWhere & " AND Approve='Y'", Keys)
                End If
                objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tAddDetl WHERE " & strWhere, Keys)
                For Each dr As DataRow In grp
                    If blnAppr Then
                        objTxn.FnInsertRow(strKey, "SAM_tAddDetl", dr, "SUBID", Keys(2), "Approve", "Y", "Reject", "N", "SendToEdit", "N")
                    Else
                        objTxn.FnInsertRow(strKey, "SAM_tAddDetl", dr, "SUBID", Keys(2), "SendToEdit", "Y")
                    End If
                Next
            Next
            Return New String() {"-1", "", ""}
        End Function
    End Class
End Namespace

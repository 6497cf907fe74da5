Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBSFRW.FRW.TTUnAuthorized
    ''' <summary>
    ''' The maker-checker queue (FRW_tUnAuth): one pending change per menu and record key
    ''' (ScrMnVal), holding the whole screen XML and the branch it came from. A menu needs a
    ''' checker when FRW_tMenuMst says IsApprReq = 'Y'. Every member works in the caller's
    ''' connection and transaction, found by its key.
    ''' </summary>
    Partial Public Class TTUnAuthorized
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip

        ''' <summary>Nothing to prepare: the queue works through the caller's connection.</summary>
        Public Sub FuncInitComp()
        End Sub

        ''' <summary>(0) "0" when the menu needs no checker, "-1" when it does.</summary>
        Public Function FnChkApprv(ByVal strKey As String, ByVal strMnuID As String) As String()
            Dim obj As Object = objTxn.FnExecScalar(strKey, "SELECT IsApprReq FROM FRW_tMenuMst WHERE MnuID=@p0", strMnuID)
            Return FnRet(If(UCase(Convert.ToString(obj)) = "Y", "-1", "0"), "")
        End Function

        ''' <summary>
        ''' "0" when nothing is pending for the record; "6" when a change is pending from another
        ''' branch; else "-1" with (1) a table whose first cell is the queued screen XML.
        ''' </summary>
        Public Function FnFetchFrmUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String) As String()
            Dim ds As DataSet = FnPending(strKey, strMnuID, strScrMnVal)
            If ds.Tables(0).Rows.Count = 0 Then Return FnRet("0", "")
            If ds.Tables(0).Rows(0)("OprBrID") <> If(strOprBrID, "") Then Return FnRet("6", "")
            Return FnRet("-1", objManip.FnDSToXML(ds))
        End Function

        ''' <summary>The queue row HDU_PK_ID names: "-1" with (1) as in FnFetchFrmUnAuth, or "0".</summary>
        Public Function FnGETUnAuth(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT ScrXML, HDU_PK_ID, MnuID, ScrMnVal, OprBrID FROM FRW_tUnAuth WHERE HDU_PK_ID=@p0", strPKID)
            Return FnRet(If(ds.Tables(0).Rows.Count = 0, "0", "-1"), objManip.FnDSToXML(ds))
        End Function

        ''' <summary>Queues a change; "-1" with (1) the new HDU_PK_ID.</summary>
        Public Function FnInsertUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strUsrID As String, ByVal strDateTime As String, ByVal strXML As String) As String()
            Dim lngID As Long = objTxn.FnInsertRow(strKey, "FRW_tUnAuth", Nothing, "MnuID", strMnuID, "ScrMnVal", strScrMnVal, "OprBrID", strOprBrID, "DispFld", strDispFld, "ScrXML", strXML, "CrtdBy", strUsrID, "CrtdDt", strDateTime)
            Return FnRet("-1", lngID)
        End Function

        ''' <summary>Replaces the queued screen XML of a pending change, or queues the change when none is pending. "-1".</summary>
        Public Function FnUpdateUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDateTime As String) As String()
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "UPDATE FRW_tUnAuth SET ScrXML=@p0, DispFld=@p1, LstModBy=@p2, LstModDt=@p3 WHERE MnuID=@p4 AND ScrMnVal=@p5", strXML, strDispFld, strUsrID, strDateTime, strMnuID, strScrMnVal)
            If n = 0 Then Return FnInsertUnAuth(strKey, strMnuID, strScrMnVal, strOprBrID, strDispFld, strUsrID, strDateTime, strXML)
            Return FnRet("-1", "")
        End Function

        ''' <summary>
        ''' A checker takes a pending change. "1" with (1) one row: the queued screen XML, then the
        ''' approval stamps LSTAPPRVDBY and LSTAPPRVDDT; "2" when the checker made the change;
        ''' "4" when nothing is pending. The row stays queued until FnDeleteUnAuth.
        ''' </summary>
        Public Function FnApprove(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String, ByVal strUsrID As String, ByVal strDateTime As String) As String()
            Dim ds As DataSet = FnPending(strKey, strMnuID, strScrMnVal)
            If ds.Tables(0).Rows.Count = 0 Then Return FnRet("4", "")
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            If UCase(If(dr("LstModBy") <> "", dr("LstModBy"), dr("CrtdBy"))) = UCase(strUsrID) Then Return FnRet("2", "")
            Dim dsOut As New DataSet
            Dim dt As DataTable = dsOut.Tables.Add("Table")
            dt.Columns.Add("ScrXML")
            dt.Columns.Add("LSTAPPRVDBY")
            dt.Columns.Add("LSTAPPRVDDT")
            dt.Rows.Add(dr("ScrXML"), strUsrID, strDateTime)
            Return FnRet("1", objManip.FnDSToXML(dsOut))
        End Function

        ''' <summary>A checker turns a pending change down: it leaves the queue. "0" when none is pending.</summary>
        Public Function FnReject(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String) As String()
            Return FnDeleteUnAuth(strKey, strMnuID, strScrMnVal, strOprBrID)
        End Function

        Public Function FnDeleteUnAuth(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String) As String()
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "DELETE FROM FRW_tUnAuth WHERE MnuID=@p0 AND ScrMnVal=@p1", strMnuID, strScrMnVal)
            Return FnRet(If(n > 0, "-1", "0"), "")
        End Function

        ''' <summary>Removes whatever is pending for the record; "-1" also when nothing was.</summary>
        Public Function FnDelUnAuthRecs(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strLang As String) As String()
            FnDeleteUnAuth(strKey, strMnuID, strScrMnVal, "")
            Return FnRet("-1", "")
        End Function

        Private Function FnPending(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String) As DataSet
            Return objTxn.FnExecQuery(strKey, "SELECT ScrXML, HDU_PK_ID, COALESCE(OprBrID,'') AS OprBrID, CrtdBy, COALESCE(LstModBy,'') AS LstModBy FROM FRW_tUnAuth WHERE MnuID=@p0 AND ScrMnVal=@p1", strMnuID, strScrMnVal)
        End Function

        Friend Shared Function FnRet(ByVal strStatus As String, ByVal strValue As String) As String()
            Return New String() {strStatus, strValue, ""}
        End Function
    End Class
End Namespace

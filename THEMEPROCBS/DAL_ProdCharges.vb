Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace THEMEPROCBS.DAL_DEPOSITS
    ''' <summary>
    ''' Charges of a deposit product: one header per product, currency and charge (SAM_tPrdChrgHdr,
    ''' numbered PrdChrgID) and its slab rows (SAM_tPrdChrgDETL), with their history (_H tables, one
    ''' LnkID per change). Writes take the screen XML; the slab rows travel in
    ''' TBLCONTROL.ChargeDetails_GrdXml. Reads succeed with "1"; writes and checks with "-1".
    ''' </summary>
    Public Class DAL_ProdCharges
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objSeq As New DAComCon_SeqCreator
        Private Const KeyWhere As String = "PrdID=@p0 AND CyID=@p1 AND ChrgID=@p2"
        Private Const HdrColumns As String = "PrdID, CyID, ChrgID, PrdChrgID, DurSlabType, AmtSlabType, PercSlabType, Allowoverride"
        Private Const DetlColumns As String = "PKID, PrdChrgID, DurSlab, AmtSlab, PerSlab, ChrgAmt, '' AS GrdRecStatus"

        ''' <summary>"1" with (1) two tables, the header and its slab rows; "0" when the charge set is not stored.</summary>
        Public Function FngetPrdChrgDetl(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strChrgID As String) As String()
            Return FnHdrDetl(strKey, "SELECT " & HdrColumns & " FROM SAM_tPrdChrgHdr WHERE " & KeyWhere,
                             "SELECT " & DetlColumns & " FROM SAM_tPrdChrgDETL WHERE PrdChrgID=(SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE " & KeyWhere & ") ORDER BY PKID", strPrdID, strCyID, strChrgID)
        End Function

        ''' <summary>As FngetPrdChrgDetl, the charge set as the history entry HDU_PK_ID kept it.</summary>
        Public Function FngetPrdChrgDetl_H(ByVal strKey As String, ByVal strPKID As String) As String()
            Return FnHdrDetl(strKey, "SELECT " & HdrColumns & " FROM SAM_tPrdChrgHdr_H WHERE HDU_PK_ID=@p0",
                             "SELECT " & DetlColumns & " FROM SAM_tPrdChrgDETL_H WHERE LnkID=(SELECT LnkID FROM SAM_tPrdChrgHdr_H WHERE HDU_PK_ID=@p0) ORDER BY PKID", strPKID)
        End Function

        ''' <summary>"1" with (1) the PK_ID of each slab row of the charge set, in the order they were written; "0" when it has none.</summary>
        Public Function FngetPrdChrgPKID(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strChrgID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT d.PKID AS PK_ID FROM SAM_tPrdChrgDETL d JOIN SAM_tPrdChrgHdr h ON h.PrdChrgID=d.PrdChrgID WHERE h.PrdID=@p0 AND h.CyID=@p1 AND h.ChrgID=@p2 ORDER BY d.PKID", strPrdID, strCyID, strChrgID), "1")
        End Function

        ''' <summary>"1" with (1) the charge set's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strChrgID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM SAM_tPrdChrgHdr WHERE " & KeyWhere, strPrdID, strCyID, strChrgID), "1")
        End Function

        ''' <summary>"-1" with (1) two tables, the product's Prddesc and the charge's ChargeName; "0" when either is not stored.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strPrdID As String, ByVal strChrgID As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tProductMst", "SELECT PrdDesc AS Prddesc FROM SAM_tProductMst WHERE PrdID=@p0", strPrdID)
            objTxn.FnFillTable(strKey, ds, "SAM_tChargeMst", "SELECT ChargeName FROM SAM_tChargeMst WHERE ChrgID=@p0", strChrgID)
            Return New String() {If(ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(1).Rows.Count > 0, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>
        ''' Writes a new charge set, header and slab rows; strApprove "Y" stores it approved, "N" as a
        ''' change awaiting a checker. For a charge set already stored only its SendToEdit becomes "Y"
        ''' (a change waits), its stored values kept. "-1".
        ''' </summary>
        Public Function FnInsert(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strApprove As String, ByVal strMode As String, ByVal strLang As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim dr As DataRow = ds.Tables("SAM_tPrdChrgHdr").Rows(0)
            Dim Keys() As Object = {dr("PrdID"), dr("CyID"), dr("ChrgID")}
            If objTxn.FnExecQuery(strKey, "SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE " & KeyWhere, Keys).Tables(0).Rows.Count > 0 Then
                objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tPrdChrgHdr SET SendToEdit='Y' WHERE " & KeyWhere, Keys)
            Else
                Dim blnAppr As Boolean = UCase(strApprove) = "Y"
                objTxn.FnInsertRow(strKey, "SAM_tPrdChrgHdr", dr, "Approve", If(blnAppr, "Y", "N"), "SendToEdit", If(blnAppr, "N", "Y"))
                FnInsSlabs(strKey, ds, dr("PrdChrgID"))
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' strMode "R" ends a rejected change: only the record status changes. Any other mode applies
        ''' the posted header and slab rows as approved, the approved ones kept in the history first.
        ''' "-1"; "0" when the charge set is not stored.
        ''' </summary>
        Public Function FnUpdate(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strMode As String, ByVal strIsAppr As String, ByVal strLang As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim dr As DataRow = ds.Tables("SAM_tPrdChrgHdr").Rows(0)
            Dim Keys() As Object = {dr("PrdID"), dr("CyID"), dr("ChrgID")}
            If strMode = "R" Then
                Dim n As Integer = objTxn.FnExecNonQuery(strKey, "UPDATE SAM_tPrdChrgHdr SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & KeyWhere, Keys)
                Return New String() {If(n > 0, "-1", "0"), "", ""}
            End If
            Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT PrdChrgID, COALESCE(Approve,'') AS Approve FROM SAM_tPrdChrgHdr WHERE " & KeyWhere, Keys).Tables(0)
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            Dim strID As String = dt.Rows(0)("PrdChrgID")
            If dt.Rows(0)("Approve") = "Y" Then
                Dim strLnk As String = objManip.FnXMLToDS(objSeq.SetNextValue(strKey, "", "HISLNK", "", ""), "").Tables(0).Rows(0)("Value")
                objTxn.FnCopyToHist(strKey, "SAM_tPrdChrgHdr", strLnk, KeyWhere, Keys)
                objTxn.FnCopyToHist(strKey, "SAM_tPrdChrgDETL", strLnk, "PrdChrgID=@p0", strID)
            End If
            For Each strCol As String In {"CrtdBy", "CrtdDt"}
                If dr.Table.Columns.Contains(strCol) Then dr.Table.Columns.Remove(strCol)
            Next
            objTxn.FnUpdateRow(strKey, "SAM_tPrdChrgHdr", dr, New String() {"PrdID", "CyID", "ChrgID"}, "PrdChrgID", strID, "Approve", "Y", "Reject", "N", "SendToEdit", "N")
            objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tPrdChrgDETL WHERE PrdChrgID=@p0", strID)
            FnInsSlabs(strKey, ds, strID)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Removes a charge set and its slab rows: "-1"; "0" with the message V017 when it is not stored.</summary>
        Public Function FnDelProdChrg(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strChrgID As String, ByVal strLang As String) As String()
            Dim objID As Object = objTxn.FnExecScalar(strKey, "SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE " & KeyWhere, strPrdID, strCyID, strChrgID)
            If objID Is Nothing Then Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V017", "VALIDATION", objManip.FNReadResource("V017", strLang, "MSG")), ""}
            objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tPrdChrgDETL WHERE PrdChrgID=@p0", objID)
            objTxn.FnExecNonQuery(strKey, "DELETE FROM SAM_tPrdChrgHdr WHERE " & KeyWhere, strPrdID, strCyID, strChrgID)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" when the charge set was never authorised (pending, rejected, or not stored); "0" when it is in force.</summary>
        Public Function FnPrdChrgAppChk(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strChrgID As String) As String
            Return If(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT Approve FROM SAM_tPrdChrgHdr WHERE " & KeyWhere, strPrdID, strCyID, strChrgID)) = "Y", "0", "-1")
        End Function

        ''' <summary>"-1" when the charge set was created today (the machine's date); "0" otherwise.</summary>
        Public Function FnPrdChrgseditChk(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strChrgID As String) As String
            Return If(objTxn.FnExecScalar(strKey, "SELECT 1 FROM SAM_tPrdChrgHdr WHERE " & KeyWhere & " AND date(CrtdDt)=date('now','localtime')", strPrdID, strCyID, strChrgID) Is Nothing, "0", "-1")
        End Function

        ''' <summary>Writes the slab rows of the screen's grid (any table of the grid XML) under the charge set strID.</summary>
        Private Sub FnInsSlabs(ByVal strKey As String, ByVal ds As DataSet, ByVal strID As String)
            For Each dt As DataTable In objManip.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml"), "").Tables
                For Each dr As DataRow In dt.Rows
                    objTxn.FnInsertRow(strKey, "SAM_tPrdChrgDETL", dr, "PrdChrgID", strID)
                Next
            Next
        End Sub

        Private Function FnHdrDetl(ByVal strKey As String, ByVal strHdrSql As String, ByVal strDetlSql As String, ByVal ParamArray Values() As Object) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tPrdChrgHdr", strHdrSql, Values)
            objTxn.FnFillTable(strKey, ds, "SAM_tPrdChrgDETL", strDetlSql, Values)
            Return FnRet(ds, "1")
        End Function

        ''' <summary>strFound with (1) the XML of ds when its first table has rows; else "0".</summary>
        Private Function FnRet(ByVal ds As DataSet, ByVal strFound As String) As String()
            Return New String() {If(ds.Tables(0).Rows.Count > 0, strFound, "0"), objManip.FnDSToXML(ds), ""}
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS
    ''' <summary>
    ''' The deposit product master (SAM_tProductMst) and its parameters (SAM_tPrdParams), with
    ''' their history (_H tables, one LnkID per change). Writes take the screen XML.
    ''' </summary>
    Public Class DAL_ProductEntity
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objSeq As New DAComCon_SeqCreator
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private Const MstColumns As String = "PrdID, InterPrdId, PrdDesc, PrdShortDesc, PrdTopLvl, PrdGrpID, PrdGLHeadID, CyID, IsReqMinIntDue, MinIntDueDay, IsReqMonthBaln, MonthBalnDays"
        Private Const ParamColumns As String = "PrdID, IsMinBaln, MinBalnAmt, IsDecimalReq, IsMaturityReq, IsDDCReq, IsODAllowed, PerdAllowOverride, LnPeriodMns, LnPeriodDays"

        Public Property ScrXmlSchema As String

        ''' <summary>The next number of the sequence, proposed without taking it.</summary>
        Public Function FnGenID(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Return objManip.FnXMLToDS(objSeq.GetNextValue(strKey, strPurpose, strBrID), "").Tables(0).Rows(0)("Value")
        End Function

        ''' <summary>Takes strID from the sequence; the number actually taken when strID was taken meanwhile.</summary>
        Public Function FnSetID(ByVal strKey As String, ByVal strID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Return objManip.FnXMLToDS(objSeq.SetNextValue(strKey, strID, strPurpose, "", strBrID), "").Tables(0).Rows(0)("Value")
        End Function

        ''' <summary>
        ''' Inserts a new product and its parameters; strApprove "Y" stores them approved, "N" as a
        ''' change awaiting a checker. "-1" with (1) the messages the XML carried.
        ''' </summary>
        Public Function FuncInsProductMst(ByVal strKey As String, ByVal strXML As String, ByVal strApprove As String, ByVal AllowOverride As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim strUsr As String = objGen.FnRtnEntColValue(coln, "evUsrId")
            Dim strDt As String = objGen.FnRtnEntColValue(coln, "evDateTime")
            Dim blnAppr As Boolean = UCase(strApprove) = "Y"
            Dim Stamps() As Object = {"Approve", If(blnAppr, "Y", "N"), "Reject", "N", "SendToEdit", If(blnAppr, "N", "Y"), "CrtdBy", strUsr, "CrtdDt", strDt,
                                      "LstModBy", strUsr, "LstModDt", strDt, "LstApprvdBy", If(blnAppr, "AUTO", ""), "LstApprvdDt", If(blnAppr, strDt, "")}
            Dim strPrdID As String = ds.Tables("SAM_tProductMst").Rows(0)("PrdID")
            objTxn.FnInsertRow(strKey, "SAM_tProductMst", ds.Tables("SAM_tProductMst").Rows(0), Stamps)
            objTxn.FnInsertRow(strKey, "SAM_tPrdParams", ds.Tables("SAM_tPrdParams").Rows(0), FnWith(Stamps, "PrdID", strPrdID))
            Return New String() {"-1", strErr, ""}
        End Function

        ''' <summary>
        ''' Updates a product. strIsAppr "Y" (any case) applies the posted values as approved, the
        ''' stored ones kept in the history first; otherwise only the record status changes:
        ''' strStatus "R" ends a rejected change, any other value becomes SendToEdit (a change
        ''' pending, "Y", or none, "N"). "-1" with (1) the messages the XML carried; "0" when the
        ''' product is not stored.
        ''' </summary>
        Public Function FuncupdProductMst(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String, ByVal strStatus As String, ByVal strIsAppr As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim strPrdID As String = ds.Tables("SAM_tProductMst").Rows(0)("PrdID")
            Dim n As Integer
            If UCase(strIsAppr) = "Y" Then
                Dim strLnk As String = FnSetID(strKey, "", "HISLNK", "")
                objTxn.FnCopyToHist(strKey, "SAM_tProductMst", strLnk, "PrdID=@p0 AND Approve='Y'", strPrdID)
                objTxn.FnCopyToHist(strKey, "SAM_tPrdParams", strLnk, "PrdID=@p0 AND Approve='Y'", strPrdID)
                Dim Status() As Object = {"Approve", "Y", "Reject", "N", "SendToEdit", "N"}
                n = objTxn.FnUpdateRow(strKey, "SAM_tProductMst", ds.Tables("SAM_tProductMst").Rows(0), New String() {"PrdID"}, Status)
                objTxn.FnUpdateRow(strKey, "SAM_tPrdParams", ds.Tables("SAM_tPrdParams").Rows(0), New String() {"PrdID"}, FnWith(Status, "PrdID", strPrdID))
            Else
                For Each strTable As String In {"SAM_tPrdParams", "SAM_tProductMst"}
                    If strStatus = "R" Then
                        n = objTxn.FnExecNonQuery(strKey, "UPDATE " & strTable & " SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE PrdID=@p0", strPrdID)
                    Else
                        n = objTxn.FnExecNonQuery(strKey, "UPDATE " & strTable & " SET SendToEdit=@p0, LstModBy=@p1, LstModDt=@p2 WHERE PrdID=@p3", strStatus, objGen.FnRtnEntColValue(coln, "evUsrId"), objGen.FnRtnEntColValue(coln, "evDateTime"), strPrdID)
                    End If
                Next
            End If
            Return New String() {If(n > 0, "-1", "0"), strErr, ""}
        End Function

        ''' <summary>"-1" with (1) the product (SAM_tProductMst, SAM_tPrdParams); "0" when it is not stored.</summary>
        Public Function FuncSelProductMst(ByVal strKey As String, ByVal colKeys As Collection) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tProductMst", "SELECT " & MstColumns & " FROM SAM_tProductMst WHERE PrdID=@p0", colKeys(1))
            objTxn.FnFillTable(strKey, ds, "SAM_tPrdParams", "SELECT " & ParamColumns & " FROM SAM_tPrdParams WHERE PrdID=@p0", colKeys(1))
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>The product as the history entry HDU_PK_ID (colKeys(1)) kept it, with the parameters of the same change.</summary>
        Public Function FuncGetHisProductMst(ByVal strKey As String, ByVal colKeys As Collection) As DataSet
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tProductMst", "SELECT " & MstColumns & " FROM SAM_tProductMst_H WHERE HDU_PK_ID=@p0", colKeys(1))
            Return objTxn.FnFillTable(strKey, ds, "SAM_tPrdParams", "SELECT " & ParamColumns & " FROM SAM_tPrdParams_H WHERE LnkID=(SELECT LnkID FROM SAM_tProductMst_H WHERE HDU_PK_ID=@p0)", colKeys(1))
        End Function

        ''' <summary>"-1" with (1) the LnkID of a product history entry; "0" when there is no such entry.</summary>
        Public Function FuncGetLnkID(ByVal strKey As String, ByVal strPKID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT LnkID FROM SAM_tProductMst_H WHERE HDU_PK_ID=@p0", strPKID))
        End Function

        ''' <summary>"-1" with (1) the PrdDesc of a product; "0" when it is not stored.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID=@p0", strPrdID))
        End Function

        ''' <summary>"-1" with (1) the product's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM SAM_tProductMst WHERE PrdID=@p0", strPrdID))
        End Function

        Private Function FnRet(ByVal ds As DataSet) As String()
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        Private Shared Function FnWith(ByVal NameValues() As Object, ByVal ParamArray More() As Object) As Object()
            Return NameValues.Concat(More).ToArray()
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>
    ''' Interest parameters. Level "P" is a product's (SAM_tPrdIntParam, one row per product);
    ''' each parameter has an AllowOverride flag, kept as 'True'/'False'. The parameters travel
    ''' as element-form XML whose first table's first row holds them.
    ''' </summary>
    Partial Public Class clsintparam
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip
        Private Const PrdColumns As String = "PrdID, IntRateType, IntCalcType, IntCmpFreq, IntCmpFreqType, IntCrFreq, IntCrFreqType, PreClsDedCalcType, IntRepayFreq, IntRepayFreqType, IntRepayType, IntCapFreq, IntCapFreqType, IntAccrFreq, IntAccrFreqType, IntDueFreq, IntDueFreqType, " &
            "IRTAllowOverride, ICTAllowOverride, ICmpFAllowOverride, ICmpFTAllowOverride, ICFAllowOverride, ICFTAllowOverride, PDCTAllowOverride, IRFAllowOverride, IRFTAllowOverride, IRepTAllowOverride, ICapFAllowOverride, ICapFTAllowOverride, IAFAllowOverride, IAFTAllowOverride, IDFAllowOverride, IDFTAllowOverride"

        ''' <summary>"-1" with (1) the product's parameters (no audit columns); "0" when it has none.</summary>
        Public Function FnGetPrdIntParam(ByVal strKey As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strIntType As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tPrdIntParam", "SELECT " & PrdColumns & " FROM SAM_tPrdIntParam WHERE PrdID=@p0", strPrdID)
            Return FnRet(ds)
        End Function

        ''' <summary>Stores a product's parameters; strApprove "Y" stores them as approved. "-1".</summary>
        Public Function FnInsPrdIntParam(ByVal strKey As String, ByVal strLevel As String, ByVal strPrdID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strApprove As String) As String()
            objTxn.FnInsertRow(strKey, "SAM_tPrdIntParam", FnParamRow(strXML), "PrdID", strPrdID)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' Applies a product's changed parameters (strMode "M" a direct change, "A" an approved
        ''' one), first keeping the stored ones in the history under the product's latest LnkID.
        ''' </summary>
        Public Function FnUpdPrdIntParam(ByVal strKey As String, ByVal strLevel As String, ByVal strPrdID As String, ByVal strXML As String, ByVal strBrID As String, ByVal strMode As String, ByVal strIsAppr As String) As String()
            Dim dr As DataRow = FnParamRow(strXML)
            Dim objLnk As Object = objTxn.FnExecScalar(strKey, "SELECT MAX(LnkID) FROM SAM_tProductMst_H WHERE PrdID=@p0", strPrdID)
            objTxn.FnCopyToHist(strKey, "SAM_tPrdIntParam", Convert.ToString(objLnk), "PrdID=@p0 AND Approve='Y'", strPrdID)
            If objTxn.FnUpdateRow(strKey, "SAM_tPrdIntParam", dr, New String() {"PrdID"}, "PrdID", strPrdID, "SendToEdit", "N", "Approve", "Y") = 0 Then
                objTxn.FnInsertRow(strKey, "SAM_tPrdIntParam", dr, "PrdID", strPrdID, "SendToEdit", "N", "Approve", "Y")
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" with (1) the product's parameters as the history entry strLnkID kept them; "0" when it kept none.</summary>
        Public Function FnGetHisIntParam(ByVal strKey As String, ByVal strLevel As String, ByVal strPrdID As String, ByVal strLnkID As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tPrdIntParam", "SELECT " & PrdColumns & " FROM SAM_tPrdIntParam_H WHERE PrdID=@p0 AND LnkID=@p1", strPrdID, strLnkID)
            Return FnRet(ds)
        End Function

        ''' <summary>The first row of the parameter XML, with every AllowOverride flag as 'True' or 'False' (absent: 'False').</summary>
        Private Function FnParamRow(ByVal strXML As String) As DataRow
            Dim dr As DataRow = objManip.FnXMLToDS(strXML, "").Tables(0).Rows(0)
            For Each strFlag As String In PrdColumns.Split(","c).Select(Function(c) c.Trim()).Where(Function(c) c.EndsWith("AllowOverride"))
                If Not dr.Table.Columns.Contains(strFlag) Then dr.Table.Columns.Add(strFlag)
                dr(strFlag) = If(Array.IndexOf(New String() {"TRUE", "1", "Y", "ON"}, UCase(Trim(Convert.ToString(dr(strFlag))))) >= 0, "True", "False")
            Next
            Return dr
        End Function

        Private Function FnRet(ByVal ds As DataSet) As String()
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function
    End Class
End Namespace

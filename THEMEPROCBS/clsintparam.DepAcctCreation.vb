Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>
    ''' Account level: an account's interest parameters (DEP_tAcctIntParam, history DEP_tAcctIntParam_H
    ''' by the LnkID of the account's change) and its rate of interest. A rate is the slab rate of the
    ''' product's credit rate table in force on a date (SAM_tPrdIRHdr/SAM_tPrdIRDetl: the slab whose
    ''' amounts and durations hold the deposit, a duration counted as months x 30 + days), plus the
    ''' special rate of the account's PrdSplRateID (SAM_tPrdSPLRates), plus the deviation IntDevPerc
    ''' (taken off when IntDev is "-" or "D", none when IntDev is empty or "N"): NETROI, % a year.
    ''' DEP_tAcctRateDetl keeps the rate an account was given from each effective date.
    ''' </summary>
    Partial Public Class clsintparam
        Private Const ActWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2"
        Private Const ActColumns As String = "IntRateType, IntCalcType, IntCmpFreq, IntCmpFreqType, IntCrFreq, IntCrFreqType, PreClsDedCalcType, IntRepayFreq, IntRepayFreqType, IntRepayType, IntCapFreq, IntCapFreqType, IntAccrFreq, IntAccrFreqType, IntDueFreq, IntDueFreqType"
        Private Const RoiColumns As String = "IRID, EffDate, IntRate, SplRate, IntDevPerc, NETROI"

        ''' <summary>"-1" with (1) the account's interest parameters (no audit columns), with no AcctID those a new account of the product starts with; "0" when it has none.</summary>
        Public Function FnGetActIntParam(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If strAcctID = "" Then Return FnRet(objTxn.FnExecQuery(strKey, "SELECT " & ActColumns & " FROM SAM_tPrdIntParam WHERE PrdID=@p0", strPrdID))
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT " & ActColumns & " FROM DEP_tAcctIntParam WHERE " & ActWhere, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) the parameters as the account's history entry strLnkID kept them; "0" when it kept none.</summary>
        Public Function FnGetHisAcctIntParam(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strLnkID As String, ByVal strAcctID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT " & ActColumns & " FROM DEP_tAcctIntParam_H WHERE " & ActWhere & " AND LnkID=@p3", strBrID, strPrdID, strAcctID, strLnkID))
        End Function

        ''' <summary>Stores a new account's parameters with the stamps the XML carries. "-1".</summary>
        Public Function FnInsActIntParam(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strXML As String, ByVal strPrdXML As String, ByVal strAcctID As String, ByVal strApprove As String) As String()
            Return FnSaveActParam(strKey, FnActParamRow(strXML, strPrdXML), {"BrID", strBrID, "PrdID", strPrdID, "AcctID", strAcctID})
        End Function

        ''' <summary>
        ''' Applies an account's changed parameters as authorised (strIsAppr "Y"), the authorised ones
        ''' they replace kept in the history first under the LnkID of the account's change: one taken
        ''' just before (strMode "M", the account was changed first) or about to be taken ("A", while
        ''' the change is pending). "-1".
        ''' </summary>
        Public Function FnUpdActIntParam(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strXML As String, ByVal strPrdXML As String, ByVal strAcctID As String, ByVal strMode As String, ByVal strIsAppr As String) As String()
            Dim Keys() As Object = {strBrID, strPrdID, strAcctID}
            Dim blnAppr As Boolean = UCase(strIsAppr) = "Y"
            If blnAppr AndAlso (strMode <> "A" OrElse Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT SendToEdit FROM DEP_tDepAcctMst WHERE " & ActWhere, Keys)) = "Y") Then
                Dim lngLnk As Long = CLng(New DAL_ProductEntity().FnGenID(strKey, "HISLNK", "")) - If(strMode = "A", 0, 1)
                objTxn.FnCopyToHist(strKey, "DEP_tAcctIntParam", lngLnk, ActWhere & " AND Approve='Y'", Keys)
            End If
            Return FnSaveActParam(strKey, FnActParamRow(strXML, strPrdXML), {"BrID", strBrID, "PrdID", strPrdID, "AcctID", strAcctID}.Concat(If(blnAppr, New String() {"Approve", "Y", "Reject", "N", "SendToEdit", "N"}, New String() {})).ToArray())
        End Function

        ''' <summary>"-1" with (1) the rate of interest (NETROI, its parts and GROSSROI) for a deposit of the product on a date; "0" when no slab holds it.</summary>
        Public Function FnGetROI(ByVal strKey As String, ByVal strPrdID As String, ByVal strDate As String, ByVal strLevel As String, ByVal strMonths As String, ByVal strDays As String, ByVal strAmount As String, ByVal strIntDev As String, ByVal strIntDevPerc As String, ByVal strSplRateID As String) As String()
            Return FnRet(FnROI(strKey, FnRateTable(strKey, strPrdID, "", "CRDT", strDate), strPrdID, strDate, strMonths, strDays, strAmount, strIntDev, strIntDevPerc, strSplRateID))
        End Function

        ''' <summary>"-1" with (1) the rate the account was given (as FnGetROI) in force on the date; "0" when it has none.</summary>
        Public Function FnGetAcctROI(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT " & RoiColumns & " FROM DEP_tAcctRateDetl WHERE " & ActWhere & " AND EffDate<=@p3 ORDER BY EffDate DESC LIMIT 1", strBrID, strPrdID, strAcctID, strDate))
        End Function

        ''' <summary>"1" with (1) the product's authorised rate table of the type and currency in force on the date: tables IRHDR (the header) and IRDET (its slabs); "0" when there is none.</summary>
        Public Function FnFetchIntDetl(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strDate As String) As String()
            Dim ds As DataSet = FnRateTable(strKey, strPrdID, strCyID, strIRType, strDate)
            Return New String() {If(ds.Tables("IRHDR").Rows.Count > 0, "1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>
        ''' Stores the rate an account is given from strDate: from the rate table of the XML (IRHDR,
        ''' IRDET as FnFetchIntDetl gives them) the slab holding its amount and period, with its special
        ''' rate and deviation, authorised by strApprBy. "-1" (nothing is stored when no slab holds it).
        ''' </summary>
        Public Function FnINSRateDetl(ByVal strKey As String, ByVal strXML As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCyID As String, ByVal strIntDev As String, ByVal strIntDevPerc As String,
                                      ByVal strSplRateID As String, ByVal strIntRateType As String, ByVal strDate As String, ByVal strLevel As String, ByVal strMonths As String, ByVal strDays As String, ByVal strAmount As String,
                                      ByVal strApprDt As String, ByVal strApprBy As String) As String()
            Dim ds As DataSet = FnROI(strKey, objManip.FnXMLToDS(strXML, ""), strPrdID, strDate, strMonths, strDays, strAmount, strIntDev, strIntDevPerc, strSplRateID)
            If ds.Tables(0).Rows.Count > 0 Then
                objTxn.FnExecNonQuery(strKey, "DELETE FROM DEP_tAcctRateDetl WHERE " & ActWhere & " AND EffDate=@p3", strBrID, strPrdID, strAcctID, strDate)
                objTxn.FnInsertRow(strKey, "DEP_tAcctRateDetl", ds.Tables(0).Rows(0), "BrID", strBrID, "PrdID", strPrdID, "AcctID", strAcctID, "CyID", strCyID, "EffDate", strDate, "IntRateType", strIntRateType,
                                   "PrdSplRateID", strSplRateID, "IntDev", strIntDev, "Approve", "Y", "Reject", "N", "SendToEdit", "N", "LstApprvdBy", strApprBy, "LstApprvdDt", strApprDt)
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>The first row of the parameter XML, each value the product does not let an account override (its flag "False") the product's.</summary>
        Private Function FnActParamRow(ByVal strXML As String, ByVal strPrdXML As String) As DataRow
            Dim dr As DataRow = objManip.FnXMLToDS(strXML, "").Tables(0).Rows(0)
            Dim dsPrd As DataSet = objManip.FnXMLToDS(strPrdXML, "")
            If dsPrd.Tables.Count = 0 OrElse dsPrd.Tables(0).Rows.Count = 0 Then Return dr
            Dim Cols() As String = PrdColumns.Split(","c).Select(Function(c) c.Trim()).ToArray()
            For i As Integer = 1 To 16
                If BL_ProductEntity.FnCell(dsPrd.Tables(0).Rows(0), Cols(i + 16)) <> "False" Then Continue For
                If Not dr.Table.Columns.Contains(Cols(i)) Then dr.Table.Columns.Add(Cols(i))
                dr(Cols(i)) = dsPrd.Tables(0).Rows(0)(Cols(i))
            Next
            Return dr
        End Function

        Private Function FnSaveActParam(ByVal strKey As String, ByVal dr As DataRow, ByVal NameValues() As Object) As String()
            If objTxn.FnUpdateRow(strKey, "DEP_tAcctIntParam", dr, {"BrID", "PrdID", "AcctID"}, NameValues) = 0 Then objTxn.FnInsertRow(strKey, "DEP_tAcctIntParam", dr, NameValues)
            Return New String() {"-1", "", ""}
        End Function

        Private Function FnRateTable(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strDate As String) As DataSet
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "IRHDR", "SELECT PrdID, CyID, IRType, EffDate, IRID, DurSlabType, AmtSlabType, PerSlabType, IsRevActLvl FROM SAM_tPrdIRHdr WHERE PrdID=@p0 AND IRType=@p1 AND Approve='Y' AND EffDate<=@p2 AND (COALESCE(@p3,'')='' OR CyID=@p3) ORDER BY EffDate DESC LIMIT 1", strPrdID, strIRType, strDate, strCyID)
            Dim strIRID As String = If(ds.Tables(0).Rows.Count > 0, Convert.ToString(ds.Tables(0).Rows(0)("IRID")), "")
            Return objTxn.FnFillTable(strKey, ds, "IRDET", "SELECT IRID, AmtFrom, AmtTo, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate FROM SAM_tPrdIRDetl WHERE IRID=@p0 ORDER BY PK_ID", strIRID)
        End Function

        ''' <summary>The rate (one row of RoiColumns, then GROSSROI: the rate before the deviation) of the slab of dsRate (IRHDR, IRDET) holding the amount and period; no row when none does.</summary>
        Private Function FnROI(ByVal strKey As String, ByVal dsRate As DataSet, ByVal strPrdID As String, ByVal strDate As String, ByVal strMonths As String, ByVal strDays As String, ByVal strAmount As String, ByVal strIntDev As String, ByVal strIntDevPerc As String, ByVal strSplRateID As String) As DataSet
            Dim ds As New DataSet
            Dim dt As DataTable = ds.Tables.Add("Table")
            For Each strCol As String In (RoiColumns & ", GROSSROI").Split(","c)
                dt.Columns.Add(strCol.Trim())
            Next
            If Not dsRate.Tables.Contains("IRHDR") OrElse dsRate.Tables("IRHDR").Rows.Count = 0 OrElse Not dsRate.Tables.Contains("IRDET") Then Return ds
            Dim Dur As Func(Of DataRow, String, String) = Function(r, s) If(Convert.ToString(r("Dur" & s & "Mns")) & Convert.ToString(r("Dur" & s & "Days")) = "", "", CStr(Val(Convert.ToString(r("Dur" & s & "Mns"))) * 30 + Val(Convert.ToString(r("Dur" & s & "Days")))))
            Dim Within As Func(Of Object, Object, Double, Boolean) = Function(lo, hi, v) (Convert.ToString(lo) = "" OrElse Val(Convert.ToString(lo)) <= v) AndAlso (Convert.ToString(hi) = "" OrElse v <= Val(Convert.ToString(hi)))
            Dim dblDur As Double = Val(strMonths) * 30 + Val(strDays)
            Dim slab As DataRow = dsRate.Tables("IRDET").Select().FirstOrDefault(Function(r) Within(r("AmtFrom"), r("AmtTo"), Val(strAmount)) AndAlso Within(Dur(r, "From"), Dur(r, "To"), dblDur))
            If slab Is Nothing Then Return ds
            Dim dblSpl As Double = Val(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT SplRate FROM SAM_tPrdSPLRates WHERE PrdID=@p0 AND SplRateID=@p1 AND Approve='Y' AND EffDate<=@p2 ORDER BY EffDate DESC LIMIT 1", strPrdID, If(strSplRateID, ""), strDate)))
            Dim dblDev As Double = If(Array.IndexOf(New String() {"", "N"}, UCase(Trim(strIntDev))) >= 0, 0, Val(strIntDevPerc) * If(Array.IndexOf(New String() {"-", "D"}, UCase(Trim(strIntDev))) >= 0, -1, 1))
            Dim dblRate As Double = Val(Convert.ToString(slab("IntRate")))
            dt.Rows.Add(slab("IRID"), dsRate.Tables("IRHDR").Rows(0)("EffDate"), dblRate, dblSpl, dblDev, Math.Round(dblRate + dblSpl + dblDev, 2), Math.Round(dblRate + dblSpl, 2))
            Return ds
        End Function
    End Class
End Namespace

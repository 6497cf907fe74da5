Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>Interest routines of deposit accounts.</summary>
    Partial Public Class clsIRC_IntRoutine
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip

        ''' <summary>
        ''' The interest a deposit earns by maturity. strXML holds the account (table ACCTINST: PrdID,
        ''' DepAmt, PerdMnth, PerdDays, DepEffDt or DepDt, IntDev, IntDevPerc, PrdSplRateID) and its
        ''' interest parameters (INTPARAMS.NewDataSet: IntCalcType, IntCmpFreq). The rate is the
        ''' product's on the deposit date (clsintparam.FnGetROI). A fixed deposit (any group but RD) of
        ''' DepAmt earns for PerdMnth/12 + PerdDays/365 years; a recurring one (product group RD) pays
        ''' DepAmt each month for PerdMnth months, instalment k earning for its k months to maturity.
        ''' Interest is simple, or compound (IntCalcType "CMP") IntCmpFreq (MLY, QLY, HLY, YLY or a
        ''' number of months; otherwise yearly). Tables(0): INTEREST and ROI, rounded to 2 places; or
        ''' in its first cell the message code why it cannot be reckoned (V740 no amount or period,
        ''' V741 no rate).
        ''' </summary>
        Public Function FnCalcMatAmt(ByVal strKey As String, ByVal strXML As String, ByVal strMatDt As String, ByVal strCalcDt As String, ByVal strValueDt As String, ByVal strUsrID As String, ByVal strMode As String) As DataSet
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim acct As DataRow = ds.Tables("ACCTINST").Rows(0)
            Dim Cell As Func(Of String, String) = Function(c) BL_ProductEntity.FnCell(acct, c)
            Dim dsPrm As DataSet = objManip.FnXMLToDS("<NewDataSet>" & BL_ProductEntity.FnCell(ds.Tables("INTPARAMS").Rows(0), "NewDataSet") & "</NewDataSet>", "")
            Dim Param As Func(Of String, String) = Function(c) If(dsPrm.Tables.Count = 0 OrElse dsPrm.Tables(0).Rows.Count = 0, "", UCase(BL_ProductEntity.FnCell(dsPrm.Tables(0).Rows(0), c)))
            Dim blnRD As Boolean = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT PrdGrpID FROM SAM_tProductMst WHERE PrdID=@p0", Cell("PrdID"))) = "RD"
            Dim dblAmt As Double = Val(Cell("DepAmt")), intMns As Integer = CInt(Val(Cell("PerdMnth"))), intDays As Integer = If(blnRD, 0, CInt(Val(Cell("PerdDays"))))
            Dim dblYears As Double = intMns / 12 + intDays / 365
            If dblAmt <= 0 OrElse dblYears <= 0 Then Return FnResult("V740")
            Dim strDate As String = If(Cell("DepEffDt") <> "", Cell("DepEffDt"), If(Cell("DepDt") <> "", Cell("DepDt"), strValueDt))
            Dim strROI() As String = New clsintparam().FnGetROI(strKey, Cell("PrdID"), strDate, "0", intMns, intDays, If(blnRD, 0, dblAmt), Cell("IntDev"), Cell("IntDevPerc"), Cell("PrdSplRateID"))
            If strROI(0) <> "-1" Then Return FnResult("V741")
            Dim dblROI As Double = Val(objManip.FnXMLToDS(strROI(1), "").Tables(0).Rows(0)("NETROI"))
            Dim Earn As Func(Of Double, Double) = Function(y) FnInterest(dblAmt, dblROI, Param("IntCalcType"), Param("IntCmpFreq"), y)
            Dim dblInt As Double = If(blnRD, Enumerable.Range(1, intMns).Sum(Function(k) Earn(k / 12)), Earn(dblYears))
            Return FnResult(Math.Round(dblInt, 2).ToString(Globalization.CultureInfo.InvariantCulture), dblROI.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

        Private Shared Function FnResult(ByVal ParamArray Values() As String) As DataSet
            Dim ds As New DataSet
            Dim dt As DataTable = ds.Tables.Add("Table")
            For Each strCol As String In If(Values.Length = 1, {"MSGCODE"}, {"INTEREST", "ROI"})
                dt.Columns.Add(strCol)
            Next
            dt.Rows.Add(Values)
            Return ds
        End Function
    End Class
End Namespace

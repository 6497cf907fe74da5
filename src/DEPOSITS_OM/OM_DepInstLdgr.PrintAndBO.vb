' Turns an installment-ledger screen request into a printable report URL, and builds the
' item-detail tables that carry operation postings. Fnprint parses the screen XML into dsDep, runs
' business-rule validation and picks a report code from the posting options in the BOXML. It then
' fills each report parameter from dsDep, the entity collection, an XML payload or a fixed value,
' and stores the report URL back into dsDep. The two FnBO functions run FnInitBODS first, so the
' ITEMDET table exists before it is filled, and serialize it only when it has rows. All methods
' share class state such as dsDep, strUniqueID and the open transaction connection.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DAL_Reports
Imports THEMEPROCBS.OM_Reports
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTReportFactory
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.BRValidation
Imports THEMEPROCBS.OM_Reports.Report
#End Region
Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region "Function for printing"
    ''' <summary>
    ''' Returns a string array whose element 0 is "-1" on success and "0" on failure, and whose
    ''' element 1 is dsDep serialized with any error messages. Every path that opens the connection
    ''' through objTxn closes it again before returning.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim strPrintXML() As String = New String(2) {}
            Dim strRptCaption() As String = New String(3) {}
            Dim strRestrict() As String = New String(2) {}
            Dim strUrl As String = ""
            Dim dsCountRecord As New DataSet
            Dim dsRptCode As New DataSet
            Dim dsPath As New DataSet
            Dim strParamName() As String
            Dim strValue() As String
            Dim strParamSection As String
            Dim strTableName() As String
            Dim strFieldName() As String
            Dim strPrtXML As String
            Dim strBsnsDate As String
            Dim strInsGrpID As String
            Dim strOprID As String
            Dim strOdAmt As String
            Dim strBnkCashDt As String
            Dim strXMLBnkCash As String
            Dim strAppropXml As String
            Dim printXML As String
            Dim dsOprDtls As New DataSet
            Dim strOption As String
            Dim strOption1 As String
            Dim strPurpose As String
            Dim strDTXTAOprtnID As String


            Dim i, J As Integer

            ' Preset to success, so when strBsnsXML is empty the function skips all printing and
            ' still reports "-1" with dsDep re-serialized.
            strPrintXML(0) = "-1"
            ' Fills dsDep and ColnEntVar from the incoming XML; later steps read the TBLCONTROL,
            ' TBLCONTROLDEF and DEP_tInstLdgrHdr tables from it.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            If strBsnsXML <> "" Then
                dsPath = objTdll.FnXMLToDS(strBsnsXML, "")
                ' strPrtXML is the element-format business XML that the VCH_Dep path sends as its
                ' "X" parameter.
                strPrtXML = objTdll.FnXMLInEltFrmt(dsPath)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim dsBOXml As New DataSet
                ' A blank BOXML leaves dsBOXml with no tables, which skips the auto-credit check
                ' and the report-code selection below.
                If dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then dsBOXml = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0)("BOXML"), "")

                ' AndAlso only guards the table count; the three And tests are all evaluated. For
                ' example, AutoCr "Y", AOprtnID "320" and Purpose "Auto" take the SB value as the
                ' amount, and any other combination gives 0.
                If dsBOXml.Tables.Count > 0 AndAlso (dsBOXml.Tables(0).Rows(0)("AutoCr") = "Y" And dsBOXml.Tables(0).Rows(0)("AOprtnID") = "320" And dsBOXml.Tables(0).Rows(0)("Purpose") = "Auto") Then
                    strOdAmt = dsBOXml.Tables(0).Rows(0)("SB")
                Else
                    strOdAmt = 0
                End If
                strRptCaption(0) = "-1"
                ScrXmlCaption = ScrXmlCaption
                ' Turns both single-escaped (&lt;) and double-escaped (&amp;lt;) angle brackets
                ' back into markup. The result is then wrapped in MAINTAG so the validator gets
                ' one root element. A bare &amp; is left as it is.
                strXMLBnkCash = strXML.Replace("&lt;", "<")
                strXMLBnkCash = strXMLBnkCash.Replace("&gt;", ">")
                strXMLBnkCash = strXMLBnkCash.Replace("&amp;gt;", ">")
                strXMLBnkCash = strXMLBnkCash.Replace("&amp;lt;", "<")
                strXMLBnkCash = "<MAINTAG>" & strXMLBnkCash & "</MAINTAG>"
                ' The full unescaped request is checked against the menu's rules, and
                ' AllowOverride is passed through. Element 0 of the result is "-1" when the rules
                ' pass; otherwise element 1 holds the messages.
                strPrintXML = objBRVld.FnBrValidation(strMnuId, strXMLBnkCash, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, "", "")

                If strPrintXML(0) = "-1" Then
                    If dsBOXml.Tables.Count > 0 Then
                        strOption = dsBOXml.Tables(0).Rows(0)("Option")
                        ' The second option row is optional. With one row, strOption1 stays
                        ' Nothing, which VB compares as an empty string.
                        If dsBOXml.Tables(0).Rows.Count > 1 Then strOption1 = dsBOXml.Tables(0).Rows(1)("Option")
                        strDTXTAOprtnID = dsBOXml.Tables(0).Rows(0)("DTXTAOprtnID")
                        strPurpose = dsBOXml.Tables(0).Rows(0)("Purpose")
                        ' Every transfer, cheque or draft combination maps to the voucher report.
                        ' For example, options "TTFR" and "TCSH" skip the first three tests and
                        ' fail the fourth as well, so they fall through to DEPDISP.
                        If UCase(strOption) = "TTFR" And UCase(strOption1) = "TTFR" Then
                            StrRptCode = "VCH_Dep"
                        ElseIf UCase(strOption) = "TTFR" And UCase(strOption1) = "TCHK" Then
                            StrRptCode = "VCH_Dep"
                        ElseIf UCase(strOption) = "TTFR" And UCase(strOption1) = "TDFT" Then
                            StrRptCode = "VCH_Dep"
                        ElseIf UCase(strOption) = "TTFR" And UCase(strOption1) <> "TCSH" Or UCase(strOption) = "TCHK" And UCase(strOption1) <> "TCSH" Or UCase(strOption) = "TDFT" And UCase(strOption1) <> "TCSH" Then
                            StrRptCode = "VCH_Dep"
                        ElseIf UCase(strOption) = "BTFR" Or UCase(strOption) = "BDFT" Or UCase(strOption) = "BCHK" Then
                            StrRptCode = "VCH_Dep"
                        Else
                            ' Only combinations not caught above, such as cash options, reach the
                            ' display report. Its parameter list is fetched here instead of at the
                            ' shared step further down.
                            StrRptCode = "DEPDISP"
                            strPrintXML = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                            ' If ActualApp is blank, dsOprDtls stays an empty DataSet and only
                            ' gets the header table added below.
                            If dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") <> "" Then dsOprDtls = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp"), "")

                            strBsnsDate = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt")
                            strInsGrpID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID")
                            strOprID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID")


                            ' This one-row table adds the ledger header's business date,
                            ' installment group and operation to the report payload.
                            Dim dtbus As New DataTable()
                            dtbus.Columns.Add(New DataColumn("BusnsDate"))
                            dtbus.Columns.Add(New DataColumn("InsGrpID"))
                            dtbus.Columns.Add(New DataColumn("OprID"))
                            Dim dtrow As DataRow = dtbus.NewRow()
                            dtrow("BusnsDate") = strBsnsDate
                            dtrow("InsGrpID") = strInsGrpID
                            dtrow("OprID") = strOprID
                            dtbus.Rows.Add(dtrow)
                            dsOprDtls.Tables.Add(dtbus)


                            strXMLBnkCash = printXML
                            printXML = objTdll.FnDSToXML(dsOprDtls)
                            ' The element-format XML of the combined DataSet is the value that is
                            ' actually used.
                            printXML = objTdll.FnXMLInEltFrmt(dsOprDtls)
                            printXML = printXML.Replace("&lt;", "<")
                            printXML = printXML.Replace("&gt;", ">")
                            printXML = printXML.Replace("&amp;gt;", ">")
                            printXML = printXML.Replace("&amp;lt;", "<")

                            ' Parsing the unescaped XML again turns any markup nested inside
                            ' ActualApp into real tables, such as ApprRec.
                            dsOprDtls = objTdll.FnXMLToDS(printXML, "")
                            ' When the first approval row is for the "MI" head, its OSAmt becomes
                            ' the auto-credit amount taken from BOXML, or 0 when the conditions
                            ' above did not hold.
                            If dsOprDtls.Tables.Contains("ApprRec") AndAlso dsOprDtls.Tables("ApprRec").Rows(0)("GLHeadName") = "MI" Then dsOprDtls.Tables("ApprRec").Rows(0)("OSAmt") = strOdAmt
                            printXML = objTdll.FnDSToXML(dsOprDtls)


                            ' If the display report's parameter lookup fails, control falls to the
                            ' check below. Because the report code is still DEPDISP there, the
                            ' caller gets V245.
                            If strPrintXML(0) = "-1" Then
                                dsCountRecord = objTdll.FnXMLToDS(strPrintXML(1), "")
                                ReDim strParamName(dsCountRecord.Tables(0).Rows.Count - 1)
                                ReDim strFieldName(dsCountRecord.Tables(0).Rows.Count - 1)
                                ReDim strTableName(dsCountRecord.Tables(0).Rows.Count - 1)
                                For i = 0 To dsCountRecord.Tables(0).Rows.Count - 1
                                    strParamName(i) = dsCountRecord.Tables(0).Rows(i)("ParameterName")
                                    strTableName(i) = dsCountRecord.Tables(0).Rows(i)("ParamTblName")
                                    strFieldName(i) = dsCountRecord.Tables(0).Rows(i)("ParameterField")
                                    strParamSection = dsCountRecord.Tables(0).Rows(i)("ParamSection")
                                    ' Each parameter becomes "Name=value". "D" reads the first row
                                    ' of a dsDep table, "H" reads the entity collection, "X" sends
                                    ' the XML payload and "V" sends the stored value. Any other
                                    ' section leaves the bare name.
                                    If strParamSection = "D" Then
                                        strParamName(i) = strParamName(i) + "=" + FnGetFldValues(dsDep, strTableName(i), strFieldName(i))
                                    ElseIf strParamSection = "H" Then
                                        strParamName(i) = strParamName(i) + "=" + objBnkSysGen.FnRtnEntColValue(ColnEntVar, strFieldName(i))
                                    ElseIf strParamSection = "X" Then
                                        strParamName(i) = strParamName(i) + "=" + printXML
                                    ElseIf strParamSection = "V" Then
                                        strParamName(i) = strParamName(i) + "=" + dsCountRecord.Tables(0).Rows(i)("ParamValue")
                                    End If
                                Next
                                ' The connection is closed before the report viewer is called, and
                                ' this branch returns straight away.
                                objTxn.FuncCloseConnection(strUniqueID)
                                strUrl = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strParamName, Nothing, Nothing)
                                strPrintXML(0) = "-1"
                                ' The caller reads the generated report link from TBLCONTROLDEF in
                                ' the returned XML.
                                dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = strUrl
                                strPrintXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                                Return strPrintXML
                            End If
                        End If
                    End If
                    ' This is reached for the voucher report. It is also reached when BOXML had no
                    ' tables, in which case the report code is whatever the field already holds.
                    If StrRptCode <> "DEPDISP" Then
                        strPrintXML = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                        If strPrintXML(0) = "-1" Then
                            dsCountRecord = objTdll.FnXMLToDS(strPrintXML(1), "")
                            ReDim strParamName(dsCountRecord.Tables(0).Rows.Count - 1)
                            ReDim strFieldName(dsCountRecord.Tables(0).Rows.Count - 1)
                            ReDim strTableName(dsCountRecord.Tables(0).Rows.Count - 1)
                            For i = 0 To dsCountRecord.Tables(0).Rows.Count - 1
                                strParamName(i) = dsCountRecord.Tables(0).Rows(i)("ParameterName")
                                strTableName(i) = dsCountRecord.Tables(0).Rows(i)("ParamTblName")
                                strFieldName(i) = dsCountRecord.Tables(0).Rows(i)("ParameterField")
                                strParamSection = dsCountRecord.Tables(0).Rows(i)("ParamSection")
                                If strParamSection = "D" Then
                                    strParamName(i) = strParamName(i) + "=" + FnGetFldValues(dsDep, strTableName(i), strFieldName(i))
                                ElseIf strParamSection = "H" Then
                                    strParamName(i) = strParamName(i) + "=" + objBnkSysGen.FnRtnEntColValue(ColnEntVar, strFieldName(i))
                                ElseIf strParamSection = "X" Then
                                    ' Unlike the display path, the voucher's "X" parameter carries
                                    ' the business XML rather than the operation details.
                                    strParamName(i) = strParamName(i) + "=" + strPrtXML
                                ElseIf strParamSection = "V" Then
                                    strParamName(i) = strParamName(i) + "=" + dsCountRecord.Tables(0).Rows(i)("ParamValue")
                                End If
                            Next
                            objTxn.FuncCloseConnection(strUniqueID)
                            strUrl = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strParamName, Nothing, Nothing)
                            strPrintXML(0) = "-1"
                            dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = strUrl
                            strPrintXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else
                            ' The parameter lookup for the chosen report failed, so message V002
                            ' is appended in the user's language.
                            strPrintXML(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            objTxn.FuncCloseConnection(strUniqueID)
                            strPrintXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        ' Here the display report's own lookup already failed, and message V245 is
                        ' appended.
                        strPrintXML(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        objTxn.FuncCloseConnection(strUniqueID)
                        strPrintXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If
                Else
                    ' When validation fails, its returned message text becomes the error list
                    ' serialized below.
                    strPrintXML(0) = "0"
                    StrErrMsg = strPrintXML(1)
                    objTxn.FuncCloseConnection(strUniqueID)
                End If
            End If
            ' This serializes dsDep again with the current messages on every path that did not
            ' return early.
            strPrintXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strPrintXML
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Function to get the parameter field values"
    ''' <summary>
    ''' Only the first row of the first table whose name matches is read. If no table matches, the
    ''' result is Nothing, which appends nothing after "=" in the caller.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim objANCol As Object
        Dim i As Integer
        Dim strScanResult As String

        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    objANCol = Ds.Tables(i).Rows(0).Item(FieldName)
                    ' An empty or all-space value is sent as the literal text "Null". For example,
                    ' "  " becomes "Null".
                    If Len(Trim(objANCol)) = 0 Then
                        objANCol = "Null"
                    End If
                    strScanResult = objANCol
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
        Return strScanResult
    End Function
#End Region

    ''' <summary>
    ''' Turns the posting XML in AppropXml into item-detail rows through FnFrameBO. It returns their
    ''' attribute-format XML, or "" when AppropXml has no rows or no detail rows are produced.
    ''' </summary>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
        Try
            Dim dsBOPurp As New DataSet
            Dim dsCharge As New DataSet
            Dim strLnXML As String = ""
            ' An empty AppropXml yields no tables, so dsCharge stays empty and the result is "".
            dsBOPurp = objTdll.FnXMLToDS(AppropXml, "")
            If dsBOPurp.Tables.Count <> 0 Then
                If dsBOPurp.Tables(0).Rows.Count <> 0 Then
                    FnInitBODS(dsCharge)
                    FnFrameBO(strUnqID, dsCharge, dsBOPurp, DsOM)
                    ' AppropXml is rewritten from dsBOPurp whenever it had rows, even if no detail
                    ' rows result.
                    AppropXml = objTdll.FnDSToXML(dsBOPurp)
                End If
            End If
            If dsCharge.Tables.Count <> 0 Then
                If dsCharge.Tables(0).Rows.Count <> 0 Then
                    strLnXML = objTdll.FnXMLInAttrFrmt(dsCharge)
                End If
            End If
            Return strLnXML
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' This works like FnBOforXsIntRev but is driven by penalty amounts. It needs both an amounts
    ''' row and a non-blank AppropXml before any rows are built.
    ''' </summary>
    Private Function FnBOforRDPenalty(ByVal strUnqID As String, ByVal DsOM As DataSet, ByVal strPnlAmtXml As String, ByRef AppropXml As String) As String
        Try
            Dim dsAmts As New DataSet
            Dim dsCharge As New DataSet
            Dim dsBOPurp As New DataSet
            Dim strLnXML As String = ""
            dsAmts = objTdll.FnXMLToDS(strPnlAmtXml, "")
            dsBOPurp = objTdll.FnXMLToDS(AppropXml, "")
            ' Both operands are evaluated, so strPnlAmtXml is parsed even when AppropXml is blank.
            If dsAmts.Tables.Count <> 0 And AppropXml <> "" Then
                If dsAmts.Tables(0).Rows.Count <> 0 Then
                    FnInitBODS(dsCharge)
                    FnFrameRDPenalBO(strUnqID, dsCharge, DsOM, dsAmts, dsBOPurp)
                End If
            End If
            If dsCharge.Tables.Count <> 0 Then
                If dsCharge.Tables(0).Rows.Count <> 0 Then
                    strLnXML = objTdll.FnXMLInAttrFrmt(dsCharge)
                    ' AppropXml is replaced, in attribute format, only when detail rows were
                    ' produced; otherwise the caller's value is left untouched.
                    AppropXml = objTdll.FnXMLInAttrFrmt(dsBOPurp)
                End If
            End If
            Return strLnXML
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds dsCharge as a fresh, empty ITEMDET table, because the parameter is ByRef and any
    ''' DataSet the caller passed in is discarded. Its columns are the fixed account fields, then
    ''' one column per GL head of the operation, then the transaction fields.
    ''' </summary>
    Private Function FnInitBODS(ByRef dsCharge As DataSet)
        Try
            Dim strOprTbls() As String = New String(2) {}
            ' DsOprDet is replaced on each call, so it always holds the heads of the last
            ' operation queried.
            DsOprDet = New DataSet
            dsCharge = New DataSet
            dsCharge.Tables.Add("ITEMDET")
            Dim colCharge As DataColumnCollection = dsCharge.Tables(0).Columns
            ' The heads are looked up with the class fields strUniqueID and stroprID, not with the
            ' caller's strUnqID.
            strOprTbls = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID)
            DsOprDet = objTdll.FnXMLToDS(strOprTbls(1), "")
            With colCharge
                .Add("HeadName", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                ' Each GLHeadName becomes a column right after AcctID. For example, two heads take
                ' column indexes 4 and 5, and TxnAmount moves to index 6. A head named like an
                ' existing column makes Add throw.
                For i As Integer = 0 To DsOprDet.Tables(0).Rows.Count - 1
                    .Add(DsOprDet.Tables(0).Rows(i)("GLHeadName"), System.Type.GetType("System.String"))
                Next
                .Add("TxnAmount", System.Type.GetType("System.String"))
                .Add("AOprtnID", System.Type.GetType("System.String"))
                .Add("TxnBranch", System.Type.GetType("System.String"))
                .Add("TxnProduct", System.Type.GetType("System.String"))
                .Add("TxnACNo", System.Type.GetType("System.String"))
                .Add("TxnJVNo", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TxnChqDt", System.Type.GetType("System.String"))
                .Add("TxnChqSlNo", System.Type.GetType("System.String"))
                .Add("CBOChequeType", System.Type.GetType("System.String"))
                .Add("TXTMICRNO", System.Type.GetType("System.String"))
                .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                .Add("TxnInFavour", System.Type.GetType("System.String"))
                .Add("GLType", System.Type.GetType("System.String"))
                .Add("GLHead", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Option", System.Type.GetType("System.String"))
                .Add("PKID", System.Type.GetType("System.String"))
                .Add("IDHID", System.Type.GetType("System.String"))
                .Add("AutoCr", System.Type.GetType("System.String"))
                .Add("GLHeadGrp", System.Type.GetType("System.String"))
                .Add("VchType", System.Type.GetType("System.String"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("InsGrpSlNo", System.Type.GetType("System.String"))
                .Add("IsIDH", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))

                ' TokenNo is the only integer column; every other column holds strings.
                .Add("TokenNo", System.Type.GetType("System.Int32"))
                .Add("TmpVch", System.Type.GetType("System.String"))
                .Add("Purpose", System.Type.GetType("System.String"))
                .Add("ChargeID", System.Type.GetType("System.String"))
                .Add("CyID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("BRSID", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("DTXTAOprtnID", System.Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", System.Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", System.Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", System.Type.GetType("System.String"))
                .Add("AcctName", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace

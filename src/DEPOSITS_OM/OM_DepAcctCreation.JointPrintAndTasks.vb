' Sets up the deposit account creation screen and prints its certificate receipt.
' FnAccttypejointly and FntaskgroupPB pass control names, each with five y/n flags, to
' FnTaskGroup. FntaskgroupPB picks those flags from the product group in strgroupID, the operation
' in strOPRTN, and product settings read through objDAL for strprid. Fnprint parses the request
' into dsOM and ColnEntVar and validates it. It then allocates and records a receipt number,
' builds the FDRcpt report parameters (partly through FnGetFldValues), and writes the report URL
' back into dsOM. FntaskgroupPB only reads the shared fields it uses, so they must hold values
' before it is called.
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.BRValidation
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.OM_Reports
Imports THEMEPROCBS.DAL_Reports
Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

#Region "ACCounttypejointly"

    ''' <summary>
    ''' Sends a fixed list of controls to FnTaskGroup, each with five y/n flags, Nothing and True.
    ''' The calls do not depend on any input but DsOM. There is no Return, so the function yields
    ''' Nothing, and its effect is whatever FnTaskGroup does with DsOM.
    ''' </summary>
    Public Function FnAccttypejointly(ByRef DsOM As DataSet, Optional ByVal Enabled As String = "N") As Object
        Try

            FnTaskGroup(DsOM, "LTXTGN_MinorApplicantDetails", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)


            FnTaskGroup(DsOM, "LBLMemLName", "y"c, "y"c, "y"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardnReln", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTNomin_BrID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "CHKIsMinor", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)

            FnTaskGroup(DsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTRelnID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
            ' From here the nominee controls get "n" in the first three flags and "y" in the
            ' fourth, unlike the guardian and minor controls above, which get y,y,n,y.
            FnTaskGroup(DsOM, "CHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTNominID", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TTFTXTNominID", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTNominReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "ADDNomAddrs", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "btnAddToGRDNominDtls", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "DivGRDNominDtls", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

            FnTaskGroup(DsOM, "CBOTitle_DEP_tApplntNomneeDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTInitial_DEP_tApplntNomneeDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "TXTApplnLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)


            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

            FnTaskGroup(DsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

            ' The customer date of birth and PAN labels get "y" in the first three flags and "n"
            ' in the fourth, the reverse of the nominee rows.
            FnTaskGroup(DsOM, "LBLDOB_CUS_tCusMst", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
            FnTaskGroup(DsOM, "LBLPanNo", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

            FnTaskGroup(DsOM, "IMGAppSign", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)


        Catch
            ' Rethrows unchanged, so the caller sees the original exception.
            Throw
        Finally

        End Try

    End Function
#End Region
#Region "Fnprint"
    ''' <summary>
    ''' Has no As clause, so it returns Object. The value is the StrVal array: element 0 holds the
    ''' status, where "-1" is treated as success, and element 1 holds the response XML built from
    ''' dsOM and StrErrMsg.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        ' New String(2) gives three slots, indices 0 to 2.
        Dim StrVal() As String = New String(2) {}
        Dim strParamArr() As String = New String(3) {}
        Dim strViewTranxFilter() As String = New String(2) {}
        Dim ReportUrl As String
        Dim DsReportParm As New DataSet
        Dim DsReport As New DataSet
        Dim DsReceipt As New DataSet
        Dim strprinttype As String
        Dim StrRecptNo As String
        ReportUrl = ""
        Dim strTrnid As String

        Dim DsV As DataSet
        Dim StrParamRcpt() As String = New String(2) {}
        Dim StrRevAcct() As String = New String(2) {}
        Try
            ' Fills the shared ColnEntVar, dsOM and StrErrMsg from the request. Everything below
            ' reads those fields, so this call must come first.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strBrId As String
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strprinttype = "certificate"
            ' Only row 0 of DEP_tDepAcctMst is read. An empty table throws here, before any
            ' connection is opened.
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")
            ' User, menu and datetime are joined with no separator. The resulting key names the
            ' connection and is passed to every validation, DAL and report call below, so they
            ' share it.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim strSPName As String
            strSPName = "FDRcpt"
            Dim StrDsOM As String
            ' This XML copy is what business-rule validation sees. Later the same variable is
            ' reused to hold each parameter's section code.
            StrDsOM = objTTDepr.FnDSToXML(dsOM)
            strParamArr(0) = "-1"
            Dim strBOName As String

            ' With AllowOverride True, validation is skipped and StrVal(0) is preset to "-1", so
            ' the flow goes straight on to receipt allocation.
            If AllowOverride = False Then
                StrVal = objbr.FnBrValidation(strMnuID, StrDsOM, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
            Else
                StrVal(0) = "-1"
            End If

            ' StrVal(0) is a string compared with the number 0, so VB converts it: "0" matches and
            ' "-1" does not.
            If StrVal(0) = 0 Then
                Dim intVal As Integer
                ' InStr returns 0 when "V269" is absent (text comparison ignores case). In that
                ' case the message is returned as is; otherwise "ERROR" is renamed "BRExceptions"
                ' first.
                intVal = InStr(StrVal(1), "V269", CompareMethod.Text)
                If intVal = "0" Then
                    StrErrMsg = StrVal(1)
                    StrParamRcpt = objDAL.FnUpdateParamDup(strUnqID, strBrId, strprinttype, StrRecptNo)
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ' The method returns without allocating a receipt, and the Finally block still
                    ' closes the connection.
                    Return StrVal
                Else
                    StrErrMsg = StrVal(1).Replace("ERROR", "BRExceptions")
                    StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return StrVal
                End If

            End If
            ' Resets the status so that only the report-parameter step below decides the final
            ' result.
            StrVal(0) = "-1"
            ' The order is get, set, then insert. The number is taken from the first column of the
            ' first result row, written back with FnSetReceiptNo, then recorded with the product,
            ' account, user and login date.
            StrParamRcpt = objDAL.FnGetReceiptNo(strUnqID, strBrId, strprinttype)
            DsV = objTTDepr.FnXMLToDS(StrParamRcpt(1), "")
            StrRecptNo = DsV.Tables("Table").Rows(0).Item("Column1")
            StrParamRcpt = objDAL.FnSetReceiptNo(strUnqID, strBrId, strprinttype, StrRecptNo)
            StrParamRcpt = objDAL.FnInsertReceiptDet(strUnqID, strBrId, strprid, strAcctid, StrRecptNo, strUsrID, strLogDt)




            StrVal = objReports.FnGetParamByOrder(strUnqID, strSPName)
            If StrVal(0) = "-1" Then
                DsReportParm = objTTDepr.FnXMLToDS(StrVal(1), "")
                ' Three parallel arrays, one slot per parameter row. An empty result gives
                ' zero-length arrays and a report with no parameters.
                Dim StrParams() As String = New String(DsReportParm.Tables(0).Rows.Count - 1) {}
                Dim strFieldNames() As String = New String(DsReportParm.Tables(0).Rows.Count - 1) {}
                Dim strTblNames() As String = New String(DsReportParm.Tables(0).Rows.Count - 1) {}
                For intFldVal As Integer = 0 To DsReportParm.Tables(0).Rows.Count - 1
                    StrParams(intFldVal) = DsReportParm.Tables(0).Rows(intFldVal).Item("ParameterName")
                    strTblNames(intFldVal) = DsReportParm.Tables(0).Rows(intFldVal).Item("ParamTblName")
                    strFieldNames(intFldVal) = DsReportParm.Tables(0).Rows(intFldVal).Item("ParameterField")
                    StrDsOM = DsReportParm.Tables(0).Rows(intFldVal).Item("ParamSection")
                    ' ParamSection picks the value source: D is a dsOM field through
                    ' FnGetFldValues, H is the entity value keyed by ParameterField, X is
                    ' strTrnid, and V is the literal ParamValue. Any other code leaves the bare
                    ' name with no "=". For example, name "@Acct", section D and field Acctid
                    ' holding "A1" gives "@Acct=A1"; a blank field gives "@Acct=Null".
                    If StrDsOM = "D" Then
                        StrParams(intFldVal) = StrParams(intFldVal) & "=" & FnGetFldValues(dsOM, strTblNames(intFldVal), strFieldNames(intFldVal))
                    ElseIf StrDsOM = "H" Then
                        StrParams(intFldVal) = StrParams(intFldVal) & "=" & objBSyGen.FnRtnEntColValue(ColnEntVar, strFieldNames(intFldVal))
                    ElseIf StrDsOM = "X" Then
                        StrParams(intFldVal) = StrParams(intFldVal) & "=" & strTrnid
                    ElseIf StrDsOM = "V" Then
                        StrParams(intFldVal) = StrParams(intFldVal) + "=" + DsReportParm.Tables(0).Rows(intFldVal).Item("ParamValue")
                    End If
                Next
                'Update paramorg with reciptno

                StrParamRcpt = objDAL.FnUpdateParamOrg(strUnqID, strBrId, strprinttype, StrRecptNo)
                ' Closes the connection before ViewReport, which receives only the key and the
                ' built parameter strings.
                objTxn.FuncCloseConnection(strUnqID)
                ReportUrl = objViewReport.ViewReport(strUnqID, strSPName, strUsrID, StrParams, Nothing, Nothing)

                StrVal(0) = "-1"
                ' TBLCONTROLDEF needs a row 0 with a URL column, or this line throws.
                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = ReportUrl

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", "Receipt Number " & "" & StrRecptNo & "", "")
                StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                ' When the parameter lookup fails, the status becomes "0" and the V002 message is
                ' read from resources in the user's language. The receipt number allocated and
                ' recorded above is not undone.
                StrVal(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTTDepr.FNReadResource("V002", strLang, "MSG"), "")
                StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return StrVal
        Finally
            ' Runs on every exit, including the early returns and any exception. With no Catch,
            ' exceptions reach the caller after this close.
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
#End Region

#Region "FnGetFldValues"
    ''' <summary>
    ''' Searches the tables by name and returns the field from row 0 of the first match. A missing
    ''' row or column throws. If no table matches, the loop ends with no Return and the function
    ''' yields Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim FieldValue As Object
        Try
            For i As Integer = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    FieldValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    ' Both DBNull and whitespace-only values become the literal text "Null". For
                    ' example, "  " trims to length 0 and gives "Null", which Fnprint places after
                    ' the "=" of a report parameter.
                    If IsDBNull(FieldValue) OrElse Len(Trim(FieldValue)) = 0 Then FieldValue = "Null"
                    Return FieldValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FntaskgroupPB"
    ''' <summary>
    ''' Reads the class fields strOPRTN, strgroupID, strUnqID and strprid without setting them.
    ''' There is no Return, so the function yields Nothing; callers see only the FnTaskGroup calls
    ''' and the period values written into DsOM.
    ''' </summary>
    Public Function FntaskgroupPB(ByRef DsOM As DataSet)
        Dim StrParamArr() As String = New String(2) {}
        Dim StrParamDepInt() As String = New String(2) {}
        Dim StrParamCustIDLnk() As String = New String(2) {}
        Dim strTrnLimit() As String = New String(2) {}
        Dim StrOd As String
        Dim StrParamDDCNo() As String = New String(2) {}
        Dim DsParam As New DataSet
        Dim Dsret As New DataSet

        ' Everything up to the matching End If is skipped when the operation is "V".
        If Not strOPRTN = "V" Then
            If strgroupID = "FD" Or strgroupID = "RD" Then
                FnTaskGroup(DsOM, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
            End If
            StrParamDDCNo = objDAL.FnGetDDCNo(strUnqID, strprid)
            StrParamArr = objDAL.Fn_sSelOdAllowed(strUnqID, strprid)
            DsParam = objTTDepr.FnXMLToDS(StrParamArr(1), "")
            ' The OD flag comes from IsODAllowed in row 0; an empty result throws here.
            StrOd = DsParam.Tables(0).Rows(0).Item("IsODAllowed")
            ' For RD, NOSB and SB with OD not "Y", the DDC result picks the flags: "-1" gives
            ' y,y,n,y and anything else gives n,n,n,y, for both TXTDDCNo and TXTAreaCd.
            If strgroupID = "RD" Or strgroupID = "NOSB" Or strgroupID = "SB" Then    'when ARn search and click on deposite accnt 'Debug on 09122014
                If Not StrOd = "Y" Then
                    If StrParamDDCNo(0) = "-1" Then
                        ' TXTDDCNo passes False as its last argument, while TXTAreaCd passes True.
                        FnTaskGroup(DsOM, "TXTDDCNo", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, False)
                        FnTaskGroup(DsOM, "TXTAreaCd", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                    Else

                        FnTaskGroup(DsOM, "TXTDDCNo", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, False)
                        FnTaskGroup(DsOM, "TXTAreaCd", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If


                End If

            End If
            ' Applies to every group when OD is "Y". A DDC result other than "-1" makes no call
            ' here.
            If StrOd = "Y" Then
                If StrParamDDCNo(0) = "-1" Then
                    FnTaskGroup(DsOM, "TXTDDCNo", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, False)
                    FnTaskGroup(DsOM, "TXTAreaCd", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else

                End If
            End If
            ' FD sends TXTDDCNo again after the blocks above. For example, FD with OD "Y" and a
            ' DDC result of "-1" calls it at 235 and again here, with a different last argument.
            If strgroupID = "FD" Then
                If StrParamDDCNo(0) = "-1" Then
                    FnTaskGroup(DsOM, "TXTDDCNo", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(DsOM, "TXTDDCNo", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''rev. Edit – 13-jul-2020'''''''''''''''''''''''''''''''''''''''''Start
            If strgroupID = "FD" Then
                FnTaskGroup(DsOM, "CBOonMaturity", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''rev. Edit – 13-jul-2020'''''''''''''''''''''''''''''''''''''''''End
            '''''''''''''''''''''''''''''''''''''''''''''''''''rev. Edit – 25-Aug-2020'''''''''''''''''''''''''''''''''''''''''Start
            FnTaskGroup(DsOM, "TTDDepDt_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            '''''''''''''''''''''''''''''''''''''''''''''''''''rev. Edit – 25-Aug-2020'''''''''''''''''''''''''''''''''''''''''End

            If strOPRTN <> "U" And strOPRTN <> "H" Then
                StrParamDepInt = objDAL.FnGetIntdev(strUnqID, strprid)
                ' Both interest deviation controls get "y" as the second flag. The first flag is
                ' "y" only when FnGetIntdev returns "-1".
                If StrParamDepInt(0) = "-1" Then

                    FnTaskGroup(DsOM, "CBOIntDev", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsOM, "TTNIntDevPerc", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(DsOM, "CBOIntDev", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsOM, "TTNIntDevPerc", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                End If

                If strgroupID = "FD" Or strgroupID = "RD" Then
                    ' Nothing more happens if this call fails or returns no rows.
                    StrParamDepInt = objDAL.FnCheckoverride(strUnqID, strprid)

                    If StrParamDepInt(0) = "-1" Then
                        Dsret = objTTDepr.FnXMLToDS(StrParamDepInt(1), "")
                        If Dsret.Tables(0).Rows.Count > 0 Then
                            If Dsret.Tables(0).Rows(0).Item("PerdAllowOverride") = "Y" Then
                                FnTaskGroup(DsOM, "TTNPerdMnth", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                If strgroupID = "FD" Then
                                    FnTaskGroup(DsOM, "TTNPerdDays", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                End If
                            Else
                                ' When override is not allowed, the product's period months (and
                                ' days, for FD) are copied into account row 0, and the controls
                                ' get "y" as the third flag. For example, RD with "N" sets
                                ' PerdMnth only and sends only TTNPerdMnth.
                                DsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth") = Dsret.Tables(0).Rows(0).Item("LnPeriodMns")
                                If strgroupID = "FD" Then
                                    DsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays") = Dsret.Tables(0).Rows(0).Item("LnPeriodDays")
                                End If

                                FnTaskGroup(DsOM, "TTNPerdMnth", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                If strgroupID = "FD" Then
                                    FnTaskGroup(DsOM, "TTNPerdDays", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                                End If

                            End If
                        End If

                    End If
                End If
            End If

        End If
        '''''adding new txt box settlemnet purpose for "SB"-- 02072014
        If strOPRTN <> "V" Then
            ' Runs for SB whatever the earlier block did, but still only outside "V".
            If strgroupID = "SB" Then
                FnTaskGroup(DsOM, "CBOSettlemntPur", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
            End If

        End If
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''  MATURITY CHECK
        If strgroupID <> "SB" And strgroupID <> "NOSB" Then
            ' The maturity section runs for every group except SB and NOSB, in any operation.
            StrParamDepInt = objDAL.FnChkMaturityReq(strUnqID, strprid)

            ' There are four outcomes. "-1" outside "V" sends the maturity label and button with
            ' y,y. "-1" with "V" makes no call. Not "-1" with "V" sends the view labels. Not "-1"
            ' otherwise sends n,n,n,y for the label, the button and LBLDepAmt.
            If StrParamDepInt(0) = "-1" Then
                'FOR HIDING BUTTON AND FILLING TEXTBOX
                If Not strOPRTN = "V" Then
                    FnTaskGroup(DsOM, "LBLMatAmt", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(DsOM, "BTNMaturityAmt", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                End If

                'FOR VIEW CONTROL
            ElseIf strOPRTN = "V" Then
                ' Example: an FD viewed with operation "V" whose maturity check does not return
                ' "-1" lands here.
                FnTaskGroup(DsOM, "LVLBMatAmt", "y"c, "n"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(DsOM, "VLBMatAmt", "y"c, "n"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(DsOM, "VLBDepAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                'NEW ENTRY
            Else
                FnTaskGroup(DsOM, "LBLMatAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(DsOM, "BTNMaturityAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(DsOM, "LBLDepAmt", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            End If
        End If
    End Function
#End Region

End Class
End Namespace

' Saves a deposit account from a screen message. The message is read into dsOM, and a maturity
' amount is computed first for groups other than SB and NOSB. Then, inside one read-committed
' transaction, the account master, charges, nominee grid and interest parameters are inserted (NC,
' GC) or updated (MC), followed by address saves and approval or unauthorized-record handling.
' dsOM is the working copy returned to the screen on commit, dsOpr the copy handed to the data
' layer, and dsOprTemp the untouched input returned on rollback or a failed insert or update.
' Status passes between steps in strReturn(0): at the end "-1" commits and anything else rolls
' back, and switching the class-level strOPRTN to "A" during approval changes which later steps
' run.
#Region "Imports"

Imports THEMEPROCBSFRW.FRW

Imports BL_DEPOSITS.DEP
Imports BL_DEPOSITS.DEP.clsDepAdmin
Imports BL_DEPOSITS.DEP.clsDepOprn
Imports BL_DEPOSITS.DEP.clsDepParam
Imports TTDataAccess.FRW

#End Region

Namespace DEPOSITS_OM
    Partial Public Class OM_DepAcctCreation

        ''' <summary>
        ''' Runs the whole save for one account message and returns a three-slot array. Slot 0 is
        ''' "-1" when the transaction committed and "0" when it was rolled back or an early exit
        ''' fired; slot 1 is the message XML for the screen. strUnqID keys the connection and
        ''' transaction used by objTxn and is passed to the data-layer calls below. AllowOverride is
        ''' passed through to the insert, update and approval calls. The Finally block closes the
        ''' connection on all exits, including the early returns.
        ''' </summary>
        Private Function FnInsUpdDepMst(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()


            Dim dsCommonParam, dsAppGrdDet, dsNomGrdDet, dsGrdDet, dsGrdCopy, dsCalcMatAmt As DataSet
            Dim strNomAcctID, strQuery, strPrName As String
            Dim drCharge As DataRow

            Dim dsOprTemp, dsOpr, DSRepaySch, dsParame, DSIntParam As DataSet
            Dim RecCnt, RowCnt As Integer
            Dim strXml As String

            Dim strChargeIDs, strAcctID As String
            Dim strBrID, strPrdCyID, strDepAmt, strNomineeLNm, strPerdDays, strPerdMnths As String

            ' These arrays are read by index as status/payload pairs. For strReturn and
            ' strRetResult, slot 0 "-1" leads toward commit and "0" toward rollback, slot 1
            ' carries message or data XML, and strReturn(2) is read after the insert or update.
            ' For strApprStatus, slot 0 "0" selects the auto-approved audit values used
            ' throughout.
            Dim strApprStatus(), strReturn(), strRetResult() As String
            Dim strArrCharges() As String
            Dim strRateType As String
            Dim strIntParam, strIntDev, strIntDevPerc, strSplRateID, strMatDt, strdepdt, _
                  strIntAmt, strInstallAmt, strOldAmt, strTotAmt As String

            Dim Query As DataSet
            Dim Tempdt As DataTable


            Try
                dsAppGrdDet = New DataSet
                dsGrdDet = New DataSet
                dsOpr = New DataSet
                dsNomGrdDet = New DataSet
                dsGrdCopy = New DataSet
                ' An upper bound of 2 gives three slots, indices 0 to 2, matching the shape of the
                ' arrays the data-layer calls return.
                ReDim strRetResult(2)
                ReDim strApprStatus(2)
                ReDim strReturn(2)
                Tempdt = New DataTable
                dsParame = New DataSet
                dsCalcMatAmt = New DataSet
                DSRepaySch = New DataSet
                DSIntParam = New DataSet
                dsOprTemp = New DataSet
                Query = New DataSet

                ''To get column and row entries from message XML
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' This copy is taken before any field is changed. On rollback or a failed insert
                ' or update, the screen receives this input instead of dsOM, which by then may
                ' carry a new account ID, MatAmt or ROI.
                dsOprTemp = dsOM.Copy
                ' The screen ID from the column entries is used here for the group lookup and
                ' later for the approval call.
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

                ''Stored values in Varibles
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
                ' Only row 0 of the master table is read, so the message is expected to carry a
                ' single account. Assigning a DBNull cell to a String throws InvalidCastException,
                ' and the exception goes to the Catch block.
                strAcctID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("Acctid")
                strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
                strPrdCyID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctCyID")
                strIntDev = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("IntDev")
                strIntDevPerc = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("IntDevPerc")
                strSplRateID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdSplRateID")
                strNomineeLNm = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("ApplntLName")
                ' The branch ID passed to the unauthorized-record calls comes from the column
                ' entries, not from the master row's BrID, so the two can differ.
                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

                dsgroup = New DataSet
                ' FnGetGroupID returns a status/XML pair, and GroupID is taken from the first row
                ' of the XML only when slot 0 is "-1". On any other status the class-level
                ' strgroupID is not reassigned and keeps whatever value it already held. In that
                ' case none of the SB/NOSB/FD/RD branches below may match.
                strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)

                If strgroup(0) = "-1" Then
                    dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                    strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
                End If

                ' The group decides which dates and periods are read: SB and NOSB use DepDt, FD
                ' and RD use DepEffDt with a period in months, and FD also reads days. The
                ' interest-rate calls further down read the same columns directly from dsOM.
                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                    strdepdt = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepDt")
                ElseIf strgroupID = "FD" Then
                    strPerdMnths = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PerdMnth")
                    strPerdDays = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PerdDays")
                ElseIf strgroupID = "RD" Then
                    strPerdMnths = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PerdMnth")
                End If

                If strgroupID = "FD" Or strgroupID = "RD" Then
                    ' strDepAmt is set here for FD and RD, but the maturity block below reuses the
                    ' same variable to hold parameter text.
                    strDepAmt = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt")
                    strdepdt = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepEffDt")
                End If

                ''******* To get control KeyField ID *************
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                ''To check if the selected operation is allowed or not
                strApprStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                ''*** To calculate Interest and Matamt

                If strgroupID <> "SB" And strgroupID <> "NOSB" Then

                    ' DSRepaySch is a separate copy of dsOM, pared down to the account row and the
                    ' control row so it can be serialized as the input of FnCalcMatAmt. strOldAmt
                    ' keeps the principal from table 0 for the FD sum.
                    DSRepaySch = dsOM.Copy()
                    strOldAmt = dsOM.Tables(0).Rows(0)("DepAmt")

                    ' DataTableCollection.Remove(name) throws ArgumentException when the table is
                    ' absent. The incoming message must therefore carry all eight of these tables
                    ' for an FD or RD save to get past this point.
                    DSRepaySch.Tables.Remove("CUS_tCusMst")
                    DSRepaySch.Tables.Remove("DEP_tApplntNomneeDetl")
                    DSRepaySch.Tables.Remove("DEP_tAcctNominLnk")
                    DSRepaySch.Tables.Remove("Dep_tAcctCharges")
                    DSRepaySch.Tables.Remove("TBLCONTROLDEF")
                    DSRepaySch.Tables.Remove("TBLOMTASK")
                    DSRepaySch.Tables.Remove("DEP_tAcctGuardLnk")
                    DSRepaySch.Tables.Remove("DEP_tNominGuardnLnk")

                    ' Table 0 is taken to be the account master; later lines also read MatAmt,
                    ' DepAmt and AcctLvlAddr from dsOM.Tables(0). Renaming it ACCTINST names the
                    ' account section of the calculation input. The seven column removals that
                    ' follow also throw ArgumentException when a column is missing.
                    DSRepaySch.Tables(0).TableName = "ACCTINST"
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("ApplnAddr")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("NominDtls_GrdXml")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("NominDtls_TotXml")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("NominDtls_DelRows")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("NominDtls_GridRecCnt")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("IfExists")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("NomAddrs")

                    ' The control row's param field holds interest parameters as XML. It is parsed
                    ' into Query, which keeps this parsed form for the IntRepayFreq test below,
                    ' then reserialized in attribute format and parsed again. GetTagValue then
                    ' lifts the content of the NewDataSet tag, and strDepAmt only holds that text
                    ' here, not an amount.
                    strIntParam = DSRepaySch.Tables("TBLCONTROL").Rows(0)("param")
                    Query = objTTDepr.FnXMLToDS(strIntParam, "")
                    strIntParam = objTTDepr.FnXMLInAttrFrmt(Query)
                    DSIntParam = objTTDepr.FnXMLToDS(strIntParam, "")
                    strDepAmt = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strIntParam, "NewDataSet")


                    ' The param column is replaced by a NewDataSet column carrying that content,
                    ' and the table is renamed INTPARAMS. The calculation input then holds the
                    ' parameters in a NewDataSet field of a table named INTPARAMS, next to
                    ' ACCTINST.
                    DSRepaySch.Tables("TBLCONTROL").Columns.Remove("param")
                    DSRepaySch.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                    DSRepaySch.Tables("TBLCONTROL").Rows(0)("NewDataSet") = strDepAmt
                    DSRepaySch.Tables("TBLCONTROL").TableName = "INTPARAMS"

                    ' The maturity date comes from ACCTINST and is passed to FnCalcMatAmt
                    ' separately, with strLogDt filling both of the other date arguments.
                    strMatDt = DSRepaySch.Tables(0).Rows(0)("MatDt")

                    If strgroupID = "FD" Then
                        ' The &lt; and &gt; entities in the serialized text are turned back into
                        ' angle brackets. Markup carried as escaped text, such as the parameter
                        ' content placed in NewDataSet, then reaches the calculation as nested
                        ' elements.
                        strXml = objTTDepr.FnDSToXML(DSRepaySch)
                        strXml = Replace(strXml, "&lt;", "<")
                        strXml = Replace(strXml, "&gt;", ">")
                        ' Only the first parameter row's IntRepayFreq is tested. For "ONE" the
                        ' calculated interest is added to the principal: INTEREST "850" with
                        ' DepAmt "10000" gives MatAmt 10850. CDbl follows the current culture, so
                        ' both values must be numbers in that format.
                        If Query.Tables(0).Rows(0)("IntRepayFreq") = "ONE" Then
                            dsCalcMatAmt = objIRC.FnCalcMatAmt(strUnqID, strXml, strMatDt, strLogDt, strLogDt, strUsrID, "ONSCR")
                            ' FnCalcMatAmt signals failure by returning a first table without an
                            ' INTEREST column. Its first cell is then used both as the message
                            ' code and as the resource key for the message text.
                            If dsCalcMatAmt.Tables(0).Columns.Contains("INTEREST") Then
                                strIntAmt = dsCalcMatAmt.Tables(0).Rows(0)("INTEREST")
                                dsOM.Tables(0).Rows(0)("MatAmt") = CDbl(strIntAmt) + CDbl(strOldAmt)

                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsCalcMatAmt.Tables(0).Rows(0)(0), "Validation", _
                                                                            objTTDepr.FNReadResource(dsCalcMatAmt.Tables(0).Rows(0)(0), strLang, "MSG"), "")
                                ' This exit happens before the transaction is begun. Slot 1 ends
                                ' up as the full message XML built from dsOM, replacing the raw
                                ' message string set just before.
                                strReturn(1) = StrErrMsg
                                strReturn(0) = "0"
                                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return strReturn

                            End If
                        Else
                            ' For any other repayment frequency no interest is added: DepAmt 10000
                            ' gives MatAmt 10000. MatAmt is cleared first and then assigned the
                            ' principal.
                            strOldAmt = dsOM.Tables(0).Rows(0)("DepAmt")
                            dsOM.Tables(0).Rows(0)("MatAmt") = ""
                            dsOM.Tables(0).Rows(0)("MatAmt") = strOldAmt
                        End If

                    ElseIf strgroupID = "RD" Then
                        ' For RD, the calculation takes the installment as its DepAmt, while the
                        ' amount stored on the account is the total paid in. For example,
                        ' installment 500 over PerdMnth 12 gives 6000. The multiplication is
                        ' late-bound on the two cell values, so both must convert to numbers.
                        strInstallAmt = DSRepaySch.Tables(0).Rows(0)("InstallAmt")
                        DSRepaySch.Tables(0).Rows(0)("DepAmt") = strInstallAmt
                        strTotAmt = DSRepaySch.Tables(0).Rows(0)("InstallAmt") * DSRepaySch.Tables(0).Rows(0)("PerdMnth")

                        ''*** To calculate Interest and Matamt
                        strXml = objTTDepr.FnDSToXML(DSRepaySch)
                        ''replacing the &lt; with < for calculate matamt purpose
                        strXml = Replace(strXml, "&lt;", "<")

                        ''replacing the &gt; with > for calculate matamt purpose
                        strXml = Replace(strXml, "&gt;", ">")

                        ' The RD result is the calculated interest plus that total: interest 320
                        ' on the 6000 above gives MatAmt 6320. dsOM's DepAmt also becomes 6000 in
                        ' place of the installment.
                        dsCalcMatAmt = objIRC.FnCalcMatAmt(strUnqID, strXml, strMatDt, strLogDt, strLogDt, strUsrID, "ONSCR")
                        If dsCalcMatAmt.Tables(0).Columns.Contains("INTEREST") Then
                            strIntAmt = dsCalcMatAmt.Tables(0).Rows(0)("INTEREST")
                            dsOM.Tables(0).Rows(0)("MatAmt") = ""
                            dsOM.Tables(0).Rows(0)("MatAmt") = CDbl(strIntAmt) + CDbl(strTotAmt)
                            dsOM.Tables(0).Rows(0)("DepAmt") = strTotAmt
                            strRetResult(0) = "-1"

                        Else
                            ' A failed RD calculation is reported and returned the same way as in
                            ' the FD case, also before any transaction is begun.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsCalcMatAmt.Tables(0).Rows(0)(0), "Validation", _
                                                                        objTTDepr.FNReadResource(dsCalcMatAmt.Tables(0).Rows(0)(0), strLang, "MSG"), "")
                            strReturn(1) = StrErrMsg
                            strReturn(0) = "0"
                            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strReturn

                        End If
                    End If

                End If


                ' Everything from here to the commit or rollback runs in one read-committed
                ' transaction keyed by strUnqID; the maturity work above is outside it. Setting
                ' strTxnFlg to "Y" tells the Catch block that a rollback is needed.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.DBTxn_ReadCommitted)
                strTxnFlg = "Y"
                ''Set Auto GUID CustNUm for New Case
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' For NC and GC, FnSetID may hand back an account ID different from the one
                    ' received. When it differs, the master row takes the new ID, and a P010
                    ' process message built from the AcctID caption reports the assigned number.
                    strAcctID = FnSetID(strUnqID, strAcctID, strprid, strBrID)
                    If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") <> strAcctID Then
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = strAcctID
                        strPrName = TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "AcctID")
                        strPrName = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam _
                                    (strPrName & "|" & strPrName, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strPrName & " : " & strAcctID, "")
                    End If
                End If

                ' strScrMVal is the key branch|product|account; for example BrID "001", PrdID
                ' "FD01" and AcctID "1234" give "001|FD01|1234". It keys the unauthorized-record
                ' calls and the applicant address saves below. It is built after FnSetID, so it
                ' carries the final account ID.
                strScrMVal = strBrID & "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") + "|"
                strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
                ' strAcctID is re-read so the interest-parameter calls use the same ID as the
                ' stored row.
                strAcctID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")

                ' dsOpr is the copy sent to the data layer and is taken after the ID is set. From
                ' here the two copies are separate: audit fields and rebuilt charges go only into
                ' dsOpr, while grid status flags, ROI and address statuses go only into dsOM.
                dsOpr = dsOM.Copy()

                ''Code block added to update Nom data after acct insert
                If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                    ''Load grid values 
                    dsCommonParam = New DataSet
                    ' When the nominee grid yields at least one table, it is parsed into three
                    ' forms: dsNomGrdDet, dsAppGrdDet (read from dsOpr, identical at this point)
                    ' and dsGrdDet (a copy of dsAppGrdDet). dsAppGrdDet later gets audit fields
                    ' and new nominee IDs and goes to the database; dsGrdDet gets status flags and
                    ' goes back to the screen. The index-based copying below relies on both
                    ' keeping the same row order.
                    dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")


                    If dsCommonParam.Tables.Count > 0 Then
                        dsNomGrdDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        strQuery = dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml")


                        dsAppGrdDet = objTTDepr.FnXMLToDS(strQuery, "")
                        dsGrdDet = dsAppGrdDet.Copy
                    End If
                End If

                ''code added to update delrows no contains 'NomAddr' hence deleted
                strdelGrdDtls = dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_DelRows")

                ' Deleted nominee rows arrive as their own XML. The NomAddr column is dropped when
                ' present, matching the grid copies sent to the data layer, which also lack it.
                ' dsdelGrdDtls is set only when strdelGrdDtls is non-empty, and both later uses
                ' test that same condition.
                If strdelGrdDtls <> "" Then
                    dsdelGrdDtls = objTTDepr.FnXMLToDS(strdelGrdDtls, "")
                    If dsdelGrdDtls.Tables(0).Columns.Contains("NomAddr") Then
                        dsdelGrdDtls.Tables(0).Columns.Remove("NomAddr")
                    End If
                End If


                ' This is the insert path for NC and GC. The master, guardian-link, nominee-grid,
                ' charge and parameter records are stamped with one of two audit sets chosen by
                ' strApprStatus(0). "0" gives the auto-approved set (approver "Auto", APPROVE Y,
                ' SENDTOEDIT N); anything else gives the pending set (no approver, APPROVE N,
                ' SENDTOEDIT Y). The creating user and time are set in both.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    If strApprStatus(0) = "0" Then
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "LSTAPPRVDBY", "Auto")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "LSTAPPRVDDT", strDatetime)
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "APPROVE", "Y")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "REJECT", "N")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "CRTDDT", strDatetime)

                        ' The guardian-link table takes the same values as the master, so both
                        ' carry one approval state.
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "LSTAPPRVDBY", "Auto")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "LSTAPPRVDDT", strDatetime)
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "APPROVE", "Y")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "REJECT", "N")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "SENDTOEDIT", "N")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "CRTDBY", strUsrID)
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "CRTDDT", strDatetime)

                        ''Check for Annexure-I grid values Insert criteria
                        If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                            ''Load grid values 
                            dsCommonParam = New DataSet
                            ' The grid is parsed again only to confirm it yields a table before
                            ' the audit fields are stamped on dsAppGrdDet.
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                            If dsCommonParam.Tables.Count > 0 Then
                                FnAssignToDS(dsAppGrdDet, "LSTAPPRVDBY", "Auto")
                                FnAssignToDS(dsAppGrdDet, "LSTAPPRVDDT", strDatetime)
                                FnAssignToDS(dsAppGrdDet, "APPROVE", "Y")
                                FnAssignToDS(dsAppGrdDet, "REJECT", "N")
                                FnAssignToDS(dsAppGrdDet, "SENDTOEDIT", "N")
                                FnAssignToDS(dsAppGrdDet, "CRTDBY", strUsrID)
                                FnAssignToDS(dsAppGrdDet, "CRTDDT", strDatetime)
                            End If
                        End If
                    Else
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "LSTAPPRVDBY", "")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "LSTAPPRVDDT", "")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "APPROVE", "N")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "REJECT", "N")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "SENDTOEDIT", "Y")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "CRTDDT", strDatetime)

                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "LSTAPPRVDBY", "")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "LSTAPPRVDDT", "")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "APPROVE", "N")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "REJECT", "N")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "SENDTOEDIT", "Y")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "CRTDBY", strUsrID)
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "CRTDDT", strDatetime)

                        ''Check for Annexure-I grid values Insert criteria
                        If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                            ''Load grid values 
                            dsCommonParam = New DataSet
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                            If dsCommonParam.Tables.Count > 0 Then
                                FnAssignToDS(dsAppGrdDet, "LSTAPPRVDBY", "")
                                FnAssignToDS(dsAppGrdDet, "LSTAPPRVDDT", "")
                                FnAssignToDS(dsAppGrdDet, "APPROVE", "N")
                                FnAssignToDS(dsAppGrdDet, "REJECT", "N")
                                FnAssignToDS(dsAppGrdDet, "SENDTOEDIT", "Y")
                                FnAssignToDS(dsAppGrdDet, "CRTDBY", strUsrID)
                                FnAssignToDS(dsAppGrdDet, "CRTDDT", strDatetime)
                            End If
                        End If
                    End If

                    ' New nominees (IfExists "N") get an ID from FnSetAutoNum with "NOM", and each
                    ' new ID adds a process message naming it. The ID is copied to the row with
                    ' the same index in dsGrdDet, so the screen shows the same ID that goes to the
                    ' database.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                        If dsCommonParam.Tables.Count > 0 Then

                            ''Load grid values 
                            dsCommonParam = New DataSet
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                            Dim CustNum As String
                            For RecCnt = 0 To dsAppGrdDet.Tables(0).Rows.Count - 1
                                If dsAppGrdDet.Tables(0).Rows(RecCnt)("IfExists") = "N" Then
                                    dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                    CustNum = dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID")
                                    strPrName = TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tApplntNomneeDetl", "NominID")
                                    strPrName = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam _
                                    (strPrName, "| is : " & CustNum)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", strPrName, "")

                                    dsGrdDet.Tables(0).Rows(RecCnt)("NominID") = dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID")
                                End If
                            Next

                            ' Once IDs exist, every screen row is marked GrdRecStatus "U" and each
                            ' IfExists "N" becomes "Y", so the grid returned in dsOM shows all
                            ' nominees as stored. dsAppGrdDet keeps the IfExists values the screen
                            ' sent, and the nominee address save reads those later.
                            For RecCnt = 0 To dsGrdDet.Tables(0).Rows.Count - 1
                                dsGrdDet.Tables(0).Rows(RecCnt)("GrdRecStatus") = "U"
                            Next

                            For RecCnt = 0 To dsGrdDet.Tables(0).Rows.Count - 1
                                If dsGrdDet.Tables(0).Rows(RecCnt)("IfExists") = "N" Then
                                    dsGrdDet.Tables(0).Rows(RecCnt)("IfExists") = "Y"
                                End If
                            Next
                            ' The screen grid is written back to dsOM and parsed again into
                            ' dsNomGrdDet, so the address edits below start from the updated rows.
                            dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdDet)
                            dsNomGrdDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                            Dim rowno As Integer
                            For RowCnt = 0 To dsNomGrdDet.Tables(0).Rows.Count - 1

                                If dsNomGrdDet.Tables(0).Columns.Contains("NomAddr") Then
                                    strXmladd = dsNomGrdDet.Tables(0).Rows(RowCnt)("NomAddr")
                                    dsParame = objTTDepr.FnXMLToDS(strXmladd, "")
                                    For rowno = 0 To dsParame.Tables(0).Rows.Count - 1
                                        If dsParame.Tables(0).Rows(rowno)("STATUS") = "I" Then
                                            dsParame.Tables(0).Rows(rowno)("STATUS") = "U"
                                        End If
                                    Next
                                    strXmladd = objTTDepr.FnXMLInAttrFrmt(dsParame)
                                    dsNomGrdDet.Tables(0).Rows(RowCnt)("NomAddr") = strXmladd
                                End If
                            Next

                            ' dsOM's grid field now holds the nominee rows with the updated
                            ' address statuses.
                            dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnDSToXML(dsNomGrdDet)

                            ' The database copy is dsAppGrdDet without NomAddr; nominee addresses
                            ' are saved separately through objAdds after the account insert.
                            dsGrdCopy = dsAppGrdDet.Copy()

                            If dsGrdCopy.Tables(0).Columns.Contains("NomAddr") Then
                                dsGrdCopy.Tables(0).Columns.Remove("NomAddr")
                            End If

                            dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdCopy)

                        End If

                    End If

                    ''102223 Multiple Addr Integration Starts

                    Dim dsApp As New DataSet
                    Dim strAppAdd, strXmladdress As String

                    ' For applicant addresses, the table is renamed ITEMDET and each row's STATUS
                    ' is set from the account's AcctLvlAddr flag: "U" when it is "Y", "I"
                    ' otherwise. Only dsOM gets the result. dsOpr still holds the address XML as
                    ' received, and the account-address save further down reads that copy.
                    strAppAdd = dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr")

                    ''Assign Load values to special Datawet
                    dsApp = objTTDepr.FnXMLToDS(strAppAdd, "")
                    dsApp.Tables(0).TableName = "ITEMDET"
                    If dsOM.Tables(0).Rows(0)("AcctLvlAddr") = "Y" Then
                        For RowCnt = 0 To dsApp.Tables("ITEMDET").Rows.Count - 1
                            dsApp.Tables("ITEMDET").Rows(RowCnt)("STATUS") = "U"
                        Next
                    Else
                        For RowCnt = 0 To dsApp.Tables("ITEMDET").Rows.Count - 1
                            dsApp.Tables("ITEMDET").Rows(RowCnt)("STATUS") = "I"
                        Next
                    End If

                    strXmladdress = objTTDepr.FnXMLInAttrFrmt(dsApp)
                    dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr") = strXmladdress

                    ''102223 Multiple Addr Integration Ends

                    strChargeIDs = dsOM.Tables("Dep_tAcctCharges").Rows(0)("ChargeID")

                    ' ChargeID holds pipe-separated IDs; for example, "C1|C2|C3" gives three rows.
                    ' In dsOpr the received charges table is replaced by Tempdt, with one row per
                    ' ID plus audit columns. An empty value leaves the received table as it is. A
                    ' value without a pipe gives one row, and a trailing pipe gives an extra row
                    ' with an empty ID.
                    If strChargeIDs <> "" Then

                        strArrCharges = Split(strChargeIDs, "|")
                        ''Hdr Line Added to avoid the Insertion of further ROWS
                        dsOpr.Tables.Remove("Dep_tAcctCharges")

                        With Tempdt.Columns
                            .Add("ChargeID", Type.GetType("System.String"))
                            'Added on 25-Jan-2011 for Enhancements
                            .Add("LSTAPPRVDBY", Type.GetType("System.String"))
                            .Add("LSTAPPRVDDT", Type.GetType("System.String"))
                            .Add("APPROVE", Type.GetType("System.String"))
                            .Add("REJECT", Type.GetType("System.String"))
                            .Add("SENDTOEDIT", Type.GetType("System.String"))
                            .Add("CRTDBY", Type.GetType("System.String"))
                            .Add("CRTDDT", Type.GetType("System.String"))
                        End With

                        ' Rows are added to an empty table, so each new row sits at index RecCnt
                        ' and can be addressed that way.
                        For RecCnt = 0 To strArrCharges.Length - 1
                            drCharge = Tempdt.NewRow
                            Tempdt.Rows.Add(drCharge)
                            With Tempdt.Rows(RecCnt)
                                .Item("ChargeID") = strArrCharges(RecCnt)
                                If strApprStatus(0) = "0" Then
                                    .Item("LSTAPPRVDBY") = "Auto"
                                    .Item("LSTAPPRVDDT") = strDatetime
                                    .Item("APPROVE") = "Y"
                                    .Item("REJECT") = "N"
                                    .Item("SENDTOEDIT") = "N"
                                    .Item("CRTDBY") = strUsrID
                                    .Item("CRTDDT") = strDatetime
                                Else
                                    .Item("LSTAPPRVDBY") = ""
                                    .Item("LSTAPPRVDDT") = ""
                                    .Item("APPROVE") = "N"
                                    .Item("REJECT") = "N"
                                    .Item("SENDTOEDIT") = "Y"
                                    .Item("CRTDBY") = strUsrID
                                    .Item("CRTDDT") = strDatetime
                                End If
                            End With

                        Next

                        ' The table takes the removed table's name, so the charges appear in dsOpr
                        ' under the same name as before.
                        Tempdt.TableName = "Dep_tAcctCharges"
                        dsOpr.Tables.Add(Tempdt)
                    End If

                    ' The insert receives dsOpr as message XML together with the column entries
                    ' and the current messages. Slot 0 of the result is the status and slot 1 the
                    ' message string. Slot 2 is kept as strNomAcctID and passed to the
                    ' interest-parameter and address saves.
                    objDAL.ScrXmlCaption = _XMLSchema
                    strReturn = objDAL.FnsDEPInsAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOpr, StrErrMsg), AllowOverride)

                    StrErrMsg = strReturn(1)
                    strNomAcctID = strReturn(2)


                    ' A "0" from the insert appends V890 and leaves at once, returning the
                    ' untouched input; the Finally block then closes the connection.
                    If strReturn(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V890", "ERROR", _
                        objTTDepr.FNReadResource("V890", strLang, "MSG"), "")
                        strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOprTemp, StrErrMsg)
                        strTxnFlg = "Y"
                        Return strReturn
                    End If
                    ' After a successful insert the account's interest parameters are stored.
                    ' TBLCONTROL is copied because a DataTable that already belongs to one DataSet
                    ' cannot be added to another. The param XML in it is then parsed into dsparam,
                    ' stamped with the same approval-dependent audit set as the master, and
                    ' reserialized in element format.
                    If strReturn(0) = "-1" Then
                        ''To insert table addcharac as per enhancement
                        Dim dsparam As New DataSet
                        Dim dt As New DataTable
                        Dim strparam As String
                        dt = dsOM.Tables("TBLCONTROL").Copy()
                        dsparam.Tables.Add(dt)
                        strparam = dsparam.Tables("TBLCONTROL").Rows(0)("param")
                        dsparam = objTTDepr.FnXMLToDS(strparam, "")

                        If strApprStatus(0) = "0" Then
                            FnAssignToDS(dsparam, "LstApprvdBy", "Auto")
                            FnAssignToDS(dsparam, "LstApprvdDt", strDatetime)
                            FnAssignToDS(dsparam, "Approve", "Y")
                            FnAssignToDS(dsparam, "Reject", "N")
                            FnAssignToDS(dsparam, "SendToEdit", "N")
                            FnAssignToDS(dsparam, "CrtdDt", strDatetime)
                            FnAssignToDS(dsparam, "CrtdBy", strUsrID)
                        Else
                            FnAssignToDS(dsparam, "LstApprvdBy", "")
                            FnAssignToDS(dsparam, "LstApprvdDt", "")
                            FnAssignToDS(dsparam, "Approve", "N")
                            FnAssignToDS(dsparam, "Reject", "N")
                            FnAssignToDS(dsparam, "SendToEdit", "Y")
                            FnAssignToDS(dsparam, "CrtdDt", strDatetime)
                            FnAssignToDS(dsparam, "CrtdBy", strUsrID)
                        End If
                        strparam = objTTDepr.FnXMLInEltFrmt(dsparam)
                        ''code added to update param value in DEP_TACCTINTPARAM
                        strReturn = objparam.FnGetPrdIntParam(strUnqID, strprid, "", "")

                        Dim dsactrate As New DataSet
                        Dim strRateXml As String
                        ' The product-level parameters are fetched first and passed, reserialized,
                        ' to FnInsActIntParam along with the account parameters, the account ID
                        ' and strNomAcctID. IntRateType is read from the first row, so the product
                        ' lookup must return at least one row.
                        dsactrate = objTTDepr.FnXMLToDS(strReturn(1), "")
                        strRateXml = objTTDepr.FnDSToXML(dsactrate)
                        strRateType = dsactrate.Tables(0).Rows(0)("IntRateType")
                        strReturn = objparam.FnInsActIntParam(strUnqID, strBrID, strprid, strparam, strRateXml, strAcctID, strNomAcctID)

                        ''code added to update param value in DEP_TACCTINTPARAM

                        If strReturn(0) = "-1" Then
                            ''Code added for getttig the netroi .
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                ' The rate lookup arguments depend on the group. SB and NOSB pass
                                ' DepDt with each period argument "0", FD passes DepEffDt with
                                ' PerdMnth and PerdDays, and RD passes DepEffDt with PerdMnth
                                ' only. All three pass IntDev, IntDevPerc and PrdSplRateID, and
                                ' any other group ID leaves the class-level strIntRate as it was.
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", "0", "0", "0", _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt"), "0", _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays"), "0", _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                            ElseIf strgroupID = "RD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt"), "0", _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))

                            End If
                            ' strIntRate(0) is compared with the integer -1, and VB converts it
                            ' for the comparison. On success the rate XML goes into dsOM's ROI
                            ' field, and NETROI from its first row is reported as a process
                            ' message. XML with no tables gives ROI "0.00". A failed lookup still
                            ' sets slot 0 to "-1", so the save goes on.
                            If strIntRate(0) = -1 Then
                                dsIntRate = New DataSet
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)

                                If dsIntRate.Tables.Count > 0 Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                    RateofInterest = dsIntRate.Tables(0).Rows(0)("NETROI")
                                    strPrName = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "ROI")
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", strPrName & ":" & RateofInterest, "")
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                strReturn(0) = "-1"
                            End If
                        End If
                    End If

                    ''******** If the operation is GC, Delete the relevant information from the DRAFT table   ********
                    If strOPRTN = "GC" And strReturn(0) = "-1" Then
                        ' GC also deletes the draft keyed by the HDU_PK_ID read from
                        ' TBLCONTROLDEF. A "0" result appends P027 and leaves slot 0 at "0",
                        ' unless the approval step below replaces it; any other result puts the
                        ' accumulated messages in slot 1.
                        strReturn = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If strReturn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "PROCESS", _
                            objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            strReturn(1) = StrErrMsg
                        End If
                    End If

                    ''To check if the selected operation is allowed or not
                    strApprStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                    ' Approval status is re-read after the insert. On "0" the full dsOM is written
                    ' through FnInsertUnAuth keyed by strScrMVal, and any result other than "-1"
                    ' sets the save result to "0".
                    If (strApprStatus(0) = "0") Then

                        ''**** Insert the Table contents into the UNAUTHORIZED table, if the operation is permitted ********
                        Dim strXmlStr As String
                        Dim InsUnAuth(2) As String
                        strXmlStr = objTTDepr.FnDSToXML(dsOM)
                        InsUnAuth = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid, strNomineeLNm, strUsrID, strDatetime, strXmlStr)

                        If InsUnAuth(0) <> "-1" Then
                            strReturn(0) = "0"
                        Else
                            ' When that call returns "-1", strOPRTN is switched to "A" before
                            ' FnTxnApproval runs on the serialized dsOM. Because strOPRTN is
                            ' class-level, the NC/MC/GC check before the address saves no longer
                            ' matches, so those saves are skipped for this call. The NC and MC
                            ' message choices after FnSetUnAuthorize are skipped as well.
                            strOPRTN = "A"
                            Dim strRetVal(2) As String
                            Dim strTmpStr = StrErrMsg
                            Dim strSaveXml As String
                            strSaveXml = objTTDepr.FnDSToXML(dsOM)
                            strRetVal = FnTxnApproval(strUnqID, strSaveXml, AllowOverride, strScrID, strRetVal, strRetResult, strTxnFlg, "Y")
                            ' If approval left the message list empty, the messages gathered
                            ' before it are restored, so the screen still sees them.
                            If StrErrMsg = "<ERRMSG></ERRMSG>" Then
                                strReturn(1) = strTmpStr
                                StrErrMsg = strTmpStr
                            End If

                            If strRetVal(0) = "0" Then
                                strReturn(0) = "0"
                            Else
                                strReturn(0) = "-1"
                            End If
                        End If
                    Else
                        ' Without auto-approval, any status other than "0" is normalised to "-1".
                        If strReturn(0) <> "0" Then strReturn(0) = "-1"
                    End If
                ElseIf strOPRTN = "MC" Then
                    ''Load grid values 
                    If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                        ' On the modify path, new nominees get IDs exactly as on the insert path,
                        ' using the grid parsed near the top. This happens whatever the approval
                        ' status.
                        If dsCommonParam.Tables.Count > 0 Then
                            ''Load grid values 
                            dsCommonParam = New DataSet
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                            Dim CustNum As String
                            For RecCnt = 0 To dsAppGrdDet.Tables(0).Rows.Count - 1
                                If dsAppGrdDet.Tables(0).Rows(RecCnt)("IfExists") = "N" Then
                                    dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                    CustNum = dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID")
                                    strPrName = TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tApplntNomneeDetl", "NominID")
                                    strPrName = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam _
                                    (strPrName, "| is : " & CustNum)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", strPrName, "")

                                    dsGrdDet.Tables(0).Rows(RecCnt)("NominID") = dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID")
                                End If
                            Next

                        End If
                    End If


                    ' With approval status "0", the master, guardian link, nominee grid, charges
                    ' and parameters get the approved modification values, and the record is
                    ' updated through FnsDEPUpdAcctMst. Otherwise only the grid flags change and
                    ' the update call runs.
                    strApprStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strApprStatus(0) = "0" Then

                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "APPROVE", "Y")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "LSTMODDT", strDatetime)
                        FnAssignDS(dsOpr, "DEP_tDepAcctMst", "LSTMODBY", strUsrID)

                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "APPROVE", "Y")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "SENDTOEDIT", "N")
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "LSTMODDT", strDatetime)
                        FnAssignDS(dsOpr, "DEP_tAcctGuardLnk", "LSTMODBY", strUsrID)
                        ''Check for Annexure-I grid values Insert criteria
                        If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                            ''Load grid values 
                            dsCommonParam = New DataSet
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                            If dsCommonParam.Tables.Count > 0 Then

                                FnAssignToDS(dsAppGrdDet, "APPROVE", "Y")
                                FnAssignToDS(dsAppGrdDet, "SENDTOEDIT", "N")
                                FnAssignToDS(dsAppGrdDet, "REJECT", "N")
                                FnAssignToDS(dsAppGrdDet, "LSTMODBY", strUsrID)
                                FnAssignToDS(dsAppGrdDet, "LSTMODDT", strDatetime)
                                dsGrdCopy = dsAppGrdDet.Copy()
                                If dsGrdCopy.Tables(0).Columns.Contains("NomAddr") Then
                                    dsGrdCopy.Tables(0).Columns.Remove("NomAddr")
                                End If
                                ' The database copy of the grid again drops NomAddr, and any
                                ' deleted nominee rows are carried with it in attribute format.
                                dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdCopy)

                                If strdelGrdDtls <> "" Then
                                    dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_DelRows") = objTTDepr.FnXMLInAttrFrmt(dsdelGrdDtls)
                                End If

                            End If
                        End If


                        ''More than one charge added to a type
                        strChargeIDs = dsOM.Tables("Dep_tAcctCharges").Rows(0)("ChargeID")
                        ' Charges are rebuilt as on the insert path but with modification columns
                        ' only. This branch runs only with approval status "0", so each row takes
                        ' the approved values.
                        If strChargeIDs <> "" Then
                            strArrCharges = Split(strChargeIDs, "|")
                            ''Hdr Line Added to avoid the Insertion of further ROWS
                            dsOpr.Tables.Remove("Dep_tAcctCharges")

                            With Tempdt.Columns
                                .Add("ChargeID", Type.GetType("System.String"))
                                'Added on 25-Jan-2011 for Enhancements
                                .Add("APPROVE", Type.GetType("System.String"))
                                .Add("REJECT", Type.GetType("System.String"))
                                .Add("SENDTOEDIT", Type.GetType("System.String"))
                                .Add("LSTMODBY", Type.GetType("System.String"))
                                .Add("LSTMODDT", Type.GetType("System.String"))
                            End With

                            For RecCnt = 0 To strArrCharges.Length - 1
                                drCharge = Tempdt.NewRow
                                Tempdt.Rows.Add(drCharge)
                                With Tempdt.Rows(RecCnt)
                                    .Item("ChargeID") = strArrCharges(RecCnt)
                                    .Item("APPROVE") = "Y"
                                    .Item("REJECT") = "N"
                                    .Item("SENDTOEDIT") = "N"
                                    .Item("LSTMODBY") = strUsrID
                                    .Item("LSTMODDT") = strDatetime
                                End With

                            Next

                            Tempdt.TableName = "Dep_tAcctCharges"
                            dsOpr.Tables.Add(Tempdt)
                        End If


                        objDAL.ScrXmlCaption = _XMLSchema
                        ' The update result has the same shape as the insert's: slot 0 status,
                        ' slot 1 messages, slot 2 kept as strNomAcctID. A "0" appends V890 and
                        ' returns the untouched input at once.
                        strReturn = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOpr, StrErrMsg), AllowOverride)
                        StrErrMsg = strReturn(1)
                        strNomAcctID = strReturn(2)


                        If strReturn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V890", "ERROR", _
                             objTTDepr.FNReadResource("V890", strLang, "MSG"), "")
                            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOprTemp, StrErrMsg)
                            strTxnFlg = "Y"
                            Return strReturn
                        End If
                        ' Parameters are updated with FnUpdActIntParam instead of inserted, after
                        ' the same TBLCONTROL copy and param parsing as on the insert path. Only
                        ' modification audit fields are stamped.
                        If strReturn(0) = "-1" Then
                            ''added on 16/02/2012 to insert a table addcharac as per enhanement
                            Dim dsparam As New DataSet
                            Dim dt As New DataTable
                            Dim strparam As String
                            dt = dsOM.Tables("TBLCONTROL").Copy()
                            dsparam.Tables.Add(dt)
                            strparam = dsparam.Tables("TBLCONTROL").Rows(0)("param")
                            dsparam = objTTDepr.FnXMLToDS(strparam, "")
                            FnAssignToDS(dsparam, "Approve", "Y")
                            FnAssignToDS(dsparam, "Reject", "N")
                            FnAssignToDS(dsparam, "SendToEdit", "N")
                            FnAssignToDS(dsparam, "LSTMODDT", strDatetime)
                            FnAssignToDS(dsparam, "LSTMODBY", strUsrID)

                            strparam = objTTDepr.FnXMLInEltFrmt(dsparam)
                            ''Code added added to update the param value in DEP_TACCTINTPARAM.
                            strReturn = objparam.FnGetPrdIntParam(strUnqID, strprid, "", "")

                            Dim dsactrate As New DataSet
                            Dim strRateXml As String
                            dsactrate = objTTDepr.FnXMLToDS(strReturn(1), "")
                            ' As on the insert path, IntRateType comes from the first
                            ' product-parameter row, so that lookup must return at least one row.
                            strRateType = dsactrate.Tables(0).Rows(0)("IntRateType")
                            strRateXml = objTTDepr.FnDSToXML(dsactrate)
                            strReturn = objparam.FnUpdActIntParam(strUnqID, strBrID, strprid, strparam, strRateXml, strAcctID, "M", "Y")
                            ''code added added to update the param value in DEP_TACCTINTPARAM.

                            If strReturn(0) = "-1" Then
                                ' The rate is fetched and reported using the same group rules and
                                ' the same "0.00" fallback as on the insert path.
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", "0", "0", "0", _
                                                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                          dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                                ElseIf strgroupID = "FD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt"), "0", _
                                                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays"), "0", _
                                                                         dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                                ElseIf strgroupID = "RD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt"), "0", _
                                                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), _
                                                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))

                                End If
                                If strIntRate(0) = -1 Then
                                    dsIntRate = New DataSet
                                    dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                    HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                    If dsIntRate.Tables.Count > 0 Then
                                        dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                        RateofInterest = dsIntRate.Tables(0).Rows(0)("NETROI")
                                        strPrName = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "ROI")
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "", "PROCESS", strPrName & ":" & RateofInterest, "")
                                    Else
                                        dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                    End If
                                Else
                                    strReturn(0) = "-1"
                                End If
                            End If

                        End If
                    Else
                        ''Load grid values 
                        If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                            ' Without auto-approval, the screen grid's rows are marked "U" and "Y"
                            ' as on the insert path, but no audit values are written to the master
                            ' or guardian link.
                            If dsCommonParam.Tables.Count > 0 Then

                                ''Load grid values 
                                dsCommonParam = New DataSet
                                dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")


                                For RecCnt = 0 To dsGrdDet.Tables(0).Rows.Count - 1
                                    dsGrdDet.Tables(0).Rows(RecCnt)("GrdRecStatus") = "U"
                                Next

                                For RecCnt = 0 To dsGrdDet.Tables(0).Rows.Count - 1
                                    If dsGrdDet.Tables(0).Rows(RecCnt)("IfExists") = "N" Then
                                        dsGrdDet.Tables(0).Rows(RecCnt)("IfExists") = "Y"
                                    End If
                                Next
                            End If
                        End If


                        If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then

                            ''Load grid values 
                            dsCommonParam = New DataSet
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                            If dsCommonParam.Tables.Count > 0 Then
                                ' dsAppGrdDet, the database copy, gets APPROVE and SENDTOEDIT both
                                ' set to "Y", with the modifying user and time. The screen grid is
                                ' then written to dsOM and parsed again. Address rows go from "I"
                                ' to "U" only for nominees whose NomAddr is not empty.
                                FnAssignToDS(dsAppGrdDet, "APPROVE", "Y")
                                FnAssignToDS(dsAppGrdDet, "SENDTOEDIT", "Y")
                                FnAssignToDS(dsAppGrdDet, "LSTMODBY", strUsrID)
                                FnAssignToDS(dsAppGrdDet, "LSTMODDT", strDatetime)
                                dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdDet)
                                dsNomGrdDet = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                                Dim rowno As Integer
                                For RowCnt = 0 To dsNomGrdDet.Tables(0).Rows.Count - 1

                                    If dsNomGrdDet.Tables(0).Columns.Contains("NomAddr") Then
                                        If dsNomGrdDet.Tables(0).Rows(RowCnt)("NomAddr") <> "" Then
                                            strXmladd = dsNomGrdDet.Tables(0).Rows(RowCnt)("NomAddr")
                                            dsParame = objTTDepr.FnXMLToDS(strXmladd, "")
                                            For rowno = 0 To dsParame.Tables(0).Rows.Count - 1
                                                If dsParame.Tables(0).Rows(rowno)("STATUS") = "I" Then
                                                    dsParame.Tables(0).Rows(rowno)("STATUS") = "U"
                                                End If
                                            Next
                                            strXmladd = objTTDepr.FnXMLInAttrFrmt(dsParame)
                                            dsNomGrdDet.Tables(0).Rows(RowCnt)("NomAddr") = strXmladd
                                        End If
                                    End If
                                Next

                                dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnDSToXML(dsNomGrdDet)
                                dsGrdCopy = dsAppGrdDet.Copy()
                                If dsGrdCopy.Tables(0).Columns.Contains("NomAddr") Then
                                    dsGrdCopy.Tables(0).Columns.Remove("NomAddr")
                                End If
                                dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdCopy)

                            End If
                        End If
                        ' Deleted nominee rows are passed only when some were received. The update
                        ' runs without approval audit fields on the master, and a "0" returns at
                        ' once with V890 as above.
                        If (strdelGrdDtls <> "") Then
                            dsOpr.Tables("TBLCONTROL").Rows(0)("NominDtls_DelRows") = objTTDepr.FnXMLInAttrFrmt(dsdelGrdDtls)
                        End If

                        strReturn = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOpr, StrErrMsg), AllowOverride)
                        If strReturn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V890", "ERROR", _
                                objTTDepr.FNReadResource("V890", strLang, "MSG"), "")
                            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOprTemp, StrErrMsg)
                            strTxnFlg = "Y"
                            Return strReturn
                        End If

                    End If

                    ''To check if the selected operation is allowed or not
                    strApprStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)


                    ''Insert case changes starts
                    ''102223 Multiple Addr Integration Starts
                    Dim dsAppls As New DataSet
                    Dim strAppAdd, strXmladdress As String


                    ' Applicant address statuses are reset exactly as on the insert path, here for
                    ' both approval outcomes.
                    strAppAdd = dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr")

                    ''Assign Load values to special Datawet
                    dsAppls = objTTDepr.FnXMLToDS(strAppAdd, "")
                    dsAppls.Tables(0).TableName = "ITEMDET"
                    If dsOM.Tables(0).Rows(0)("AcctLvlAddr") = "Y" Then
                        For RowCnt = 0 To dsAppls.Tables("ITEMDET").Rows.Count - 1
                            dsAppls.Tables("ITEMDET").Rows(RowCnt)("STATUS") = "U"
                        Next
                    Else
                        For RowCnt = 0 To dsAppls.Tables("ITEMDET").Rows.Count - 1
                            dsAppls.Tables("ITEMDET").Rows(RowCnt)("STATUS") = "I"
                        Next
                    End If

                    strXmladdress = objTTDepr.FnXMLInAttrFrmt(dsAppls)
                    dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr") = strXmladdress

                    ''102223 Multiple Addr Integration Ends


                    ''DEP address integration
                    objDAL.ScrXmlCaption = _XMLSchema
                    ' FuncSetToDBDEP saves the applicant addresses under strScrMVal. strPrevRet
                    ' keeps an earlier failure: if the update before it returned "0", a successful
                    ' address save cannot turn the result back into success.
                    Dim strPrevRet As String = strReturn(0)
                    strReturn = objDAL.FuncSetToDBDEP(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAppls), "N", strScrMVal, "A")
                    If strPrevRet = "0" Then strReturn(0) = "0"

                    If strApprStatus(0) = "0" Then

                        'On authorization need to update record in UnAuth table
                        Dim strUnAuthDtls(2), strXmlStr As String
                        strXmlStr = objTTDepr.FnDSToXML(dsOM)

                        ' The unauthorized record is updated with the full dsOM. strOPRTN becomes
                        ' "A" before approval, so the address saves at the end are skipped for
                        ' this call. Unlike the insert path, approval receives the original
                        ' message Xmlstr, not the serialized dsOM.
                        strUnAuthDtls = objUnAuth.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid, strNomineeLNm, strXmlStr, strUsrID, strDatetime)
                        If strUnAuthDtls(0) <> "-1" Then
                            strReturn(0) = "0"
                        End If


                        Dim strRetVal(2) As String
                        Dim strTmpStr = StrErrMsg
                        strOPRTN = "A"

                        strRetVal = FnTxnApproval(strUnqID, Xmlstr, AllowOverride, strScrID, strRetVal, strRetResult, strTxnFlg, "Y")
                        If StrErrMsg = "<ERRMSG></ERRMSG>" Then
                            strReturn(1) = strTmpStr
                            StrErrMsg = strTmpStr
                        End If

                        ' The result is "0" if an earlier save step returned "0", the approval
                        ' returned "0" or the
                        ' unauthorized update did not return "-1". For example, an approval result
                        ' of "-1" together with an unauthorized-update result of "0" still gives
                        ' "0".
                        If strReturn(0) = "0" Or strRetVal(0) = "0" Or strUnAuthDtls(0) <> "-1" Then
                            strReturn(0) = "0"
                        Else
                            strReturn(0) = "-1"
                        End If
                    Else
                        ' As on the insert path, any status other than "0" is normalised to "-1"
                        ' when approval is not automatic.
                        If strReturn(0) <> "0" Then strReturn(0) = "-1"
                    End If

                End If

                ' Address saves run only while strOPRTN is still NC, MC or GC, that is, not
                ' switched to "A" above. They also require that the save succeeded or that the
                ' approval status is "0".
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    If strReturn(0) = "-1" Or strApprStatus(0) = "0" Then

                        ' Account-level addresses (AcctLvlAddr "Y") are saved when the screen sent
                        ' any. The emptiness test reads dsOM, but the saved XML comes from dsOpr,
                        ' which holds the addresses as received. A "0" result appends Err008 and
                        ' blocks the nominee address save below, which requires slot 0 to be other
                        ' than "0".
                        If dsOM.Tables("Dep_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y" Then


                            If dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr") <> "" Then


                                dsCusAdds = objTTDepr.FnXMLToDS(dsOpr.Tables("TBLCONTROL").Rows(0)("ApplnAddr"), "")

                                Dim dsAdds As New DataSet
                                FnAssignAddsToDS(dsAdds, "DepCus", strScrMVal, _
                                                               1, dsOpr.Tables("TBLCONTROL").Rows(0)("ApplnAddr"), strDatetime, strUsrID, strOPRTN, "N")

                                ' The address set, built under "DepCus" with strScrMVal as its
                                ' key, is passed to objAdds with strNomAcctID.
                                strReturn = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAdds), strNomAcctID, "")

                                If strReturn(0) = "0" Then

                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err008", "Error", _
                                       objTTDepr.FNReadResource("Err008", strLang, "MSG"), "")

                                End If

                            End If
                        End If
                        'nominee address

                        If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" And strReturn(0) <> "0" Then

                            ''Load grid values 
                            dsCommonParam = New DataSet
                            ' Nominee addresses are saved for each row of dsNomGrdDet with a
                            ' non-empty NomAddr. Each set is built under "NOM" with the nominee ID
                            ' and IfExists taken from the same index of dsAppGrdDet, so both
                            ' tables must keep one row order. On insert, IfExists here is still
                            ' the value the screen sent.
                            dsCommonParam = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")


                            If dsCommonParam.Tables.Count > 0 Then

                                For RecCnt = 0 To dsNomGrdDet.Tables(0).Rows.Count - 1

                                    If dsNomGrdDet.Tables(0).Columns.Contains("NomAddr") Then
                                        If dsNomGrdDet.Tables(0).Rows(RecCnt)("NomAddr") <> "" Then


                                            Dim dsNomAdds As New DataSet
                                            FnAssignAddsToDS(dsNomAdds, "NOM", dsAppGrdDet.Tables(0).Rows(RecCnt)("NominID"), _
                                                                           1, dsNomGrdDet.Tables(0).Rows(RecCnt)("NomAddr"), strDatetime, strUsrID, strOPRTN, dsAppGrdDet.Tables(0).Rows(RecCnt)("IfExists"))

                                            strReturn = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsNomAdds), strNomAcctID, "")

                                            If strReturn(0) = "0" Then

                                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err008", "Error", _
                                                   objTTDepr.FNReadResource("Err008", strLang, "MSG"), "")

                                                ' The first failed nominee address appends Err008
                                                ' and stops the loop. Slot 0 stays "0", so the final
                                                ' step rolls the whole save back.
                                                Exit For
                                            End If

                                        End If
                                    End If

                                Next


                            End If
                        End If

                    End If
                End If

                ' A successful save asks for the approval status again, and that result replaces
                ' strReturn. On "-1" the full dsOM is handed to FnSetUnAuthorize. An NC call that
                ' was pending from the start returns the accumulated messages, an MC call that
                ' succeeded adds P001, and a "0" result adds Err009.
                If strReturn(0) = "-1" Then
                    strReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If strReturn(0) = "-1" Then
                        ''*** Unauthorized Transaction ***
                        strReturn = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strDatetime, strUsrID, stroprbrid, strNomineeLNm)
                        If (strOPRTN = "NC" And strApprStatus(0) = "-1") Then strReturn(1) = StrErrMsg
                        If (strOPRTN = "MC" And strReturn(0) = "-1") Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", _
                                                    objTTDepr.FNReadResource("P001", strLang, "MSG"), "")
                            strReturn(1) = StrErrMsg
                        End If
                        If strReturn(0) = "0" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"), "")
                    Else
                        ' Any other approval status restores "-1", since strReturn now holds the
                        ' approval check's result rather than the save's.
                        strReturn(0) = "-1"
                    End If
                End If


                ' "-1" commits and returns dsOM with its new IDs, MatAmt, ROI and address
                ' statuses. Anything else rolls back and returns dsOprTemp, the input as received.
                ' The accumulated messages go back in both cases.
                If strReturn(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strRetResult(0) = "-1" 'Commit Transaction
                    strRetResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strRetResult(0) = "0"   'Rollback Transaction
                    strRetResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOprTemp, StrErrMsg)
                End If

                Return strRetResult
            Catch ex As Exception
                ' Only a started transaction is rolled back, and Throw rethrows the original
                ' exception with its stack trace. The Finally block runs after this and on every
                ' other exit, including early returns, and closes the connection.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

    End Class
End Namespace

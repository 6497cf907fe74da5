' Approves a pending deposit account record held in the shared dataset dsOM, then writes the
' approved data and its dependent records to the database. Control first runs a child-approval
' check, then the approve call, which is either manual or automatic. When that call returns status
' 1, a fixed sequence follows: stamp approval columns on the master, guardian, nominee, charge and
' interest data, update account interest parameters, insert rate details, update the account
' master, save addresses and delete the pending record. Most later steps run only while
' StrLclRet(0) holds "-1". Other approve statuses map to fixed message codes, and the chosen code
' is appended to the shared StrErrMsg.
Imports System.Data
Imports Microsoft.VisualBasic
Imports TTDataAccess.Data_Access
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS.Product_Params
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL
Imports BL_DEPOSITS.Deposits_BL

Namespace DEPOSITS_OM

    Partial Public Class OM_DepAcctCreation


        ''' <summary>
        ''' Element 0 of the returned status array is the status and element 1 its payload. On
        ''' child-validation or master-update failure, the errors also reach the caller through
        ''' strRet and StrErrMsg. StrLclRet must already be an array when the first child check
        ''' returns no rows, because its slot 0 is read before any reassignment.
        ''' </summary>
        Public Function FnTxnApproval(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean, ByVal strscreenID As String, ByRef StrLclRet As String(), ByRef strRet() As String, ByRef strTxnFlg As String, ByVal IsAutoApprove As String) As String()
            Try
                Dim Actbs As String
                Dim intIndex As Integer
                Dim strMesgDesc As String
                Dim cnt As Integer
                Dim strXml As String
                Dim chargeid As String
                Dim dsInputToDB As New DataSet
                Dim dsOMtoDB As New DataSet
                Dim dsInpToDB1 As New DataSet
                Dim dsIntpara As New DataSet
                Dim saryIntparms(2) As String
                dsAddress = New DataSet
                Dim dsIntRet As New DataSet
                Dim saryChargeAcct As String()
                Dim dtTmpdtMst As DataTable
                dsAddress.Tables.Add("TblAdds")
                Actbs = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"))
                ' The strUnqID argument is discarded here, and every later data-layer call gets an
                ' ID built from the user, menu and timestamp fields.
                strUnqID = strUsrID & strMnuID & strDatetime
                ' strScrMVal becomes the pending-record key BrID|PrdID|AcctID, so branch 01,
                ' product 101 and account 5 give "01|101|5". The approve and delete-pending calls
                ' and the account-level address key all use it.
                strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")
                Dim strFDPerdMnth As String
                Dim strFDPerdDays As String
                Dim strPrdCurID As String
                Dim strdepdamt As String
                Dim strdepddt As String
                Dim strIntDev As String
                Dim strIntDevPerc As String
                Dim strOvrrideintrt As String
                Dim dsIRDET As DataSet
                Dim strPrdSplRateID As String
                Dim strlstapproveby As String
                Dim strdtmlstapproveby As String

                Dim strPayModeID As String

                '''''''Charge Changes At Maintenance
                Dim datarow As DataRow
                '''''''

                Actbs = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"))
                ' The operating branch comes from the session entity collection, not from the
                ' account row, and is what the approve and delete-pending calls receive.
                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Currency, interest deviation and special-rate ID are read only once, before
                ' approval, and go unchanged to the rate-detail insert.
                strPrdCurID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID")
                strIntDev = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDev")
                strIntDevPerc = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDevPerc")
                strPrdSplRateID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdSplRateID")

                dsgroup = New DataSet
                strgroup = objDAL.FnGetGroupID(strUnqID, strscreenID)
                ' Status "-1" means the lookup succeeded and element 1 holds the group XML; on any
                ' other status strgroupID keeps whatever the class field already holds.
                If strgroup(0) = "-1" Then
                    dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                    strgroupID = dsgroup.Tables(0).Rows(0).Item("GroupID")
                End If

                ' The group decides which values feed the rate-detail insert. SB and NOSB use
                ' DepDt only, while FD and RD use DepAmt and DepEffDt. FD adds PerdMnth and
                ' PerdDays, and RD adds PerdMnth alone. Values a group does not read stay Nothing.
                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                    strdepddt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt")
                End If

                If strgroupID = "FD" Or strgroupID = "RD" Then
                    strdepdamt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                    strdepddt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
                End If
                If strgroupID = "FD" Then
                    strFDPerdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                    strFDPerdDays = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
                End If
                If strgroupID = "RD" Then
                    strFDPerdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                End If
                ' Deleted nominee rows are parsed now so they can be written back onto dsInputToDB
                ' after it is replaced by the approved copy.
                strdelGrdDtls = dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_DelRows")


                If strdelGrdDtls <> "" Then
                    dsdelGrdDtls = objTTDepr.FnXMLToDS(strdelGrdDtls, "")
                    ' NomAddr is dropped from the nominee rows because nominee addresses are saved
                    ' separately through the address component.
                    If (dsdelGrdDtls.Tables(0).Columns.Contains("NomAddr") = True) Then
                        dsdelGrdDtls.Tables(0).Columns.Remove("NomAddr")
                    End If
                End If
                ' Begin: Validate Child Approve
                strRet = objDAL.FnsDEPChkChildApprove(strUnqID, Actbs, strprid, strAcctid)
                ' Status "0" means the check returned validation rows. Each row becomes an ERROR
                ' message, and the account is not approved.
                If strRet(0) = "0" Then
                    DsVald = objTTDepr.FnXMLToDS(strRet(1), "")
                    For IntVald = 0 To DsVald.Tables(0).Rows.Count - 1
                        Dim addval As String
                        ' Each ERRORNO is read as a message resource in the session language, and
                        ' the row's VALUE is substituted into its parameters.
                        strerrmsg1 = objTTDepr.FNReadResource(DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), strLang, "MSG")
                        addval = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsVald.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), "ERROR", addval, "")
                        StrLclRet(0) = "0"
                    Next
                    ' Any validation row has already set StrLclRet(0) to "0", so
                    ' FnChkChildApproval runs only when the result held no rows.
                    If StrLclRet(0) <> "0" Then
                        FnChkChildApproval(strUnqID, dsOM, StrLclRet)
                    End If
                Else  'End: Validate Child Approve
                    With objUnAuth
                        ' Only "N" takes the manual approve path; "Y" or any other value goes
                        ' through FnApproveAuto.
                        If IsAutoApprove = "N" Then
                            StrLclRet = .FnApprove(strUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strDatetime)
                        Else
                            StrLclRet = objDAL.FnApproveAuto(strUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strDatetime)
                        End If
                        ' For automatic FD approval the payment mode is captured now, because dsOM
                        ' is about to be replaced by the approved copy and the value is written
                        ' back onto that copy.
                        If IsAutoApprove = "Y" And strgroupID = "FD" Then
                            strPayModeID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PayModeID")
                        End If
                        ' Status "1" is the only approve result that runs the persistence sequence
                        ' below.
                        If StrLclRet(0) = "1" Then
                            dsIntpara = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                            ' Column 0 of the approval result holds the whole record dataset as
                            ' XML, and the other columns are approval audit fields.
                            dsIRDET = objTTDepr.FnXMLToDS(dsIntpara.Tables(0).Rows(0).Item(0), "")
                            strlstapproveby = dsIntpara.Tables(0).Rows(0).Item("LSTAPPRVDBY")
                            strdtmlstapproveby = dsIntpara.Tables(0).Rows(0).Item("LSTAPPRVDDT")
                            ' From here dsOM is read for source values, while dsInputToDB is the
                            ' copy that gets stamped and sent to the master update.
                            dsOM = dsIRDET.Copy
                            dsInputToDB = dsIRDET.Copy
                            If IsAutoApprove = "Y" And strgroupID = "FD" Then
                                If dsInputToDB.Tables("DEP_tDepAcctMst").Columns.Contains("PayModeID") = True Then
                                    dsInputToDB.Tables("DEP_tDepAcctMst").Rows(0)("PayModeID") = strPayModeID
                                End If
                            End If

                            ' Group values are read again so the rate-detail insert uses the
                            ' approved record rather than the screen values.
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                strdepddt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt")
                            End If

                            If strgroupID = "FD" Or strgroupID = "RD" Then
                                strdepdamt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                                strdepddt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
                            End If
                            If strgroupID = "FD" Then
                                strFDPerdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                                strFDPerdDays = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
                            End If
                            If strgroupID = "RD" Then
                                strFDPerdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                            End If
                            ' Starting at column 1 skips the nested record XML in column 0 and
                            ' copies only the audit columns; every later stamping loop follows the
                            ' same pattern.
                            For cnt = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                FnAssignDS(dsInputToDB, "DEP_tDepAcctMst", dsIntpara.Tables(0).Columns(cnt).ToString, (dsIntpara.Tables(0).Rows(0).Item(cnt)))
                            Next
                            For cnt = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                FnAssignDS(dsInputToDB, "DEP_tAcctGuardLnk", dsIntpara.Tables(0).Columns(cnt).ToString, (dsIntpara.Tables(0).Rows(0).Item(cnt)))
                            Next
                            FnAssignDS(dsInputToDB, "DEP_tDepAcctMst", "APPROVE", "Y")
                            FnAssignDS(dsInputToDB, "DEP_tDepAcctMst", "REJECT", "N")
                            FnAssignDS(dsInputToDB, "DEP_tDepAcctMst", "SENDTOEDIT", "N")

                            FnAssignDS(dsInputToDB, "DEP_tAcctGuardLnk", "APPROVE", "Y")
                            FnAssignDS(dsInputToDB, "DEP_tAcctGuardLnk", "REJECT", "N")
                            FnAssignDS(dsInputToDB, "DEP_tAcctGuardLnk", "SENDTOEDIT", "N")

                            ' The nominee grid is rewritten only when its XML is non-empty and
                            ' parses into at least one table.
                            If (dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")) <> "" Then

                                Dim dsgriddelrw As DataSet
                                dsgriddelrw = New DataSet
                                dsgriddelrw = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml"), "")
                                If dsgriddelrw.Tables.Count > 0 Then
                                    Dim strOMxml As String
                                    ' This cell still matches the one in dsOM, so dsOMtoDB keeps
                                    ' the grid's row order, which the nominee address loop later
                                    ' relies on.
                                    strOMxml = dsInputToDB.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")
                                    dsOMtoDB = objTTDepr.FnXMLToDS(strOMxml, "")
                                    FnAssignToDS(dsOMtoDB, "APPROVE", "Y")
                                    FnAssignToDS(dsOMtoDB, "REJECT", "N")
                                    FnAssignToDS(dsOMtoDB, "SENDTOEDIT", "N")
                                    For cnt = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                        FnAssignToDS(dsOMtoDB, dsIntpara.Tables(0).Columns(cnt).ToString, (dsIntpara.Tables(0).Rows(0).Item(cnt)))
                                    Next
                                    If (dsOMtoDB.Tables(0).Columns.Contains("NomAddr") = True) Then
                                        dsOMtoDB.Tables(0).Columns.Remove("NomAddr")
                                    End If
                                    ' The stamped grid goes back into the TBLCONTROL cell in
                                    ' attribute format, which is the form the master update reads.
                                    dsInputToDB.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsOMtoDB)

                                End If
                            End If
                            ' If strdelGrdDtls is empty, the copied cell is left as it is.
                            If strdelGrdDtls <> "" Then
                                dsInputToDB.Tables("TBLCONTROL").Rows(0).Item("NominDtls_DelRows") = objTTDepr.FnXMLInAttrFrmt(dsdelGrdDtls)
                            End If

                            ''''Charge Changes at Time Of Maintenance

                            chargeid = dsOM.Tables("Dep_tAcctCharges").Rows(0).Item("ChargeID")

                            ' ChargeID holds pipe-separated charge IDs, so "C1|C2" becomes two
                            ' approved rows, C1 and C2. An empty value leaves the charge table as
                            ' it was copied.
                            If chargeid <> "" Then
                                Dim taxtable As New DataTable

                                ' The old table must go first because a DataSet rejects two tables
                                ' with the same name, and the rebuilt table is added back under
                                ' that name.
                                dsInputToDB.Tables.Remove("Dep_tAcctCharges")
                                saryChargeAcct = Split(chargeid, "|")
                                With taxtable.Columns
                                    .Add("ChargeID", Type.GetType("System.String"))
                                    .Add("APPROVE", Type.GetType("System.String"))
                                    .Add("SENDTOEDIT", Type.GetType("System.String"))
                                    .Add("REJECT", Type.GetType("System.String"))
                                    .Add("LSTAPPRVDDT", Type.GetType("System.String"))
                                    .Add("LSTAPPRVDBY", Type.GetType("System.String"))
                                End With
                                For intIndex = 0 To saryChargeAcct.Length - 1
                                    datarow = taxtable.NewRow
                                    taxtable.Rows.Add(datarow)
                                    With taxtable.Rows(intIndex)
                                        .Item("ChargeID") = saryChargeAcct(intIndex)
                                        .Item("APPROVE") = "Y"
                                        .Item("SENDTOEDIT") = "N"
                                        .Item("REJECT") = "N"
                                        ' The charge rows take the session timestamp and user, not
                                        ' the approver fields returned by the approval call.
                                        .Item("LSTAPPRVDDT") = strDatetime
                                        .Item("LSTAPPRVDBY") = strUsrID
                                    End With

                                Next
                                taxtable.TableName = "Dep_tAcctCharges"
                                dsInputToDB.Tables.Add(taxtable)
                            End If

                            ' TBLCONTROL is copied only to read its param cell. The scratch
                            ' dataset is then replaced by the parsed interest parameters.
                            dsInpToDB1 = New DataSet
                            dtTmpdtMst = New DataTable
                            dtTmpdtMst = dsOM.Tables("TBLCONTROL").Copy()
                            dsInpToDB1.Tables.Add(dtTmpdtMst)
                            strXml = dsInpToDB1.Tables("TBLCONTROL").Rows(0).Item("param")
                            dsInpToDB1 = objTTDepr.FnXMLToDS(strXml, "")
                            For cnt = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsInpToDB1, dsIntpara.Tables(0).Columns(cnt).ToString, dsIntpara.Tables(0).Rows(0).Item(cnt))
                            Next
                            strXml = objTTDepr.FnXMLInEltFrmt(dsInpToDB1)
                            ' IntRateType from the product's interest parameters is later passed
                            ' to the rate-detail insert as the override rate type.
                            StrLclRet = objparam.FnGetPrdIntParam(strUnqID, strprid, "", "")
                            Dim dsPrdCre As New DataSet
                            Dim Xmlstrprod As String
                            dsPrdCre = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                            Xmlstrprod = objTTDepr.FnDSToXML(dsPrdCre)
                            strOvrrideintrt = dsPrdCre.Tables(0).Rows(0).Item("IntRateType")

                            StrLclRet = objparam.FnUpdActIntParam(strUnqID, Actbs, strprid, strXml, Xmlstrprod, strAcctid, strOPRTN, "Y")

                            ' The interest parameter update reports success as "-1". Every
                            ' remaining step sits inside this block, so a failed update skips them
                            ' all and no message code is set.
                            If StrLclRet(0) = "-1" Then
                                ' Credit interest details for the account currency, effective on
                                ' the deposit date, arrive as two tables that are renamed IRHDR
                                ' and IRDET.
                                StrLclRet = objparam.FnFetchIntDetl(strUnqID, strprid, strPrdCurID, "CRDT", strdepddt)
                                If StrLclRet(0) = "1" Then
                                    dsIntRet = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                                    dsIntRet.Tables(0).TableName = "IRHDR"
                                    dsIntRet.Tables(1).TableName = "IRDET"
                                    ' The header is moved into its own dataset so the approval and
                                    ' creation columns are stamped on the header alone. It is then
                                    ' added back beside IRDET.
                                    dt = dsIntRet.Tables(0).Copy
                                    Dim dtmdsIntRet As DataSet
                                    dtmdsIntRet = New DataSet
                                    dsIntRet.Tables.Remove("IRHDR")
                                    dtmdsIntRet.Tables.Add(dt)
                                    For cnt = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                        FnAssignToDS(dtmdsIntRet, dsIntpara.Tables(0).Columns(cnt).ToString, (dsIntpara.Tables(0).Rows(0).Item(cnt)))
                                    Next
                                    FnAssignToDS(dtmdsIntRet, "Approve", "Y")
                                    FnAssignToDS(dtmdsIntRet, "Reject", "N")
                                    FnAssignToDS(dtmdsIntRet, "SendToEdit", "N")
                                    FnAssignToDS(dtmdsIntRet, "CrtdDt", strDatetime)
                                    FnAssignToDS(dtmdsIntRet, "CrtdBy", strUsrID)
                                    dt = dtmdsIntRet.Tables(0).Copy
                                    dsIntRet.Tables.Add(dt)
                                    Xmlstr = objTTDepr.FnDSToXML(dsIntRet)
                                    StrLclRet = objparam.FnINSRateDetl(strUnqID, Xmlstr, Actbs, strprid, strAcctid, strPrdCurID, strIntDev, strIntDevPerc, strPrdSplRateID, strOvrrideintrt, strdepddt, "0", strFDPerdMnth, strFDPerdDays, strdepdamt, strdtmlstapproveby, strlstapproveby)
                                Else
                                    ' If no interest details come back, the status is forced to
                                    ' "-1". The rate insert is skipped, but the master update and
                                    ' the later steps still run.
                                    StrLclRet(0) = "-1"
                                End If
                                If StrLclRet(0) = "-1" Then
                                    ' AllowOverride is passed as its string form, "True" or
                                    ' "False".
                                    saryIntparms = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsInputToDB, StrErrMsg), CStr(AllowOverride))
                                    ' A numeric result of 0 is failure. The error and the approved
                                    ' dsOM go into strRet, and strRet is returned at once, which
                                    ' skips the address saves and the pending-record deletion.
                                    If CDbl(saryIntparms(0)) = 0 Then
                                        StrErrMsg = saryIntparms(1)
                                        strRet(0) = "0"
                                        strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                        Return strRet
                                    Else
                                        ' On success the message text still replaces StrErrMsg,
                                        ' and StrLclRet(0) stays "-1" so the address steps run.
                                        StrErrMsg = saryIntparms(1)
                                    End If
                                End If
                                If StrLclRet(0) = "-1" Then
                                    If (dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")) <> "" Then
                                        Dim dsgriddelrw As DataSet
                                        dsgriddelrw = New DataSet
                                        dsgriddelrw = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml"), "")
                                        If dsgriddelrw.Tables.Count > 0 Then


                                            'Nominee Change

                                            Dim dsttnomnid As DataSet
                                            ' Each nominee is matched to dsOMtoDB by row index to
                                            ' get its NominID, which holds only because both
                                            ' datasets come from the same grid XML.
                                            dsttnomnid = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml"), "")
                                            For cnt = 0 To dsttnomnid.Tables(0).Rows.Count - 1
                                                If (dsttnomnid.Tables(0).Columns.Contains("NomAddr") = True) Then
                                                    If dsttnomnid.Tables(0).Rows(cnt).Item("NomAddr") <> "" Then
                                                        Dim dsNominAdds As New DataSet
                                                        FnAssignAddsToDS(dsNominAdds, "NOM", dsOMtoDB.Tables(0).Rows(cnt).Item("NominID"), 1, dsttnomnid.Tables(0).Rows(cnt).Item("NomAddr"), strDatetime, strUsrID, strOPRTN, "")
                                                        For cnt2 As Integer = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                                            FnAssignToDS(dsNominAdds, dsIntpara.Tables(0).Columns(cnt2).ToString, (dsIntpara.Tables(0).Rows(0).Item(cnt2)))
                                                        Next
                                                        ' Each save overwrites StrLclRet, so after the loop
                                                        ' the status reflects only the last nominee address
                                                        ' saved.
                                                        StrLclRet = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsNominAdds), "Y", "A")
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If

                                    ' The account address is keyed by type DepCus and the
                                    ' BrID|PrdID|AcctID value. It is saved only when AcctLvlAddr
                                    ' is Y and the application address XML is non-empty.
                                    If (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "Y") Then
                                        If dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") <> "" Then
                                            dsCusAdds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr"), "")
                                            Dim dsAcctAdds As New DataSet
                                            FnAssignAddsToDS(dsAcctAdds, "DepCus", strScrMVal, 1, dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr"), strDatetime, strUsrID, strOPRTN, "")
                                            For cnt3 As Integer = 1 To dsIntpara.Tables(0).Columns.Count - 1
                                                FnAssignToDS(dsAcctAdds, dsIntpara.Tables(0).Columns(cnt3).ToString, (dsIntpara.Tables(0).Rows(0).Item(cnt3)))
                                            Next
                                            StrLclRet = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAcctAdds), "Y", strOPRTN)
                                        End If
                                    End If
                                End If
                                If StrLclRet(0) = "-1" Then

                                    ' Manual approval deletes the pending record and reports P003,
                                    ' or E002 if the delete fails. Automatic approval sets no code
                                    ' here.
                                    If IsAutoApprove = "N" Then

                                        StrLclRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                                        If StrLclRet(0) = "-1" Then
                                            strMesgDesc = "P003"
                                        Else
                                            strMesgDesc = "E002"
                                        End If
                                    End If

                                Else
                                    strMesgDesc = "E002"
                                End If
                            End If

                        ElseIf StrLclRet(0) = "2" Then
                            ' Status "2" maps to P014 and is turned into the success code "-1".
                            ' Status "3" maps to P007, and status "5" maps to P008.
                            strMesgDesc = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "3" Then
                            strMesgDesc = "P007"
                        ElseIf StrLclRet(0) = "4" Then
                            ' Begin: Validate Child Approve
                            StrLclRet = objDAL.FnsDEPChkChildApprove(strUnqID, Actbs, strprid, strAcctid)
                            ' Status 4 runs the child-approval check again, and any validation
                            ' rows set the status to "0".
                            If StrLclRet(0) = "0" Then
                                DsVald = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                                For IntVald = 0 To DsVald.Tables(0).Rows.Count - 1
                                    Dim addval As String
                                    strerrmsg1 = objTTDepr.FNReadResource(DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), strLang, "MSG")
                                    addval = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsVald.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), "ERROR", addval, "")
                                    StrLclRet(0) = "0"
                                Next
                            End If
                            ' Unlike the first check, FnChkChildApproval runs here whether or not
                            ' validation rows were found.
                            FnChkChildApproval(strUnqID, dsOM, StrLclRet)
                            ' End: Validate Child Approve 
                            If StrLclRet(0) <> "-1" Then
                                ' Any status other than "-1" is treated as failure, and its
                                ' payload is wrapped together with dsOM for the caller.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                strRet(0) = "0"
                            End If
                            ' Manual approval reports V040 whether or not the check passed. The
                            ' pending record is deleted only when the status is "-1".
                            If IsAutoApprove = "N" Then
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                                    strMesgDesc = "V040"
                                End If
                                strMesgDesc = "V040"
                            End If
                        ElseIf StrLclRet(0) = "5" Then
                            strMesgDesc = "P008"
                        End If
                    End With

                    ' strMesgDesc is Nothing when no branch set it, and Visual Basic treats that
                    ' as equal to "", so no message is appended.
                    If strMesgDesc = "" Then
                        StrErrMsg = StrErrMsg
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMesgDesc, "PROCESS", objTTDepr.FNReadResource(strMesgDesc, strLang, "MSG"), "")
                    End If
                End If
                ' Every path returns StrLclRet except the master-update failure, which returns
                ' strRet.
                Return StrLclRet
            Catch ex As Exception
                ' Exceptions are rethrown unchanged, and this method does no cleanup of its own.
                Throw
            End Try
        End Function
    End Class
End Namespace

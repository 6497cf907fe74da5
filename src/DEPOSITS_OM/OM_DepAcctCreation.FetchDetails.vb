' Loads one deposit account for the account-creation screen and returns it as XML, with the path
' chosen by the mode in strOPRTN. In new ("N") and modify ("M") modes it first looks for a pending
' unauthorised record, and it reads the account master through FnsDEPSelAcctMst only when none is
' found ("0"); other modes, such as view ("V"), always read the master. The fetched account,
' customer, guardian, nominee, address, charge and interest-parameter data are merged with the
' request's own control tables into a new dsOM named "DETAIL". The rate of interest, the DDC flag
' and the screen task groups are then set by product group and account type. Class fields such as
' dsOM, ColnEntVar, strgroupID, strprid, strIntRate and HDNROI carry state between these steps,
' and the returned XML is rebuilt from dsOM and ColnEntVar at the end of every path that does not
' throw.
Imports System.Data.SqlClient
Imports TTGlobalDBCon
Imports THEMEPROCBSFRW
Imports TTSelect
Imports TTDepr
Imports TTUnAuth
Imports System.XML
Imports TTTxn
Imports TTSystemParam
Imports TTSystemLogin
Imports TTBankSystemParam
Imports TTAdd
Imports TTCustomer
Imports TTOM_Report
Imports TTAccMst
Imports TTOM_NomineeGuardian
Imports THEMEPROCBS

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

    ''' <summary>
    ''' Returns a three-element array: element 0 holds the status ("-1" on success, "0" for the two
    ''' handled failures at the end, otherwise left unset) and element 1 holds the screen XML;
    ''' element 2 is not assigned here. The mode comes from the field strOPRTN rather than from a
    ''' parameter, so it must be set before this runs.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim strRtn(2) As String
            Dim strTmp(2) As String
            Dim strFnRtn(2) As String
            Dim dsDep As New DataSet
            Dim dsApplnAddr As New DataSet
            Dim dsNomineeAddr As New DataSet

            Dim tbl As New DataTable("DEP_tDepAcctMst")
            Dim tblCus As New DataTable("CUS_tCusMst")
            Dim tblPrdROI As New DataTable("DEP_tPrdIntRateDetl")
            Dim tblApplntNom As New DataTable("DEP_tApplntNomneeDetl")
            Dim tblGridDtls As New DataTable("DEP_tApplntNomneeDetl")
            Dim tblAcctNom As New DataTable("DEP_tAcctNominLnk")
            Dim tblCharges As New DataTable("Dep_tAcctCharges")
            Dim tblAcctGuard As New DataTable("DEP_tAcctGuardLnk")
            Dim tblNomGuard As New DataTable("DEP_tNominGuardnLnk")
            Dim tblAppAddr As New DataTable("SAM_tAddDetl")
            Dim tblCntrl As New DataTable("TBLCONTROL")
            Dim tblCntrlDef As New DataTable("TBLCONTROLDEF")
            Dim tblHdnTsk As New DataTable("TBLOMTASK")

            Dim strStatus() As String

            Dim strAcctBrID As String
            Dim strCusID As String
            Dim strNomBrId As String
            Dim strGuardBrID As String
            Dim dsApplntNom As DataSet
            Dim dsAccParam As DataSet
            Dim dsStatus As DataSet
            Dim dsDDCNo As DataSet
            Dim iPrsn As Integer

            ' Fills dsOM and ColnEntVar from the request XML. Every later read of the request
            ' depends on this running first, including the keys read just below and the evBrId
            ' entity variable.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim dss As New DataSet
            Dim strstat() As String = New String(2) {}
            Dim strBrID As String
            Dim strSelPrdID As String
            Dim straccId As String
            ' The first DEP_tDepAcctMst row of the request must hold BrID, PrdID and AcctID. VB
            ' converts each one to String on assignment, so a DBNull in any of them raises an
            ' InvalidCastException, which falls to the Catch block.
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
            strSelPrdID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            straccId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            ' The pipe-joined key identifies the record to the unauthorised store, the
            ' account-level address lookup and the status routine. For branch "001", product "SB1"
            ' and account "42" it becomes "001|SB1|42".
            Me.strScrMVal = strBrID + "|" + strSelPrdID + "|" + straccId

            ' Copies are taken because a DataTable can belong to only one DataSet, and dsOM is
            ' later replaced by a new data set built from these tables. Each named table must
            ' exist in the request: Tables(name) yields Nothing for a missing table, and .Copy
            ' would then throw. These copies are also what goes back to the screen whenever the
            ' fetched data has no matching table.
            tbl = dsOM.Tables("DEP_tDepAcctMst").Copy
            tblGridDtls = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
            tblCntrl = dsOM.Tables("TBLCONTROL").Copy
            tblAcctNom = dsOM.Tables("DEP_tAcctNominLnk").Copy
            tblCntrlDef = dsOM.Tables("TBLCONTROLDEF").Copy
            tblNomGuard = dsOM.Tables("DEP_tNominGuardnLnk").Copy
            tblCharges = dsOM.Tables("Dep_tAcctCharges").Copy
            tblHdnTsk = dsOM.Tables("TBLOMTASK").Copy
            tblCus = dsOM.Tables("CUS_tCusMst").Copy
            tblAcctGuard = dsOM.Tables("DEP_tAcctGuardLnk").Copy

            ' The operating branch comes from the evBrId entity variable. It is written into the
            ' request's TBLCONTROL after tblCntrl was copied, so the copy does not carry it. That
            ' is why it is written again each time dsOM is rebuilt.
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid

            ' The group ID is parsed only when this call returns "-1". Otherwise strgroupID keeps
            ' whatever value the field already held, and every later branch on "SB", "NOSB", "FD"
            ' or "RD" uses that value.
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            If strgroup(0) = "-1" Then

                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")

            End If
            ' In new and modify modes, a pending unauthorised copy of the record is sought first,
            ' using the screen key and the operating branch. When one is found ("-1"), FnChkRtnDS
            ' turns it into the result, and the master fetches below run only if strFnRtn(0) ends
            ' up as "0". Other modes leave strFnRtn untouched here, and the branch taken for them
            ' does not test it.
            If strOPRTN = "M" Or strOPRTN = "N" Then
                strFnRtn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                If strFnRtn(0) = "-1" Then
                    strFnRtn = FnChkRtnDS(strUnqID, objTTDepr.FnXMLToDS(strFnRtn(1), ""), XMLstr, strOPRTN)
                End If
            End If

            ' New mode with nothing pending: the existing account named by the request keys is
            ' read from the master and its data fills the screen. A fresh account ID and a
            ' business-date deposit date are applied near the end of the method.
            If strOPRTN = "N" And strFnRtn(0) = "0" Then
                strFnRtn = objDAL.FnsDEPSelAcctMst(strUnqID, strOPRTN, strMnuID, _
                             strBrID, strSelPrdID, straccId, "")

                If strFnRtn(0) = "-1" Then
                    ' dsDep holds every table returned by the select. Each section below checks
                    ' for its own table before using it, apart from the master and customer
                    ' tables, which must be present.
                    dsDep = objTTDepr.FnXMLToDS(strFnRtn(1), "")

                    ' tbl takes the fetched master row. Data set table lookups are
                    ' case-insensitive when names differ only by case, so both
                    ' Tables("DEP_tDepAcctMst") and Tables("Dep_tDepAcctMst") below find this
                    ' table.
                    tbl = dsDep.Tables("DEP_tDepAcctMst").Copy
                    tbl.TableName = "DEP_tDepAcctMst"


                    ' CusID drives the customer address lookup below. AcctBrID falls back to the
                    ' request's branch when the fetched master has no such column, so the account
                    ' branch description lookup always gets a value.
                    strCusID = dsDep.Tables("DEP_tDepAcctMst").Rows(0)("CusID")
                    If dsDep.Tables("DEP_tDepAcctMst").Columns.Contains("AcctBrID") Then
                        strAcctBrID = dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AcctBrID")
                    Else
                        strAcctBrID = strBrID
                    End If
                    dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = FnGenID(strUnqID, strprid, strBrID)

                    ' The fetched customer table arrives as "Cus_tCusMst" and is renamed to the
                    ' casing of the request's table, which it replaces in the rebuilt dsOM.
                    tblCus = dsDep.Tables("Cus_tCusMst").Copy
                    tblCus.TableName = "CUS_tCusMst"

                    ' Guardian data from the master replaces the request copy only for a minor
                    ' account. The account type is upper-cased first, so "minacct" also matches.
                    ' For any other type the request's DEP_tAcctGuardLnk is kept, and when this
                    ' branch does run, a first guardian row must exist.
                    If dsDep.Tables.Contains("DEP_tAcctGuardLnk") Then
                        If UCase(dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                            tblAcctGuard = dsDep.Tables("DEP_tAcctGuardLnk").Copy
                            strGuardBrID = dsDep.Tables("DEP_tAcctGuardLnk").Rows(0)("GuardBrID")
                            tblAcctGuard.TableName = "DEP_tAcctGuardLnk"
                        End If
                    End If
                    ' Nominee rows are taken from DEP_tApplntNomneeDetl, but this block runs only
                    ' when DEP_tAcctNominLnk is present. The two tables are paired by row
                    ' position, so the link table needs at least as many rows as the nominee
                    ' table. The first nominee row supplies strNomBrId, so it must exist.
                    If dsDep.Tables.Contains("DEP_tAcctNominLnk") Then
                        tblApplntNom = dsDep.Tables("DEP_tApplntNomneeDetl").Copy
                        strNomBrId = dsDep.Tables("DEP_tApplntNomneeDetl").Rows(0)("Nomin_BrID")
                        tblApplntNom.TableName = "DEP_tApplntNomneeDetl"
                        tblApplntNom.Columns.Add("NominReln", Type.GetType("System.String"))
                        tblApplntNom.Columns.Add("IfExists", Type.GetType("System.String"))
                        tblApplntNom.Columns.Add("NomAddr", Type.GetType("System.String"))
                        ' Each nominee receives its relation and IfExists flag from the link row
                        ' at the same position. Its address is fetched by NominID with type "NOM"
                        ' and stored as attribute-format XML text in NomAddr. A failed address
                        ' fetch leaves NomAddr empty for that nominee only and does not stop the
                        ' loop.
                        For iPrsn = 0 To tblApplntNom.Rows.Count - 1

                            tblApplntNom.Rows(iPrsn)("NominReln") = dsDep.Tables("DEP_tAcctNominLnk").Rows(iPrsn)("NominReln")
                            tblApplntNom.Rows(iPrsn)("IfExists") = dsDep.Tables("DEP_tAcctNominLnk").Rows(iPrsn)("IfExists")

                            strTmp = objAdds.FuncFetchAddDetail(strUnqID, dsDep.Tables("DEP_tAcctNominLnk").Rows(iPrsn)("NominID"), "NOM", "")
                            If strTmp(0) = "-1" Then
                                dsNomineeAddr = New DataSet
                                dsNomineeAddr = objTTDepr.FnXMLToDS(strTmp(1), "")
                                tblApplntNom.Rows(iPrsn)("NomAddr") = objTTDepr.FnXMLInAttrFrmt(dsNomineeAddr)
                            End If
                        Next

                        ' The enriched nominee table is placed in a data set named "NewDataSet" as
                        ' table "ITEMDET" and serialized into NominDtls_GrdXml. The screen grid
                        ' therefore receives it as one XML string inside TBLCONTROL rather than as
                        ' a separate table.
                        tblApplntNom.TableName = "ITEMDET"
                        dsApplntNom = New DataSet("NewDataSet")
                        dsApplntNom.Tables.Add(tblApplntNom)
                        tblCntrl.Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsApplntNom)
                    End If
                    ' With an account-level address ("Y"), the address is read by the screen key
                    ' with type "DepCus" and its first row is marked "U". Otherwise the customer's
                    ' address is read by CusID, its PURPOSE and ID columns are dropped, and its
                    ' first row is marked "I". In both cases the result goes into ApplnAddr as
                    ' attribute XML.
                    If (dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y") Then
                        strTmp = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "DepCus", "1")
                        If strTmp(0) = "-1" Then
                            dsApplnAddr = New DataSet
                            dsApplnAddr = objTTDepr.FnXMLToDS(strTmp(1), "")
                            dsApplnAddr.Tables(0).Rows(0)("STATUS") = "U"
                            tblCntrl.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsApplnAddr)
                        Else
                            ' Setting "-1" after a failed lookup lets the data set rebuild below
                            ' run even without an address; ApplnAddr then keeps the value the
                            ' request supplied.
                            strTmp(0) = "-1"
                        End If
                    Else
                        strTmp = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "Cus", "")
                        If strTmp(0) = "-1" Then
                            dsApplnAddr = New DataSet
                            dsApplnAddr = objTTDepr.FnXMLToDS(strTmp(1), "")
                            dsApplnAddr.Tables(0).Columns.Remove("PURPOSE")
                            dsApplnAddr.Tables(0).Columns.Remove("ID")
                            dsApplnAddr.Tables(0).Rows(0)("STATUS") = "I"
                            tblCntrl.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsApplnAddr)
                        Else
                            strTmp(0) = "-1"
                        End If
                    End If

                    ' Builds a pipe-separated charge list from the first column of each fetched
                    ' charge row and appends it to the request's ChargeId value. With rows "C1",
                    ' "C2" and "C3", indexes 0 and 1 add "C1|" and "C2|", and the last index adds
                    ' "C3", giving "C1|C2|C3". A single row adds just its own value.
                    If (dsDep.Tables.Contains("Dep_tAcctCharges")) Then
                        For idx As Integer = 0 To dsDep.Tables("Dep_tAcctCharges").Rows.Count - 1
                            If dsDep.Tables("Dep_tAcctCharges").Rows.Count - 1 = idx Or dsDep.Tables("Dep_tAcctCharges").Rows.Count = 1 Then
                                tblCharges.Rows(0)("ChargeId") += dsDep.Tables("Dep_tAcctCharges").Rows(idx)(0)
                            Else
                                tblCharges.Rows(0)("ChargeId") += (dsDep.Tables("Dep_tAcctCharges").Rows(idx)(0) + "|")
                            End If
                        Next idx
                        tblCharges.TableName = "Dep_tAcctCharges"
                    End If

                    ' Interest parameters are looked up by the request's branch, product and
                    ' account. The first result table is renamed "ITEMDET" and stored as attribute
                    ' XML in the param column; any other result leaves param as the request sent
                    ' it.
                    strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strSelPrdID, straccId)
                    If strAccparam(0) = "-1" Then
                        dsAccParam = objTTDepr.FnXMLToDS(strAccparam(1).ToString(), "")
                        dsAccParam.Tables(0).TableName = "ITEMDET"
                        tblCntrl.Rows(0)("param") = objTTDepr.FnXMLInAttrFrmt(dsAccParam)
                    End If

                    If strTmp(0) = "-1" Then


                        ' dsOM is replaced by a new data set named "DETAIL". It holds the fetched
                        ' tables where they exist and the request copies otherwise. Every table
                        ' here came from Copy, so none already belongs to a data set, which
                        ' Tables.Add requires.
                        dsOM = New DataSet
                        dsOM.Tables.Add(tbl)

                        dsOM.Tables.Add(tblCus)

                        dsOM.Tables.Add(tblCntrl)
                        dsOM.Tables.Add(tblAcctGuard)

                        dsOM.Tables.Add(tblGridDtls)
                        dsOM.Tables.Add(tblAcctNom)
                        dsOM.Tables.Add(tblNomGuard)
                        dsOM.Tables.Add(tblCharges)
                        dsOM.Tables.Add(tblCntrlDef)
                        dsOM.Tables.Add(tblHdnTsk)
                        dsOM.DataSetName = "DETAIL"

                        ' Restores the operating branch. The copied TBLCONTROL lacks it because
                        ' the copy was taken before the value was first set.
                        dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid

                        ' Outside view mode, the rate comes from FnGetROI, using the field
                        ' strprid, the deposit date, the special rate ID and the interest
                        ' deviation. SB and NOSB pass zero period and amount, FD passes months,
                        ' days and amount, and RD passes months only. In view mode, FnGetAcctROI
                        ' reads the account's own rate by its keys and deposit date, and the call
                        ' is the same for all three groups.
                        If strOPRTN <> "V" Then
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", "0", _
                                                                0, 0, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), _
                                                                dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", _
                                                                dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), _
                                                                dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepAmt"), _
                                                                  dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                  dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                            ElseIf strgroupID = "RD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", _
                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), _
                                        dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                            End If
                        Else
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, straccId, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))

                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, straccId, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))
                            ElseIf strgroupID = "RD" Then
                                strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, straccId, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))
                            End If
                        End If

                        If strOPRTN <> "V" Then
                            ' Outside view mode SB sets HdnSettlemt to "N" and NOSB to "Y".
                            ' Other groups keep the request value.
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                If strgroupID = "SB" Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "N"
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "Y"
                                End If
                            End If


                        End If

                        ' The DDC flag is copied from IsDDCReq whether the lookup returns "-1" or
                        ' "0", since both results are parsed as XML here. strFnRtn is reused for
                        ' this call, but its status is set back to "-1" before the XML is built,
                        ' so this result does not decide the returned status.
                        If strOPRTN <> "V" Then
                            strFnRtn = objDAL.FnGetDDCNo(strUnqID, strprid)
                            If strFnRtn(0) = "-1" Then
                                dsDDCNo = objTTDepr.FnXMLToDS(strFnRtn(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")
                            ElseIf strFnRtn(0) = 0 Then
                                dsDDCNo = objTTDepr.FnXMLToDS(strFnRtn(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")
                            End If
                        End If
                        ' strIntRate(0) is compared with the number -1, so VB converts the string
                        ' and "-1" matches. HDNROI keeps the whole rate data set as attribute XML.
                        ' ROI receives that text when at least one table came back, and "0.00"
                        ' when the result had no tables.
                        If strIntRate(0) = -1 Then
                            dsIntRate = New DataSet
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then

                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"

                            End If
                        End If

                    End If
                    ' The branch name fetched for the request keys goes into a DBrID column added
                    ' here. Columns.Add throws if a column of that name already exists, so the
                    ' master table must not carry DBrID on arrival.
                    strstat = objDAL.FnGetDescFld(strUnqID, strBrID, strSelPrdID, straccId)
                    If strstat(0) = "-1" Then
                        dss = objTTDepr.FnXMLToDS(strstat(1).ToString, "")
                        dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DBrID")
                        dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctID")
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DBrID") = dss.Tables(0).Rows(0)("BrName")
                    End If
                    ' The account branch description is looked up from strAcctBrID and strNomBrId.
                    ' strNomBrId is still Nothing when no nominee link table was fetched. The text
                    ' lands in a new DAcctBrID column taken from the first result row.
                    strstat = objDAL.FnGetAcctbrDescFld(strUnqID, strAcctBrID, strNomBrId)

                    If strstat(0) = "-1" Then
                        dss = objTTDepr.FnXMLToDS(strstat(1).ToString, "")
                        dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctBrID")
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DAcctBrID") = dss.Tables(0).Rows(0)("AcctBrID")
                    End If
                    ' And binds tighter than Or, so FD always receives this CBOSplAcctType
                    ' setting, while RD receives it only outside view mode.
                    If strgroupID = "FD" Or (strgroupID = "RD") And strOPRTN <> "V" Then
                        FnTaskGroup(dsOM, "CBOSplAcctType", "n", "y", "n", "y", "y", Nothing, True)
                    End If
                    FntaskgroupPB(dsOM)

                    ' The account type decides the grid task. Single, joint and the other listed
                    ' types show the grid and apply the minor-applicant group. A minor account
                    ' sets "Minor Account" and applies the nominee, guardian and minor groups. Any
                    ' other type hides the grid and applies all of them. The task name is written
                    ' into ColnEntVar, which the serialization step reads.
                    If (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "JNTLY") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "EOS") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "FORS") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "ATOU") Then
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")

                        ' This test compares without UCase, so a lower-case "slf" passes the check
                        ' above but not this one.
                        If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType") = "SLF" And strOPRTN <> "V" Then
                            FnTaskGroup(dsOM, "TTNNoofAllowPersn", "n", "n", "n", "y", "n", Nothing, True)
                        End If
                        FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                    Else
                        If (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT") Then
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Minor Account")
                            FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                            If strOPRTN <> "V" Then
                                FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                            End If
                        Else
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                            If strOPRTN <> "V" Then
                                FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                            End If

                            FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                        End If
                    End If

                    'code to change the formatting of xml string
                    strFnRtn(0) = "-1"
                    ' Runs before FuncSetXMLString, which reads the same ColnEntVar, so whatever
                    ' this call places there is included in the XML built next.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                    strFnRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If

            End If
            ' Every mode other than "N" can reach this fetch: "M" only when no pending record was
            ' found (status "0"), and "V" or any other mode always. Under VB precedence the
            ' condition reads (M and "0") or (not M).
            If strOPRTN <> "N" Then
                If (strOPRTN = "M") And (strFnRtn(0) = "0") Or (strOPRTN <> "M") Then
                    strFnRtn = objDAL.FnsDEPSelAcctMst(strUnqID, strOPRTN, strMnuID, _
                                 strBrID, strSelPrdID, straccId, "")

                    ' The assembly here matches the new-mode path, with two differences: the
                    ' fetched account ID is kept, and FD also receives a CBOPayModeID task group
                    ' further down.
                    If strFnRtn(0) = "-1" Then
                        dsDep = objTTDepr.FnXMLToDS(strFnRtn(1), "")

                        tbl = dsDep.Tables("DEP_tDepAcctMst").Copy
                        tbl.TableName = "DEP_tDepAcctMst"


                        strCusID = dsDep.Tables("DEP_tDepAcctMst").Rows(0)("CusID")
                        If dsDep.Tables("DEP_tDepAcctMst").Columns.Contains("AcctBrID") Then
                            strAcctBrID = dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AcctBrID")
                        Else
                            strAcctBrID = strBrID
                        End If


                        tblCus = dsDep.Tables("Cus_tCusMst").Copy
                        tblCus.TableName = "CUS_tCusMst"

                        If dsDep.Tables.Contains("DEP_tAcctGuardLnk") Then
                            If UCase(dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                                tblAcctGuard = dsDep.Tables("DEP_tAcctGuardLnk").Copy
                                strGuardBrID = dsDep.Tables("DEP_tAcctGuardLnk").Rows(0)("GuardBrID")
                                tblAcctGuard.TableName = "DEP_tAcctGuardLnk"
                            End If
                        End If
                        If dsDep.Tables.Contains("DEP_tAcctNominLnk") Then
                            tblApplntNom = dsDep.Tables("DEP_tApplntNomneeDetl").Copy
                            strNomBrId = dsDep.Tables("DEP_tApplntNomneeDetl").Rows(0)("Nomin_BrID")
                            tblApplntNom.TableName = "DEP_tApplntNomneeDetl"
                            tblApplntNom.Columns.Add("NominReln", Type.GetType("System.String"))
                            tblApplntNom.Columns.Add("IfExists", Type.GetType("System.String"))
                            For iPrsn = 0 To tblApplntNom.Rows.Count - 1

                                tblApplntNom.Rows(iPrsn)("NominReln") = dsDep.Tables("DEP_tAcctNominLnk").Rows(iPrsn)("NominReln")
                                tblApplntNom.Rows(iPrsn)("IfExists") = dsDep.Tables("DEP_tAcctNominLnk").Rows(iPrsn)("IfExists")

                                strTmp = objAdds.FuncFetchAddDetail(strUnqID, dsDep.Tables("DEP_tAcctNominLnk").Rows(iPrsn)("NominID"), "NOM", "")
                                If strTmp(0) = "-1" Then
                                    dsNomineeAddr = New DataSet
                                    dsNomineeAddr = objTTDepr.FnXMLToDS(strTmp(1), "")
                                    tblApplntNom.Rows(iPrsn)("NomAddr") = objTTDepr.FnXMLInAttrFrmt(dsNomineeAddr)
                                End If
                            Next

                            tblApplntNom.TableName = "ITEMDET"
                            dsApplntNom = New DataSet("NewDataSet")
                            dsApplntNom.Tables.Add(tblApplntNom)
                            tblCntrl.Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsApplntNom)
                        End If
                        If dsDep.Tables("DEP_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y" Then
                            strTmp = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "DepCus", "1")
                            If strTmp(0) = "-1" Then
                                dsApplnAddr = New DataSet
                                dsApplnAddr = objTTDepr.FnXMLToDS(strTmp(1), "")
                                dsApplnAddr.Tables(0).Rows(0)("STATUS") = "U"
                                tblCntrl.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsApplnAddr)
                            Else
                                strTmp(0) = "-1"
                            End If
                        Else
                            strTmp = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "Cus", "")
                            If strTmp(0) = "-1" Then
                                dsApplnAddr = New DataSet
                                dsApplnAddr = objTTDepr.FnXMLToDS(strTmp(1), "")
                                dsApplnAddr.Tables(0).Columns.Remove("PURPOSE")
                                dsApplnAddr.Tables(0).Columns.Remove("ID")
                                dsApplnAddr.Tables(0).Rows(0)("STATUS") = "I"
                                tblCntrl.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsApplnAddr)
                            Else
                                strTmp(0) = "-1"
                            End If
                        End If

                        If (dsDep.Tables.Contains("Dep_tAcctCharges")) Then
                            For idx As Integer = 0 To dsDep.Tables("Dep_tAcctCharges").Rows.Count - 1

                                If dsDep.Tables("Dep_tAcctCharges").Rows.Count - 1 = idx Or dsDep.Tables("Dep_tAcctCharges").Rows.Count = 1 Then
                                    tblCharges.Rows(0)("ChargeId") += dsDep.Tables("Dep_tAcctCharges").Rows(idx)(0)
                                Else
                                    tblCharges.Rows(0)("ChargeId") += (dsDep.Tables("Dep_tAcctCharges").Rows(idx)(0) + "|")
                                End If

                            Next idx
                            tblCharges.TableName = "Dep_tAcctCharges"
                        End If

                        strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strSelPrdID, straccId)
                        If strAccparam(0) = "-1" Then
                            dsAccParam = objTTDepr.FnXMLToDS(strAccparam(1).ToString(), "")
                            dsAccParam.Tables(0).TableName = "ITEMDET"
                            tblCntrl.Rows(0)("param") = objTTDepr.FnXMLInAttrFrmt(dsAccParam)
                        End If

                        ' As in the new-mode path, strTmp(0) is "-1" after either address branch,
                        ' so the rebuild follows every successful master fetch.
                        If strTmp(0) = "-1" Then

                            dsOM = New DataSet
                            dsOM.Tables.Add(tbl)

                            dsOM.Tables.Add(tblCus)

                            dsOM.Tables.Add(tblCntrl)
                            dsOM.Tables.Add(tblAcctGuard)

                            dsOM.Tables.Add(tblGridDtls)
                            dsOM.Tables.Add(tblAcctNom)
                            dsOM.Tables.Add(tblNomGuard)
                            dsOM.Tables.Add(tblCharges)
                            dsOM.Tables.Add(tblCntrlDef)
                            dsOM.Tables.Add(tblHdnTsk)

                            dsOM.DataSetName = "DETAIL"

                            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid

                            ' Rate selection follows the same group rules as in new mode: product
                            ' rules outside view mode, and the account's stored rate in view mode.
                            If strOPRTN <> "V" Then
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", _
                                                                    0, 0, 0, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                                ElseIf strgroupID = "FD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", _
                                                                    dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepAmt"), _
                                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), _
                                                                      dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                                ElseIf strgroupID = "RD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", _
                                            dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), _
                                            dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                                End If
                            Else
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                    strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, straccId, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))

                                ElseIf strgroupID = "FD" Then
                                    strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, straccId, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))
                                ElseIf strgroupID = "RD" Then
                                    strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, straccId, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"))
                                End If
                            End If

                            If strOPRTN <> "V" Then
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                    If strgroupID = "SB" Then
                                        dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "N"
                                    Else
                                        dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "Y"
                                    End If
                                End If
                            End If

                            ' The DDC result is again overwritten by the "-1" status set before
                            ' serialization, so it does not affect the returned status.
                            If strOPRTN <> "V" Then
                                strFnRtn = objDAL.FnGetDDCNo(strUnqID, strprid)
                                If strFnRtn(0) = "-1" Then
                                    dsDDCNo = objTTDepr.FnXMLToDS(strFnRtn(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")
                                ElseIf strFnRtn(0) = 0 Then
                                    dsDDCNo = objTTDepr.FnXMLToDS(strFnRtn(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")
                                End If
                            End If
                            If strIntRate(0) = -1 Then
                                dsIntRate = New DataSet
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                If dsIntRate.Tables.Count > 0 Then

                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"

                                End If
                            End If

                        End If
                        strstat = objDAL.FnGetDescFld(strUnqID, strBrID, strSelPrdID, straccId)
                        If strstat(0) = "-1" Then
                            dss = objTTDepr.FnXMLToDS(strstat(1).ToString, "")
                            dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DBrID")
                            dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctID")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DBrID") = dss.Tables(0).Rows(0)("BrName")
                        End If
                        strstat = objDAL.FnGetAcctbrDescFld(strUnqID, strAcctBrID, strNomBrId)

                        If strstat(0) = "-1" Then
                            dss = objTTDepr.FnXMLToDS(strstat(1).ToString, "")
                            dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctBrID")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DAcctBrID") = dss.Tables(0).Rows(0)("AcctBrID")
                        End If
                        ' Precedence works as in the new-mode path: FD in every mode and RD
                        ' outside view mode. Only FD then adds a CBOPayModeID task group with its
                        ' own flag pattern.
                        If strgroupID = "FD" Or (strgroupID = "RD") And strOPRTN <> "V" Then
                            FnTaskGroup(dsOM, "CBOSplAcctType", "n", "y", "n", "y", "y", Nothing, True)
                            If strgroupID = "FD" Then
                                FnTaskGroup(dsOM, "CBOPayModeID", "y", "y", "n", "n", "n", Nothing, True)
                            End If
                        End If
                        FntaskgroupPB(dsOM)

                        If (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "JNTLY") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "EOS") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "FORS") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "ATOU") Then
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                            If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType") = "SLF" And strOPRTN <> "V" Then
                                FnTaskGroup(dsOM, "TTNNoofAllowPersn", "n", "n", "n", "y", "n", Nothing, True)
                            End If
                            FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                        Else
                            If (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT") Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Minor Account")
                                FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                If strOPRTN <> "V" Then
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                End If
                            Else
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                                If strOPRTN <> "V" Then
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                End If

                                FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                            End If
                        End If

                        'code to change the formatting of xml string
                        strFnRtn(0) = "-1"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                        strFnRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                End If
            End If

            ' Runs after either fetch path, whether or not that fetch succeeded. In view mode an
            ' FD account receives DynTlBrChange "P|Y" in TBLCONTROLDEF and a further CBOPayModeID
            ' task group, applied after any set during the fetch.
            If strgroupID = "FD" Then
                If strOPRTN = "V" Then
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                    FnTaskGroup(dsOM, "CBOPayModeID", "n", "y", "y", "n", "n", Nothing, True)
                End If
            End If
            ' For modify and view modes, the record status is read with the keys from whichever
            ' dsOM is current, either the request's or the rebuilt one. Its SendToEdit, LstModBy
            ' and LstModDt values are copied into entity variables for the screen.
            dsStatus = New DataSet
            If strOPRTN = "M" Or strOPRTN = "V" Then
                strStatus = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID"))
                If strStatus(0) = "-1" Then

                    dsStatus = objTTDepr.FnXMLToDS(strStatus(1), "")
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                End If
            End If

            If strOPRTN = "M" Or strOPRTN = "N" Then
                ' Used only for the approval check below.
                Dim objDALCmn As New DAL_SAMCommon

                If strOPRTN = "N" Then

                    ' In new mode the account ID is generated from the field strprid and the
                    ' request branch, and AltID mirrors it. Both overwrite the values carried by
                    ' the fetched account.
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = FnGenID(strUnqID, strprid, strBrID)

                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AltID") = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt") 'open date is according to business date

                End If

                ' The fields BrId, PrdId and AcctId take the final keys, including the generated
                ' ID in new mode, and the approval check below reads them.
                BrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
                PrdId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
                AcctId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")

                ' NOSB in both modes, and RD only in modify mode, apply the TTFTXTDDCNo task
                ' group.
                If strgroupID = "NOSB" Or (strgroupID = "RD" And strOPRTN = "M") Then
                    FnTaskGroup(dsOM, "TTFTXTDDCNo", "y", "y", "n", "n", "n", Nothing, True)
                End If


                ' Once the account is approved, DisableAll is set and each group applies a fixed
                ' list of controls through FnTaskGroup. Most controls receive "y" as the first
                ' flag, while CBOIntDev and TTNIntDevPerc receive "n" in every group. Other groups
                ' fall through with only DisableAll set.
                If objDALCmn.FnIsApprovedAcct(strUnqID, BrId, PrdId, AcctId) Then
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"
                    ' SB and NOSB add CBODeliveryMode to the "y" list and give both rate buttons
                    ' "n".
                    If strgroupID = "SB" Or strgroupID = "NOSB" Then
                        FnTaskGroup(dsOM, "CHKIfExists", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CHKIsMinor", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOAccType", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                        FnTaskGroup(dsOM, "CHKAcctLvlAddr", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "IMGAppSign", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "MULRemarks", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        ' TXTNomin_BrID passes Nothing as the seventh argument, where neighbouring
                        ' controls pass an empty string; the same holds in each group.
                        FnTaskGroup(dsOM, "TXTNomin_BrID", "y", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TXTNominID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "ADDNomAddrs", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTApplnLName", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTNominReln", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOPrdSplRateID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "ADDApplnAddr", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBODeliveryMode", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                        FnTaskGroup(dsOM, "CBOIntDev", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)

                        FnTaskGroup(dsOM, "BTNRateofInt", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "BTNintparam", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                    ElseIf strgroupID = "FD" Then
                        FnTaskGroup(dsOM, "CHKIfExists", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CHKIsMinor", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "IMGAppSign", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOAccType", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                        FnTaskGroup(dsOM, "CHKAcctLvlAddr", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "MULRemarks", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTNomin_BrID", "y", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TXTNominID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTApplnLName", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTNominReln", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "ADDNomAddrs", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOPrdSplRateID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "ADDApplnAddr", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                        FnTaskGroup(dsOM, "CBOIntDev", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TTNPerdMnth", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TTNPerdDays", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "BTNRateofInt", "y", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                    ElseIf strgroupID = "RD" Then
                        FnTaskGroup(dsOM, "CHKIfExists", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CHKIsMinor", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "IMGAppSign", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOAccType", "y", Nothing, Nothing, Nothing, Nothing, "", True)

                        FnTaskGroup(dsOM, "CHKAcctLvlAddr", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "MULRemarks", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBrID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tAcctGuardLnk", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTNomin_BrID", "y", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TXTNominID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "ADDNomAddrs", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTApplnLName", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTNominReln", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOPrdSplRateID", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "ADDApplnAddr", "y", Nothing, Nothing, Nothing, Nothing, "", True)
                        FnTaskGroup(dsOM, "CBOIntDev", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "TTNPerdMnth", "n", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "BTNRateofInt", "y", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                        FnTaskGroup(dsOM, "BTNintparam", "y", Nothing, Nothing, Nothing, Nothing, Nothing, True)

                    End If
                End If
            End If

            ' The XML is rebuilt here on every path, replacing any earlier strFnRtn(1). This way
            ' the changes made after the fetch, such as the FD view settings, the record status,
            ' the generated ID and the approval task groups, are included.
            strFnRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ' Status mapping: "-1" returns the XML as success. A "0" in view mode can only come
            ' from the master select here, and it returns "0" with message P019. A "6" from the
            ' pending check or the select returns "0" with P010. Messages are read from resources
            ' in strLang and appended before reserializing, and any other status leaves both
            ' elements Nothing.
            If strFnRtn(0) = "-1" Then

                strRtn(0) = "-1"
                strRtn(1) = strFnRtn(1)

            ElseIf (strFnRtn(0) = "0") And strOPRTN = "V" Then
                strRtn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strFnRtn(0) = "6" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRtn(0) = "0"
            End If
            Return strRtn

        Catch ex As Exception

            ' On any exception the connection held for this unique ID is closed. Throw then
            ' rethrows the same exception, keeping its original stack trace for the caller.
            objTxn.FuncCloseConnection(strUnqID)
            Throw

        Finally

        End Try
    End Function

End Class

End Namespace

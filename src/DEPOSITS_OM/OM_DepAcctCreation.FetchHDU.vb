' Loads the record named by the request's HDU key for the deposit account creation screen and
' returns it as response XML. The request XML is parsed into the shared dataset dsOM, and the
' account key and HDU key are read from it. The operation code in strOPRTN picks the source: the
' draft store for "G", the unauthorized store for "U", or, for "H", the account master and its
' linked records read from the data layer. The "H" path rebuilds dsOM from fetched tables plus
' copies of the request's tables, stores nominee, address and parameter grids as XML strings in
' the TBLCONTROL row, and sets entity variables that decide which grid controls are shown. Each
' path that returns serializes dsOM, the entity collection and messages into a three-element array
' whose first element is "-1" on success.
Option Strict Off
Option Explicit On

Imports THEMEPROCBS.DEPOSITS_BUSINESSLAYER
Imports System.Data
Imports OM_Reports.OMReports
Imports DAL_LOANS
Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTDraft

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation
#Region "Global Variables"
#End Region
#Region "Public Functions"
    Public Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            ' Each array has three elements (indexes 0 to 2); element 0 carries the status, where
            ' "-1" means success, and element 1 carries the XML payload.
            Dim strError(2), strXML(2), strGrpLvlType(2) As String
            Dim dsacctmst, dsAddress As New DataSet
            Dim dsAcct As New DataSet
            Dim dsCustDtl, dsacctCusts As New DataSet
            ' The tables are created empty with their final names so the "H" branch can replace
            ' them. Paths other than "H" never use them.
            Dim dtAcctMst As New DataTable("DEP_tDepAcctMst")
            Dim dtApplntNomneeDetl As New DataTable("DEP_tApplntNomneeDetl")
            Dim dtCusts As New DataTable("DEP_tApplntNomneeDetl")
            Dim dtAcctCharges As New DataTable("Dep_tAcctCharges")
            Dim dtAcctNominLnk As New DataTable("DEP_tAcctNominLnk")
            Dim dtCusMst As New DataTable("CUS_tCusMst")
            Dim dtAcctGuardLnk As New DataTable("DEP_tAcctGuardLnk")
            Dim dtNominGuardnLnk As New DataTable("DEP_tNominGuardnLnk")
            Dim dtSAM_tAddDetl As New DataTable("SAM_tAddDetl")
            Dim dtTBLCONTROL As New DataTable("TBLCONTROL")
            Dim dtTBLCONTROLDEF As New DataTable("TBLCONTROLDEF")
            Dim dtTBLOMTASK As New DataTable("TBLOMTASK")
            Dim dsAcctAddDtls As New DataSet
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Assumes the request holds at least one account master row. strScrMVal joins the
            ' three key parts, so branch B1, product P1 and account A1 give "B1|P1|A1".
            Dim strAcctBrID As String = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            Dim strAcctPrd As String = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            Dim strAcctgID As String = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            strScrMVal = strAcctBrID & "|" & strAcctPrd & "|" & strAcctgID
            ' An empty HDU key takes the no-record branch below and ends with the V017 validation
            ' message.
            strKeyID = (dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            ' On success, only the first row's GroupID is kept. On failure, strgroupID keeps
            ' whatever value it already had.
            If (strgroup(0) = "-1") Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
            End If
            ' Set before any branching so that an exception in any branch makes the catch block
            ' close the connection for this unique ID.
            strTxnFlg = "Y"
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            If strKeyID = "" Then
                'No HDU is available.
                strError(0) = "0"
                ' This payload does not survive: the final serialization at the end replaces
                ' element 1 with the XML built from dsOM.
                strError(1) = XMLstr
            Else
                If strOPRTN = "G" Then 'User clicks Modify Option from the Action combo, the HDU is taken from the Draft Table
                    strError = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    ' When the draft fetch succeeds, its XML is converted to a dataset and checked
                    ' by FnChkRtnDS. When it fails, the status stays as the failing call returned
                    ' it.
                    If strError(0) = "-1" Then strError = FnChkRtnDS(strUnqID, objTTDepr.FnXMLToDS(strError(1), ""), XMLstr, strOPRTN)
                Else
                    If strOPRTN = "U" Then            'User clicks the Unauthorized tab, the Unauthorized Record is retrieved from the UnAuthorized Table
                        strError = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strError(0) = "-1" Then strError = FnChkRtnDS(strUnqID, objTTDepr.FnXMLToDS(strError(1), ""), XMLstr, strOPRTN)
                    Else
                        If strOPRTN = "H" Then    'User clicks the History tab, the History Record is retrieved from the History Table
                            ' The request's tables are copied because dsOM is replaced by a new
                            ' dataset further down. Copy returns detached tables that keep their
                            ' data and can join the new dataset, since a DataTable can belong to
                            ' only one DataSet.
                            dtCusts = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
                            dtAcctNominLnk = dsOM.Tables("DEP_tAcctNominLnk").Copy
                            dtCusMst = dsOM.Tables("CUS_tCusMst").Copy
                            dtTBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
                            dtTBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
                            dtNominGuardnLnk = dsOM.Tables("DEP_tNominGuardnLnk").Copy
                            dtAcctCharges = dsOM.Tables("Dep_tAcctCharges").Copy

                            dtTBLOMTASK = dsOM.Tables("TBLOMTASK").Copy
                            dtAcctGuardLnk = dsOM.Tables("DEP_tAcctGuardLnk").Copy

                            strError = objDAL.FnsDEPSelAcctMst(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                            If (strError(0) = "-1") Then
                                dsacctmst = objTTDepr.FnXMLToDS(strError(1), "")
                                ' Copied so the table is detached from dsacctmst and can be added
                                ' to the new dsOM. The four D-prefixed columns are set to empty
                                ' strings on row 0 only, which assumes the history query returned
                                ' at least one row.
                                dtAcctMst = dsacctmst.Tables("DEP_tDepAcctMst").Copy()
                                dtAcctMst.Columns.Add("DBrID", GetType(String))
                                dtAcctMst.Columns.Add("DPrdID", GetType(String))
                                dtAcctMst.Columns.Add("DIntrodNo", GetType(String))
                                dtAcctMst.Columns.Add("DCusID", GetType(String))
                                dtAcctMst.Rows(0)("DBrID") = ""
                                dtAcctMst.Rows(0)("DPrdID") = ""
                                dtAcctMst.Rows(0)("DIntrodNo") = ""
                                dtAcctMst.Rows(0)("DCusID") = ""
                                dtAcctMst.TableName = "DEP_tDepAcctMst"

                                dtCusMst = dsacctmst.Tables("CUS_tCusMst").Copy
                                dtCusMst.TableName = "CUS_tCusMst"

                                ' UCase makes the account type test case-insensitive. Only MINACCT
                                ' accounts take the guardian link from history; other accounts
                                ' keep the request's copy.
                                If UCase(dsacctmst.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "MINACCT" Then
                                    dtAcctGuardLnk = dsacctmst.Tables("DEP_tAcctGuardLnk").Copy()
                                    dtAcctGuardLnk.TableName = "DEP_tAcctGuardLnk"
                                End If

                                Dim strAcctCusID As String = dsacctmst.Tables("DEP_tDepAcctMst").Rows(0).Item("cusID")
                                ' Nominee details are rebuilt only when history returned both the
                                ' link table and the detail table.
                                If dsacctmst.Tables.Contains("DEP_tAcctNominLnk") And dsacctmst.Tables.Contains("DEP_tApplntNomneeDetl") Then

                                    dtApplntNomneeDetl = dsacctmst.Tables("DEP_tApplntNomneeDetl").Copy()
                                    dtApplntNomneeDetl.TableName = "DEP_tApplntNomneeDetl"

                                    dtApplntNomneeDetl.Columns.Add("NominReln", GetType(String))
                                    dtApplntNomneeDetl.Columns.Add("IfExists", GetType(String))
                                    dtApplntNomneeDetl.Columns.Add("NomAddr", GetType(String))

                                    dtApplntNomneeDetl.Columns.Add("GrdRecStatus", GetType(String))
                                    For intNomCOunt As Integer = 0 To dtApplntNomneeDetl.Rows.Count - 1

                                        ' Rows are paired by index, so link row i must describe
                                        ' detail row i. The link table needs at least as many rows
                                        ' as the detail table.
                                        dtApplntNomneeDetl.Rows(intNomCOunt)("NominReln") = dsacctmst.Tables("DEP_tAcctNominLnk").Rows(intNomCOunt)("NominReln")

                                        dtApplntNomneeDetl.Rows(intNomCOunt)("IfExists") = ""
                                        ' Each nominee's address is fetched by NominID with type
                                        ' "NOM" and stored as attribute-format XML. A failed
                                        ' lookup leaves NomAddr unset for that row. The status
                                        ' element is reused here and overwritten by the account
                                        ' address lookup below.
                                        strError = objAdds.FuncFetchAddDetail_H(strUnqID, dsacctmst.Tables("DEP_tApplntNomneeDetl").Rows(intNomCOunt).Item("NominID"), "NOM", "")
                                        If (strError(0) = "-1") Then
                                            dsAddress = New DataSet
                                            dsAddress = objTTDepr.FnXMLToDS(strError(1), "")
                                            dtApplntNomneeDetl.Rows(intNomCOunt)("NomAddr") = objTTDepr.FnXMLInAttrFrmt(dsAddress)
                                        End If


                                    Next
                                    ' Renamed to ITEMDET and wrapped in a "NewDataSet" dataset so
                                    ' the grid XML has that shape. The table goes only into
                                    ' dsCustDtl, never into dsOM.
                                    dtApplntNomneeDetl.TableName = "ITEMDET"
                                    dsCustDtl = New DataSet("NewDataSet")
                                    dsCustDtl.Tables.Add(dtApplntNomneeDetl)
                                    ' Writes into row 0 of the TBLCONTROL copy, so the request
                                    ' must supply that row and the NominDtls_GrdXml column.
                                    dtTBLCONTROL.Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsCustDtl)

                                End If


                                ' AcctLvlAddr "N" means the address is looked up by customer ID
                                ' with type "Cus". Any other value looks it up at account level
                                ' with type "DepCus", using the account ID and product.
                                If dsacctmst.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "N" Then
                                    strError = objAdds.FuncFetchAddDetail_H(strUnqID, strAcctCusID, "Cus", "")
                                Else
                                    strError = objAdds.FuncFetchAddDetail_H(strUnqID, strAcctgID, "DepCus", strAcctPrd)
                                End If
                                If (strError(0) = "-1") Then
                                    dsAddress = New DataSet
                                    dsAddress = objTTDepr.FnXMLToDS(strError(1), "")
                                    dtTBLCONTROL.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsAddress)
                                Else
                                    ' Status is set to "-1" even when the address lookup fails, so
                                    ' the dataset is still assembled, just without ApplnAddr.
                                    strError(0) = "-1"
                                End If
                                Dim dsAcctLnkdID As New DataSet

                                dsAcctLnkdID = objDAL.FnselLnkID(strUnqID, strKeyID)
                                ' The linked type is taken from the first column of the first row,
                                ' so the lookup must return at least one row.
                                Dim strAcctLnkdType As String = dsAcctLnkdID.Tables(0).Rows(0)(0)

                                strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strAcctBrID, strAcctPrd, strAcctLnkdType, strAcctgID)
                                ' On success, the parameters' first table is renamed ITEMDET and
                                ' serialized in element format into TBLCONTROL's "param" column. A
                                ' failure leaves that column as the request had it.
                                If (strAccparam(0) = "-1") Then
                                    dsAcct = objTTDepr.FnXMLToDS(strAccparam(1), "")
                                    dsAcct.Tables(0).TableName = "ITEMDET"
                                    dtTBLCONTROL.Rows(0)("param") = objTTDepr.FnXMLInEltFrmt(dsAcct)
                                Else
                                    strAccparam(0) = "-1"
                                End If

                                ' Joins the first column of every historical charge row with "|"
                                ' and appends the result to ChargeId in row 0 of the request's
                                ' copy. For rows C1, C2 and C3 this appends "C1|C2|C3". A single
                                ' row appends "C1" with no separator, and zero rows leave ChargeId
                                ' unchanged.
                                For i As Integer = 0 To dsacctmst.Tables("Dep_tAcctCharges").Rows.Count - 1
                                    If ((dsacctmst.Tables("Dep_tAcctCharges").Rows.Count) - 1 = i) Or (dsacctmst.Tables("Dep_tAcctCharges").Rows.Count = 1) Then
                                        dtAcctCharges.Rows(0)("ChargeId") += dsacctmst.Tables("Dep_tAcctCharges").Rows(i).Item(0)
                                    Else
                                        dtAcctCharges.Rows(0)("ChargeId") += dsacctmst.Tables("Dep_tAcctCharges").Rows(i).Item(0) + "|"
                                    End If
                                Next
                                dtAcctCharges.TableName = "Dep_tAcctCharges"

                                If (strError(0) = "-1") Then
                                    ' The response dataset is rebuilt in a fixed order from the
                                    ' fetched master and customer tables, the request-derived
                                    ' copies and the updated charges. The dataset is named DETAIL.
                                    dsOM = New DataSet
                                    dsOM.Tables.Add(dtAcctMst)
                                    dsOM.Tables.Add(dtCusMst)
                                    dsOM.Tables.Add(dtTBLCONTROL)
                                    dsOM.Tables.Add(dtAcctGuardLnk)
                                    dsOM.Tables.Add(dtCusts)
                                    dsOM.Tables.Add(dtAcctNominLnk)
                                    dsOM.Tables.Add(dtNominGuardnLnk)
                                    dsOM.Tables.Add(dtAcctCharges)


                                    dsOM.Tables.Add(dtTBLCONTROLDEF)
                                    dsOM.Tables.Add(dtTBLOMTASK)
                                    dsOM.DataSetName = "DETAIL"
                                    ' The task-group calls run on the rebuilt dsOM, so they see
                                    ' the history data rather than the request.
                                    Call FntaskgroupPB(dsOM)

                                    ' SLF, MINACCT and any other account type each set a different
                                    ' evTaskName value and a different set of controls passed to
                                    ' FnTaskGroup.
                                    If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "SLF" Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                                        Call FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)

                                    Else
                                        If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "MINACCT" Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "MinorAccount")
                                            Call FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "CHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "CHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)


                                        Else
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                                            Call FnTaskGroup(dsOM, "LTXTGuardnReln", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LTXTRelnID", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                            Call FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                                        End If
                                    End If

                                    ' Called with strScrMVal, the "Br|Prd|Acct" key built from the
                                    ' request.
                                    Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                                    ' Uses the key from the rebuilt master row. On success, the
                                    ' first row's SendToEdit, LstModBy and LstModDt are copied
                                    ' into the entity variables for modified status, modified by
                                    ' and modified date.
                                    strGrpLvlType = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID"))
                                    If (strGrpLvlType(0) = "-1") Then
                                        dsAcctAddDtls = objTTDepr.FnXMLToDS(strGrpLvlType(1), "")
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsAcctAddDtls.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsAcctAddDtls.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsAcctAddDtls.Tables(0).Rows(0).Item("LstModDt"))
                                    End If


                                    ' The status is forced to "-1" here, so a failed record-status
                                    ' lookup does not fail the fetch.
                                    strError(0) = "-1"
                                    strError(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Any status other than "-1" appends the V017 validation message, read from resources
            ' in strLang. This includes the no-key case, failed fetches and an operation code
            ' other than G, U or H, which leaves the status element unset.
            If Not (strError(0) = "-1") Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
            ' Element 1 is always replaced by the serialization of whatever dsOM holds at this
            ' point, together with the entity collection and the accumulated messages.
            strError(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strError
        Catch
            ' Closes the connection for this unique ID when the transaction flag is "Y". The bare
            ' Throw then rethrows the same exception with its stack trace intact.
            If strTxnFlg = "Y" Then objTxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function


#End Region
End Class
End Namespace

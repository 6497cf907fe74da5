' Drives the deposit account creation screen on the server side. Each public entry point parses
' the incoming XML message into the shared dsOM DataSet and the ColnEntVar entity collection,
' builds a connection key from user, menu and timestamp, and calls data-access and business-layer
' objects to fill or check rows before turning dsOM back into XML. FnInitPage seeds defaults,
' FnRtnListItem feeds list items, FnView routes lookups by operation tag and FnConfirm routes
' saves, approvals and rejections. These methods share class-level fields such as strOPRTN,
' strgroupID, strprid and strUnqID, so values left by one call are read by later ones. Results
' come back as a string array whose first element is a status, with "-1" taken as the go-ahead,
' and whose second element holds XML.
Imports System.Data
Imports System.Data.SqlClient
Imports TTDataAccess.FRW
Imports THEMEPROCBS.FRW
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS
Imports THEMEPROCBSFRW

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation



    ''' <summary>
    ''' Builds the initial screen state for a deposit account. It parses XMLStr, stamps branch,
    ''' currency and business date into row 0 of several tables, opens a connection keyed by
    ''' strUnqID, and resolves the menu's product and the screen's group. It then queues control
    ''' tasks and returns status "-1" with dsOM as XML. Every table named here must already hold a
    ''' row 0 in the incoming XML, or the assignment fails.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strprdarr(2) As String
            Dim dsschrg As DataSet
            Dim strschargearr() As String
            Dim strschrge() As String
            Dim strarr(2) As String
            Dim intrestrate As String
            Dim maturreqrd As String
            Dim dtcmdet As DataTable
            Dim dsdet As DataSet
            Dim i As Integer
            Dim dtcheck As DataRow

            dtcmdet = New DataTable
            dsdet = New DataSet
            dsOM = New DataSet
            ' Fills dsOM and ColnEntVar from XMLStr, so this must come first: every later lookup
            ' of an ev* value reads ColnEntVar.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            ''Set the global varibles from that particular row of the table.''''
            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The same session branch is copied into the master, nominee and both guardian link
            ' rows, so all linked records start on the operating branch.
            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("Nomin_BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("TBLCONTROL").Rows(0)("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsOM.Tables("DEP_tAcctGuardLnk").Rows(0)("GuardBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("DEP_tNominGuardnLnk").Rows(0)("GuardBr_ID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strScreenID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' Builds the connection key; for example, user U1, menu M5 and time T9 give U1M5T9.
            ' The same key opens the connection here, closes it in Finally, and is passed to every
            ' data-access call.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Applies only when the operation tag is neither M nor U. Modify and update keep the
            ' deposit date that arrived in the message, and any other tag, including an empty one,
            ' gets the business date.
            If (strOPRTN <> "M") And (strOPRTN <> "U") Then
                dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If

            ''******product is default or not 
            strprdarr = objDAL.FnGetPrdID(strUnqID, strMnuID)
            ' FnGetPrdID returns a status and XML, and the first row's PrdID becomes the account's
            ' product. strprid keeps it for later product lookups in this instance, such as those
            ' in FnView.
            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") = objTTDepr.FnXMLToDS(strprdarr(1), "").Tables(0).Rows(0)("PrdID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") 'getting the productid from the product call.''''

            ''''************geting the group value *********
            dsgroup = New DataSet
            strgroup = objDAL.FnGetGroupID(strUnqID, strScreenID)
            ' strgroupID is set only when the lookup reports -1. Otherwise it keeps the value an
            ' earlier call left in the field, and the group branches below act on that.
            If strgroup(0) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
            End If
            '*************grou logic ************
            If strgroupID = "SB" Or strgroupID = "FD" Or strgroupID = "NOSB" Then
                ' Savings, fixed and NOSB groups get a new task row for CBOSplAcctType, with
                ' visible, row hide and clear set to y and enable and read-only set to n.
                FnTaskGroup(dsOM, "CBOSplAcctType", "n", "y", "n", "y", "y", Nothing, True)
            End If

            If (strOPRTN <> "M") And (strOPRTN <> "U") Then
                ' Fixed and recurring deposits also default the effective date to the business
                ' date, under the same M/U exclusion as the deposit date.
                If strgroupID = "FD" Or strgroupID = "RD" Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepEffDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                End If
            End If


            '''''******* check the desimal required or not ******************
            If strgroupID = "FD" Then

                strschrge = objDAL.FnChkDecimalReq(strUnqID, strprid)
                If strschrge(0) = "-1" Then
                    dsschrg = objTTDepr.FnXMLToDS(strschrge(1), "")
                Else
                    dsschrg = objTTDepr.FnXMLToDS(strschrge(1), "")

                End If
            End If

            ' Queued for every group in a fresh task row: the deposit date text is made visible
            ' but not editable.
            FnTaskGroup(dsOM, "TTDDepDt_TEXT", "n", "y", "n", "n", "n", Nothing, True)


            ' Status -1 with the updated dsOM as XML; the caller reads element 1 for the screen
            ' state.
            strarr(0) = "-1"
            strarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strarr

        Catch
            Throw
        Finally
            ' Runs on both success and failure, so the connection opened under strUnqID is
            ' released even when a lookup throws.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try

            dsOM = New DataSet
            Dim colPrmNames As New Collection
            Dim dsLstItems As New DataSet
            Dim colPrmValues As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreenID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            If purpose = "SplRt" Or purpose = "pchrge" Then
                Dim strLstPrdID As String
                Dim strschrge() As String
                strschrge = objDAL.FnGetPrdID(strUnqID, strMnuID)
                dsLstItems = objTTDepr.FnXMLToDS(strschrge(1), "")
                dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") = dsLstItems.Tables(0).Rows(0)("PrdID")
                strLstPrdID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") 'getting the productid from the product call.
                ' The parameter name goes into colPrmNames and its value into colPrmValues. Both
                ' are filled in step, so name and value share an index when passed below.
                colPrmNames.Add("@P_PrdID", , , )
                colPrmValues.Add(strLstPrdID, , , )
            End If
            ' The returned DataSet replaces dsOM. After this call the shared dsOM therefore holds
            ' list rows rather than the parsed screen, and the PrdID written above is not kept.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colPrmValues, colPrmNames)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK: the control ID plus enable, visible,
    ''' read-only, row-hide and clear flags and a focus target. With IsNewDataRow True, i moves one
    ''' past the last row and a new row is appended there; for example, two rows give i = 2 and a
    ''' third row. With False, the last existing row is overwritten, so the table then needs at
    ''' least one row.
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim i As Integer
            Dim drTask As DataRow
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            ' An omitted Char flag equals Nothing (the null character). Each such flag is stored
            ' as an empty string rather than left unchanged, so one call fully defines the row.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            ' FocusToCtlID follows the same rule. Both Nothing and an empty string compare equal
            ' to Nothing in VB, so either one stores an empty string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a lookup or key entry by dispatching on strOPRTN. The Select reads strOPRTN as left
    ''' by an earlier call in this instance; only the N branch reloads it from the message, and only
    ''' after the branch is chosen. N validates the key twice and builds the new account's derived
    ''' values, V and M fetch existing details after key validation, and G, U and H go straight to
    ''' FnFetchHDU.
    ''' </summary>
    Public Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim drlength As Integer
        Dim intr As Integer
        Dim dtResult As DataTable
        Dim strArr(2) As String
        Try
            ' Reparses XMLStr into the shared dsOM and ColnEntVar before any branch runs.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim dsprdinfo As DataSet
            Dim dsSplParams As DataSet
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = _XMLSchema
                    ' FnKeyvaldtn1 gates the new-account path. Any status other than -1 is
                    ' reported back as 0, with element 1 as the check returned it.
                    strArr = objBL.FnKeyvaldtn1(strUnqID, XMLStr)

                    If strArr(0) <> "-1" Then
                        strArr(0) = "0"
                    Else
                        Dim dsSp As New DataSet
                        Dim strSpcscharges() As String
                        Dim strschrge() As String
                        Dim strchcode() As String
                        Dim dsotdet As New DataSet
                        Dim dschcode As New DataSet
                        Dim dsbrid As New DataSet
                        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                        strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                        strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                        strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                        strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                        strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                        strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                        strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                        Dim strBrID As String
                        strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")

                        strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
                        CBOINTTYPE = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("CBOINTTYPE")
                        ' The caller's strUnqID is replaced here, so every call below in this
                        ' branch uses the connection opened just below.
                        strUnqID = strUsrID & strMnuID & strDatetime ''Create Unique ID
                        strConn = objBConfg.GetCnStr()
                        objTxn.FuncCreateConnection(strUnqID, strConn)

                        objBL.ScrXmlCaption = _XMLSchema
                        objBL.ScrXmlSchema = XMLSchema
                        ' A second key check, this time with FnKeyvaldtn. Only when it returns -1
                        ' is dsOM replaced by the XML it returned, parsed with no schema, and the
                        ' derived values are then added on top.
                        strArr = objBL.FnKeyvaldtn(strUnqID, XMLStr)

                        If strArr(0) = "-1" Then
                            objXMLMsg.FuncGetXMLString(strArr(1), ColnEntVar, dsOM, StrErrMsg, "")

                            ''''''''''''group call''''''''
                            dsgroup = New DataSet
                            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)

                            If strgroup(0) = "-1" Then
                                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
                            End If

                            Dim strTasklst As String
                            ' Task settings from FntaskgroupPB are applied in this path for every
                            ' group, before any group-specific field is set.
                            FntaskgroupPB(dsOM)
                            ' For the NOSB group HdnSettlemt ends as Y; every other group leaves
                            ' HdnSettlemt as received.
                            If strgroupID = "NOSB" Then
                                If strgroupID = "SB" Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "N"
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "Y"
                                End If
                            End If
                            ''''''''''' getting the value if the maturitry date is required for reccuring deposite
                            strSpcscharges = objDAL.FnChkMaturityReq(strUnqID, strprid)
                            ' Maturity requirement is recorded only for recurring deposits. Status
                            ' -1 and status 0 are handled the same way, both reading IsMaturityReq
                            ' from the first row, while any other status leaves MatReq unchanged.
                            If strSpcscharges(0) = "-1" And strgroupID = "RD" Then
                                dsprdinfo = objTTDepr.FnXMLToDS(strSpcscharges(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("MatReq") = dsprdinfo.Tables(0).Rows(0)("IsMaturityReq")
                            ElseIf strSpcscharges(0) = 0 And strgroupID = "RD" Then
                                dsprdinfo = objTTDepr.FnXMLToDS(strSpcscharges(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("MatReq") = dsprdinfo.Tables(0).Rows(0)("IsMaturityReq")
                            End If

                            ''''''''' get the DDC no is the required or not '''''''''''''
                            strSpcscharges = objDAL.FnGetDDCNo(strUnqID, strprid)
                            ' Same pattern for the DDC flag, but for every group: on status -1 or
                            ' 0, IsDDCReq from the first row goes to IsDDCNo.
                            If strSpcscharges(0) = "-1" Then
                                dsprdinfo = objTTDepr.FnXMLToDS(strSpcscharges(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsprdinfo.Tables(0).Rows(0)("IsDDCReq")

                            ElseIf strSpcscharges(0) = 0 Then
                                dsprdinfo = objTTDepr.FnXMLToDS(strSpcscharges(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsprdinfo.Tables(0).Rows(0)("IsDDCReq")
                            End If

                            ' Interest parameters for the product and the chosen interest type are
                            ' stored in TBLCONTROL.param as element-format XML.
                            strAccparam = objparam.FnGetPrdIntParam(strUnqID, strprid, "", CBOINTTYPE)
                            dsSplParams = objTTDepr.FnXMLToDS(strAccparam(1), "")
                            dsOM.Tables("TBLCONTROL").Rows(0)("param") = objTTDepr.FnXMLInEltFrmt(dsSplParams)


                            ''' GET CHARGE  NAMES FOR THIS ACCOUNT

                            Dim dsCharges As New DataSet
                            strSpcscharges = objDAL.FnSelcharges(strUnqID, strprid)
                            If strSpcscharges(0) = "-1" Then
                                dsCharges = objTTDepr.FnXMLToDS(strSpcscharges(1), "")
                                Dim str As String
                                Dim intj As Integer
                                For intj = 0 To dsCharges.Tables(0).Rows.Count - 1
                                    ' Joins the first-column charge IDs with | between them and
                                    ' none after the last. For example, rows C1, C2, C3 append
                                    ' C1|, C2| and C3, giving C1|C2|C3 after whatever ChargeID
                                    ' already held. The single-row test matches the last-row test,
                                    ' since one row has index 0.
                                    If dsCharges.Tables(0).Rows.Count - 1 = intj Or dsCharges.Tables(0).Rows.Count = 1 Then

                                        dsOM.Tables("Dep_tAcctCharges").Rows(0)("ChargeID") += dsCharges.Tables(0).Rows(intj)(0)

                                    Else

                                        dsOM.Tables("Dep_tAcctCharges").Rows(0)("ChargeID") += dsCharges.Tables(0).Rows(intj)(0) + "|"

                                    End If
                                Next
                            End If

                            '''END  OF GET CHARGE NAME
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                ' Rate lookup inputs depend on the group. SB and NOSB use the
                                ' deposit date with zero months, days and amount; FD uses the
                                ' effective date, months, days and deposit amount; RD uses the
                                ' effective date and months only. All pass the deviation fields
                                ' and special rate ID from the master row.
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt"), "0", "0", "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))

                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))

                            ElseIf strgroupID = "RD" Then

                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID"))
                            End If


                            ' ROI falls back to 0.00 when the lookup status isn't -1 or its XML
                            ' yields no tables. Otherwise the attribute-format XML of the rate
                            ' DataSet is stored.
                            If strIntRate(0) = -1 Then
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                If dsIntRate.Tables.Count > 0 Then

                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If

                            ' The account number comes from FnGenID for this product and branch
                            ' and is written before the branch description lookup. DBrID then
                            ' receives BrName from the first row when that lookup returns -1.
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = FnGenID(strUnqID, strprid, strBrID) 'GET ACCOUNT NUMBER FROM SEQUENCE GEN MODULE
                            strchcode = objDAL.FnGetDescFld(strUnqID, strBrID, strprid, strAcctid)
                            If strchcode(0) = "-1" Then
                                dsbrid = objTTDepr.FnXMLToDS(strchcode(1), "")
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DBrID") = dsbrid.Tables(0).Rows(0)("BrName")
                            End If


                            ' Only this success path sets element 1 to the enriched dsOM; element
                            ' 0 stays the -1 from FnKeyvaldtn.
                            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        End If


                    End If

                Case "V", "M" 'Modified to accept "M" from FnUpdate

                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = _XMLSchema
                    ' For existing records, details are fetched only after the key validates with
                    ' -1. Otherwise the validator's array is returned as it stands.
                    strArr = objBL.FnKeyvaldtn(strUnqID, XMLStr)
                    If strArr(0) = "-1" Then
                        ''''''''''''''''''''''CALLING THE PROCEURE TO GET THE DETAILS WHEN CODE IS DIT IN THE PRIMARY KEY FILED''''''''''''''''''''''''''''''
                        strArr = FnFetchDetls(strUnqID, XMLStr)
                    End If

                Case "G", "U", "H"

                    objBL.ScrXmlSchema = XMLSchema
                    ' G, U and H skip key validation and set only the schema, not the caption,
                    ' before fetching.
                    strArr = FnFetchHDU(strUnqID, XMLStr)
            End Select

            Return strArr

        Catch
            Throw


        Finally
        End Try
    End Function


    ''' <summary>
    ''' Routes a confirm action by strOPRTN. It never parses XMLStr itself, so ColnEntVar and
    ''' strOPRTN must already have been filled by an earlier call in this instance; XMLStr is only
    ''' passed on to the chosen handler. NC, MC and GC validate the record and then save through
    ''' FnInsUpdDepMst, A approves and R rejects. Any other tag returns the array with its elements
    ''' unset.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strarr(2) As String
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strDatetime
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlCaption = _XMLSchema
                objBL.ScrXmlSchema = XMLSchema
                strarr = objBL.FnRecordValidation(strUnqID, XMLStr)
                ' Status 0 from record validation stops the save and returns the validation result
                ' directly; any other status goes on to insert or update.
                If strarr(0) = "0" Then
                    Return strarr
                Else
                    strarr = FnInsUpdDepMst(strUnqID, XMLStr, AllowOverride)
                End If
            ElseIf strOPRTN = "A" Then

                ' Approval gets the connection key and screen ID, while rejection gets neither and
                ' works from XMLStr and the override flag alone.
                strarr = FnApprove(strUnqID, XMLStr, AllowOverride, strScrID)

            ElseIf strOPRTN = "R" Then
                strarr = FnReject(XMLStr, AllowOverride)
            End If
            Return strarr
        Catch
            Throw

        End Try

    End Function
End Class
End Namespace

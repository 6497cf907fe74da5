' Drives the deposit renewal screen. Each entry point unpacks an XML message into session values
' (ColnEntVar) and the data set dsOM, works on them through business-rule, data-access and
' framework helper objects, and packs the result back with FuncSetXMLString. The operation tag
' evOprtnTag chooses the path: N builds a renewal from an old account; V, M, G, U and H load a
' saved, pending, draft or historical record; NC, MC and GC save; A and R approve or reject; NF
' and GF keep drafts. The screen entry points return a three-element string array whose element 0
' is "-1" on success and "0" otherwise, and whose element 1 is the XML with any appended messages.
' Private helpers read class fields such as strOPRTN, strUnqID, strScrMVal and stroprbrid, so they
' depend on the entry point having set those first.
Imports BL_DEPOSITS.DEPOSITS_BL
Imports DAL_DEPOSITS.DEPOSITS_DAL
Imports THEMEPROCBS.DEPOSITS_DAL
Imports System.Globalization


Namespace DEPOSITS_OM
''' <summary>
''' Calls on one instance share the fields below. An entry point loads the message into them and the
''' helpers it calls read them back, so the order in which methods run matters.
''' </summary>
Public Class OM_RenewalDetails

    ''' <summary>
    ''' Caption schema set through ScrXmlCaption. It is passed to business-rule validation and to
    ''' FnReadCaption when a message has to name a screen field.
    ''' </summary>
    Private _XMLSchema As String
    Private dsOM As DataSet
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Language read from evUsrBrwLang. FNReadResource calls use it to pick the message text for
    ''' each code added to StrErrMsg.
    ''' </summary>
    Private strLang As String
    ''' <summary>
    ''' Starts as "N" and is set to "Y" once a method has begun its work. The catch blocks test it
    ''' to decide whether to roll back and close the connection before rethrowing.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private strKeyID As String
    ''' <summary>
    ''' Record key of the form BrID|PrdID|OldAcctID. For example, branch 10, product 20 and old
    ''' account 300 give "10|20|300". The pending-record, draft, approval and record-status calls
    ''' find records by it.
    ''' </summary>
    Private strScrMVal As String
    Private strConn As String
    Private StrErrMsg As String
    ''' <summary>
    ''' Schema set through ScrXmlSchema. FuncGetXMLString uses it each time a message is unpacked
    ''' into dsOM.
    ''' </summary>
    Private XMLSchema As String

    ''' <summary>
    ''' strUnqID joins user ID, menu ID and evDateTime. It names the connection that objTxn opens,
    ''' uses and closes, so every entry point rebuilds it the same way.
    ''' </summary>
    Private strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strUnqID As String
    ''' <summary>
    ''' Fixed culture passed to Convert.ToDateTime, so dates in the data are read the same way
    ''' whatever the thread culture is.
    ''' </summary>
    Dim Cinfo As New System.Globalization.CultureInfo("hi-IN", True)
    Dim dsAddress As DataSet
    Dim dt As New DataTable
    Dim dsparam As New DataSet
    ''' <summary>
    ''' strBusnsdt is filled by FnSetToDB and read by the save and approve paths. strbusndt, a
    ''' different field, is filled by FnFetchFrmDB. strRnewprid holds the renewal product and
    ''' strprid the product in use by the current method.
    ''' </summary>
    Dim strBusnsdt, strRnewprid, strprid As String
    ''' <summary>
    ''' Status and account interest-parameter XML from FnGetActIntParam or FnGetHisAcctIntParam.
    ''' Element 0 "-1" means element 1 holds the parameters.
    ''' </summary>
    Dim strAccparam(2) As String
    Dim strAcctid As String
    Dim dtintR As New DataTable
    Dim DsIntR As New DataSet
    Dim StrIntRt, StrIntRtd(2) As String
    Dim strDatetime As String
    Dim strXmladd As String
    Dim dsCusAdds As New DataSet
    Dim strdelGrdDtls As String
    Dim dsdelGrdDtls As New DataSet
    Dim dsIntRate As New DataSet
    Dim strerrmsg1 As String
    Dim strScreenID As String
    Dim StrMsg As String
    Dim StrMsgParam As String
    Dim Strappend As String
    Dim DsVald As New DataSet
    ''' <summary>
    ''' Status and rate XML from the rate lookups. Element 0 "-1" means element 1 holds the rates.
    ''' </summary>
    Dim strIntRate(2) As String
    ''' <summary>
    ''' Rates in attribute form, stored in TBLCONTROL.ROI. The rate dialog script reads them back
    ''' from the page's HDNROI control.
    ''' </summary>
    Dim HDNROI As String
    ''' <summary>
    ''' Class-level integer. FnFetchFrmDB declares a local with the same name, which hides this
    ''' field inside that method.
    ''' </summary>
    Dim IntVald As Integer
    ''' <summary>
    ''' Browser script text passed back through evOMSplValue, written with &amp;lt; and &amp;gt; in
    ''' place of angle brackets.
    ''' </summary>
    Dim strTempLink As String
    Dim strparam As String
    ''' <summary>
    ''' Scratch dates shared by FnFetchFrmDB, fnCalODInterest and FnInsUpdDepMst. Each of them sets
    ''' GDate before reading it.
    ''' </summary>
    Dim GDate As Date
    Dim GDDate As Date
    ''' <summary>
    ''' stroprbrid is the operating branch from evBrId. The fetch, save, approve, reject and draft
    ''' paths set it; FnSetUnAuthorize and the pending-record calls read it.
    ''' </summary>
    Dim stroprbrid, strbusndt As String
    Dim objAdds As New THEMEPROCBS.DAL_Address
    Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBL As New THEMEPROCBS.BL_RenewalDetails
    Dim objDAL As New THEMEPROCBS.DEPOSITS_DAL.DAL_RenewalDetails
    Dim objIRC As New THEMEPROCBS.clsIRC_IntRoutine
    Dim objARC As New THEMEPROCBS.clsAutoRenewal
    ''' <summary>
    ''' Connection and transaction manager. Each call passes strUnqID to pick the connection it
    ''' works on.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Sequence service behind FnGenID, FnSetID and FnSetAutoNum.
    ''' </summary>
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim ObjDepAccInt As New THEMEPROCBS.clsIRC_IntRoutine
    ''' <summary>
    ''' Store of pending (unauthorized) records, used by the save, approve, reject, delete and view
    ''' paths.
    ''' </summary>
    Dim objUnAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objbr As New THEMEPROCBS.BRValidation.ClsBRValidation
    Dim objDrafts As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim ObjApprptn As New THEMEPROCBS.DALAppropriation.clsDALAppropriation
    Dim objparam As New THEMEPROCBS.clsintparam
    ''' <summary>
    ''' Parent menu, screen and XML. When ParentMnuId is set, FnSetUnAuthorize queues ParentXML
    ''' under the parent menu before this screen's record.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Sets the caption schema that FnFetchFrmDB and FnConfirm hand to objBL, and that validation
    ''' and FnReadCaption use for field captions.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _XMLSchema
        End Get
        Set(ByVal value As String)
            _XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the schema used each time an incoming message is unpacked into dsOM.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the screen. For N it builds the renewal proposal from the old account: interest
    ''' parameters, copied account fields, new dates, overdue interest, rate and a proposed account
    ''' ID. It hands V, U, M, H and G to FnView. Any other tag leaves the three elements unset.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Dim IntVald As Integer
        Try
            Dim dsperiodid, dsbrName, dsparam, dsperiodOd, dsacct As DataSet
            Dim ChangeIDt, BusnsDt1 As Date, BusnsDt As String
            Dim PerdDyn, PerdMth As Integer
            Dim strDescFld() As String
            Dim AcctMVal, strMatDt As String
            Dim strperiodid() As String
            Dim stroldacct As String
            Dim strRetval(2) As String
            ' Unpacks the message into ColnEntVar and dsOM. All session values read next come from
            ' this call.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strbusndt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' AcctMVal holds the branch ID, not an account ID. It is passed as the branch argument
            ' to the lookups below.
            AcctMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            ' RPrdID is the product chosen for the renewal, while PrdID is the old account's
            ' product. The interest parameters use the first; the old-account, overdue and rate
            ' lookups use the second.
            strRnewprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
            stroldacct = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            ' Built the same way as in the other entry points, so FnView and the helpers reuse the
            ' connection opened here.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            dsparam = New DataSet
            Dim strAcctDtls(2) As String
            strperiodid = New String(2) {}
            strDescFld = New String(2) {}
            dsbrName = New DataSet
            dsperiodOd = New DataSet
            dsacct = New DataSet
            dsperiodid = New DataSet
            Dim RoiXML As String
            Dim strNewMatDt As String
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlCaption = _XMLSchema
                    objBL.ScrXmlSchema = XMLSchema
                    ' FnKeyvaldtn checks the key fields. On "-1", its element 1 is the XML to
                    ' continue with, which is why dsOM is reloaded from it. On any other status,
                    ' its array is returned unchanged as the answer.
                    strRetval = objBL.FnKeyvaldtn(strUnqID, XMLStr)
                    If strRetval(0) = "-1" Then
                        objXMLMsg.FuncGetXMLString(strRetval(1), ColnEntVar, dsOM, StrErrMsg, "")
                        ' Default interest parameters for the renewal product at this branch. They
                        ' are stored on TBLCONTROL in element form so that fnCalMaturityAmt and
                        ' the save path can parse them again.
                        strAccparam = objparam.FnGetActIntParam(strUnqID, AcctMVal, strRnewprid, "")
                        dsparam = objTTDepr.FnXMLToDS(strAccparam(1), "")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("intparameters") = objTTDepr.FnXMLInEltFrmt(dsparam)

                        ' Odinterest Allow Period Setup 
                        strperiodid = objDAL.FnSelODIntPeriod(strUnqID, strprid)
                        ' ODIntAllowPerd is the day limit used in the maturity comparison below.
                        ' When this lookup does not return "-1", IntVald stays 0.
                        If strperiodid(0) = "-1" Then
                            dsperiodOd = objTTDepr.FnXMLToDS(strperiodid(1), "")
                            IntVald = dsperiodOd.Tables(0).Rows(0).Item("ODIntAllowPerd")
                        End If
                        ' Old account row, fetched by branch, product and old account ID. The
                        ' block below copies its type, name, term, currency and reference fields
                        ' into the new account row.
                        strAcctDtls = objDAL.FnsDEPSelAcctMst(strUnqID, "N", strMnuID, AcctMVal, strprid, stroldacct, "")
                        If (strAcctDtls(0) = "-1") Then
                            dsacct = objTTDepr.FnXMLToDS(strAcctDtls(1), "")
                            dsacct.Tables(0).Rows(0).Item("AcctID") = strAcctid
                            PerdMth = dsacct.Tables(0).Rows(0).Item("PerdMnth")
                            PerdDyn = dsacct.Tables(0).Rows(0).Item("PerdDays")
                            strMatDt = dsacct.Tables(0).Rows(0).Item("MatDt")

                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType") = dsacct.Tables(0).Rows(0).Item("AccType")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("ApplntLName") = dsacct.Tables(0).Rows(0).Item("ApplntLName")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth") = dsacct.Tables(0).Rows(0).Item("PerdMnth")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays") = dsacct.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID") = dsacct.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("TXTURNNO") = dsacct.Tables(0).Rows(0).Item("TXTURNNO")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("TXTUINO") = dsacct.Tables(0).Rows(0).Item("TXTUINO")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("TXTMICR") = dsacct.Tables(0).Rows(0).Item("TXTMICR")
                            ' OldDepAmt keeps the old deposit amount. FnCalcRnwPendingAmt compares
                            ' the new amount with it.
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt") = dsacct.Tables(0).Rows(0).Item("DepAmt")
                            ' GDate is the old maturity date and GDDate the business date, both
                            ' read with the fixed culture.
                            GDate = Convert.ToDateTime(dsacct.Tables(0).Rows(0).Item("MatDt"), Cinfo)
                            GDDate = Convert.ToDateTime(strbusndt, Cinfo)
                            ' DateDiff counts days from old maturity to business date. Example:
                            ' maturity 5 days ago with a limit of 7 gives 5 <= 7, so the new
                            ' maturity is counted from the old maturity date. Maturity 10 days ago
                            ' gives 10 > 7, so it is counted from the business date. A maturity
                            ' still ahead gives a negative count and takes the first branch.
                            If DateDiff("d", GDate, GDDate) <= IntVald Then
                                dsacct.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = strMatDt
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = strMatDt
                                BusnsDt1 = Convert.ToDateTime(dsacct.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt"), Cinfo)
                                ' BusnsDt1 is the start the new term is counted from. BusnsDt is
                                ' its dd-MM-yyyy text.
                                BusnsDt = BusnsDt1.ToString("dd-MM-yyyy")
                            Else
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = strMatDt
                                BusnsDt1 = Convert.ToDateTime(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt"), Cinfo)
                                BusnsDt = BusnsDt1.ToString("dd-MM-yyyy")
                            End If
                            ' New maturity is the start date plus PerdMnth months, then PerdDays
                            ' days. Months go first: from the 31st of a month followed by a 30-day
                            ' month, one month lands on the 30th and one day then lands on the 1st
                            ' of the month after.
                            ChangeIDt = FormatDateTime(CDate(DateAdd(DateInterval.Year, 0, BusnsDt1)), DateFormat.GeneralDate)
                            ChangeIDt = FormatDateTime(CDate(DateAdd(DateInterval.Month, PerdMth, ChangeIDt)), DateFormat.ShortDate)
                            ChangeIDt = FormatDateTime(CDate(DateAdd(DateInterval.Day, PerdDyn, ChangeIDt)), DateFormat.ShortDate)
                            ' Stored as dd-MM-yyyy text, the same form BusnsDt uses.
                            strNewMatDt = ChangeIDt.ToString("dd-MM-yyyy")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatDt") = strNewMatDt

                        End If
                        ' Works out overdue interest on the old account and, for tags other than
                        ' M, raises DepAmt by the carried sum. It must run before the rate lookup
                        ' below, because that lookup reads DepAmt.
                        fnCalODInterest(dsOM, strUnqID, strprid, stroldacct, AcctMVal, strbusndt, strOPRTN)
                        ' intparameters holds XML as text, which serialisation escapes. Turning
                        ' &lt; and &gt; back makes it nested markup in the XML given to the rate
                        ' lookup.
                        RoiXML = objTTDepr.FnDSToXML(dsOM)
                        RoiXML = Replace(RoiXML, "&lt;", "<")
                        RoiXML = Replace(RoiXML, "&gt;", ">")
                        ' Rate for the deposit product at the effective date, term, amount,
                        ' deviation and special-rate ID. RoiXML carries the whole screen data,
                        ' with the interest parameters as nested markup.
                        strIntRate = objDAL.FnGetROI_Renewal(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), 0, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"), RoiXML)
                        ' Element 0 is a string compared with a number, so "-1" matches through
                        ' numeric conversion.
                        If strIntRate(0) = -1 Then
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                            ' HDNROI is built first. ROI falls back to "0.00" when the rate XML
                            ' gives no table, or when the lookup does not return "-1".
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If
                        Else
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                        End If
                        ' FnGenID only reads the next sequence value for the renewal product and
                        ' branch. FnSetID commits that number when the renewal is saved.
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = FnGenID(strUnqID, dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID"), AcctMVal)
                        ' The new deposit is dated on the business date.
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                        ' Branch name for display, stored in DBrID. DBrID is left unchanged when
                        ' the lookup does not return "-1".
                        strDescFld = objDAL.FnGetDescFld(strUnqID, AcctMVal, strprid, strAcctid)
                        If (strDescFld(0) = "-1") Then
                            dsbrName = objTTDepr.FnXMLToDS(strDescFld(1), "")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = dsbrName.Tables(0).Rows(0).Item("BrName")
                        End If
                        ' Appends a task row for the OD interest label: enabled, visible, not
                        ' read-only, row hidden, not cleared. FntaskgroupPB writes the same label
                        ' with the row shown when IsODReq is "Y".
                        FnTaskGroup(dsOM, "LBLODInterest", "y", "y", "n", "y", "n", , True)
                        ' evTaskName "Show Grid" goes back to the page with the session values.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                        strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                ' View-type tags go through FnView, which reads the strOPRTN set above.
                Case "V", "U", "M", "H", "G"
                    strRetval = FnView(strUnqID, XMLStr)
            End Select
            Return strRetval
        Catch ex As Exception
            Throw

        Finally
            ' Closes the connection whether the method ended normally or by an exception.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' For the old account, takes the overdue and outstanding amounts at the business date, derives
    ''' the sum to carry into the renewal and the overdue interest on it, and writes the results
    ''' into DSOM in place.
    ''' </summary>
    Private Function fnCalODInterest(ByVal DSOM As DataSet, ByVal strUnqID As String, ByVal strPrid As String, ByVal stroldacct As String, ByVal strBrID As String, ByVal strbusndt As String, ByVal stroprtn As String) As DataSet
        Dim ds As DataSet
        Dim strdemamt, strOddamt, strdepamt, stroprid, odseek As String
        Dim dsdem, dsdemandamt, dsint, dsod, dsoldacc, dsinstdet As DataSet
        Dim j As Integer
        Dim arrDemamt() As String
        Dim str, stroldAmt, strODInt As String
        Dim arrparam(2) As String
        dsod = New DataSet
        dsdem = New DataSet
        dsint = New DataSet
        dsoldacc = New DataSet
        dsdemandamt = New DataSet
        dsinstdet = New DataSet
        Dim arrbrID(2) As String
        arrDemamt = New String(2) {}
        ' Copy used to read MatDt, so reading it does not touch DSOM.
        dsinstdet = DSOM.Copy
        stroldAmt = DSOM.Tables(0).Rows(0).Item("DepAmt")
        ' Same old-account lookup as in FnFetchFrmDB. strdepamt becomes the old deposit amount.
        arrbrID = objDAL.FnsDEPSelAcctMst(strUnqID, "N", strMnuID, strBrID, strPrid, stroldacct, "")
        If arrbrID(0) = "-1" Then
            dsoldacc = objTTDepr.FnXMLToDS(arrbrID(1), "")
            strdepamt = dsoldacc.Tables(0).Rows(0).Item("DepAmt")
            GDate = Convert.ToDateTime(dsinstdet.Tables(0).Rows(0).Item("MatDt"), Cinfo)
            ' str is the day before the old maturity date.
            str = FormatDateTime(CDate(DateAdd(DateInterval.Day, -1, GDate)), DateFormat.ShortDate)
        End If
        ' FnGetODAmt needs the product's operation ID. If this lookup fails, stroprid stays
        ' Nothing.
        arrparam = objDAL.FnSeloprtnID(strUnqID, strPrid)

        If arrparam(0) = "-1" Then
            dsod = objTTDepr.FnXMLToDS(arrparam(1), "")
            stroprid = dsod.Tables(0).Rows(0).Item("oprtnID")
        End If
        ' Amounts are taken as for a closure on the business date, given as both from and to date.
        ' Rows are told apart by OptnTypeID.
        dsdem = objTTDepr.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, stroldacct, strPrid, strBrID, stroprid, strbusndt, strbusndt, "CLOSURE"), "")
        ' Type 2 rows give the overdue amount and type 1 rows the outstanding amount. When several
        ' rows share a type, the last one wins.
        For j = 0 To dsdem.Tables(0).Rows.Count - 1
            If dsdem.Tables(0).Rows(j).Item("OptnTypeID") = 2 Then
                odseek = dsdem.Tables(0).Rows(j).Item("OverDueAmt")
            End If
            If dsdem.Tables(0).Rows(j).Item("OptnTypeID") = 1 Then
                strOddamt = dsdem.Tables(0).Rows(j).Item("OsAmt")
            End If
        Next

        ' The string operands are converted for the arithmetic. Example: overdue 20, outstanding
        ' 1100 and old deposit 1000 give 20 + (1100 - 1000) = 120.
        odseek = odseek + (strOddamt - strdepamt)
        ' CLSWODINT works out the overdue interest on the sum just derived, dated the business
        ' date.
        dsint = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "CLSWODINT", strBrID, strPrid, stroldacct, strbusndt, strbusndt, strbusndt, strUsrID, odseek)
        ' This reads as (Tables.Count = 0) = False, so it tests that at least one table came back.
        ' With no table or no row, both OD interest fields are set to 0. With rows but no INTEREST
        ' column, they keep their earlier values.
        If dsint.Tables.Count = 0 = False Then
            If dsint.Tables(0).Rows.Count > 0 Then
                If dsint.Tables(0).Columns.Contains("INTEREST") Then
                    strODInt = dsint.Tables(0).Rows(0)("INTEREST")
                    DSOM.Tables("TBLCONTROL").Rows(0)("ODInt") = strODInt
                    DSOM.Tables("DEP_tDepAcctMst").Rows(0)("ODInterest") = strODInt
                End If
            Else
                DSOM.Tables("TBLCONTROL").Rows(0)("ODInt") = 0
                DSOM.Tables("DEP_tDepAcctMst").Rows(0)("ODInterest") = 0
            End If
        Else
            DSOM.Tables("TBLCONTROL").Rows(0)("ODInt") = 0
            DSOM.Tables("DEP_tDepAcctMst").Rows(0)("ODInterest") = 0
        End If
        ' Outside M, the sum becomes interest due and is added to the deposit. With old deposit
        ' 1000 and sum 120, Int and TotIntDueTo are 120 and DepAmt becomes 1120.
        If stroprtn <> "M" Then

            DSOM.Tables("TBLCONTROL").Rows(0)("OldDepAmt") = strdepamt
            DSOM.Tables("TBLCONTROL").Rows(0)("Int") = odseek
            DSOM.Tables("DEP_tAcctBaln").Rows(0)("TotIntDueTo") = odseek
            DSOM.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = CDbl(strdepamt) + CDbl(odseek)
        Else
            ' For M, the demand already raised on the old account is taken out. With sum 120 and
            ' demand 30, Int is 90 and ODInt is 30. DepAmt is left as it is.
            arrDemamt = objDAL.FnSelDemandAmt(strUnqID, strBrID, strPrid, stroldacct, strbusndt)
            If arrDemamt(0) = "-1" Then

                dsdemandamt = objTTDepr.FnXMLToDS(arrDemamt(1), "")
                strdemamt = dsdemandamt.Tables(0).Rows(0).Item("DemAmt")

            End If
            DSOM.Tables("TBLCONTROL").Rows(0)("OldDepAmt") = strdepamt
            DSOM.Tables("TBLCONTROL").Rows(0)("Int") = odseek - strdemamt
            DSOM.Tables("TBLCONTROL").Rows(0)("ODInt") = strdemamt
        End If

        Return ds
    End Function

    ''' <summary>
    ''' Recomputes the maturity amount on a trimmed copy of DSOM and writes only MatAmt back.
    ''' Returns "-1" with the amount. If the product and interest settings are refused, or the
    ''' calculation gives a message code, returns "0" with the message text in element 1.
    ''' </summary>
    Private Function fnCalMaturityAmt(ByVal DSOM As DataSet, ByVal strUnqID As String, ByVal strPrid As String, ByVal stroldacct As String, ByVal strBrID As String, ByVal strbusndt As String, ByRef StrErrMsg As String) As String()
        Dim dsold, dsinstdet, dsinst, dsnew, dsnew1, dsIntParam As DataSet
        Dim strMatAmt As String
        Dim NewDs As DataSet
        Dim StrIntParams, strNewDs, strMatdt As String
        dsold = New DataSet
        dsnew1 = New DataSet
        dsnew = New DataSet
        dsinst = New DataSet
        dsIntParam = New DataSet
        NewDs = New DataSet
        dsinstdet = New DataSet
        Dim arrTmp(2) As String
        Dim strOptn(2) As String
        Dim arrTmp1(2) As String

        ' The work is done on a copy so that the removals, renames and column swaps below leave
        ' DSOM intact. Only MatAmt is written back to DSOM.
        dsinstdet = DSOM.Copy
        ' The calculation runs on the renewal product. The strPrid argument decides the product
        ' checks further down.
        dsinstdet.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") = dsinstdet.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
        ' Tables that are not part of the calculation input are dropped before serialising.
        dsinstdet.Tables.Remove("TBLCONTROLDEF")
        dsinstdet.Tables.Remove("DEP_tAcctBaln")
        dsinstdet.Tables.Remove("TBLOMTASK")
        ' The first table is renamed ACCTINST. The lines below address the account row by that
        ' name.
        dsinstdet.Tables(0).TableName = "ACCTINST"
        ' intparameters holds element-form XML. It is parsed and rewritten in attribute form so
        ' GetTagValue can take the NewDataSet part out of it below.
        StrIntParams = dsinstdet.Tables("TBLCONTROL").Rows(0).Item("intparameters")
        dsIntParam = objTTDepr.FnXMLToDS(StrIntParams, "")
        StrIntParams = objTTDepr.FnXMLInAttrFrmt(dsIntParam)
        'Call function to assign success value
        objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "")
        Dim MatRoiXML, strAmt As String
        ' IntRepayFreq "ONE" goes through the maturity calculation. Any other frequency is either
        ' refused or takes MatAmt equal to DepAmt.
        If dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" Then
            ' The DSS calculation type with ONE is refused for products "4" and "77". V277 is
            ' added and element 0 is "0".
            If ((dsIntParam.Tables(0).Rows(0).Item("IntCalcType") = "DSS") And (dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE")) And (strPrid = "4" Or strPrid = "77") Then
                strOptn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V277", "Validation", objTTDepr.FNReadResource("V277", strLang, "MSG"), "")
                strOptn(1) = StrErrMsg
            Else
                dsIntParam.Tables(0).Rows(0).Item("IntCalcType") = "SMP"
                dsinst = objTTDepr.FnXMLToDS(StrIntParams, "")
                ' The NewDataSet part of the parameters replaces the intparameters column, and
                ' TBLCONTROL is renamed INTPARAMS. The XML then carries ACCTINST and INTPARAMS,
                ' with the parameters as nested markup once unescaped.
                strNewDs = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(StrIntParams, "NewDataSet")
                dsinstdet.Tables("TBLCONTROL").Columns.Remove("intparameters")
                dsinstdet.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                dsinstdet.Tables("TBLCONTROL").Rows(0).Item("NewDataSet") = strNewDs
                dsinstdet.Tables("TBLCONTROL").TableName = "INTPARAMS"
                strMatdt = dsinstdet.Tables(0).Rows(0).Item("MatDt")
                dsinstdet.Tables("ACCTINST").Rows(0).Item("DepAmt") = DSOM.Tables(0).Rows(0).Item("DepAmt")
                ' Escaped brackets become markup again before the XML goes to FnCalcMatAmt, as
                ' with RoiXML in FnFetchFrmDB.
                MatRoiXML = objTTDepr.FnDSToXML(dsinstdet)
                MatRoiXML = Replace(MatRoiXML, "&lt;", "<")
                MatRoiXML = Replace(MatRoiXML, "&gt;", ">")
                ' The calculation runs with the maturity date from the copy and the business date,
                ' in ONSCR mode.
                dsnew1 = objDAL.FnCalcMatAmt(strUnqID, MatRoiXML, strMatdt, strbusndt, strbusndt, strUsrID, "ONSCR")
                If dsnew1.Tables(0).Columns.Contains("INTEREST") Then
                    strMatAmt = dsnew1.Tables(0).Rows(0)("INTEREST")
                    ' The maturity amount is interest plus principal. Interest 85.5 on a deposit
                    ' of 1000 gives 1085.5.
                    DSOM.Tables(0).Rows(0)("MatAmt") = (CDbl(strMatAmt) + CDbl(DSOM.Tables(0).Rows(0)("DepAmt")))
                    strAmt = DSOM.Tables(0).Rows(0)("MatAmt")
                    ' Sent through evOMSplValue in the same &lt; &gt; form as the other scripts in
                    ' this class.
                    strTempLink = "&lt;script language='javascript'&gt;" & _
                    "document.getElementById('LBLMatAmt').value=round_decimals('" & strAmt & "', '2')" & _
                    "&lt;/script&gt;"
                    ' The script rounds the amount to two places into the page's LBLMatAmt field.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                    strOptn(0) = "-1"
                    strOptn(1) = CStr(DSOM.Tables(0).Rows(0)("MatAmt"))
                Else
                    ' Without an INTEREST column, the first cell is taken as a message code,
                    ' looked up in the resources and returned with "0".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsnew1.Tables(0).Rows(0)(0), "Validation", objTTDepr.FNReadResource(dsnew1.Tables(0).Rows(0)(0), strLang, "MSG"), "")
                    strOptn(0) = "0"
                    strOptn(1) = StrErrMsg
                End If
            End If
        Else
            ' For other frequencies, MLY with SMP is refused for products "4" and "77", and V247
            ' is added.
            If (dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "MLY" And dsIntParam.Tables(0).Rows(0).Item("IntCalcType") = "SMP") And (strPrid = "4" Or strPrid = "77") Then
                strOptn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V247", "Validation", objTTDepr.FNReadResource("V247", strLang, "MSG"), "")
                strOptn(1) = StrErrMsg
            Else
                ' Otherwise no interest is added at maturity. A deposit of 1000 gives MatAmt 1000
                ' and element 1 "1000".
                DSOM.Tables(0).Rows(0).Item("MatAmt") = DSOM.Tables(0).Rows(0).Item("DepAmt")
                strOptn(0) = "-1"
                strOptn(1) = DSOM.Tables(0).Rows(0).Item("MatAmt")
            End If
        End If
        Return strOptn
    End Function

    ''' <summary>
    ''' Appends the OD interest task row, hiding it unless IsODReq is "Y". Under V nothing is
    ''' written. The function returns no value.
    ''' </summary>
    Public Function FntaskgroupPB(ByRef DsOM As DataSet)
        Dim ds As DataSet
        Dim arrCollToSet, arrtot As String()
        Dim arrparam(2) As String
        arrCollToSet = New String(2) {}
        arrtot = New String(2) {}
        Dim StrIntParams(2) As String
        ds = New DataSet

        If strOPRTN <> "V" Then
            ' Both rows enable and show the label. Only ROWHIDE differs: "n" when OD is required
            ' and "y" otherwise.
            If DsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then
                FnTaskGroup(DsOM, "LBLODInterest", "y", "y", "n", "n", "n", , True)
            Else
                FnTaskGroup(DsOM, "LBLODInterest", "y", "y", "n", "y", "n", , True)

            End If
        End If
    End Function

    ''' <summary>
    ''' Works out the renewal shortfall into RenwlPenalAmt and returns it as text. A new deposit
    ''' above the old one gives 0. Otherwise, outside V, the shortfall is old deposit plus interest
    ''' minus new deposit, and ODInterest is copied from ODInt. Under V with no increase, the stored
    ''' value is returned unchanged.
    ''' </summary>
    Public Function FnCalcRnwPendingAmt(ByRef DsOM As DataSet) As String
        ' Integer locals: amounts read into them are rounded to whole units before the comparison
        ' and the sum, so 999.6 is taken as 1000.
        Dim RenewalAmt, DepositAmt, OldAmtDep, DepSmtIntAmt As Integer
        Dim StrIntParams(2) As String
        Dim ds As New DataSet
        DepositAmt = DsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
        OldAmtDep = DsOM.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt")
        DepSmtIntAmt = DsOM.Tables("TBLCONTROL").Rows(0).Item("Int")
        ' Example: old 1000, interest 50 and new 900 give 1000 + 50 + 0 - 900 = 150. RenewalAmt is
        ' declared without a value, so it adds 0. A new amount of 1200 gives 0.
        If DepositAmt > OldAmtDep Then
            DsOM.Tables(0).Rows(0)("RenwlPenalAmt") = 0
        Else
            If strOPRTN <> "V" Then
                If DsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then
                    ' Both IsODReq branches write the same two values.
                    DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt") = OldAmtDep + DepSmtIntAmt + RenewalAmt - DepositAmt
                    DsOM.Tables(0).Rows(0).Item("ODInterest") = DsOM.Tables("TBLCONTROL").Rows(0).Item("ODInt")
                Else
                    DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt") = OldAmtDep + DepSmtIntAmt + RenewalAmt - DepositAmt
                    DsOM.Tables(0).Rows(0).Item("ODInterest") = DsOM.Tables("TBLCONTROL").Rows(0).Item("ODInt")
                End If
            End If
        End If

        ' Reads back whatever RenwlPenalAmt now holds, including the unchanged stored value in the
        ' V case.
        Return CStr(DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt"))
    End Function

    ''' <summary>
    ''' Routes a save. NC, MC, GC, A and R go to FnConfirm; NF and GF go to FnSetDraft. Any other
    ''' tag returns three unset elements. AllowOverride is passed through to business-rule
    ''' validation.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetval(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' FnInsUpdDepMst and FnApprove read strBusnsdt for the overdue lookups. This is the
            ' assignment they depend on.
            strBusnsdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strRetval = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strRetval = FnSetDraft(XMLStr)
            End Select
            Return strRetval
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes a renewal and its pending copy inside one transaction. Either FnsRenewalApproveChk
    ''' or, failing that, FnsRenewalSendtoEditChk must return "-1". Otherwise V099 is added and
    ''' nothing is deleted. Element 0 of the result is "-1" only when the delete was committed.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false")
        Dim strmsg(2), StrKeyVal(2) As String
        strmsg(0) = "-1"
        StrKeyVal(0) = "-1"
        Dim dPurpose, strrefNum As String
        Dim blnTxnStarted As Boolean
        Dim dsToCHkDtls, ds As DataSet
        Dim AcctID, AcctMVal, refval, RPrdID As Object
        Dim tmppkval As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' dPurpose is the BrID|PrdID|OldAcctID key, the same form as strScrMVal, used to find
            ' the pending records to remove.
            dPurpose = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            dPurpose = dPurpose + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            dPurpose = dPurpose + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")

            AcctMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            RPrdID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            AcctID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            refval = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The rest runs in one read-committed transaction. It is committed or rolled back by
            ' the status at the end.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = True

            ds = New DataSet
            tmppkval = "-1"
            dsToCHkDtls = New DataSet

            ' Snapshot of the full data, task table included, taken before TBLOMTASK is removed.
            ' FnsDEPRenewalDel receives this snapshot.
            strrefNum = objTTDepr.FnDSToXML(dsOM)
            ' The returned XML is built without the task table.
            dsOM.Tables.Remove("TBLOMTASK")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strMnuID
            dsOM.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = dPurpose
            ' A "-1" from the approval check allows the delete. Otherwise the send-to-edit check
            ' is tried.
            strmsg = objDAL.FnsRenewalApproveChk(strUnqID, AcctMVal, RPrdID, AcctID)

            If (strmsg(0) = "-1") Then
                ' Pending copies under this menu and key are removed before the renewal itself. If
                ' this step fails, strmsg(0) is not "-1" and the whole delete is rolled back.
                strmsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, dPurpose, strLang)
                If (strmsg(0) = "-1") Then
                    ' On success P002 is added. On failure the procedure's own message becomes
                    ' StrErrMsg and the status is forced to "0".
                    strmsg = objDAL.FnsDEPRenewalDel(strUnqID, strrefNum, strMnuID, AcctMVal, RPrdID, AcctID, refval, dPurpose, strOPRTN, strLang)

                    If strmsg(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                        strmsg(1) = StrErrMsg
                    Else
                        StrErrMsg = strmsg(1)
                        strmsg(0) = "0"
                    End If
                End If
            Else
                strmsg = objDAL.FnsRenewalSendtoEditChk(strUnqID, AcctMVal, RPrdID, AcctID)
                If (strmsg(0) = "-1") Then
                    strmsg = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, dPurpose, strLang)
                    If (strmsg(0) = "-1") Then
                        strmsg = objDAL.FnsDEPRenewalDel(strUnqID, strrefNum, strMnuID, AcctMVal, RPrdID, AcctID, refval, dPurpose, strOPRTN, strLang)

                        If strmsg(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                        Else
                            StrErrMsg = strmsg(1)
                            strmsg(0) = "0"
                        End If
                    End If
                Else
                    ' Neither check allowed the delete. strmsg still holds the failed check's
                    ' result, so the transaction is rolled back below.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                End If
            End If
            If strmsg(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                blnTxnStarted = False
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                blnTxnStarted = False
            End If
            ' Element 1 is rebuilt from the messages whatever the outcome.
            strmsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            StrKeyVal(0) = strmsg(0)
            StrKeyVal(1) = strmsg(1)

            Return StrKeyVal

        Catch ex As Exception
            Throw
        Finally
            If blnTxnStarted = True Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '********** MAIN EVENT FUNCTION
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim dsToCHkDtls As New DataSet
            Dim strNewdata As New DataSet
            Dim strPrmData As New DataSet
            Dim dsIrHdr As New DataSet
            Dim strMsg(2) As String
            Dim dsIrDet As New DataSet
            Dim dsBrIDNme As New DataSet
            Dim strRetval(2) As String
            Dim strBrID, strBusnsDate As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnsDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Same connection key as the other entry points.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Starts as success. Only the maturity branch can replace it with "0".
            strRetval(0) = "-1"

            If Ctrl = "BTNMaturityAmt" And EventName = "ServerClick" Then
                Dim dsPrdMatAmt As New DataSet
                Dim MsgParam(2) As String
                Dim arrData(2) As String
                Dim strBrVal(2) As String
                Dim dsTmpData As New DataSet
                Dim OldDs As New DataSet
                Dim strDspDetls As New DataSet
                Dim stroldacct, NewXMl As String
                Dim strMatParam() As String
                strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
                ' strprid is set to the renewal product here. fnCalMaturityAmt uses it for its
                ' product checks.
                strprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
                strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                stroldacct = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
                ' The copy is what gets serialised for validation, so dsOM keeps its own escaped
                ' parameters.
                OldDs = dsOM.Copy
                ' Unescapes single-escaped &lt; and &gt;, double-escaped quotes and &lt;. A
                ' double-escaped &gt; is unescaped only when an escaped CR LF follows it;
                ' otherwise it is left as is.
                NewXMl = Replace(Replace(Replace(Replace(Replace(objTTDepr.FnDSToXML(OldDs), "&lt;", "<"), "&gt;", ">"), "&amp;quot;", """"), "&amp;lt;", "<"), "&amp;gt;&amp;#xD;&amp;#xA;", ">")
                ' Task rows are appended in order, each with ENABLE "y" and the other flags blank.
                ' FntaskgroupPB then adds the OD label row.
                FnTaskGroup(dsOM, "TTNPerdMnth", "y", , , , , , True)
                FnTaskGroup(dsOM, "TTNPerdDays", "y", , , , , , True)
                FnTaskGroup(dsOM, "BTNROint", "y", , , , , , True)
                FnTaskGroup(dsOM, "BTNintparam", "y", , , , , , True)
                FnTaskGroup(dsOM, "BTNMaturityAmt", "y", , , , , , True)
                FntaskgroupPB(dsOM)
                ' Business-rule validation in button mode, with "Btn" and "SCR". A "0" result
                ' returns at once with the validator's messages.
                strBrVal = objbr.FnBrValidation(strMnuID, NewXMl, "Btn", strUnqID, strLang, False, _XMLSchema, strLogDt, strUsrID, "SCR", stroprbrid)
                ' Compared with a number, so the validator's "0" matches.
                If strBrVal(0) = 0 Then
                    StrErrMsg = strBrVal(1)
                    strRetval(0) = "0"
                    strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRetval
                End If
                ' On success, element 1 holds the amount written to MatAmt. On "0", element 1
                ' holds the message list and is returned as it is.
                strMatParam = fnCalMaturityAmt(dsOM, strUnqID, strprid, stroldacct, strBrID, strBusnsDate, StrErrMsg)
                If strMatParam(0) <> "0" Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt") = strMatParam(1)
                Else
                    strRetval(0) = strMatParam(0)
                    StrErrMsg = strMatParam(1)
                    strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRetval
                End If
            ElseIf Ctrl = "BTNROint" And EventName = "ServerClick" Then
                ' The rate lookups below use the renewal product.
                strprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
                strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                ' Outside V, the controls are enabled again and the OD row is written.
                If strOPRTN <> "V" Then
                    FntaskgroupPB(dsOM)
                    FnTaskGroup(dsOM, "TTNPerdMnth", "y", , , , , , True)
                    FnTaskGroup(dsOM, "TTNPerdDays", "y", , , , , , True)
                    FnTaskGroup(dsOM, "BTNROint", "y", , , , , , True)
                    FnTaskGroup(dsOM, "BTNintparam", "y", , , , , , True)
                    FnTaskGroup(dsOM, "BTNMaturityAmt", "y", , , , , , True)
                End If
                If strOPRTN <> "V" Then
                    Dim RoiXML As String
                    ' Outside V, the rate is worked out for the renewal terms, as in FnFetchFrmDB.
                    ' Under V, the rate already stored for the account at DepEffDt is read
                    ' instead.
                    RoiXML = objTTDepr.FnDSToXML(dsOM)
                    RoiXML = Replace(RoiXML, "&lt;", "<")
                    RoiXML = Replace(RoiXML, "&gt;", ">")
                    strIntRate = objDAL.FnGetROI_Renewal(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), 0, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"), RoiXML)
                Else
                    strIntRate = objparam.FnGetAcctROI(strUnqID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("BrID"), strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("AcctID"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"))
                End If

                If strIntRate(0) = -1 Then
                    dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                    ' With a table but no rows, ROI keeps its earlier value. "0.00" is set only
                    ' when the status is not "-1".
                    If dsIntRate.Tables.Count > 0 Then
                        If dsIntRate.Tables(0).Rows.Count > 0 Then
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If
                        End If
                    End If
                Else
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                End If
                ' The script opens UL_ROI.aspx in a modal dialog and passes it the HDNROI value.
                strTempLink = "&lt;script language='javascript'&gt;" & _
                "var objAdd=new Object(); var argobject=new Object();" & _
                "argobject.str=document.getElementById('HDNROI').value;" & _
                "objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, 'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;" & _
                "scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');" & _
                "&lt;/script&gt;"
                ' The page receives the script through the session values built below.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                strRetval(0) = "-1"
            ElseIf Ctrl = "BTNintparam" And EventName = "ServerClick" Then
                If strOPRTN <> "V" Then
                    FntaskgroupPB(dsOM)
                    FnTaskGroup(dsOM, "TTNPerdMnth", "y", , , , , , True)
                    FnTaskGroup(dsOM, "TTNPerdDays", "y", , , , , , True)
                    FnTaskGroup(dsOM, "BTNROint", "y", , , , , , True)
                    FnTaskGroup(dsOM, "BTNintparam", "y", , , , , , True)
                    FnTaskGroup(dsOM, "BTNMaturityAmt", "y", , , , , , True)
                End If

                ' The script opens IntParam.aspx with the operation tag and HDNintparameters. The
                ' callback writes the dialog's str back into HDNintparameters.
                strTempLink = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();" & _
                "argobject.stroprtntag= '" & strOPRTN & "' ; " & _
                "argobject.str=document.getElementById('HDNintparameters').value; " & _
                "argobject.param='A'; " & _
                "objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, " & _
                "'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;" & _
                "scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {document.getElementById('HDNintparameters').value=objAdd.str;});" & _
                "&lt;/script&gt;"
                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                strRetval(0) = "-1"
            End If

            ' For the paths that reach here, element 1 carries the session values, including any
            ' script in evOMSplValue.
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetval
        Catch ex As Exception
            ' Closes the connection before rethrowing. The Finally block closes it as well.
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally

            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen. The branch fields come from evBrId, and the deposit, effective and
    ''' business dates from evBusnsDt. It returns "-1" with the filled XML.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strRetval(2) As String
            Dim dtLoanOpts As DataTable
            dtLoanOpts = New DataTable
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' BrID and OprtnBranch both start as the user's branch.
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' DepDt and DepEffDt both start on the business date. FnFetchFrmDB later replaces
            ' DepEffDt from the old account.
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strRetval(0) = "-1"
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strRetval
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            Dim dsLbxRslts As DataSet
            dsOM = New DataSet
            Dim colBindNmeCode As New Collection
            dsLbxRslts = New DataSet
            Dim cKeyFld As New Collection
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
            ' cKeyFld and colBindNmeCode are filled in step, name first and value second, so they
            ' line up by position.
            If purpose = "SplRt" Or purpose = "pchrge" Then
                cKeyFld.Add("@P_PrdID")
                colBindNmeCode.Add(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"))
            End If
            objDALBSy.FuncInitComp()
            ' dsOM is replaced by the list result, so after this call the instance no longer holds
            ' screen data.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colBindNmeCode, cKeyFld)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Writes one task row telling the page how to treat CtlID. With IsNewDataRow True, a row is
    ''' appended. Otherwise the last row is overwritten, so the table must already have one. Flags
    ''' are single characters such as "y" or "n".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = "", Optional ByVal yRnVisible As Char = "", Optional ByVal yRnReadOnly As Char = "", Optional ByVal yRnRowHide As Char = "", Optional ByVal yRnClearCtl As Char = "", Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim dRow As DataRow ' To read from dsFields
        Dim I As Integer
        Try
            I = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                I = I + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= I Then
                    dRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(I)("CTLID") = CtlID
            ' An omitted Char optional declared as "" arrives as Chr(0) and writes "". Only the
            ' flags actually passed land in the row.
            If Not yRnEnable = Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(I)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(I)("ENABLE") = ""
            End If
            If Not yRnVisible = Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(I)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(I)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(I)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(I)("READONLY") = ""
            End If
            If Not yRnRowHide = Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(I)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(I)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(I)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(I)("CLEARCTL") = ""
            End If
            ' Under VB string equality, Nothing and "" compare equal, so either one writes "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(I)("FOCUSTOCTRL") = ""

            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Splits the view-type tags. V and M pass key validation and then FnFetchDetls. G, U and H go
    ''' to FnFetchHDU without it. It reads strOPRTN as set by the caller.
    ''' </summary>
    Public Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strRetval(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = _XMLSchema
                    ' A key validation result other than "-1" is returned as it is.
                    strRetval = objBL.FnKeyvaldtn(strUnqID, XMLStr)
                    If strRetval(0) = "-1" Then
                        strRetval = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    objBL.ScrXmlSchema = XMLSchema
                    strRetval = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return strRetval
        Catch ex As Exception

            Throw
        Finally
            ' Closes the connection that FnFetchFrmDB opened. That method's own Finally closes it
            ' again.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Opens the connection for the save paths and dispatches on strOPRTN, which FnSetToDB set: NC,
    ''' MC and GC go to FnInsUpdDepMst, A to FnApprove and R to FnReject.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetval(2) As String
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' strUnqID is rebuilt from the session here. FnApprove and FnReject rebuild it the
            ' same way and so land on this connection.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' objBL receives both schemas only on this path. The approve and reject paths do not
            ' call objBL.
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlCaption = _XMLSchema
                objBL.ScrXmlSchema = XMLSchema
                strRetval = FnInsUpdDepMst(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "A" Then
                strRetval = FnApprove(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                strRetval = FnReject(XMLStr, AllowOverride)
            End If
            Return strRetval
        Catch ex As Exception

            Throw

        End Try
    End Function

    ''' <summary>
    ''' Saves a new renewal (NC, GC) or a modified one (MC) in one transaction. It commits the
    ''' account ID, recalculates the maturity amount, stamps approval columns according to
    ''' FnChkApprv, validates, writes the renewal and its interest parameters, and queues a pending
    ''' copy when FnChkApprv asks for one. It returns "-1" when committed.
    ''' </summary>
    Private Function FnInsUpdDepMst(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strEff, stroprid As String
        Try
            Dim ds, dsAccttble, dsNewData, dsinstdet, dsbackup As DataSet
            ds = New DataSet
            dsAccttble = New DataSet
            dsNewData = New DataSet
            dsinstdet = New DataSet
            dsbackup = New DataSet
            Dim strRetval(2), arrAcctExists(2), strMsg(2) As String
            Dim dtinst As New DataTable
            Dim arrCollToSet(2) As String
            Dim dsold, dsOldData, dsnew1 As DataSet
            dsold = New DataSet
            dsOldData = New DataSet
            dsnew1 = New DataSet
            Dim strstrprodid(2) As String
            Dim dsPrdDetls, dsnew, dsdem As DataSet
            dsPrdDetls = New DataSet
            dsnew = New DataSet
            dsdem = New DataSet
            Dim tmpval, stroldacct, strscrecod, strBrID, strNewData, strroi, strbasrat, strOddamt, strprd, strrateXML, strApprove As String
            Dim strMatParam() As String
            Dim strOldValue, Newval As Integer
            Dim dsRatePrd As DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' strprid is the old account's product here. The old-account and overdue lookups below
            ' use it.
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")

            tmpval = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")
            stroldacct = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            ' The operating branch is stored on TBLCONTROL and in stroprbrid, which
            ' FnSetUnAuthorize reads.
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
            ' Draft key. After a successful GC save, this draft is deleted.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' strTxnFlg "Y" tells the catch block to roll back.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            dsOldData = dsOM.Copy
            ' MatAmt before recalculation. Val reads the leading number, and the Integer
            ' assignment rounds it, so 1085.5 becomes 1086.
            strOldValue = Val(dsOldData.Tables("DEP_tDepAcctMst").Rows(0)("MatAmt"))

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnSetID commits the ID proposed at fetch time. If the sequence returns a
                ' different number, that number replaces AcctID and is reported with P010 as
                ' "caption : new ID".
                tmpval = FnSetID(strUnqID, tmpval, dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdId"), strBrID)
                If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") <> tmpval Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = tmpval
                    strscrecod = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "AcctID")
                    strscrecod = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strscrecod & "|" & strscrecod, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strscrecod & " : " & tmpval, "")
                End If
            End If

            ' Key BrID|PrdID|OldAcctID used for the pending record.
            strScrMVal = strBrID & "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            tmpval = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            ' The shortfall is reset to 0 before saving.
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("RenwlPenalAmt") = 0
            ' PrdID here decides the product checks inside fnCalMaturityAmt, while the calculation
            ' itself runs on RPrdID. A "0" result returns its messages at once.
            strMatParam = fnCalMaturityAmt(dsOM, strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), stroldacct, strBrID, strBusnsdt, StrErrMsg)
            If strMatParam(0) <> "0" Then
                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt") = strMatParam(1)
            Else
                strRetval(0) = strMatParam(0)
                StrErrMsg = strMatParam(1)
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strRetval
            End If

            ' The OD row's visibility follows IsODReq.
            FntaskgroupPB(dsOM)

            ' Newval comes from MatAmt when dsOM has a table named MatAmt, and is 0 otherwise.
            ' Whenever Newval differs from the earlier amount, P010 is added with the current
            ' MatAmt.
            If dsOM.Tables.Contains("MatAmt") = True Then
                Newval = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("MatAmt")
            Else
                Newval = 0
            End If

            If Newval <> strOldValue Then
                strscrecod = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "MatAmt")
                strscrecod = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strscrecod & "|" & strscrecod, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strscrecod + " : " + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("MatAmt"), "")
            End If

            ' dsNewData receives the approval columns. dsOM stays as entered and is what goes into
            ' the pending queue.
            dsNewData = dsOM.Copy

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' With "0" the record is stamped approved by "Auto" with SENDTOEDIT "N". Otherwise
                ' it is left unapproved with SENDTOEDIT "Y" and strApprove "N".
                arrAcctExists = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If (arrAcctExists(0) = "0") Then
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTAPPRVDBY", "Auto")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTAPPRVDDT", strDatetime)
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "CRTDDT", strDatetime)
                    strApprove = "Y"
                Else
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTAPPRVDBY", "")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTAPPRVDDT", "")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "APPROVE", "N")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "SENDTOEDIT", "Y")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "CRTDDT", strDatetime)
                    strApprove = "N"
                End If

                strNewData = objTTDepr.FnDSToXML(dsNewData)
                ' Validation sees the stamped data. A "0" rolls back and returns the messages.
                strMsg = objbr.FnBrValidation(strMnuID, strNewData, strOPRTN, strUnqID, strLang, AllowOverride, _XMLSchema, strLogDt, strUsrID, "", "")
                If strMsg(0) = "0" Then
                    StrErrMsg = strMsg(1)
                    strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                    Return strMsg
                End If
                ' FnAutoRenewal writes the renewal. strRnwRet keeps its status because strMsg is
                ' reused for the parameter calls below.
                strMsg = objDAL.FnAutoRenewal(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsNewData, StrErrMsg), "", True)
                Dim strRnwRet As String = strMsg(0)
                If strMsg(0) = "-1" Then
                    ' With FnChkApprv at "-1", P006 is added and element 2 carries strApprove.
                    ' Otherwise P020 is added.
                    If arrAcctExists(0) = "-1" Then
                        strMsg(0) = "-1"
                        strMsg(2) = strApprove
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTTDepr.FNReadResource("P006", strLang, "MSG"), "")
                    Else
                        strMsg(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTTDepr.FNReadResource("P020", strLang, "MSG"), "")
                    End If
                End If
                ' intparameters is read through a copy of TBLCONTROL placed in the class field
                ' dsparam, and then parsed into its own data set.
                dt = dsOM.Tables("TBLCONTROL").Copy()
                dsparam.Tables.Add(dt)
                strparam = dsparam.Tables("TBLCONTROL").Rows(0).Item("intparameters")
                dsparam = objTTDepr.FnXMLToDS(strparam, "")
                'Call function to assign success value
                If arrAcctExists(0) = "0" Then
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
                strprd = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdId")
                ' Stamped parameters in element form for FnInsActIntParam, filed under the renewal
                ' product.
                strparam = objTTDepr.FnXMLInEltFrmt(dsparam)
                ' For NC and GC, strMsg from here on holds the result of FnInsActIntParam. That
                ' call stores the stamped parameters under the account ID, and its result, "0" when
                ' FnAutoRenewal failed, decides the steps and the commit below.
                strMsg = objparam.FnGetPrdIntParam(strUnqID, strprd, "", "")
                dsRatePrd = New DataSet
                dsRatePrd = objTTDepr.FnXMLToDS(strMsg(1), "")
                strrateXML = objTTDepr.FnDSToXML(dsRatePrd)
                strbasrat = dsRatePrd.Tables(0).Rows(0)("IntRateType")
                strMsg = objparam.FnInsActIntParam(strUnqID, strBrID, strprd, strparam, strrateXML, tmpval, strApprove)
                If strRnwRet <> "-1" Then strMsg(0) = "0"
                ' The old account is reloaded to find its maturity. strEff is the day before it;
                ' for example, a maturity on the 15th gives the 14th.
                dsbackup = dsOM.Copy
                strroi = dsOM.Tables(0).Rows(0).Item("DepAmt")
                arrCollToSet = objDAL.FnsDEPSelAcctMst(strUnqID, "N", strMnuID, strBrID, strprid, stroldacct, "")
                If (arrCollToSet(0) = "-1") Then
                    dsbackup = objTTDepr.FnXMLToDS(arrCollToSet(1), "")
                    GDate = Convert.ToDateTime(dsbackup.Tables(0).Rows(0).Item("MatDt"), Cinfo)
                    strEff = FormatDateTime(CDate(DateAdd(DateInterval.Day, -1, GDate)), DateFormat.ShortDate)
                End If

                ' Runs the DEMAND routine on the old account, under the old product strprid, dated
                ' strEff.
                dsnew = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "DEMAND", strBrID, strprid, stroldacct, strEff, strEff, strEff, strUsrID, 0)
                ' When OD is required, the overdue amount (OptnTypeID 2, last row wins) is read as
                ' of the business date.
                If (dsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y") Then
                    strstrprodid = objDAL.FnSeloprtnID(strUnqID, strprid)
                    If strstrprodid(0) = "-1" Then
                        dsPrdDetls = objTTDepr.FnXMLToDS(strstrprodid(1), "")
                        stroprid = dsPrdDetls.Tables(0).Rows(0).Item("oprtnID")
                    End If
                    dsdem = objTTDepr.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, stroldacct, strprid, strBrID, stroprid, strBusnsdt, strBusnsdt, "CLOSURE"), "")
                    Dim j As Integer
                    For j = 0 To dsdem.Tables(0).Rows.Count - 1
                        If dsdem.Tables(0).Rows(j).Item("OptnTypeID") = 2 Then
                            strOddamt = dsdem.Tables(0).Rows(j).Item("OverDueAmt")
                        End If
                    Next
                End If
            End If

            ' After a successful GC save, the draft is deleted. A failure adds Err007, and its "0"
            ' leads to a rollback below.
            If strOPRTN = "GC" And strMsg(0) = "-1" Then
                strMsg = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                If strMsg(0) = "0" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strLang, "MSG"), "") Else strMsg(1) = StrErrMsg

            ElseIf strOPRTN = "MC" Then
                ' For MC with "0", the change is applied at once through objARC.FnAutoRenewal, and
                ' its messages and approval flag are taken over. Otherwise the status is set to
                ' "-1" and the record gets only the pending stamps.
                arrAcctExists = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrAcctExists(0) = "0" Then
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTMODDT", strDatetime)
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTMODBY", strUsrID)
                    strMsg = objARC.FnAutoRenewal(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsNewData, StrErrMsg), "Y", True)
                    StrErrMsg = strMsg(1)
                    strApprove = strMsg(2)
                Else
                    strMsg(0) = -1
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "SENDTOEDIT", "Y")
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTMODDT", strDatetime)
                    FnAssignDS(dsNewData, "DEP_tDepAcctMst", "LSTMODBY", strUsrID)
                End If
                ' Saved before validation reuses strMsg. A status other than "-1" forces "0" after
                ' validation passes.
                Dim strRnwRet As String = strMsg(0)

                strNewData = objTTDepr.FnDSToXML(dsNewData)
                ' For MC, validation runs after the renewal write, so a refusal rolls that write
                ' back.
                strMsg = objbr.FnBrValidation(strMnuID, strNewData, strOPRTN, strUnqID, strLang, AllowOverride, _XMLSchema, strLogDt, strUsrID, "", "")
                If strMsg(0) = "0" Then
                    StrErrMsg = strMsg(1)
                    strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                    Return strMsg
                End If
                If strRnwRet <> "-1" Then strMsg(0) = "0"
            End If

            ' The pending copy is written only when FnChkApprv reports "-1"; with "0" nothing is
            ' queued and the save stands. For MC, P001 confirms success.
            If strMsg(0) = "-1" Then
                strMsg = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strMsg(0) = "-1" Then
                    ' The pending copy holds dsOM as entered, keyed by strScrMVal and stroprbrid.
                    strMsg = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strDatetime, strUsrID)
                    ' For NC with approval pending, element 1 carries the messages built so far.
                    If strOPRTN = "NC" And arrAcctExists(0) = "-1" Then strMsg(1) = StrErrMsg
                Else
                    strMsg(0) = "-1"
                End If
                If strOPRTN = "MC" And strMsg(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTTDepr.FNReadResource("P001", strLang, "MSG"), "")
                    strMsg(1) = StrErrMsg
                End If
                ' Err009 marks a failed pending write.
                If strMsg(0) = "0" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"), "")
                End If

            End If

            ' The final status decides commit or rollback. Element 1 carries the messages either
            ' way.
            If strMsg(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRetval(0) = "-1"
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRetval(0) = "0"
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRetval
        Catch ex As Exception
            ' On an exception with strTxnFlg "Y", the work is rolled back before rethrowing.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads a saved renewal for V or M. For M a pending modification is used when one exists.
    ''' Otherwise the stored renewal is read, and the screen is rebuilt around it with ROI and
    ''' record status. It returns "-1" on success, or "0" with P019, P010 or V015.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim strRetval(2), Retval(2), strarrDomains(2) As String
            Dim dsAcct, dsTmpAdds, dsToCHkDtls, dsRecStatus As DataSet
            dsAcct = New DataSet
            dsTmpAdds = New DataSet
            dsToCHkDtls = New DataSet
            dsRecStatus = New DataSet
            Dim dt_tDepAcctMst As New DataTable("DEP_tDepAcctMst")
            Dim dt_TBLCONTROL As New DataTable("TBLCONTROL")
            Dim dt_TBLCONTROLDEF As New DataTable("TBLCONTROLDEF")
            Dim dt_TBLOMTASK As New DataTable("TBLOMTASK")
            Dim dt_tAcctBaln As New DataTable("DEP_tAcctBaln")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' No transaction is opened here. The flag only makes the catch block close the
            ' connection.
            strTxnFlg = "Y"
            Dim strmtc, strprrdid, strAcct, stroldacct, strapprov, strcusid, strodint, strintamt As String
            strmtc = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strprrdid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcct = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            stroldacct = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            ' Key used for the pending-record and record-status lookups.
            strScrMVal = strmtc & "|" & strprrdid & "|" & stroldacct
            ' Copies of the request's control tables. dsOM is rebuilt from them and the fetched
            ' account row.
            dt_TBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
            dt_TBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
            dt_TBLOMTASK = dsOM.Tables("TBLOMTASK").Copy
            dt_tAcctBaln = dsOM.Tables("DEP_tAcctBaln").Copy
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid
            If strOPRTN = "M" Then
                ' When a pending copy exists for this key and branch, FnChkRtnDS turns it into the
                ' screen.
                Retval = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                If (Retval(0) = "-1") Then
                    Retval = FnChkRtnDS(objTTDepr.FnXMLToDS(Retval(1), ""), XMLstr, strOPRTN)
                End If
            End If
            ' Reached for M when no pending copy was found ("0"), and for every other tag.
            If (strOPRTN = "M" And Retval(0) = "0") Or (Not strOPRTN = "M") Then
                Retval = objDAL.FnsDEPSelAcctRenwal(strUnqID, strOPRTN, strMnuID, strmtc, strprrdid, stroldacct, "")
                If Retval(0) = "-1" Then
                    dsAcct = objTTDepr.FnXMLToDS(Retval(1), "")
                    ' DEP_tDepAcctMst comes from the database. TBLCONTROL, TBLOMTASK,
                    ' TBLCONTROLDEF and DEP_tAcctBaln come from the request and are added in that
                    ' order to the data set DETAIL.
                    dt_tDepAcctMst = dsAcct.Tables("DEP_tDepAcctMst").Copy()
                    dt_tDepAcctMst.TableName = "DEP_tDepAcctMst"
                    strcusid = dsAcct.Tables("DEP_tDepAcctMst").Rows(0).Item("CusID")
                    strintamt = dsAcct.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                    strodint = dsAcct.Tables("DEP_tDepAcctMst").Rows(0).Item("IsODReq")
                    strapprov = dsAcct.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                    If Retval(0) = "-1" Then
                        dsOM = New DataSet
                        dsOM.Tables.Add(dt_tDepAcctMst)
                        dsOM.Tables.Add(dt_TBLCONTROL)
                        dsOM.Tables.Add(dt_TBLOMTASK)
                        dsOM.Tables.Add(dt_TBLCONTROLDEF)
                        dsOM.Tables.Add(dt_tAcctBaln)
                        dsOM.DataSetName = "DETAIL"
                        ' OldDepAmt and IsODReq come from the stored renewal, so the shortfall and
                        ' OD row logic work after a reload.
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt") = strintamt
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = strodint
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = strapprov
                        ' Rate for the stored product at DepDt, with zero term and amount.
                        strIntRate = objparam.FnGetROI(strUnqID, strprrdid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", "0", "0", "0", "", "", "")
                        If strIntRate(0) = -1 Then
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If

                        Else
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                        End If
                    End If

                    Retval(0) = "-1"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                    ' The record status for this key and branch goes into the session values.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                    Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If

            End If
            Dim dtold As DataSet
            dtold = New DataSet
            ' For "M" the record status (SendToEdit, LstModBy, LstModDt) goes to the session
            ' values. If it cannot be read, V015 is added and element 0 is "0".
            If strOPRTN = "M" Then
                Retval = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID"))
                If Retval(0) = "-1" Then
                    dtold = objTTDepr.FnXMLToDS(Retval(1), "")
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtold.Tables(0).Rows(0).Item("SendToEdit"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtold.Tables(0).Rows(0).Item("LstModBy"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtold.Tables(0).Rows(0).Item("LstModDt"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V015", "VALIDATION", objTTDepr.FNReadResource("V015", strLang, "MSG"), "")
                    Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strRetval(0) = "0"
                    strRetval(1) = Retval(1)
                End If
            End If
            ' For other tags the whole screen is disabled and the task rows are written. FnView
            ' sends only V and M to this method.
            If (Not strOPRTN = "V" And Not strOPRTN = "M") Then
                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DisableAll") = "Y"
                FnTaskGroup(dsOM, "TTNPerdMnth", "y", , , , , , True)
                FnTaskGroup(dsOM, "TTNPerdDays", "y", , , , , , True)
                FnTaskGroup(dsOM, "BTNROint", "y", , , , , , True)
                FnTaskGroup(dsOM, "BTNintparam", "y", , , , , , True)
                FnTaskGroup(dsOM, "BTNMaturityAmt", "y", , , , , , True)
                FntaskgroupPB(dsOM)
            End If
            ' For "V" only a record with Approve "Y" is shown; otherwise P019 is added and element
            ' 0 is "0", also when the status cannot be read at all.
            If strOPRTN = "V" Then
                Retval = objDAL.FnFetchViewRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), stroldacct)
                If Retval(0) = "-1" Then
                    dtold = objTTDepr.FnXMLToDS(Retval(1), "")
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtold.Tables(0).Rows(0).Item("SendToEdit"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtold.Tables(0).Rows(0).Item("LstModBy"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtold.Tables(0).Rows(0).Item("LstModDt"))

                    If dtold.Tables(0).Rows(0).Item("Approve") = "Y" Then
                        Retval(0) = "-1"
                    Else
                        Retval(0) = "0"
                    End If

                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strRetval(0) = "0"
                    strRetval(1) = Retval(1)
                    Return strRetval
                End If
            End If

            ' Maps the last status: "-1" is success, "0" under V adds P019, and "6" adds P010. Any
            ' other value returns what strRetval already holds.
            If Retval(0) = "-1" Then
                strRetval(0) = "-1"
                Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRetval(1) = Retval(1)
            ElseIf Retval(0) = "0" And strOPRTN = "V" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRetval(0) = "0"
            ElseIf Retval(0) = "6" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRetval(0) = "0"
            End If

            Return strRetval
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Approves a pending renewal in one transaction. The pending record replaces dsOM and is
    ''' validated and written with approval stamps. Its interest parameters and rate detail are then
    ''' updated, overdue interest on the old account is closed when OD is required, and finally the
    ''' pending copy is deleted.
    ''' </summary>
    Public Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strIntrtType, str, oprid, odamt As String
        Try
            Dim dsOld, dsparam, ds, dsNew, dsAcctMst, dsAcct, dsRes As DataSet
            Dim i, j As Integer
            Dim strAsdgnBy, strAsdnId As String
            dsOld = New DataSet
            dsparam = New DataSet
            ds = New DataSet
            dsNew = New DataSet
            dsAcctMst = New DataSet
            Dim strRetval(2) As String
            Dim TDRateArr(2) As String
            dsAddress = New DataSet
            dsAcct = New DataSet
            dsRes = New DataSet
            Dim stroldacct, tprid, strBrID As String
            ' Read from the request before dsOM is replaced by the pending copy.
            stroldacct = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            tprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdId")
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Same key as FnConfirm built, so the connection it opened is reused.
            strUnqID = strUsrID & strMnuID & strDatetime
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Term, amount and rate settings are captured before dsOM is replaced.
            ' FnINSRateDetl_REW receives them.
            Dim ACCTCRNCY, strIntdev, strIntDevPerc, strprdsplitid, strEff, strperdmnth, strperddys, strdepamt As String
            ACCTCRNCY = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID")
            strIntdev = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDev")
            strIntDevPerc = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDevPerc")
            strprdsplitid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdSplRateID")
            strEff = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
            strperdmnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
            strperddys = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
            strdepamt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")

            strTxnFlg = "Y"

            With objUnAuth
                ' Here "1" means success. Its XML has one row: column 0 holds the stored screen
                ' XML and the other columns hold approval values such as LSTAPPRVDBY and
                ' LSTAPPRVDDT.
                TDRateArr = .FnApprove(strUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strDatetime)
                If TDRateArr(0) = "1" Then
                    dsparam = objTTDepr.FnXMLToDS(TDRateArr(1), "")
                    dsOld = objTTDepr.FnXMLToDS(dsparam.Tables(0).Rows(0).Item(0), "")

                    strAsdgnBy = dsparam.Tables(0).Rows(0).Item("LSTAPPRVDBY")
                    strAsdnId = dsparam.Tables(0).Rows(0).Item("LSTAPPRVDDT")

                    ' From here on, dsOM is the pending copy, and the answer is built from it.
                    dsOM = dsOld.Copy
                    dsNew = dsOld.Copy

                    ' The loop starts at column 1, so the stored XML in column 0 is not copied
                    ' onto the account row.
                    For j = 1 To dsparam.Tables(0).Columns.Count - 1
                        FnAssignDS(dsNew, "DEP_tDepAcctMst", dsparam.Tables(0).Columns(j).ToString, dsparam.Tables(0).Rows(0).Item(j))
                    Next

                    FnAssignDS(dsNew, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dsNew, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(dsNew, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    Dim strNewXMl As String
                    strNewXMl = objTTDepr.FnDSToXML(dsNew)
                    ' Validates the approved data. A "0" rolls back and returns.
                    TDRateArr = objbr.FnBrValidation(strMnuID, strNewXMl, strOPRTN, strUnqID, strLang, AllowOverride, _XMLSchema, strLogDt, strUsrID, "", "")
                    If TDRateArr(0) = "0" Then
                        StrErrMsg = TDRateArr(1)
                        TDRateArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUnqID)
                        objTxn.FuncCloseConnection(strUnqID)
                        Return TDRateArr
                    End If
                    'Auto Renewal
                    TDRateArr = objDAL.FnAutoRenewalApp(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsNew, StrErrMsg), "Y", True)
                    If (TDRateArr(0)) = "-1" Then
                        Dim dsPrdMatAmt, dsRatePrd As DataSet
                        Dim intparam, strrateXML As String
                        dsPrdMatAmt = New DataSet
                        Dim dttab As New DataTable
                        dttab = dsOM.Tables("TBLCONTROL").Copy()
                        dsPrdMatAmt.Tables.Add(dttab)
                        intparam = dsPrdMatAmt.Tables("TBLCONTROL").Rows(0).Item("intparameters")
                        ' Parameters are parsed from the pending copy's intparameters and stamped
                        ' with the same approval columns.
                        dsPrdMatAmt = objTTDepr.FnXMLToDS(intparam, "")
                        For i = 1 To dsparam.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsPrdMatAmt, dsparam.Tables(0).Columns(i).ToString, dsparam.Tables(0).Rows(0).Item(i))
                        Next

                        intparam = objTTDepr.FnXMLInEltFrmt(dsPrdMatAmt)
                        TDRateArr = objparam.FnGetPrdIntParam(strUnqID, tprid, "", "")
                        dsRatePrd = New DataSet
                        dsRatePrd = objTTDepr.FnXMLToDS(TDRateArr(1), "")
                        strrateXML = objTTDepr.FnDSToXML(dsRatePrd)
                        strIntrtType = dsRatePrd.Tables(0).Rows(0).Item("IntRateType")
                        ' Updated under the renewal product and the account ID from the request.
                        TDRateArr = objparam.FnUpdActIntParam(strUnqID, strBrID, tprid, intparam, strrateXML, strAcctid, strOPRTN, "Y")
                    End If
                    If (TDRateArr(0) = "-1") Then
                        ' Credit-rate lookup for the renewal product, currency and effective date.
                        ' "1" means rates were found.
                        TDRateArr = objDAL.FnGetROI_REW(strUnqID, tprid, ACCTCRNCY, "CRDT", strEff)
                        If TDRateArr(0) = "1" Then
                            dsRes = objTTDepr.FnXMLToDS(TDRateArr(1), "")
                            ' Expects a header table and a detail table. The header is stamped and
                            ' added back after the detail, so the XML lists IRDET first.
                            dsRes.Tables(0).TableName = "IRHDR"
                            dsRes.Tables(1).TableName = "IRDET"
                            Dim dsIRHdr As DataSet
                            dt = dsRes.Tables(0).Copy
                            dsIRHdr = New DataSet
                            dsRes.Tables.Remove("IRHDR")
                            dsIRHdr.Tables.Add(dt)
                            For i = 1 To dsparam.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsIRHdr, dsparam.Tables(0).Columns(i).ToString, dsparam.Tables(0).Rows(0).Item(i))
                            Next
                            FnAssignToDS(dsIRHdr, "Approve", "Y")
                            FnAssignToDS(dsIRHdr, "Reject", "N")
                            FnAssignToDS(dsIRHdr, "SendToEdit", "N")
                            FnAssignToDS(dsIRHdr, "CrtdDt", strDatetime)
                            FnAssignToDS(dsIRHdr, "CrtdBy", strUsrID)
                            dt = dsIRHdr.Tables(0).Copy
                            dsRes.Tables.Add(dt)
                            Xmlstr = objTTDepr.FnDSToXML(dsRes)
                            ' Rate detail is stored with the captured values, plus approved-by and
                            ' approved-on from the pending record.
                            TDRateArr = objDAL.FnINSRateDetl_REW(strUnqID, Xmlstr, strBrID, tprid, strAcctid, ACCTCRNCY, strIntdev, strIntDevPerc, strprdsplitid, strIntrtType, strEff, "0", strperdmnth, strperddys, strdepamt, strAsdnId, strAsdgnBy)
                            ' When OD is required, the overdue amount is read as of the business
                            ' date and CLSWODINTUPD runs on the old account with it.
                            If dsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then
                                Dim dsDerv, dsdemand, dsOprtn As DataSet
                                dsdemand = New DataSet
                                dsDerv = New DataSet
                                Dim arrdemand(2) As String
                                dsOprtn = New DataSet
                                arrdemand = objDAL.FnSeloprtnID(strUnqID, strprid)
                                If (arrdemand(0) = "-1") Then
                                    dsOprtn = objTTDepr.FnXMLToDS(arrdemand(1), "")
                                    oprid = dsOprtn.Tables(0).Rows(0).Item("oprtnID")
                                End If
                                dsDerv = objTTDepr.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, stroldacct, strprid, strBrID, oprid, strBusnsdt, strBusnsdt, "CLOSURE"), "")

                                For j = 0 To dsDerv.Tables(0).Rows.Count - 1
                                    If dsDerv.Tables(0).Rows(j).Item("OptnTypeID") = 2 Then
                                        odamt = dsDerv.Tables(0).Rows(j).Item("OverDueAmt")
                                    End If
                                Next

                                dsdemand = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "CLSWODINTUPD", strBrID, strprid, stroldacct, strBusnsdt, strBusnsdt, strBusnsdt, strUsrID, odamt)
                            End If
                        Else
                            ' No rates found still counts as success.
                            TDRateArr(0) = "-1"
                        End If

                    End If
                    'Call function to delete from unauthorize table
                    If (TDRateArr(0) = "-1") Then
                        TDRateArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                        If (TDRateArr(0) = "-1") Then
                            str = "P003"
                        Else
                            str = "E001"
                        End If
                    Else
                        str = "E001"
                    End If
                Else
                    ' The other codes from the approval call are reported with their own messages,
                    ' but they count as success and are committed.
                    If TDRateArr(0) = "2" Then
                        str = "P014"
                        TDRateArr(0) = "-1"
                    ElseIf TDRateArr(0) = "3" Then
                        str = "P007"
                        TDRateArr(0) = "-1"
                    ElseIf TDRateArr(0) = "4" Then
                        str = "Prc010"
                        TDRateArr(0) = "-1"
                    ElseIf TDRateArr(0) = "5" Then
                        str = "P008"
                        TDRateArr(0) = "-1"
                    End If
                End If
            End With

            ' The message chosen above is added, and then the status decides commit or rollback.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, str, "PROCESS", objTTDepr.FNReadResource(str, strLang, "MSG"), "")
            If (TDRateArr(0) = "-1") Then
                strRetval(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strRetval(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetval
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Rejects a pending renewal in one transaction. The pending record is rejected, the account
    ''' row is updated for rejection, and P004 or Err006 is added.
    ''' </summary>
    Public Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ds As New DataSet
            Dim dsAcctMsr As New DataSet
            Dim strRetval(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            ' strUsrID, strMnuID and strDatetime come from FnSetToDB's read of the session.
            strUnqID = strUsrID & strMnuID & strDatetime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strRetval = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, stroprbrid)
            ' Any status other than "0" from the pending-record reject goes on to update the
            ' account, and that update's message becomes StrErrMsg.
            If (Not strRetval(0) = "0") Then
                Dim dsNew As New DataSet
                Dim dsOld As New DataSet
                'Reject Procedure
                dsNew = dsOM.Copy
                strRetval = objDAL.FnsDEPUpdAcctMstReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsNew, StrErrMsg), AllowOverride)
                StrErrMsg = strRetval(1)
            End If
            ' The status from the account update, or the "0" from the pending reject, decides
            ' commit or rollback.
            If (strRetval(0) = "-1") Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetval
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen as a draft. With no HDU_PK_ID a new draft is inserted under the key;
    ''' otherwise the existing draft is updated. P005 is added on success and Err004 on failure.
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strRetval(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strVarVal As String
            ' The draft content is the whole screen XML as received.
            strVarVal = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            strUnqID = strUsrID & strMnuID & strDatetime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                ' An empty HDU_PK_ID means no draft has been saved yet for this screen.
                If (strKeyID = "") Then
                    strRetval = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, stroprbrid, "", strVarVal, strUsrID, strDatetime)
                Else
                    strRetval = .FnUpdateDraft(strUnqID, strKeyID, "", strVarVal, strUsrID, strDatetime)
                End If
            End With

            If (strRetval(0) = "-1") Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strLang, "MSG"), "")
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return strRetval
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft (G), pending record (U) or history entry (H) by HDU_PK_ID. Drafts and pending
    ''' records go through FnChkRtnDS. History rebuilds the screen from the history row, its
    ''' interest parameters and ROI. An empty key or any failure adds V017.
    ''' </summary>
    Public Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim arrChkRsult(2), strRetval(2) As String
            Dim ds1 As New DataSet
            Dim dsacct As New DataSet
            Dim dsInt As New DataSet
            Dim dsKeyValue As New DataSet
            Dim dt_tDepAcctMst As New DataTable("DEP_tDepAcctMst")
            Dim dt_TBLCONTROL As New DataTable("TBLCONTROL")
            Dim dt_TBLCONTROLDEF As New DataTable("TBLCONTROLDEF")
            Dim dt_TBLOMTASK As New DataTable("TBLOMTASK")
            Dim strmtc, strprrdid, strcusid, stroldacct As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strmtc = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strprrdid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strcusid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            ' HDU_PK_ID picks the draft, pending or history row. When it is empty there is nothing
            ' to load.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            dt_TBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
            dt_TBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
            dt_TBLOMTASK = dsOM.Tables("TBLOMTASK").Copy
            strTxnFlg = "Y"
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' Drafts and pending records hold the screen XML, so both are unpacked by
                    ' FnChkRtnDS.
                    arrChkRsult = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If arrChkRsult(0) = "-1" Then
                        arrChkRsult = FnChkRtnDS(objTTDepr.FnXMLToDS(arrChkRsult(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    arrChkRsult = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If arrChkRsult(0) = "-1" Then
                        arrChkRsult = FnChkRtnDS(objTTDepr.FnXMLToDS(arrChkRsult(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    arrChkRsult = objDAL.FnsDEPSelRenewalHist(strUnqID, strKeyID)
                    If arrChkRsult(0) = "-1" Then
                        ds1 = objTTDepr.FnXMLToDS(arrChkRsult(1), "")
                        dt_tDepAcctMst = ds1.Tables("DEP_tDepAcctMst").Copy

                        Dim strsplid As String
                        ' The history row supplies the old account ID, which is written onto
                        ' TBLCONTROL once dsOM is rebuilt.
                        stroldacct = ds1.Tables("DEP_tDepAcctMst").Rows(0).Item("OldAcctID")
                        Dim dssplid As New DataSet
                        ' The link ID in the first cell of the first row selects the historical
                        ' parameters.
                        dssplid = objDAL.FnselLnkID(strUnqID, strKeyID)
                        strsplid = CStr(dssplid.Tables(0).Rows(0).Item(0))

                        strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strmtc, strprrdid, strsplid, strcusid)
                        If strAccparam(0) = "-1" Then
                            dsInt = objTTDepr.FnXMLToDS(strAccparam(1), "")
                            dsInt.Tables(0).TableName = "ITEMDET"
                            ' Parameters are stored in element form, with the table named ITEMDET.
                            dt_TBLCONTROL.Rows(0)("intparameters") = objTTDepr.FnXMLInEltFrmt(dsInt)

                        Else
                            ' A failed parameter lookup is treated as success, so the history is
                            ' still shown.
                            strAccparam(0) = "-1"
                        End If

                        If arrChkRsult(0) = "-1" Then
                            dsOM = New DataSet
                            ' dsOM is rebuilt from the history row and the request's control
                            ' tables, without DEP_tAcctBaln.
                            dsOM.Tables.Add(dt_tDepAcctMst)
                            dsOM.Tables.Add(dt_TBLCONTROL)
                            dsOM.Tables.Add(dt_TBLOMTASK)
                            dsOM.Tables.Add(dt_TBLCONTROLDEF)
                            dsOM.DataSetName = "DETAIL"

                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID") = stroldacct
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), "0", "0", "0", "0")

                            If strIntRate(0) = -1 Then
                                dsIntRate = New DataSet
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                If dsIntRate.Tables.Count > 0 AndAlso dsIntRate.Tables(0).Rows.Count > 0 Then
                                    If dsIntRate.Tables.Count > 0 Then
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                                    Else
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If

                                End If
                            End If

                            arrChkRsult(0) = "-1"
                            arrChkRsult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
            Else
                ' With no key, the status is "0" and element 1 is the request XML.
                arrChkRsult(0) = "0"
                arrChkRsult(1) = XMLstr
            End If
            If (Not arrChkRsult(0) = "-1") Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
            End If
            arrChkRsult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            objTxn.FuncCloseConnection(strUnqID)
            Return arrChkRsult
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Turns a stored record into the screen. The first cell of DS holds the screen XML, which
    ''' replaces dsOM. The request's HDU_PK_ID is kept, the record status is loaded and the old
    ''' account field is disabled. It returns "-1" when the stored XML has a row and "0" otherwise.
    ''' With no table or row in DS, both elements stay unset.
    ''' </summary>
    Public Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dstemp As DataSet
            dstemp = New DataSet
            Dim strMtc, strPKID, stroldacct, strPrid As String
            Dim arrRslt(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strMtc = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            stroldacct = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            Dim strrecstatus As String
            strScrMVal = strMtc & "|" & strPrid & "|" & stroldacct
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' strDatetime ends up as evDateTime, which feeds strUnqID.
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strDatetime
            strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strrecstatus = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    ' The cell's text is parsed as a data set. Its first table must have a row for
                    ' the screen to be replaced.
                    DS = objTTDepr.FnXMLToDS(strrecstatus, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Written before and after the record-status call, so the request's
                            ' key survives in the stored data.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, "", "", "N")
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                            ' The old account field stays visible but disabled, so the key of a
                            ' stored record cannot be changed.
                            FnTaskGroup(dsOM, "TXTOldAcctID", "n", "y", "n", "n", "n", , True)
                            FntaskgroupPB(dsOM)
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                            arrRslt(0) = "-1"
                            arrRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else

                            arrRslt(0) = "0"
                            arrRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        arrRslt(0) = "0"
                        arrRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return arrRslt
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds string column ItmName to the first table and writes ItmVal into every row. An empty
    ''' value leaves the cells DBNull. Columns.Add throws if the column already exists, so each name
    ''' can be added only once.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim RowCnt As Integer
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For RowCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(RowCnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Like FnAssignToDS, but for the named table, and an empty value is written too. A column that
    ''' already exists makes Columns.Add throw.
    ''' </summary>
    Private Function FnAssignDS(ByRef DSet As DataSet, ByVal TableName As String, ByVal ItemName As String, ByVal ItemVal As String)
        Try
            DSet.Tables(TableName).Columns.Add(ItemName, Type.GetType("System.String"))
            Dim RowCnt As Integer
            For RowCnt = 0 To DSet.Tables(TableName).Rows.Count - 1
                DSet.Tables(TableName).Rows(RowCnt).Item(ItemName) = ItemVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column when RowID is 0 and writes a single row, so callers must start at row 0 and
    ''' then go upward.
    ''' </summary>
    Public Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As String)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses strAddsXml as table ITEMDET, stamps its rows for the operation in Oprtn, and adds the
    ''' stamped copy to dsAdds.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String, Optional ByVal strExists As String = "")
        Dim rCtr As Integer
        Try
            Dim dsTempAdds As New DataSet
            Dim arrAddStat() As String
            Dim dtTempAdds As New DataTable
            arrAddStat = New String(2) {}
            dsTempAdds = objTTDepr.FnXMLToDS(strAddsXml, "")
            dsTempAdds.Tables(0).TableName = "ITEMDET"
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' "0" gives approved stamps by "Auto". Otherwise the rows get pending stamps with
                ' APPROVE "N" and SENDTOEDIT "Y".
                arrAddStat = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If (arrAddStat(0) = "0") Then
                    FnAssignToDS(dsTempAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTempAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsTempAdds, "APPROVE", "Y")
                    FnAssignToDS(dsTempAdds, "REJECT", "N")
                    FnAssignToDS(dsTempAdds, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTempAdds, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsTempAdds, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsTempAdds, "PURPOSE", Purp)
                    FnAssignToDS(dsTempAdds, "ID", KeyFldID)
                    FnAssignToDS(dsTempAdds, "SUBID", SubID)
                    ' When strExists is "N" and the class field strOPRTN is NC, every row's STATUS
                    ' becomes "I".
                    If strExists = "N" Then
                        If strOPRTN = "NC" Then
                            For rCtr = 0 To dsTempAdds.Tables(0).Rows.Count - 1
                                dsTempAdds.Tables(0).Rows(rCtr).Item("STATUS") = "I"
                            Next
                        End If
                    End If
                    dtTempAdds = dsTempAdds.Tables(0).Copy
                    dsAdds.Tables.Add(dtTempAdds)
                Else
                    FnAssignToDS(dsTempAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTempAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTempAdds, "APPROVE", "N")
                    FnAssignToDS(dsTempAdds, "REJECT", "")
                    FnAssignToDS(dsTempAdds, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsTempAdds, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsTempAdds, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsTempAdds, "PURPOSE", Purp)
                    FnAssignToDS(dsTempAdds, "ID", KeyFldID)
                    FnAssignToDS(dsTempAdds, "SUBID", SubID)
                    If strExists = "N" Then
                        If strOPRTN = "NC" Then
                            For rCtr = 0 To dsTempAdds.Tables(0).Rows.Count - 1
                                dsTempAdds.Tables(0).Rows(rCtr).Item("STATUS") = "I"
                            Next
                        End If
                    End If
                    dtTempAdds = dsTempAdds.Tables(0).Copy
                    dsAdds.Tables.Add(dtTempAdds)
                End If
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsTempAdds, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsTempAdds, "LSTMODDT", AccessdDt)
                ' FnAssignToDSApp keeps existing columns, so these key and creator stamps can go
                ' onto data that already carries them.
                FnAssignToDSApp(dsTempAdds, "PURPOSE", Purp)
                FnAssignToDSApp(dsTempAdds, "ID", KeyFldID)
                FnAssignToDSApp(dsTempAdds, "SUBID", SubID)
                FnAssignToDSApp(dsTempAdds, "CRTDBY", AccessdBy)
                FnAssignToDSApp(dsTempAdds, "CRTDDT", AccessdDt)
                If (Purp = "DepCus") Then
                    ' rCtr has not been advanced at this point, so the first row's STATUS decides.
                    If dsTempAdds.Tables(0).Rows(rCtr).Item("STATUS") = "I" Then
                        FnAssignToDS(dsTempAdds, "CRTDBY", AccessdBy)
                        FnAssignToDS(dsTempAdds, "CRTDDT", AccessdDt)
                        FnAssignToDS(dsTempAdds, "PURPOSE", Purp)
                        FnAssignToDS(dsTempAdds, "ID", KeyFldID)
                        FnAssignToDS(dsTempAdds, "SUBID", SubID)
                    End If
                Else
                    If strExists = "N" Then
                        For rCtr = 0 To dsTempAdds.Tables(0).Rows.Count - 1
                            If dsTempAdds.Tables(0).Rows(rCtr).Item("STATUS") = "I" Then
                                FnAssignToDS(dsTempAdds, "CRTDBY", AccessdBy)
                                FnAssignToDS(dsTempAdds, "CRTDDT", AccessdDt)
                                FnAssignToDS(dsTempAdds, "PURPOSE", Purp)
                                FnAssignToDS(dsTempAdds, "ID", KeyFldID)
                                FnAssignToDS(dsTempAdds, "SUBID", SubID)
                            End If
                        Next
                    End If
                End If
                dtTempAdds = dsTempAdds.Tables(0).Copy
                dsAdds.Tables.Add(dtTempAdds)
            ElseIf Oprtn = "A" Then
                ' On approval only the key columns are added or refreshed.
                FnAssignToDSApp(dsTempAdds, "PURPOSE", Purp)
                FnAssignToDSApp(dsTempAdds, "ID", KeyFldID)
                FnAssignToDSApp(dsTempAdds, "SUBID", SubID)
                dtTempAdds = dsTempAdds.Tables(0).Copy
                dsAdds.Tables.Add(dtTempAdds)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Normalises a value to text. DBNull becomes "" for String and 0 for Int16, Int32, Int64 and
    ''' Double, line breaks are removed, and the result is trimmed. Example: " 12" followed by
    ''' vbCrLf gives "12".
    ''' </summary>
    Public Function FnChkDBNull(ByVal strValue, ByVal StrType)
        Try
            Dim strTypeVal As String = UCase(Trim(CStr(StrType)))
            If (strTypeVal = UCase("String")) Then
                If (IsDBNull(strValue)) Then strValue = ""
            ElseIf (strTypeVal = UCase("Int16") OrElse strTypeVal = UCase("Int32") OrElse strTypeVal = UCase("Int64") OrElse strTypeVal = UCase("Double")) Then
                If (IsDBNull(strValue)) Then strValue = 0
            End If
            ' vbCrLf is removed first, then any lone CR or LF.
            strValue = Replace(strValue, vbCrLf, "")
            strValue = Replace(strValue, vbCr, "")
            strValue = Replace(strValue, vbLf, "")
            Return Trim(CStr(strValue))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Queues the screen XML as a pending record. For MC, an existing pending entry is updated and
    ''' a missing one is inserted. Other tags insert. When ParentMnuId is set and the parent has no
    ''' pending entry, ParentXML is queued under the parent menu first. Any failed insert is
    ''' reported as "0".
    ''' </summary>
    Public Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim GCompRetval(2) As String
            Dim Retval(2) As String
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    Retval = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid)
                    If Retval(0) = "0" Then
                        If Not _ParentMnuId = "" Then
                            Retval = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                            If Retval(0) = "0" Then
                                ' MC inserts are stamped with strDatetime. The other tags use
                                ' ModDt.
                                Retval = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, "", strUsrID, strDatetime, _ParentXML)
                                If Retval(0) = "-1" Then
                                    Retval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, strDatetime, Xmlstr)
                                    If Not Retval(0) = "-1" Then
                                        Retval(0) = "0"
                                    End If
                                Else
                                    Retval(0) = "0"
                                End If
                            Else
                                Retval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, strDatetime, Xmlstr)
                                If Not Retval(0) = "-1" Then
                                    Retval(0) = "0"
                                End If

                            End If
                        Else
                            Retval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, strDatetime, Xmlstr)
                            If Not Retval(0) = "-1" Then
                                Retval(0) = "0"
                            End If
                        End If
                    Else
                        ' The update records ModBy and ModDt as the modifier.
                        Retval = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' The parent entry is inserted only when the fetch reports none ("0"). If
                    ' inserting the parent fails, the child is not queued.
                    If Not _ParentMnuId = "" Then
                        Retval = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                        If Retval(0) = "0" Then
                            Retval = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, "", strUsrID, ModDt, _ParentXML)
                            If Retval(0) = "-1" Then
                                Retval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, ModDt, Xmlstr)
                                If Not Retval(0) = "-1" Then
                                    Retval(0) = "0"
                                End If
                            Else
                                Retval(0) = "0"
                            End If
                        Else
                            Retval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, ModDt, Xmlstr)
                            If Not Retval(0) = "-1" Then
                                Retval(0) = "0"
                            End If
                        End If
                    Else
                        Retval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, ModDt, Xmlstr)
                        If Not Retval(0) = "-1" Then
                            Retval(0) = "0"
                        End If
                    End If
                End If
            End With
            Return Retval
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose and branch, then commits it. When SetNextValue reports a
    ''' change, its value is returned instead. With no row, the function ends without a return value
    ''' and gives Nothing.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsval, dsValChng As DataSet
        Try
            dsval = New DataSet
            dsValChng = New DataSet
            Dim strCurVal As String
            With objSeqGen
                dsval = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsval.Tables.Count > 0 Then
                    If dsval.Tables(0).Rows.Count > 0 Then
                        strCurVal = dsval.Tables(0).Rows(0).Item("Value")
                        dsValChng = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")
                        If dsValChng.Tables(0).Rows(0).Item("Changed") <> "0" Then strCurVal = dsValChng.Tables(0).Rows(0).Item("Value")
                        Return strCurVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value without committing it. FnSetID commits it at save time. With
    ''' no row, it gives Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Dim dsval, dsValChng As DataSet
        Try
            dsval = New DataSet
            dsValChng = New DataSet
            Dim strCurVal As String
            With objSeqGen
                dsval = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsval.Tables.Count > 0 Then
                    If dsval.Tables(0).Rows.Count > 0 Then
                        strCurVal = dsval.Tables(0).Rows(0).Item("Value")
                        Return strCurVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Commits strCurVal. If Changed is not "0", the returned Value replaces it. Example: 1005 with
    ''' Changed "1" and Value 1006 returns 1006; with Changed "0", it returns 1005.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsval As New DataSet
            Dim dsValChng As New DataSet
            With objSeqGen
                dsValChng = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsValChng.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    FnSetID = dsValChng.Tables(0).Rows(0).Item("Value")
                Else
                    FnSetID = strCurVal
                End If

                Return FnSetID
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Parent menu ID that FnSetUnAuthorize checks before queuing.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML queued under the parent menu when the parent has no pending entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Like FnAssignToDS, but the column is added only when it is missing, and empty values are
    ''' skipped.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim strDataExists As Boolean = False
        Dim iCtr As Integer
        Try
            For iCtr = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(iCtr).ColumnName = strItmName Then
                    strDataExists = True
                    Exit For
                End If
            Next
            If strDataExists = False Then
                DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            ' With an empty strItmVal, existing cells keep their values.
            For iCtr = 0 To DSet.Tables(0).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(0).Rows(iCtr).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
End Class
End Namespace

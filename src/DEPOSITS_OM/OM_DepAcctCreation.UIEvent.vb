' Handles server-side events from the deposit account creation screen. The UI's XML is unpacked
' into the dataset dsOM and an entity collection, and a connection keyed by user, menu and
' timestamp is opened. The screen's group ID is then looked up, and the code branches on the
' control name, and on the event name for buttons. A branch may reset control states through
' FnTaskGroup, validate and copy customer, guardian or nominee data into dsOM, compute a maturity
' amount or interest rate, or queue a client script in the entity collection. Every path that
' reaches the end packs dsOM, the entity values and any messages back into XML, returning element
' 0 as "-1" for success or "0" for a validation failure.
Option Strict Off

Imports Microsoft.VisualBasic
Imports System.Xml.Linq
Imports TTDataAccess
Imports BL_DEPOSITS
Imports DAL_DEPOSITS
Imports DAL_LOANS
Imports OM_Reports
Imports System.Math
Imports THEMEPROCBS
Imports THEMEPROCBSFRW


Namespace DEPOSITS_OM
#Region " Parent Functions"

    ''`Class Name         : DEPOSITS_OM.OM_DepAcctCreation.vb
    ''`Package Name       : DEPOSITS_OM/OM_DepAcctCreation
    ''`Base class         : None
    ''`Inheritance        : None
    ' Functions            : FnCallFrmUIEvent() : Handles specific UI events
    '================================='
    '''<pre>Partial class <b>OM_DepAcctCreation </b>contains 1 functions
    '''1. FnCallFrmUIEvent() </pre>
#End Region
    Partial Public Class OM_DepAcctCreation

#Region " FnCallFrmUIEvent()"
        ''' <Summary>
        ''' Handles specific UI events
        ''' </Summary>
        ''' <param name="XMLStr">
        ''' Contains the input data required as XML string
        ''' </param>
        ''' <param name="Ctrl">
        ''' Contains the Control ID
        ''' </param>
        ''' <param name="EventName">
        ''' Contains the Event Name for the particular control like Click
        ''' </param>
        ''' <returns>
        ''' Returns XML string with result of the operation
        ''' </returns>
        ''' <RevisionNumber>
        ''' 1.1.20101009
        ''' </RevisionNumber>
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, _
                                         Optional ByVal blnAllowOverride As String = "false") As String()
            Const FctTag As String = ":FnCallFrmUIEvent"
            ' These locals last only for this call. Names such as strUsrID, strprid, strAcctid,
            ' strgroupID and strIntRate are not declared in this method, so their values are held
            ' outside it and are shared with the rest of the class.
            Dim strAcctBrID As String
            Dim strCusId As String
            Dim strBrId As String
            Dim strBusnDate As String
            Dim strDepAmt As String
            Dim strIntAmt As String
            Dim strIntPramsStr As String
            Dim strINTparams As String
            Dim strMatDt As String
            Dim strdepstr As String
            Dim strGuardBrID As String
            Dim strSplValue As String

            ' The Finally block runs on every exit, including each early Return inside the
            ' branches, so the connection opened below is released however a branch ends.
            Try
                Dim ds7 As New DataSet
                Dim ds8 As New DataSet
                Dim ds9 As New DataSet
                Dim ds_IntRsp As New DataSet
                Dim GuardidRtnArr(2) As String
                ' The array has three slots (0 to 2), but only slots 0 and 1 are filled: slot 0
                ' holds the status code and slot 1 the XML reply.
                Dim ResultStr(2) As String
                Dim dsrecpt As New DataSet
                Dim dsTDSStatus As New DataSet
                ' Receives the result array from FnGetIntdev in the CBOAccType branch; only
                ' element 0 is tested.
                Dim intarr(2) As String

                'Unpacks the XML string passed from UI
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                'Get the User ID, Menu ID, Log Date, Business Date
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strBusnDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' Reading Rows(0) assumes the UI sent DEP_tDepAcctMst with at least one row; an
                ' empty table throws, and the Catch block rethrows the exception to the caller.
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") 'ProductID
                strBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") 'BranchID
                strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") 'AccountID
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key joins user, menu and timestamp with no separator, so user "U1", menu
                ' "M5" and time "T9" give "U1M5T9". Every DAL and BL call below passes this key to
                ' reach the connection opened on the next line.
                strUnqID = strUsrID & strMnuID & strDatetime
                strConn = objBConfg.GetCnStr
                ' Must run before any objDAL, objBL, objparam or objIRC call, because those calls
                ' look up the connection by strUnqID.
                objTxn.FuncCreateConnection(strUnqID, strConn) ' Creates a Connection string	

                'Get the Group ID of the screen
                dsgroup = New DataSet
                ' Element 0 equal to "-1" signals a successful lookup, and element 1 then carries
                ' XML whose first row holds GroupID. On any other result strgroupID is not
                ' assigned here and keeps the value it already held.
                strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
                If strgroup(0) = "-1" Then
                    dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                    ' The group ID chosen here selects the FD, RD, SB or NOSB paths in the
                    ' account-type, auto-renewal, maturity and interest-rate branches.
                    strgroupID = dsgroup.Tables(0).Rows(0).Item("GroupID")
                End If
                ' Success is the default, so a control with no matching branch below still returns
                ' "-1" with dsOM repacked unchanged.
                ResultStr(0) = "-1"

                'Function calls according to Control Name ,Event Name and Operation Mode

                If Ctrl = "CHKIfExists" Then
                    ' VB's Or evaluates both sides, so DEP_tApplntNomneeDetl must hold a row even
                    ' when IfExists is already "Y"; otherwise Rows(0) throws.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("IfExists") = "Y" Or _
                    dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("IsMinor") = "Y" Then
                        FnTaskGroup(dsOM, "TXTNominID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TTFTXTNominID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"
                    Else
                        ' In this case TXTNominID gets "n" as its first flag and "y" as its fifth,
                        ' while TTFTXTNominID keeps "n" as its fifth flag, so the two nominee ID
                        ' controls are set differently.
                        FnTaskGroup(dsOM, "TXTNominID", "n"c, "y"c, "n"c, "n"c, "y"c, Nothing, True)
                        FnTaskGroup(dsOM, "TTFTXTNominID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"
                    End If
                    ' The guardian controls depend only on IsMinor, whatever IfExists holds; the
                    ' non-minor case differs only in the fourth flag, which becomes "y".
                    If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("IsMinor") = "Y" Then
                        FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"
                    Else
                        FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"
                    End If
                    ' The on-maturity combo is only touched for the FD group and follows
                    ' AutoRenwl, using the same two flag sets as the CHKAutoRenwl branch further
                    ' down.
                    If strgroupID = "FD" Then
                        If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AutoRenwl") = "Y" Then
                            FnTaskGroup(dsOM, "CBOonMaturity", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            ResultStr(0) = "-1"
                        Else
                            FnTaskGroup(dsOM, "CBOonMaturity", "n"c, "y"c, "n"c, "n"c, "y"c, Nothing, True)
                            ResultStr(0) = "-1"
                        End If
                    End If
                ElseIf Ctrl = "btnHidden" Then
                    ' Nothing is changed here; the call only repacks the current dsOM and entity
                    ' values into the reply.
                    ResultStr(0) = "-1"

                ElseIf Ctrl = "CHKAcctLvlAddr" Then
                    ' HDNAddr is set to the opposite of AcctLvlAddr: "Y" gives "N", and any other
                    ' value, including empty, gives "Y".
                    If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "Y" Then
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "N"
                        ResultStr(0) = "-1"
                    Else
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "Y"
                        ResultStr(0) = "-1"
                    End If

                ElseIf Ctrl = "CBOAccType" Then
                    ' The special account type combo is reset only for the FD and RD groups.
                    If strgroupID = "FD" Or strgroupID = "RD" Then
                        FnTaskGroup(dsOM, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
                    End If
                    ' A "-1" status from FnGetIntdev for this product gives the interest deviation
                    ' combo and its percentage field "y" as their first flag; any other status
                    ' gives "n".
                    intarr = objDAL.FnGetIntdev(strUnqID, strprid)
                    If intarr(0) = "-1" Then
                        FnTaskGroup(dsOM, "CBOIntDev", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(dsOM, "CBOIntDev", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    End If
                    ' UCase makes the match case-insensitive, so "minacct" also selects the
                    ' minor-account setup.
                    If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "MINACCT" Then
                        FnAccttypeMinorAcct(dsOM, "N")
                        ResultStr(0) = "-1"

                    ElseIf UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "SLF" Or _
                    UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "JNTLY" Or _
                    UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "EOS" Or _
                    UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "FORS" Or _
                    UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "ATOU" Then
                        ' Any one of the five codes SLF, JNTLY, EOS, FORS or ATOU selects
                        ' FnAccttypeSelf.
                        FnAccttypeSelf(dsOM, "N")
                        ResultStr(0) = "-1"
                    Else
                        ' Every other AccType value, including an empty one, falls through to
                        ' FnAccttypejointly.
                        FnAccttypejointly(dsOM, "N")
                        ResultStr(0) = "-1"
                    End If
                ElseIf Ctrl = "CHKIsMinor" Then
                    ' Each IsMinor state sets the full group of guardian and minor-applicant
                    ' controls, so toggling the checkbox back and forth always leaves the same
                    ' flags for the same value.
                    If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("IsMinor") = "Y" Then
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "LBLMemLName", "y"c, "y"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"

                    Else
                        ' For a non-minor, the date-of-birth control gets "n" for its first three
                        ' flags and "y" for the last two, unlike the other controls in this group.
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "n"c, "n"c, "n"c, "y"c, "y"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
                        FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "LBLMemLName", "y"c, "y"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"
                    End If
                ElseIf Ctrl = "BTNMaturityAmt" And EventName = "ServerClick" Then
                    Dim ResultArray(2) As String
                    Dim ds10 As New DataSet
                    Dim ds11 As New DataSet
                    ' Reads the product ID again from the same row used at the top of the method.
                    strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") 'ProductID

                    Dim dsCalcMatAmt As DataSet
                    Dim StrNoOfDays As String
                    Dim StrIntDays As String
                    Dim StrAutoIntTxfr As String
                    Dim strXMLNomDtls As String

                    ' ds8 and ds10 are copies, so the tables and columns removed below only shape
                    ' the request XML; dsOM, which is returned to the UI, keeps them all.
                    ds8 = dsOM.Copy

                    ds10 = dsOM.Copy

                    'Get Group Details
                    Dim strPBXMLNomDtls As String = ds10.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")
                    ' An empty nominee grid skips this step. Otherwise the grid XML is parsed, its
                    ' NomAddr column is dropped if present, and the result is written back in
                    ' attribute form into the copy only.
                    If strPBXMLNomDtls <> "" Then
                        ds11 = objTTDepr.FnXMLToDS(strPBXMLNomDtls, "")
                        If ds11.Tables(0).Columns.Contains("NomAddr") Then
                            ds11.Tables(0).Columns.Remove("NomAddr")
                        End If
                        ds10.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds11)
                    End If
                    ' This undoes escaping of the nested grid XML so it travels as markup. An
                    ' escaped CR/LF that follows an escaped ">" is dropped, so
                    ' "&amp;gt;&amp;#xD;&amp;#xA;" becomes ">".
                    strXMLNomDtls = Replace(Replace(Replace(Replace(Replace(objTTDepr.FnDSToXML(ds10), "&lt;", "<"), "&gt;", ">"), "&amp;quot;", """"), "&amp;lt;", "<"), "&amp;gt;&amp;#xD;&amp;#xA;", ">")
                    ' Takes DepAmt from the first table of dsOM; the FD single-payout path adds
                    ' the calculated interest to this value.
                    strDepAmt = dsOM.Tables(0).Rows(0).Item("DepAmt")

                    ' DataTableCollection.Remove(String) throws ArgumentException for a missing
                    ' table, so the incoming XML must contain all eight of these tables or the
                    ' request fails into the Catch block.
                    ds8.Tables.Remove("CUS_tCusMst")
                    ds8.Tables.Remove("DEP_tApplntNomneeDetl")
                    ds8.Tables.Remove("DEP_tAcctNominLnk")
                    ds8.Tables.Remove("Dep_tAcctCharges")
                    ds8.Tables.Remove("TBLCONTROLDEF")
                    ds8.Tables.Remove("TBLOMTASK")
                    ds8.Tables.Remove("DEP_tAcctGuardLnk")
                    ds8.Tables.Remove("DEP_tNominGuardnLnk")
                    ' After the removals, the first table is the account row; it is renamed
                    ' ACCTINST for the calculator request.
                    ds8.Tables(0).TableName = "ACCTINST"
                    ' Columns.Remove also throws when a column is absent, so TBLCONTROL must carry
                    ' all seven of these columns.
                    ds8.Tables("TBLCONTROL").Columns.Remove("ApplnAddr")
                    ds8.Tables("TBLCONTROL").Columns.Remove("NominDtls_GrdXml")
                    ds8.Tables("TBLCONTROL").Columns.Remove("NominDtls_TotXml")
                    ds8.Tables("TBLCONTROL").Columns.Remove("NominDtls_DelRows")
                    ds8.Tables("TBLCONTROL").Columns.Remove("NominDtls_GridRecCnt")
                    ds8.Tables("TBLCONTROL").Columns.Remove("IfExists")
                    ds8.Tables("TBLCONTROL").Columns.Remove("NomAddrs")


                    ' Item(0) reads by position, so after the removals the interest parameter XML
                    ' must be the first remaining column of TBLCONTROL.
                    strIntPramsStr = ds8.Tables("TBLCONTROL").Rows(0).Item(0) 'changed as table cnt changed
                    ' ds7 keeps the parsed parameters; its first row supplies IntRepayFreq and
                    ' IntCalcType for the FD checks below.
                    ds7 = objTTDepr.FnXMLToDS(strIntPramsStr, "")
                    strIntPramsStr = objTTDepr.FnXMLInAttrFrmt(ds7)
                    ds9 = objTTDepr.FnXMLToDS(strIntPramsStr, "")
                    ' GetTagValue pulls out the content of the NewDataSet tag. That content
                    ' replaces the param column as a new NewDataSet column, and the table is
                    ' renamed INTPARAMS so the request carries ACCTINST plus INTPARAMS.
                    strINTparams = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strIntPramsStr, "NewDataSet")
                    ds8.Tables("TBLCONTROL").Columns.Remove("param")
                    ds8.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                    ds8.Tables("TBLCONTROL").Rows(0)("NewDataSet") = strINTparams
                    ds8.Tables("TBLCONTROL").TableName = "INTPARAMS"
                    ' The maturity date comes from ACCTINST and is passed to the calculator as a
                    ' separate argument.
                    strMatDt = ds8.Tables(0).Rows(0).Item("MatDt")
                    FntaskgroupPB(dsOM)

                    ' Only the FD group enters here; every other group, RD included, takes the
                    ' Else path, where the deposit is built from instalments.
                    If strgroupID = "FD" Then

                        ' Serialising escapes the nested parameter markup, so only "&lt;" and
                        ' "&gt;" are turned back into angle brackets to make the INTPARAMS content
                        ' real elements again.
                        Dim strNewDSStreamAmt As String = objTTDepr.FnDSToXML(ds8)
                        strNewDSStreamAmt = Replace(strNewDSStreamAmt, "&lt;", "<")
                        strNewDSStreamAmt = Replace(strNewDSStreamAmt, "&gt;", ">")

                        ' With frequency "ONE", the interest is calculated and added to the
                        ' deposit. Every other frequency goes to branch validation, and the
                        ' deposit is copied to MatAmt unchanged.
                        If ds7.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" Then

                            ' Calculation type DSS is refused for products "4" and "77" with
                            ' message V277 before any calculation is done.
                            If ((ds7.Tables(0).Rows(0).Item("IntCalcType") = "DSS") And _
                                (ds7.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE") And _
                                ((strprid = "4" Or strprid = "77"))) Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V277", "Validation", objTTDepr.FNReadResource("V277", strLang, "MSG"), "")
                                ResultStr(1) = StrErrMsg
                                ResultStr(0) = "0"
                                ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return ResultStr
                            End If
                            ' A table holding an INTEREST column counts as success; otherwise the
                            ' first cell of the first row is treated as a message code and looked
                            ' up in the resources.
                            dsCalcMatAmt = objIRC.FnCalcMatAmt(strUnqID, strNewDSStreamAmt, strMatDt, strBusnDate, strBusnDate, strUsrID, "ONSCR")
                            If dsCalcMatAmt.Tables(0).Columns.Contains("INTEREST") Then
                                strIntAmt = dsCalcMatAmt.Tables(0).Rows(0)("INTEREST")
                                ' Example: DepAmt "10000" and INTEREST "725.5" give a MatAmt of
                                ' 10725.5. CDbl throws on an empty or non-numeric string, which
                                ' ends in the Catch block.
                                dsOM.Tables(0).Rows(0).Item("MatAmt") = CDbl(strIntAmt) + CDbl(strDepAmt)
                                ResultStr(0) = "-1"
                            Else
                                ' The calculator's code serves both as the message ID and as the
                                ' resource key, so an unknown code still produces a message entry.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsCalcMatAmt.Tables(0).Rows(0)(0), "Validation", objTTDepr.FNReadResource(dsCalcMatAmt.Tables(0).Rows(0)(0), strLang, "MSG"), "")
                                ResultStr(1) = StrErrMsg
                                ResultStr(0) = "0"
                                ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return ResultStr
                            End If
                        Else '' If Int Repay Frequncy is MLY
                            ' Frequency MLY with calculation type SMP is refused for products "4"
                            ' and "77" with message V247.
                            If ((ds7.Tables(0).Rows(0).Item("IntRepayFreq") = "MLY") And _
                            (ds7.Tables(0).Rows(0).Item("IntCalcType") = "SMP") And _
                            (strprid = "4" Or strprid = "77")) Then
                                ResultStr(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V247", "Validation", objTTDepr.FNReadResource("V247", strLang, "MSG"), "")
                                ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return ResultStr
                            End If
                            ' Runs the screen's branch validation on the cleaned nominee XML.
                            ' Under Option Strict Off, a status of "0" compares equal to the
                            ' number 0 on the next line, and the call's own message text is
                            ' returned.
                            ResultArray = objbr.FnBrValidation(strMnuID, strXMLNomDtls, "Btn", strUnqID, strLang, False, _XMLSchema, strLogDt, strUsrID, "SCR", stroprbrid)

                            If ResultArray(0) = 0 Then
                                StrErrMsg = ResultArray(1)
                                ResultStr(0) = "0"
                                ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return ResultStr
                            End If
                            ' On this path no interest is calculated, so the maturity amount shown
                            ' equals the deposit amount.
                            strDepAmt = dsOM.Tables(0).Rows(0).Item("DepAmt")
                            dsOM.Tables(0).Rows(0).Item("MatAmt") = ""
                            dsOM.Tables(0).Rows(0).Item("MatAmt") = strDepAmt
                            ResultStr(0) = "-1"
                        End If
                    Else

                        '''FOR DRD
                        strdepstr = ds8.Tables(0).Rows(0).Item("InstallAmt")
                        ' The copy's DepAmt is overwritten with the instalment before serialising,
                        ' so the calculator receives the instalment as the deposit.
                        ds8.Tables(0).Rows(0).Item("DepAmt") = strdepstr
                        ' Late-bound multiplication under Option Strict Off; for example, an
                        ' InstallAmt of 500 and a PerdMnth of 12 give a total deposit of 6000.
                        strDepAmt = ds8.Tables(0).Rows(0).Item("InstallAmt") * ds8.Tables(0).Rows(0).Item("PerdMnth")
                        Dim StrNewDSStreamAmt As String = objTTDepr.FnDSToXML(ds8)
                        StrNewDSStreamAmt = Replace(StrNewDSStreamAmt, "&lt;", "<")
                        StrNewDSStreamAmt = Replace(StrNewDSStreamAmt, "&gt;", ">")
                        dsCalcMatAmt = objIRC.FnCalcMatAmt(strUnqID, StrNewDSStreamAmt, strMatDt, strBusnDate, strBusnDate, strUsrID, "ONSCR")
                        If dsCalcMatAmt.Tables(0).Columns.Contains("INTEREST") Then
                            strIntAmt = dsCalcMatAmt.Tables(0).Rows(0)("INTEREST")
                            dsOM.Tables(0).Rows(0).Item("MatAmt") = ""
                            ' Continuing the example, INTEREST "390" gives a MatAmt of 6390, and
                            ' the screen's DepAmt is replaced by the total of 6000.
                            dsOM.Tables(0).Rows(0).Item("MatAmt") = CDbl(strIntAmt) + CDbl(strDepAmt)
                            dsOM.Tables(0).Rows(0).Item("DepAmt") = strDepAmt
                            ResultStr(0) = "-1"
                        Else
                            ' Failure handling matches the FD path: the calculator's first cell
                            ' becomes both the message code and the resource key.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsCalcMatAmt.Tables(0).Rows(0)(0), "Validation", objTTDepr.FNReadResource(dsCalcMatAmt.Tables(0).Rows(0)(0), strLang, "MSG"), "")
                            ResultStr(1) = StrErrMsg
                            ResultStr(0) = "0"
                            ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return ResultStr
                        End If
                    End If

                ElseIf Ctrl = "CHKAutoRenwl" Then
                    ' Uses the same combo reset and on-maturity rule as the CHKIfExists branch,
                    ' but runs on every change of the auto-renewal checkbox.
                    If strgroupID = "FD" Or strgroupID = "RD" Then
                        FnTaskGroup(dsOM, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
                    End If
                    If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AutoRenwl") = "Y" Then
                        FnTaskGroup(dsOM, "CBOonMaturity", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ResultStr(0) = "-1"
                    Else
                        FnTaskGroup(dsOM, "CBOonMaturity", "n"c, "y"c, "n"c, "n"c, "y"c, Nothing, True)
                        ResultStr(0) = "-1"
                    End If

                ElseIf Ctrl = "TXTGuardID_DEP_tAcctGuardLnk" Then
                    Dim dsTemp As New DataSet
                    Dim strtxtGrdid As String
                    Dim dsTemp1 As New DataSet
                    strTxnFlg = "Y"

                    ' The BL object needs the screen schema and the caption schema before
                    ' validating, because validation reads captions for its messages.
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = _XMLSchema
                    FntaskgroupPB(dsOM)
                    ' A blank guardian ID returns success at once, with no validation or lookup,
                    ' so clearing the field is never reported as an error.
                    If dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardID_DEP_tAcctGuardLnk") = "" Then  'Check For Blank Guard ID
                        ResultStr(0) = "-1"
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ResultStr
                    End If
                    ' The validator receives the original XMLStr, not dsOM, and its result array
                    ' replaces ResultStr.
                    ResultStr = objBL.FnGuardIDValdn(strUnqID, XMLStr)
                    If ResultStr(0) = -1 Then
                        strGuardBrID = dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardBrID")
                        strtxtGrdid = dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardID_DEP_tAcctGuardLnk")
                        ' The guardian's name is looked up by guardian branch and ID, and
                        ' FnChkDBNull guards the copy into MemLName against database nulls.
                        ResultStr = objDAL.FnSelFrmCustmr(strUnqID, strGuardBrID, strtxtGrdid)
                        If ResultStr(0) = "-1" Then
                            dsTemp = objTTDepr.FnXMLToDS(ResultStr(1), "")
                            dsOM.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = FnChkDBNull(dsTemp.Tables(0).Rows(0).Item("ApplntLName"), "String")
                        End If
                    Else
                        ' On validation failure, the validator's message becomes StrErrMsg, and
                        ' control falls through to the common repack at the end with status "0".
                        ResultStr(0) = "0"
                        StrErrMsg = ResultStr(1)
                    End If

                    'Code block for auto populating Applicant and ID by customer id.
                ElseIf Ctrl = "TXTCusID" Then
                    ' The timestamp and the account fields are read again here; the values match
                    ' those taken at the top of the method.
                    strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                    strBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") 'BranchID
                    strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") 'ProductID
                    strAcctBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctBrID") 'Customer Account ID Branch ID
                    strCusId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("CusID") 'CustomerID
                    ' The account branch is required before any customer lookup; message V002 is
                    ' built from the field's caption, read from the caption schema.
                    If strAcctBrID = "" Then
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "AcctBrID")
                        strerrmsg1 = objTTDepr.FNReadResource("V002", strLang, "MSG")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                        ResultStr(0) = "0"
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ResultStr
                    End If

                    Dim dsActType As New DataSet
                    Dim arrSplActType(2) As String
                    Dim ds_Customer As New DataSet

                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = _XMLSchema
                    ' An empty customer ID returns success at once, so clearing the field triggers
                    ' no lookups.
                    If strCusId = "" Then
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        ResultStr(0) = "-1"
                        Return ResultStr
                    End If

                    ' For groups other than SB and NOSB, a "-1" from FnchkCustomer is the failing
                    ' case: it produces message V150 and stops, the reverse of the usual success
                    ' meaning of "-1".
                    If strgroupID <> "SB" And strgroupID <> "NOSB" Then
                        arrSplActType = objDAL.FnchkCustomer(strUnqID, strAcctBrID, strprid, strCusId)
                        If arrSplActType(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V150", "VALIDATION", _
                                objTTDepr.FNReadResource("V150", strLang, "MSG"), "")
                            ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            ResultStr(0) = "0"
                            Return ResultStr
                        End If
                    End If
                    FntaskgroupPB(dsOM)

                    ' Validation again takes the raw XMLStr; only a "-1" status continues to the
                    ' customer fetch.
                    ResultStr = objBL.FnCusIDValdn(strUnqID, XMLStr)
                    If ResultStr(0) = -1 Then
                        Dim strProductType As String = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")
                        ResultStr = objDAL.FnSelFrmCustmr(strUnqID, strAcctBrID, strCusId)
                        If ResultStr(0) = "-1" Then
                            ds_Customer = objTTDepr.FnXMLToDS(ResultStr(1), "")
                            ' The customer's ApplntLName fills both ApplntLName and DAcctID, and
                            ' the customer ID is also copied in as the guardian ID.
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("ApplntLName") = FnChkDBNull(ds_Customer.Tables(0).Rows(0).Item("ApplntLName"), "String")
                            dsOM.Tables("CUS_tCusMst").Rows(0).Item("DOB_CUS_tCusMst") = FnChkDBNull(ds_Customer.Tables(0).Rows(0).Item("DOB"), "String")
                            dsOM.Tables("CUS_tCusMst").Rows(0).Item("PANNo") = FnChkDBNull(ds_Customer.Tables(0).Rows(0).Item("PANNo"), "String")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctID") = FnChkDBNull(ds_Customer.Tables(0).Rows(0).Item("ApplntLName"), "String")
                            dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardID_DEP_tAcctGuardLnk") = strCusId
                        End If

                        'TO GET ADDRESS FOR THE FETCHED CUSTOMER
                        If ResultStr(0) = "0" Then
                            StrErrMsg = ResultStr(1)
                        End If
                        ' The address is fetched with type "Cus"; a "-1" status means address rows
                        ' were returned.
                        ResultStr = objAdds.FuncFetchAddDetail(strUnqID, strCusId, "Cus", "")
                        If ResultStr(0) = "-1" Then
                            ds_IntRsp = New DataSet
                            ds_IntRsp = objTTDepr.FnXMLToDS(ResultStr(1), "")
                            ' Both columns must exist, since Columns.Remove throws when one is
                            ' absent.
                            ds_IntRsp.Tables(0).Columns.Remove("PURPOSE")
                            ds_IntRsp.Tables(0).Columns.Remove("ID")
                            ' Marks every fetched address row with STATUS "I" before the rows are
                            ' sent to the address grids.
                            For intCount As Integer = 0 To ds_IntRsp.Tables(0).Rows.Count - 1
                                ds_IntRsp.Tables(0).Rows(intCount).Item("STATUS") = "I"
                            Next
                            ds_IntRsp.Tables(0).TableName = "ITEMDET"
                            ds_IntRsp.DataSetName = "NewDataSet"
                            ' The same address XML is written to both ApplnAddr and NomAddrs, and
                            ' HDNAddr is set to "Y".
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "Y"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") = ""
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(ds_IntRsp)
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") = ""
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") = objTTDepr.FnXMLInAttrFrmt(ds_IntRsp)
                        Else
                            ' With no address found, ApplnAddr is cleared and HDNAddr follows the
                            ' inverse-of-AcctLvlAddr rule used by CHKAcctLvlAddr. The status is
                            ' forced to "-1", so a missing address is not an error.
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") = ""
                            If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "Y" Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "N"
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("HDNAddr") = "Y"
                            End If
                            ResultStr(0) = "-1"

                        End If
                    Else
                        ' A failed customer validation returns at once, using the validator's
                        ' message text.
                        ResultStr(0) = "0"
                        StrErrMsg = ResultStr(1)
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ResultStr
                    End If
                    ' This branch closes the connection before the common repack; the Finally
                    ' block still runs afterwards.
                    objTxn.FuncCloseConnection(strUnqID) ' Closes a Connection string	
                ElseIf Ctrl = "TXTNominID" Then
                    ' Under operation "U" the nominee is not looked up again; the screen is
                    ' returned as it is.
                    If strOPRTN = "U" Then
                        ResultStr(0) = "-1"
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ResultStr
                    End If

                    ' Under operation "M", an already loaded nominee address is kept, and no new
                    ' lookup replaces it.
                    If strOPRTN = "M" And dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") <> "" Then
                        ResultStr(0) = "-1"
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ResultStr
                    End If

                    ' An empty nominee ID returns success without any validation.
                    If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("NominID") = "" Then
                        ResultStr(0) = "-1"
                        ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ResultStr
                    End If

                    FntaskgroupPB(dsOM)
                    objBL.ScrXmlCaption = _XMLSchema
                    objBL.ScrXmlSchema = XMLSchema
                    ResultStr = objBL.FnNomineeIDValdn(strUnqID, XMLStr)
                    If ResultStr(0) = -1 Then
                        Dim strNominID As String = dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("NominID")
                        ' ds8 is reused for the nominee record. Title, initial and name are copied
                        ' as they are, without FnChkDBNull.
                        ResultStr = objDAL.FnSelFrmNominee(strUnqID, strNominID)
                        If ResultStr(0) = "-1" Then
                            ds8 = objTTDepr.FnXMLToDS(ResultStr(1), "")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("NominID") = strNominID
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Title_DEP_tApplntNomneeDetl") = ds8.Tables(0).Rows(0).Item("Title")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Initial_DEP_tApplntNomneeDetl") = ds8.Tables(0).Rows(0).Item("initial")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("ApplnLName") = ds8.Tables(0).Rows(0).Item("ApplnLName")
                        End If
                        'TO GET ADDRESS FOR THE FETCHED NOMINEE
                        ResultStr = objAdds.FuncFetchAddDetail(strUnqID, strNominID, "NOM", "")
                        ' When a nominee address exists, it goes into NomAddrs, and the title,
                        ' initial and name controls get "y" only as their second flag.
                        If ResultStr(0) = "-1" Then
                            ds_IntRsp = New DataSet
                            ds_IntRsp = objTTDepr.FnXMLToDS(ResultStr(1), "")
                            ds_IntRsp.Tables(0).Columns.Remove("PURPOSE")
                            ds_IntRsp.Tables(0).Columns.Remove("ID")
                            ds_IntRsp.Tables(0).TableName = "ITEMDET"
                            ds_IntRsp.DataSetName = "NewDataSet"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("NomAddrs") = objTTDepr.FnXMLInAttrFrmt(ds_IntRsp)

                            FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "TXTApplnLName", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                        Else
                            ' A missing nominee address is not treated as an error.
                            ResultStr(0) = "-1"
                        End If
                    End If

                    ' Only a failed step reports "0" here; its message is kept and sent back in
                    ' the common repack.
                    If ResultStr(0) = "0" Then
                        StrErrMsg = ResultStr(1)
                    End If
                ElseIf Ctrl = "BTNintparam" And EventName = "ServerClick" Then

                    FntaskgroupPB(dsOM) 'Task Group is an sub function which give validations for enabling and disabling Field and button in User Interface

                    ' The client script embeds the operation tag and opens the interest-parameter
                    ' dialog, which reads and writes HDNparam. The angle brackets stay
                    ' entity-escaped because the script travels inside the XML reply.
                    strSplValue = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= '" & strOPRTN & "' ; argobject.str=document.getElementById('HDNparam').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {document.getElementById('HDNparam').value=objAdd.str;});&lt;/script&gt;"
                    ' The script is stored as the evOMSplValue entity value, and the repack at the
                    ' end of the method carries it to the UI.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strSplValue)
                    ResultStr(0) = "-1"

                ElseIf Ctrl = "BTNRateofInt" And EventName = "ServerClick" Then

                    FntaskgroupPB(dsOM)
                    ' Outside operation "V", the rate comes from the product parameters and the
                    ' entered terms. In "V", the rate is read for the stored account instead.
                    If Not (strOPRTN = "V") Then

                        If strgroupID = "SB" Or strgroupID = "NOSB" Then

                            ' SB and NOSB pass DepDt and zeros for the tenure and amount
                            ' arguments, so only the deviation fields and the special rate ID
                            ' change the result.
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), _
                            "0", "0", "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                        ElseIf strgroupID = "FD" Then

                            ' FD passes the effective date, tenure in months and days, and the
                            ' deposit amount.
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), _
                            "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), _
                            dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), _
                            dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                        ElseIf strgroupID = "RD" Then

                            ' RD passes only the tenure in months, with zero days and zero amount.
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), _
                            "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), _
                             dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                        End If
                    Else
                        If strgroupID = "SB" Or strgroupID = "NOSB" Then
                            ' The stored-account rate is looked up by branch, product and account
                            ' ID, keyed by DepDt for SB and NOSB and by DepEffDt for FD and RD.
                            strIntRate = objparam.FnGetAcctROI(strUnqID, strBrId, strprid, strAcctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))
                        ElseIf strgroupID = "FD" Then
                            strIntRate = objparam.FnGetAcctROI(strUnqID, strBrId, strprid, strAcctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"))
                        ElseIf strgroupID = "RD" Then
                            strIntRate = objparam.FnGetAcctROI(strUnqID, strBrId, strprid, strAcctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"))
                        End If
                    End If


                    ' Any status other than "-1", or a reply with no tables, shows a rate of
                    ' "0.00".
                    If strIntRate(0) = -1 Then
                        dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")

                        ' HDNROI is a value held outside this method; it keeps the attribute-form
                        ' rate XML that the ROI dialog script reads.
                        HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)

                        If dsIntRate.Tables.Count > 0 Then
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                        Else
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                        End If
                    Else
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                    End If

                    ' This script opens the rate dialog and passes it the HDNROI value; like the
                    ' parameter script, it reaches the UI through evOMSplValue.
                    strSplValue = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, 'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');&lt;/script&gt;"
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strSplValue)
                    ResultStr(0) = "-1"

                End If

                ' The common exit packs the updated dsOM, the entity values (including any queued
                ' script) and StrErrMsg into the XML reply.
                ResultStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return ResultStr

            Catch Exp As Exception

                ' The connection is closed before rethrowing, so the caller receives the original
                ' exception.
                objTxn.FuncCloseConnection(strUnqID) ' Closes a Connection string	
                Throw

            Finally
                ' Runs on every exit, including each early Return above, so every path releases
                ' the connection keyed by strUnqID.
                objTxn.FuncCloseConnection(strUnqID)

            End Try

        End Function

#End Region
    End Class
End Namespace

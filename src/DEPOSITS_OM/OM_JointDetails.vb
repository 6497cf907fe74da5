' Handles the joint-holder screen of a deposit account. Each public entry point follows the same
' path: it unpacks the incoming XML into the shared entity collection colnEntVar and the DataSet
' ds, builds a connection key from user, menu and timestamp, and opens a connection under that
' key. It then branches on the operation tag evOprtnTag and returns a two-slot status array whose
' element 1 is ds, plus any accumulated messages, serialised back to XML. The holder rows travel
' as XML inside the TBLCONTROL column GrdJointDet_GrdXml, and each row carries the holder's
' address XML in a JNADD column. Reads fill JNADD, and writes strip it before the rows reach
' objdal. Every call overwrites the class fields, so one instance carries the state of one call at
' a time.
Option Explicit On
Imports THEMEPROCBS
Imports THEMEPROCBSFRW

Namespace DEPOSITS_OM
Public Class OM_JointDetails
    ''' <summary>
    ''' Helper objects are created once per instance and reused by every call. Connection and
    ''' transaction calls on objtxn are all keyed by struniqueid rather than by an object handle.
    ''' </summary>
    Dim objdal As New DEPOSITS_DAL.DAL_Jointdetails
    Dim objxml As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objbl As New DEPOSITS_BL.BL_JointDetails
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objtll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim stroprbrid, strAcctype, strerrmsg As String
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim HDNAdds As String
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Declared with upper bound 2, so it has slots 0 to 2. Slot 0 holds the status string and slot
    ''' 1 holds the XML or message text; slot 2 is not used here.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Status array shared by most branches. Many steps overwrite it with the result of the next
    ''' call, so its slot 0 at any point reflects the last call made.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strScrChangXML, strScrMnVal As String
    Dim strLang, strscreen, strKeyFld, strPKID, strTblName As String
    Dim Ret(2) As String
    Dim strMsgID As String
    Dim strlinkid, strprid, strproductid As String
    Dim strtxnflag As String
    Dim straddxml, stradd As String
    ''' <summary>
    ''' Filled by FuncGetXMLString with the evXxx entity values (user, menu, branch, dates,
    ''' operation tag). It is passed back to FuncSetXMLString so the reply carries them, including
    ''' values changed through FnChngEntColValues.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim Strgrid As String
    Dim straddr, straddress As String
    Dim strXmladd As String
    Dim straccid, strbrid As String
    Dim intj As Integer
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID As String
    Dim strJointID As String
    Dim strhis As String
    Dim strguardid As String
    Dim strDatetime As String
    Dim objadd As New DAL_Address
    Dim StrchkApp(2) As String
    Dim strdelGrdDtls As String

    Dim dss As DataSet
    Dim dsnew As New DataSet
    Dim dsobj As DataSet

    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    ''' <summary>
    ''' Screen data parsed from the request. This is the DataSet serialised into each reply, so
    ''' changes made to it show on the screen.
    ''' </summary>
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet

    Dim dsadd As New DataSet
    Dim dsdelGrdDtls As New DataSet
    Dim drflds As DataRow

    Dim dsgrid As New DataSet
    ''' <summary>
    ''' Copy of ds that receives audit columns and the reshaped grid before it is sent to objdal.
    ''' Keeping it separate leaves ds in the form the screen sent.
    ''' </summary>
    Dim dsom As New DataSet

    Dim dsGrdDtls As New DataSet
    Dim dsGrdTp As New DataSet
    Dim dstmp As New DataSet
    Dim inti As Integer

    ''' <summary>
    ''' Hold the results of FuncCreateConnection and FuncBeginTransaction. Nothing in this class
    ''' reads them back.
    ''' </summary>
    Dim tranmode1, tranmode2 As Boolean

    ''' <summary>
    ''' Saves the screen for the commit tags NC, GC and MC, saves a draft for NF and GF, and handles
    ''' reject (R) and approve (A). A transaction is opened only after validation passes. It is
    ''' committed only when the final status slot 0 is "-1" and rolled back otherwise. allowoverride
    ''' is passed through unchanged to the objdal calls.
    ''' </summary>
    Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            colparam = New Collection
            strtxnflag = ""
            dsby = New DataSet
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' Connection key built by concatenating user, menu and timestamp. For example, user
            ' "U1", menu "M5" and time "T9" give "U1M5T9". Every objtxn call in this request must
            ' use the same key.
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Primary key of a draft or pending record. The GF and GC branches use it to update or
            ' delete the same draft.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            straccid = ds.Tables(0).Rows(0).Item("AcctID")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
            strbrid = ds.Tables(0).Rows(0).Item("BrID")
            ' Key string for draft and pending-approval entries, built as "BrID|PrdID|AcctID". For
            ' example, branch "001", product "SB" and account "42" give "001|SB|42".
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strXml = objtll.FnDSToXML(ds)
            ' dsom is copied before any audit columns are added, so the later FnAssignToDS calls
            ' on dsom do not touch ds.
            dsom = ds.Copy
            If strmode = "NC" Or strmode = "GC" Or strmode = "MC" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' Validation runs before a transaction exists. A "0" result therefore returns the
                ' validator's messages with nothing to roll back.
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' A "0" from FnChkApprv selects the auto-approved write: Approve "Y",
                    ' LstApprvdBy "AUTO" and insert flag "Y". Otherwise the record is written with
                    ' SendToEdit "Y" and a pending entry is stored through objuna.
                    StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                    Strgrid = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    If StrchkApp(0) = "0" Then
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        ' dsGrdTp is copied before the audit columns are added. It keeps the grid
                        ' in screen shape for the XML that goes back to ds.
                        dsGrdTp = dsGrdDtls.Copy
                        ' FnAssignToDS works on table 0 only. For dsom that is the main record
                        ' table, and for dsGrdDtls it is the holder-row table, so the same flags
                        ' are set at both levels.
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)
                        FnAssignToDS(dsom, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsom, "LstApprvdBy", "AUTO")
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdBy", "AUTO")
                        dstmp = dsGrdDtls.Copy
                        ' JNADD is removed from a copy, so the address XML is not sent with the
                        ' holder rows while dsGrdDtls keeps its columns.
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        StrLclRet = objdal.FuncInsJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), "Y", allowoverride)
                        strerrmsg = StrLclRet(1)
                    Else
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        dsGrdTp = dsGrdDtls.Copy
                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ' Every screen-side grid row is marked "U" before the snapshot is stored
                        ' as a pending entry. A later fetch of that entry therefore shows the rows
                        ' with that status.
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            dsGrdTp.Tables(0).Rows(inti).Item("GrdRecStatus") = "U"
                        Next
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        StrLclRet = objdal.FuncInsJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), "N", allowoverride)
                        strerrmsg = StrLclRet(1)
                        ' Snapshot of ds after the grid rewrite. This XML is what FnInsertUnAuth
                        ' stores for this menu.
                        strScrChangXML = objtll.FnDSToXML(ds)
                        ' Pending entries are written only after the record insert returns "-1".
                        ' When a parent menu is set and FnFetchFrmUnAuth returns "0" for it, the
                        ' parent entry (_ParentXML) is inserted first. This screen's entry is
                        ' inserted only if that parent insert returns "-1".
                        If StrLclRet(0) = "-1" Then
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                        ' This check and the branch below it are empty, so the
                                        ' status left by the last insert is what decides commit or
                                        ' rollback.
                                        If StrLclRet(0) <> "-1" Then
                                        End If
                                    Else
                                    End If
                                Else
                                    ' The parent fetch returned something other than "0", so only
                                    ' this screen's entry is inserted.
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                            End If
                        End If
                    End If
                ElseIf StrLclRet(0) = "1" Then
                    dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")
                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsGrdDtls.DataSetName = "NewDataSet"
                    dsGrdTp = dsGrdDtls.Copy
                    FnAssignToDS(dsom, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsGrdDtls, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsGrdDtls, "LSTMODBY", strCrtdBy)
                    ' GrdJointDet_DelRows carries grid rows removed on screen. An empty string
                    ' skips the parse, and the column is then left as it came in.
                    strdelGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows")
                    If Not strdelGrdDtls = "" Then
                        dsdelGrdDtls = objtll.FnXMLToDS(strdelGrdDtls, "")
                        dsdelGrdDtls.Tables(0).Columns.Remove("JNADD")
                    End If
                    StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' Auto-approved update: the holder rows and any deleted rows go to
                    ' FuncUpdJointDet with both trailing flags "Y".
                    If StrchkApp(0) = "0" Then
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        If Not strdelGrdDtls = "" Then dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdelGrdDtls)
                        ' The screen grid is replaced by the untouched copy, so the reply carries
                        ' no audit columns.
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "Y")
                    Else
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            dsGrdTp.Tables(0).Rows(inti).Item("GrdRecStatus") = "U"
                        Next
                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")
                        If Not strdelGrdDtls = "" Then dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdelGrdDtls)
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        strscreenxml = objtll.FnDSToXML(ds)
                        ' With a "0" from FnFetchFrmUnAuth, the record is updated first and new
                        ' pending entries follow, with the parent entry first, as on the insert
                        ' path. Otherwise the existing pending entry is updated through
                        ' FnUpdateUnAuth, and the record is updated only when that returns "-1".
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                        If StrRet(0) = "0" Then
                            StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "N")
                            If StrLclRet(0) = "-1" Then
                                If Not _ParentMnuId = "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                            End If
                                        Else
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                    End If
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "N")
                            End If
                        End If
                    End If
                    ' Only NC and MC get a process or error message here. For GC, the message
                    ' comes from the draft deletion below.
                    If strmode = "MC" Or strmode = "NC" Then
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            ' Status slot 0 is left as returned, so anything but "-1" leads to the
                            ' rollback below.
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")

                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        End If
                    End If
                End If

                ' After a successful GC save, the draft it came from (strPKID) is deleted in the
                ' same transaction. A deletion result of 0 adds P027 and sets status 0, which
                ' turns the whole save into a rollback.
                If strmode = "GC" And StrLclRet(0) = "-1" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If StrRet(0) = 0 Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = 0
                    End If
                End If
                ' One commit or rollback covers the record write, the pending entries and the
                ' draft deletion together.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' The reply is built from ds, not dsom, so the caller gets screen-shaped data plus
                ' messages.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf strmode = "NF" Or strmode = "GF" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P026", "PROCESS", objtll.FNReadResource("P026", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                ' Draft results follow the same rule as saves: "-1" commits and anything else
                ' rolls back.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            ElseIf strmode = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnReject runs first. When its status is not "0", the stored record is also
                ' updated with the flags "R" and "N", using a copy of dsom with JNADD removed. A
                ' "0" skips that update and ends in E001 and a rollback.
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                Dim strapprovalrecstatus, strsendstatus As String
                strapprovalrecstatus = "R"
                strsendstatus = "N"
                If StrLclRet(0) <> "0" Then
                    Dim dsjointdetails = New DataSet
                    Dim dsjointdetailtmp = New DataSet
                    dsjointdetails = dsom.Copy
                    strGrdDtls = dsjointdetails.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsjointdetailtmp = dsGrdDtls.Copy
                    dsjointdetailtmp.Tables(0).Columns.Remove("JNADD")
                    dsjointdetails.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsjointdetailtmp)
                    StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsjointdetails, strerrmsg), allowoverride, strapprovalrecstatus, strsendstatus)
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            ElseIf strmode = "A" Then
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnApprove returns "1" with XML whose first table row has the approved screen
                ' snapshot in column 0. Statuses "2" to "5" only select a message.
                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)
                If StrLclRet(0) = "1" Then
                    Dim dschk = New DataSet
                    Dim dsschk = New DataSet
                    Dim inti As Integer
                    ' Column 0 of the returned row is parsed into the snapshot. Columns from index
                    ' 1 on are extra values that get copied onto both the record and its grid
                    ' rows.
                    dschk = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsschk = objtll.FnXMLToDS(dschk.Tables(0).Rows(0).Item(0), "")
                    ' ds and dsom are replaced by the approved snapshot, so both the write and the
                    ' reply use the stored data instead of the request.
                    ds = dsschk.Copy
                    dsom = dsschk.Copy
                    dsadd = objtll.FnXMLToDS(dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")
                    ' The loop starts at 1 to skip the snapshot column. For example, a returned
                    ' row with three columns adds columns 1 and 2 to dsom as string columns.
                    For inti = 1 To dschk.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsom, dschk.Tables(0).Columns(inti).ToString(), dschk.Tables(0).Rows(0).Item(inti))
                    Next
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")


                    strdelGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows")
                    If Not strdelGrdDtls = "" Then
                        dsdelGrdDtls = objtll.FnXMLToDS(strdelGrdDtls, "")
                        dsdelGrdDtls.Tables(0).Columns.Remove("JNADD")
                    End If

                    If Not strdelGrdDtls = "" Then dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdelGrdDtls)

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    FnAssignToDS(dsGrdDtls, "Approve", "Y")
                    FnAssignToDS(dsGrdDtls, "Reject", "N")
                    FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                    For inti = 1 To dschk.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsGrdDtls, dschk.Tables(0).Columns(inti).ToString(), dschk.Tables(0).Rows(0).Item(inti))
                    Next
                    ' JNADD is removed directly from dsGrdDtls here, because this branch no longer
                    ' needs the address XML afterwards.
                    dsGrdDtls.Tables(0).Columns.Remove("JNADD")
                    dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strapprovalrecstatus, strsendstatus As String
                    strapprovalrecstatus = "N"
                    strsendstatus = "Y"
                    StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, strapprovalrecstatus, strsendstatus)
                    ' The pending entry is deleted only after the record update succeeds, and
                    ' inside the same transaction.
                    If StrLclRet(0) = "-1" Then objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    ' Status "2" is turned into "-1", so its message P014 is committed. Statuses
                    ' "3", "4" and "5" keep their values and roll back.
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            End If
            ' Draft, reject and approve replies are built here, from ds as it stands after the
            ' branch.
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch Ex As Exception
            ' A rollback is attempted only when a transaction was begun, which is marked by
            ' strtxnflag "Y". The exception is then rethrown to the caller.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            ' The Finally block runs on every exit, including the early Returns, so the connection
            ' opened under struniqueid is closed each time.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen by operation tag. M and N check the key and then return either the
    ''' live record or its pending snapshot. G returns a draft and U returns a pending entry by key.
    ''' V returns the live record after view validation, and H returns data selected by strPKID.
    ''' </summary>
    Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            colparam = New Collection
            Dim dsaccdtls As DataSet
            Dim dssystem As DataSet
            dsaccdtls = New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strbrid = ds.Tables(0).Rows(0).Item("BrID")
            strprid = ds.Tables(0).Rows(0).Item("PrdID")
            straccid = ds.Tables(0).Rows(0).Item("AcctID")
            dss = New DataSet
            dssystem = New DataSet
            If strmode = "M" Or strmode = "N" Then
                objbl.ScrXmlCaption = _ScrXmlCaption
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' A "0" result returns the validator's messages. A "-1" result fills only the
                ' description fields. A "1" result loads the stored record.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' FnGetDescFld returns branch name, product description and applicant name,
                    ' which go into the display columns DBrID, DPrdID and DAcctID.
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                    If Ret(0) = "-1" Then
                        dsaccdtls = objtll.FnXMLToDS(Ret(1), "")
                        If dsaccdtls.Tables.Count > 0 Then
                            If dsaccdtls.Tables(0).Rows.Count > 0 Then
                                ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = dsaccdtls.Tables(0).Rows(0).Item("BrName")
                                ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = dsaccdtls.Tables(0).Rows(0).Item("PrdDesc")
                                ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = dsaccdtls.Tables(0).Rows(0).Item("ApplntLName")
                            End If
                        End If
                    End If
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                ElseIf StrLclRet(0) = "1" Then
                    ' A "0" here leads to the live link rows. A "6" leads to message P009. Any
                    ' other status means slot 1 holds a stored snapshot, which is returned in
                    ' place of the live data.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrLclRet(0) = "0" Then
                        Dim strlinkmode As String
                        strlinkmode = "N"
                        StrLclRet = objdal.FuncSelJointDetLink(struniqueid, strMenuID, strlinkmode, strbrid, strprid, straccid, "")
                        If StrLclRet(0) = "-1" Then
                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                            ' The rows are renamed to ITEMDET inside "Newdataset" before
                            ' serialising. The grid XML therefore uses those names regardless of
                            ' what the select returned.
                            dssel.DataSetName = "Newdataset"
                            dssel.Tables(0).TableName = "ITEMDET"
                            ' FnAssignToDS2 creates the JNADD column on row 0 and blanks it on
                            ' each row. With zero rows the column is never created.
                            For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                                FnAssignToDS2(dssel, "JNADD", "", inti)
                            Next
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                            Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                            Dim dsjointdet = New DataSet
                            ' The grid is parsed back from its serialised form. Row i of
                            ' dsjointdet matches row i of dssel, so each address can be placed by
                            ' index.
                            dsjointdet = objtll.FnXMLToDS(Strgrid, "")
                            For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                                ' A failed address fetch leaves that holder's JNADD empty and
                                ' does not fail the load.
                                StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(inti).Item("JntHldrID"), "CUS", "")
                                If StrLclRet(0) = "-1" Then
                                    dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                                    dsadd.Tables(0).TableName = "ITEMDET"
                                    dsjointdet.Tables(0).Rows(inti).Item("JNADD") = objtll.FnXMLInAttrFrmt(dsadd)
                                Else
                                    StrLclRet(0) = "-1"
                                End If
                            Next
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsjointdet)
                            ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                        End If
                        ' The address loop sets the status to "-1" on every row, so this branch
                        ' runs whenever FuncSelJointDetLink itself returned "-1".
                        If StrLclRet(0) = "-1" Then
                            ds.DataSetName = "DETAIL"
                            StrLclRet(0) = "-1"
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            ' In M mode, the record's SendToEdit, LstModBy and LstModDt are copied
                            ' into the entity values evRecModifiedStatus, evModifiedBy and
                            ' evModifiedDate.
                            If strmode = "M" Then
                                Dim dsret = New DataSet
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsret = objtll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                ' The description fields are filled after the XML above was
                                ' already built. The reply is rebuilt below so these values reach
                                ' the caller.
                                Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                                If Ret(0) = "-1" Then
                                    dsaccdtls = objtll.FnXMLToDS(Ret(1), "")
                                    ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = dsaccdtls.Tables(0).Rows(0).Item("BrName")
                                    ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = dsaccdtls.Tables(0).Rows(0).Item("PrdDesc")
                                    ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = dsaccdtls.Tables(0).Rows(0).Item("ApplntLName")
                                End If
                            End If
                        End If
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "6" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    Else
                        If Not StrLclRet(0) = "0" Then
                            ' Row 0, column 0 of the pending result holds the stored screen XML.
                            ' Its parsed form, dssystem, becomes the reply in place of ds.
                            dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                            dssystem = objtheysdll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                            If dssystem.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssystem, strerrmsg)
                                Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                                If Ret(0) = "-1" Then
                                    dsaccdtls = objtll.FnXMLToDS(Ret(1), "")
                                    dssystem.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = dsaccdtls.Tables(0).Rows(0).Item("BrName")
                                    dssystem.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = dsaccdtls.Tables(0).Rows(0).Item("PrdDesc")
                                    dssystem.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = dsaccdtls.Tables(0).Rows(0).Item("ApplntLName")
                                End If
                                If strmode = "M" Then
                                    Dim dsret = New DataSet
                                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                                    If StrLclRet(0) = "-1" Then
                                        dsret = objtll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                                dssystem.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssystem, strerrmsg)
                                Return StrLclRet
                            End If
                        End If
                    End If
                End If
            ElseIf strmode = "G" Then
                ' The stored draft XML sits in row 0, column 0. The key is written back into it so
                ' a later GF or GC on this screen updates or deletes the same draft.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "U" Then
                ' A key of "-1" returns V017 with status "0" instead of looking up a pending
                ' entry.
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "N", "N", "N")
                    Dim dsunauthjointholder = New DataSet
                    ' The record status is read using the key fields of the pending snapshot, not
                    ' the request, so the flags match the record being reviewed.
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), dsnew.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), dsnew.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsunauthjointholder = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsunauthjointholder.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsunauthjointholder.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsunauthjointholder.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    dsnew.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "V" Then
                objbl.ScrXmlCaption = _ScrXmlCaption
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' View validation replaces the key check. A "0" returns its messages, and any
                ' other result loads the live data with no pending-entry lookup.
                StrLclRet = objbl.Fnviewvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                dss = New DataSet
                dssystem = New DataSet
                Dim strlinkmode As String
                strlinkmode = "N"
                StrLclRet = objdal.FuncSelJointDetLink(struniqueid, strMenuID, strlinkmode, strbrid, strprid, straccid, "")
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        FnAssignToDS2(dssel, "JNADD", "", inti)
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)

                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    Dim dsjointdet = New DataSet
                    dsjointdet = objtll.FnXMLToDS(Strgrid, "")
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(inti).Item("JntHldrID"), "Cus", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsjointdet.Tables(0).Rows(inti).Item("JNADD") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = -1
                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsjointdet)
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                End If
                ' The load succeeded. Descriptions, status entities and the modified-by values are
                ' added before the reply is built.
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                    If Ret(0) = "-1" Then
                        dsaccdtls = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = dsaccdtls.Tables(0).Rows(0).Item("BrName")
                        ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = dsaccdtls.Tables(0).Rows(0).Item("PrdDesc")
                        ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = dsaccdtls.Tables(0).Rows(0).Item("ApplntLName")
                    End If
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Dim dsret = New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsret = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                    Return StrLclRet
                Else
                    ' The link select did not return "-1", so P019 is added and the select's
                    ' status is returned.
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "H" Then
                dss = New DataSet
                dssystem = New DataSet
                Dim strlinkmode As String
                strlinkmode = "Y"
                ' Link mode "Y" selects by strPKID alone; the branch, product and account
                ' arguments are empty. Addresses come from FuncFetchAddDetail_H instead of
                ' FuncFetchAddDetail.
                StrLclRet = objdal.FuncSelJointDetLink(struniqueid, strMenuID, strlinkmode, "", "", "", strPKID)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        FnAssignToDS2(dssel, "JNADD", "", inti)
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)

                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    Dim dsjointdet = New DataSet
                    dsjointdet = objtll.FnXMLToDS(Strgrid, "")
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        StrLclRet = objadd.FuncFetchAddDetail_H(struniqueid, dssel.Tables(0).Rows(inti).Item("JntHldrID"), "Cus", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsjointdet.Tables(0).Rows(inti).Item("JNADD") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = -1
                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsjointdet)
                End If
                ' Unlike V, this mode fills no description fields and does not stamp OprtnBranch.
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")
                    Dim dsret = New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsret = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            End If
        Catch Ex As Exception
            ' The connection is closed before the exception is rethrown. The Finally block then
            ' closes it again under the same key.
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen: it stamps the user's branch into OprtnBranch and JntHldrBrID. It
    ''' returns status "0" for AccType SLF or MINACCT and "-1" for every other type, and in both
    ''' cases slot 1 holds the prepared XML.
    ''' </summary>
    Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            Dim dsmode As New DataSet
            Dim strAcctype As String
            Dim strmessage(2) As String
            Dim dsAcctness As New DataSet
            dsmode.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, dsmode, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            dsmode.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsmode.Tables("DEP_tDepJointHldrDetl").Rows(0).Item("JntHldrBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strAcctype = dsmode.Tables("TBLCONTROL").Rows(0).Item("AccType")
            If strAcctype = "SLF" Or strAcctype = "MINACCT" Then
                strmessage(1) = objxml.FuncSetXMLString(colnEntVar, dsmode, strerrmsg)
                ' The integer 0 is stored in a String array, so the caller sees "0", the same form
                ' as the other branch's "-1".
                strmessage(0) = 0
                Return strmessage
            Else
                strmessage(1) = objxml.FuncSetXMLString(colnEntVar, dsmode, strerrmsg)
                strmessage(0) = "-1"
                Return strmessage
            End If
        Catch Ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Handles screen events. btnHidden echoes the screen back with status "-1". TXTJntHldrID
    ''' checks the entered holder against the account's own customer, looks the holder up, and fills
    ''' in the holder's name and address. Other control names return the screen with the status left
    ''' in StrRet from earlier use.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverRide As Boolean = False)
        Try
            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim dsjntdet As DataSet
            Dim strbrid, strprdid, straccid As String
            Dim strcusid, strjntholder, ret As String
            dsjntdet = New DataSet
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strbrid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID")
            strprdid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID")
            straccid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID")
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strconn = objconfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            If ctrlname = "btnHidden" Then
                StrRet(0) = "-1"
            ElseIf ctrlname = "TXTJntHldrID" Then
                strjntholder = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("JntHldrID")
                ' strbrid is replaced by the holder's branch before FuncSelCusID and
                ' FnSelFrmCustmr are called. Both lookups therefore use JntHldrBrID, not the
                ' account's BrID.
                strbrid = ds.Tables("DEP_tDepJointHldrDetl").Rows(0).Item("JntHldrBrID")
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' An empty holder ID returns the screen unchanged with status "-1", so clearing
                ' the field raises no message.
                If ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("JntHldrID") = "" Then
                    StrRet(0) = "-1"
                    StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrRet
                End If
                StrRet = objdal.FuncSelCusID(struniqueid, strbrid, strprdid, straccid)
                If StrRet(0) = "-1" Then
                    dsjntdet = objtll.FnXMLToDS(StrRet(1), "")
                    strcusid = dsjntdet.Tables(0).Rows(0).Item("CusID")
                End If
                ' A holder equal to the account's own customer (CusID) is rejected with V002. The
                ' message is worded with the JntHldrID caption read from ScrXmlCaption.
                If strcusid = strjntholder Then
                    StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tAcctJntHldrLnk", "JntHldrID")
                    ret = objtll.FNReadResource("V002", strLang, "MSG")
                    Dim rst As String
                    rst = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, ret)
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", rst, "")
                    StrRet(0) = "0"
                    StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrRet
                End If
                StrRet = objdal.FnSelFrmCustmr(struniqueid, strbrid, strjntholder)
                If StrRet(0) = "-1" Then
                    dstmp = objtll.FnXMLToDS(StrRet(1), "")
                    ' The msg column of the lookup decides the outcome. A "-1" copies MemLName and
                    ' loads the address, and a "0" adds V025 with status "0".
                    If dstmp.Tables(0).Rows(0).Item("msg") = "-1" Then
                        ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = dstmp.Tables(0).Rows(0).Item("MemLName")
                        StrRet = objadd.FuncFetchAddDetail(struniqueid, strjntholder, "Cus", "")
                        If StrRet(0) = "-1" Then
                            dsadd = New DataSet
                            dsadd = objtll.FnXMLToDS(StrRet(1), "")
                            ' PURPOSE and ID are dropped before the address is stored in JointAdd.
                            ' HdnAddr "Y" marks that the screen now holds an address.
                            dsadd.Tables(0).Columns.Remove("PURPOSE")
                            dsadd.Tables(0).Columns.Remove("ID")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsadd.DataSetName = "NewDataSet"
                            ds.Tables("TBLCONTROL").Rows(0).Item("HdnAddr") = "Y"
                            ds.Tables("TBLCONTROL").Rows(0).Item("JointAdd") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrRet(0) = "-1"
                        End If
                    ElseIf dstmp.Tables(0).Rows(0).Item("msg") = "0" Then
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tAcctJntHldrLnk", "JntHldrID")
                        ret = objtll.FNReadResource("V025", strLang, "MSG")

                        Dim rst As String
                        rst = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, ret)
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V025", "VALIDATION", rst, "")
                        StrRet(0) = "0"
                    End If
                End If
                objtxn.FuncCloseConnection(struniqueid)
            End If
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRet
        Catch Ex As Exception
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Returns the list items objsys produces for strpurpose, serialised as XML. No connection is
    ''' opened here, and the request XML only supplies the entity values used to build struniqueid.
    ''' </summary>
    Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        Try
            ds = New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(struniqueid, strpurpose, Nothing, Nothing)
            Return objtheysdll.FnDSToXML(ds)
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to table 0 and writes ItmVal into every row. An empty ItmVal
    ''' leaves the new column DBNull on each row. Columns.Add throws when the name already exists,
    ''' so each name can be assigned only once per DataSet.
    ''' </summary>
    Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the joint-holder link inside one transaction opened up front. When FnjointAppChk
    ''' returns "-1", pending entries and then the link are deleted. Otherwise FnjointholdeditChk
    ''' must return "-1" first, and any other result returns its message with a rollback. The reply
    ''' goes out in StrRet.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            strtxnflag = ""
            dsby = New DataSet
            objxml.FuncGetXMLString(XMLStr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim strbrid, strprdid, straccid As Object
            Dim dssingledraft As DataSet
            Dim dseditdra(2) As String

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            objtxn.FuncCreateConnection(struniqueid, objconfig.GetCnStr)
            objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Assigning True to a String stores "True". The Finally block compares with CStr(True)
            ' to spot a transaction that is still open.
            strtxnflag = True
            dssingledraft = New DataSet
            strbrid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID")
            strprdid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID")
            straccid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID")

            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            ' The serialised screen is what FnDeljointholder receives, together with the separate
            ' key fields.
            strScrChangXML = objtll.FnDSToXML(ds)
            Dim dsjointholder = New DataSet
            dsjointholder = objtll.FnXMLToDS(strScrChangXML, "")
            Dim chkapp As String
            chkapp = objdal.FnjointAppChk(struniqueid, strbrid, strprdid, straccid)
            If chkapp = "-1" Then
                StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                If StrLclRet(0) = "-1" Then
                    StrLclRet = objdal.FnDeljointholder(struniqueid, strMenuID, strScrChangXML, strmode, strbrid, strprdid, straccid, strLang)

                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                    Else
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                    End If
                End If
            Else
                dseditdra = objdal.FnjointholdeditChk(struniqueid, strbrid, strprdid, straccid)
                If dseditdra(0) = "-1" Then
                    StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnDeljointholder(struniqueid, strMenuID, strScrChangXML, strmode, strbrid, strprdid, straccid, strLang)
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If
                Else
                    strerrmsg = dseditdra(1)
                    StrLclRet(0) = "0"
                End If
            End If
            ' Only "-1" commits. strtxnflag is cleared on both paths, so the Finally block rolls
            ' back only when an exception came before this point.
            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
                StrRet(0) = "-1"
                strtxnflag = False
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                StrRet(0) = "0"
                strtxnflag = False
            End If
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch Ex As Exception
            Throw
        Finally
            If strtxnflag = CStr(True) Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Caption XML given to objbl and used by FnReadCaption to word validation messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Schema passed to FuncGetXMLString when requests are parsed, and set on objbl and objdal
    ''' before they are called. Callers set it before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Parses address XML, adds audit and ownership columns that depend on Oprtn, and appends a
    ''' copy of table 0 to dsAdds. For NC and GC, the approval flags come from FnChkApprv in the
    ''' same way as in FnSetToDB. MC stamps modification columns instead, and A adds only PURPOSE,
    ''' ID and SUBID.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String)

        Try
            Dim strmsg() As String = New String(2) {}
            Dim i As Integer
            Dim dsFrmAdds As New DataSet
            Dim dtRow As System.Data.DataTable = New System.Data.DataTable()
            dsFrmAdds = objtll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strmsg = objuna.FnChkApprv(struniqueid, strMenuID)
                If strmsg(0) = "0" Then
                    FnAssignToDS(dsFrmAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsFrmAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsFrmAdds, "APPROVE", "Y")
                    FnAssignToDS(dsFrmAdds, "REJECT", "N")
                    FnAssignToDS(dsFrmAdds, "SENDTOEDIT", "N")
                    FnAssignToDS(dsFrmAdds, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsFrmAdds, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsFrmAdds, "PURPOSE", Purp)
                    FnAssignToDS(dsFrmAdds, "ID", KeyFldID)
                    FnAssignToDS(dsFrmAdds, "SUBID", SubID)
                    ' A DataTable can belong to only one DataSet, so a copy is added to dsAdds
                    ' instead of the table itself.
                    dtRow = dsFrmAdds.Tables(0).Copy()
                    dsAdds.Tables.Add(dtRow)
                Else
                    FnAssignToDS(dsFrmAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsFrmAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsFrmAdds, "APPROVE", "N")
                    FnAssignToDS(dsFrmAdds, "REJECT", "")
                    FnAssignToDS(dsFrmAdds, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsFrmAdds, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsFrmAdds, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsFrmAdds, "PURPOSE", Purp)
                    FnAssignToDS(dsFrmAdds, "ID", KeyFldID)
                    FnAssignToDS(dsFrmAdds, "SUBID", SubID)
                    dtRow = dsFrmAdds.Tables(0).Copy()
                    dsAdds.Tables.Add(dtRow)
                End If
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsFrmAdds, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsFrmAdds, "LSTMODDT", AccessdDt)
                FnAssignToDS(dsFrmAdds, "CRTDBY", AccessdBy)
                FnAssignToDS(dsFrmAdds, "CRTDDT", AccessdDt)
                For i = 0 To dsFrmAdds.Tables(0).Rows.Count - 1
                    ' For MC, PURPOSE, ID and SUBID are added when a row has STATUS "I".
                    ' FnAssignToDS then writes them to every row of the table.
                    If dsFrmAdds.Tables(0).Rows(i).Item("STATUS") = "I" Then
                        FnAssignToDS(dsFrmAdds, "PURPOSE", Purp)
                        FnAssignToDS(dsFrmAdds, "ID", KeyFldID)
                        FnAssignToDS(dsFrmAdds, "SUBID", SubID)
                    End If
                Next
                dtRow = dsFrmAdds.Tables(0).Copy()
                dsAdds.Tables.Add(dtRow)
            ElseIf Oprtn = "A" Then
                FnAssignToDS(dsFrmAdds, "PURPOSE", Purp)
                FnAssignToDS(dsFrmAdds, "ID", KeyFldID)
                FnAssignToDS(dsFrmAdds, "SUBID", SubID)
                dtRow = dsFrmAdds.Tables(0).Copy()
                dsAdds.Tables.Add(dtRow)
            End If

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets one row's value for ItmName. The column is created only when RowID is 0, so callers
    ''' must visit row 0 before any other row, as the JNADD loops in FnFetchFrmDB do.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

        Catch Ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Writes one control-behaviour row into TBLOMTASK. With IsNewDataRow set, a row is appended
    ''' and filled. Otherwise the last existing row is overwritten, so the table must already hold a
    ''' row.
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                Optional ByVal yRnVisible As Char = Nothing, _
                Optional ByVal yRnReadOnly As Char = Nothing, _
                Optional ByVal yRnRowHide As Char = Nothing, _
                Optional ByVal yRnClearCtl As Char = Nothing, _
                Optional ByVal FocusToCtlID As String = Nothing, _
                Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim dsRowCnt As Integer
            dsRowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dsRow As DataRow
            If IsNewDataRow Then
                dsRowCnt = dsRowCnt + 1
                ' After the increment, dsRowCnt equals Rows.Count. For example, 3 rows give an
                ' index of 3, and 3 <= 3 holds, so a new row is added and then addressed by that
                ' index.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= dsRowCnt Then
                    dsRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dsRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("CTLID") = CtlID

            'Initial all default Values
            If Not yRnEnable = Nothing Then dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("ENABLE") = ""
            ' A Char left at Nothing is ChrW(0), which writes "". Passing ChrW(0) explicitly
            ' therefore has the same effect as omitting the argument.
            If Not yRnVisible = Nothing Then dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("VISIBLE") = ""
            If Not yRnReadOnly = Nothing Then dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("READONLY") = ""
            If Not yRnRowHide = Nothing Then dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("ROWHIDE") = ""
            If Not yRnClearCtl = Nothing Then dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("CLEARCTL") = ""

            If Not FocusToCtlID = Nothing Then dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(dsRowCnt).Item("FOCUSTOCTRL") = ""

        Catch Ex As Exception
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
    ''' When set, FnSetToDB stores a pending entry for this parent menu, holding _ParentXML, before
    ''' storing this screen's own entry.
    ''' </summary>
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Private _ParentScrId As String
    ''' <summary>
    ''' Screen XML stored as the parent's pending entry. It is used only when ParentMnuId is
    ''' non-empty.
    ''' </summary>
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
End Class
End Namespace

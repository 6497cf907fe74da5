Imports System
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports TTBLL_LOANS
Imports TTBLL
Imports THEMEPROCBSFRW.FRW.TTScreenCtrls
Imports THEMEPROCBSFRW.FRW.CBS_ScrLevelCtl

Namespace DEPOSITS_OM
    ''' <summary>
    ''' Services a screen that records cancellations keyed by BrID, InvType and ReceiptNo. The
    ''' request methods parse the screen XML into a DataSet (tables DEP_tInstrCancDetl, TBLCONTROL,
    ''' TBLCONTROLDEF, TBLOMTASK) plus an entity-variable collection, then branch on evOprtnTag.
    ''' FnSetToDB validates and saves, rejects, updates, stores drafts or approves; FnFetchFrmDB
    ''' loads a record, draft, queued change or history; FnDeleteFrmDB deletes. These three work
    ''' through objtxn under a key built from menu id, user id and evDateTime, and their writes
    ''' commit only when the final status is "-1". Intermediate data lives in class-level fields, so
    ''' consecutive calls on one instance overwrite each other's state, and results come back as
    ''' string arrays of status code plus screen XML with messages.
    ''' </summary>
    Public Class OM_CertCancel
        ''' <summary>
        ''' Collaborators are created once per instance and shared by every method. objtxn keeps
        ''' connections and transactions addressed by the struniqueid string, so every open, begin,
        ''' commit, rollback and close for one request passes the same id.
        ''' </summary>
        Dim objdal As THEMEPROCBS.DEPOSITS_DAL.DAL_CertCancel = New THEMEPROCBS.DEPOSITS_DAL.DAL_CertCancel
        Dim objxml As clsXMLMessage = New clsXMLMessage
        Dim objsys As THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS = New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Dim objTHEMEPROCBSGEN As THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN = New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim objtheysdll As StrManip = New StrManip
        Dim objdraft As DAL_Draft = New DAL_Draft
        Dim objuna As TTUnAuthorized = New TTUnAuthorized
        Dim objtxn As DAComCon = New DAComCon
        ''' <summary>
        ''' A second StrManip instance; most XML/DataSet conversions and resource reads go through
        ''' objtll, while objtheysdll is used in the approval branch and FnRtnListItem.
        ''' </summary>
        Dim objtll As StrManip = New StrManip
        Dim objconfig As CBS_Config = New CBS_Config
        Dim objbl As THEMEPROCBS.BL_CertCancel = New THEMEPROCBS.BL_CertCancel
        ''' <summary>
        ''' Message text grown by FuncAppendMessage and embedded in the returned XML by
        ''' FuncSetXMLString. Each request method hands it to FuncGetXMLString with the incoming XML
        ''' before building new messages.
        ''' </summary>
        Dim strerrmsg As String
        ''' <summary>
        ''' Only the property setters assign these, so the caller must set them first; the schema
        ''' goes to every FuncGetXMLString parse, both values are copied onto objbl before its
        ''' validations, and the schema onto objdal before the approval update.
        ''' </summary>
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property
        Private strscreenxml As String
        ''' <summary>
        ''' Entity variables parsed from the request (evMnuId, evUsrId, evLogDt, evDateTime, evBrId,
        ''' evOprtnTag, evUsrBrwLang and others) and written back into every returned XML.
        ''' </summary>
        Dim colnEntVar As Collection()

        Private strconn, strunqid As String
        ''' <summary>
        ''' StrRet and StrLclRet hold status/payload pairs from the lower layers: element 0 is a
        ''' status string compared against "-1", "0" and, for approval, "1" to "5"; element 1 is XML
        ''' or message text. Upper bound 2 gives three slots, of which the first two are used.
        ''' </summary>
        Dim StrRet(2), strdraft, strstatus, StrMsgParam, StrLclRet(2), strRecptNo As String
        Dim strchanges, strcashname, struniqueid As String
        Dim strmode As String
        Dim strCrtdBy, strCrtdDt As String
        Dim strScrChangXML, strScrMnVal As String
        Dim strscreen, strKeyFld, strPKID, strTblName As String
        Dim strid As String
        Dim strMsgID, strlinkid, strprid As String
        Dim strproductid, strtxnflag As String
        Dim strLang As String
        Dim strparam(2), strDatetime As String
        Dim strbrid, strPrdID, strAcctID, stropbrid As String
        Dim colparam As Collection
        Dim colln As Collection
        Dim strOPRTN As String
        Dim strMnuID As String
        ''' <summary>
        ''' Scratch DataSets and tables. ds carries the parsed request, dsobj the copy that receives
        ''' approval columns, and dt1 is filled by the history fetch and appended during approval.
        ''' </summary>
        Dim dss As DataSet, DsMst As DataSet = New DataSet()
        Dim objds As New DataSet, objds1 As New DataSet, dsapp As New DataSet, dsby As New DataSet
        Dim dsdraft As New DataSet, ds As New DataSet, dscashname As New DataSet
        Dim dsHis As New DataSet, dsnew As New DataSet
        Dim dssel As New DataSet, ds1 As New DataSet, dsobj As New DataSet, dssupd As New DataSet
        Dim dt As DataTable = New DataTable
        Dim dt1 As DataTable = New DataTable
        Dim strinvTyp As String
        Dim tranmode1, tranmode2 As Boolean
        Dim objBRVld As New THEMEPROCBS.BRValidation.ClsBRValidation
        Dim strrcpno As String
        Dim strchkno As String
        Dim strnochk As String
        ''' <summary>
        ''' Persists the screen according to evOprtnTag: NC and GC validate and insert, R rejects,
        ''' MC updates, NF and GF store a draft, A approves a queued change. Each writing branch
        ''' begins a ReadCommitted transaction, commits only when the final status is "-1" and rolls
        ''' back otherwise. allowoverride passes unchanged to the data layer. The result carries
        ''' "-1" on success or "0" when a pre-check stops the save, plus the screen XML with
        ''' messages.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                colparam = New Collection
                ' Fills colnEntVar and ds from the request. Every Rows(0) lookup below assumes
                ' TBLCONTROLDEF, DEP_tInstrCancDetl and TBLCONTROL each arrived with at least one
                ' row; an empty table makes the lookup throw, and the Catch block rethrows.
                objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                stropbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ' Key for this request's connection and transaction: menu id, user id and
                ' evDateTime concatenated, so menu "M1", user "U7" and time "T9" give "M1U7T9".
                struniqueid = strscreen & strCrtdBy & strDatetime
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                strconn = objconfig.GetCnStr
                ' Opened before branching; the Finally block closes it on every exit, including
                ' the early pre-check returns that happen before any transaction.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                ' Draft id from the screen; GC uses it below to delete the draft once the record
                ' is saved.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Record key for approval-queue and draft calls: BrID, InvType and ReceiptNo
                ' joined by "|", e.g. BrID "01", InvType "X1" and ReceiptNo 125 give "01|X1|125".
                strScrMnVal = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") + "|" + ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType") + "|" + CStr(ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))
                ' Cleared here and set to "Y" only after a transaction begins, so the Catch block
                ' rolls back only when one exists.
                strtxnflag = ""
                Dim _dtnew As New DataTable

                ' dsobj receives the approval columns added by FnAssignToDS; ds stays as received,
                ' and it is ds that goes back to the screen and into the approval queue.
                dsobj = ds.Copy
                strbrid = dsobj.Tables("DEP_tInstrCancDetl").Rows(0)("BrID")
                strPrdID = dsobj.Tables("TBLCONTROL").Rows(0)("PrdID")
                strAcctID = dsobj.Tables("TBLCONTROL").Rows(0)("AcctID")
                strrcpno = dsobj.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
                strchkno = dsobj.Tables("TBLCONTROL").Rows(0)("ChqNo")
                If strmode = "NC" Or strmode = "GC" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strXml = "<MAINTAG>" & strXml & "</MAINTAG>"

                    StrLclRet(0) = "-1"
                    ' First pre-check, before any transaction: status "-1" from FnChkcanchk stops
                    ' the save with validation message V340 and returns status "0"; "0" or any
                    ' other status continues.
                    StrLclRet = objdal.FnChkcanchk(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), strbrid, strPrdID, strrcpno, strchkno)
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V340", "VALIDATION", objtll.FNReadResource("V340", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrLclRet(1)
                    End If
                    ' Second pre-check with the opposite reading: status "0" from FnChkrcpvald
                    ' stops the save with message V407, while "-1" or any other status continues
                    ' to the transaction.
                    StrLclRet = objdal.FnChkrcpvald(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), strbrid, strAcctID, strrcpno, strchkno)
                    If StrLclRet(0) = "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V407", "VALIDATION", objtll.FNReadResource("V407", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = StrLclRet(1)
                    End If

                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    strconn = objconfig.GetCnStr
                    ' The transaction begins only after both checks pass, so stopped requests
                    ' never open one.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' A "0" status from FnChkApprv takes the direct path: the copy is stamped
                    ' approved by "Auto" on the login date and inserted with strNoApprovalReqd
                    ' "Y", and the insert's second element becomes the message text.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strscreen)
                    If StrLclRet(0) = "0" Then
                        Dim strNoApprovalReqd As String = "Y"
                        ' Each FnAssignToDS call adds a new string column to the first table of
                        ' dsobj, so that table must not already hold any of these seven column
                        ' names.
                        FnAssignToDS(dsobj, "LstApprvdBy", "Auto")
                        FnAssignToDS(dsobj, "LstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsobj, "Approve", "Y")
                        FnAssignToDS(dsobj, "Reject", "N")
                        FnAssignToDS(dsobj, "SendToEdit", "N")
                        FnAssignToDS(dsobj, "CrtdDt", strCrtdDt)

                        FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                        StrLclRet = objdal.FnsDEPINSCertCancel(struniqueid, strbrid, strPrdID, strAcctID, objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg), strNoApprovalReqd, allowoverride)
                        strerrmsg = StrLclRet(1)
                    Else
                        ' Any other FnChkApprv status leaves approval fields blank with SendToEdit
                        ' "Y". Only on "-1" is the copy inserted with strNoApprovalReqd "N", and
                        ' only if that insert also returns "-1" is the unmodified ds snapshot
                        ' queued through FnInsertUnAuth under strScrMnVal.
                        Dim strNoApprovalReqd As String = "N"
                        FnAssignToDS(dsobj, "LstApprvdBy", "")
                        FnAssignToDS(dsobj, "LstApprvdDt", "")
                        FnAssignToDS(dsobj, "Approve", "N")
                        FnAssignToDS(dsobj, "Reject", "N")
                        FnAssignToDS(dsobj, "SendToEdit", "Y")
                        FnAssignToDS(dsobj, "CrtdDt", strCrtdDt)
                        FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnsDEPINSCertCancel(struniqueid, strbrid, strPrdID, strAcctID, objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg), strNoApprovalReqd, allowoverride)
                            If StrLclRet(0) = "-1" Then
                                strScrChangXML = objtll.FnDSToXML(ds)
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                            End If
                        Else
                            ' The approval check's own message is kept, and since its status is
                            ' not "-1" the transaction below rolls back.
                            strerrmsg = StrLclRet(1)

                        End If
                    End If
                    ' GC removes its draft under the same transaction id; the result lands in
                    ' StrRet and stays out of the commit decision, which rests on StrLclRet alone.
                    If strmode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    End If

                    ' Commit with P006 only when the last call in the chain returned "-1";
                    ' anything else rolls back with Err001.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objtll.FNReadResource("P006", strLang, "MSG"), "")
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                    End If
                    objtxn.FuncCloseConnection(struniqueid)
                    ' Built from ds, not dsobj, so the added approval columns never reach the
                    ' screen.
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf strmode = "R" Then
                    ' R calls FnReject first and updates the record, with fourth argument "R" and
                    ' fifth "Y", only when that returns "-1". The outcome picks P004 or Err001 and
                    ' commit or rollback; this branch then falls through to the shared close and
                    ' return.
                    strconn = objconfig.GetCnStr
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnReject(struniqueid, strscreen, strScrMnVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        Dim strisrejected As String = "R"
                        Dim strhoauhriz As String = "Y"
                        StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, strisrejected, strhoauhriz)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                Else
                    ' MC (GC is taken by the first branch) runs FuncupdateCancel first; a "0"
                    ' status returns its message before any transaction starts.
                    If strmode = "MC" Or strmode = "GC" Then

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet(0) = "-1"
                        ' BrID and InvType are read from the first table of ds, which must carry
                        ' both columns.
                        strbrid = ds.Tables(0).Rows(0)("BrID")
                        Dim StrDep As String = ds.Tables(0).Rows(0)("InvType")
                        Dim strAcctNo As String = ds.Tables("TBLCONTROL").Rows(0)("AcctId")
                        strRecptNo = ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
                        Dim strChqNo As String = ds.Tables("TBLCONTROL").Rows(0)("ChqNo")
                        StrLclRet = objdal.FuncupdateCancel(struniqueid, strbrid, strAcctNo, strRecptNo, strChqNo)
                        If StrLclRet(0) = "0" Then
                            strerrmsg = StrLclRet(1)
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet

                        End If

                        strconn = objconfig.GetCnStr
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strtxnflag = "Y"
                        ' With no approval needed (status "0") the record is updated directly,
                        ' passing lowercase "y" in both flag positions.
                        StrLclRet = objuna.FnChkApprv(struniqueid, strscreen)
                        If StrLclRet(0) = "0" Then
                            Dim strNoApproval As String = "y"
                            Dim stralloverride As String = "y"
                            StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, strNoApproval, stralloverride)


                        Else
                            ' The snapshot is taken before querying the queue. Status "0" from
                            ' FnFetchFrmUnAuth updates the record with "Y","Y" and then inserts a
                            ' new queue entry; any other status updates the existing entry with
                            ' the snapshot and leaves the record untouched.
                            strscreenxml = objtll.FnDSToXML(ds)
                            StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strscreen, strScrMnVal, stropbrid)
                            If StrRet(0) = "0" Then
                                Dim strisrejected As String = "Y"
                                Dim strhoauhriz As String = "Y"
                                StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, strisrejected, strhoauhriz)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strscreen, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                            End If
                        End If
                        ' P001 with commit on "-1", Err001 with rollback otherwise; the connection
                        ' is closed before returning.
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        End If

                        If StrLclRet(0) = "-1" Then
                            objtxn.FuncCommitTransaction(struniqueid)
                        Else
                            objtxn.FuncRollbackTransaction(struniqueid)
                        End If
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet

                    ElseIf strmode = "NF" Or strmode = "GF" Then

                        ' NF and GF store the whole screen as XML in the draft store inside a
                        ' transaction; no record pre-check runs.
                        strconn = objconfig.GetCnStr
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strtxnflag = "Y"
                        strscreenxml = objtll.FnDSToXML(ds)
                        strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        ' An empty HDU_PK_ID inserts a new draft under strScrMnVal; a filled one
                        ' overwrites the draft with that id, the id mode G of FnFetchFrmDB writes
                        ' back into the screen.
                        If strPKID = "" Then
                            StrLclRet = objdraft.FnInsertDraft(struniqueid, strscreen, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                        Else
                            StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strCrtdDt)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        End If
                        If StrLclRet(0) = "-1" Then
                            objtxn.FuncCommitTransaction(struniqueid)
                        Else
                            objtxn.FuncRollbackTransaction(struniqueid)
                        End If
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet

                    ElseIf strmode = "A" Then
                        strconn = objconfig.GetCnStr
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strtxnflag = "Y"
                        ' Starts as a copy of the request so outcomes other than "1" still return
                        ' the screen as sent.
                        ds1 = ds.Copy
                        ' FnApprove's status picks the outcome: "1" applies the queued change; "2"
                        ' to "5" map to P014, P007, Prc008 and P008 and become "-1" so the
                        ' transaction commits; anything else gives Err014 and a rollback. For
                        ' example status "3" yields P007 and a commit.
                        StrLclRet = objuna.FnApprove(struniqueid, strscreen, strScrMnVal, stropbrid, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "1" Then
                            ' The payload's first cell holds the queued screen XML, which becomes
                            ' ds1 and replaces ds.
                            dssupd = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                            ds1 = objtheysdll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                            ds = ds1.Copy()
                            Dim dsfldlvl As New DataSet
                            Dim dtFldLvl As DataTable
                            ' Only a copy of DEP_tInstrCancDetl goes to the update, wrapped in a
                            ' new DataSet named DETAIL.
                            dtFldLvl = ds.Tables("DEP_tInstrCancDetl").Copy()
                            dsfldlvl.Tables.Add(dtFldLvl)

                            ' Every payload column after the first is added with its value,
                            ' skipping the XML cell at index 0; with three payload columns the
                            ' loop runs zz = 1 and 2. A name already in the copied table makes
                            ' FnAssignToDS throw.
                            For zz As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsfldlvl, dssupd.Tables(0).Columns(zz).ToString, dssupd.Tables(0).Rows(0)(zz))

                            Next
                            ' dt1 is the class field: after a mode H fetch on this instance it
                            ' holds a TBLOMTASK copy, otherwise the empty table created with the
                            ' field.
                            dsfldlvl.Tables.Add(dt1)
                            dsfldlvl.DataSetName = "DETAIL"
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            Dim strsendtoedit As String = "N"
                            Dim strhoauhriz As String = "Y"
                            ' Passes "N" and "Y" as the last two flags; only on "-1" is the queue
                            ' entry deleted, and only if both succeed does P003 follow, otherwise
                            ' Err014.
                            StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsfldlvl, strerrmsg), allowoverride, strsendtoedit, strhoauhriz)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strscreen, strScrMnVal, stropbrid)
                            End If
                            If StrLclRet(0) = "-1" Then
                                strMsgID = "P003"
                            Else
                                strMsgID = "Err014"

                            End If

                        ElseIf StrLclRet(0) = "2" Then
                            strMsgID = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "3" Then
                            strMsgID = "P007"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "4" Then
                            strMsgID = "Prc008"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "5" Then
                            strMsgID = "P008"
                            StrLclRet(0) = "-1"
                        Else
                            strMsgID = "Err014"
                        End If

                        ' Every outcome is reported under category "Process", including Err014.
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")

                        If StrLclRet(0) = "-1" Then
                            objtxn.FuncCommitTransaction(struniqueid)
                        Else
                            objtxn.FuncRollbackTransaction(struniqueid)
                        End If
                        ' ds1 is the applied queued data when status was "1", otherwise the copy
                        ' of the request.
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds1, strerrmsg)
                    End If
                End If
                ' Shared exit for R, A and any tag not matched above. An unmatched tag returns the
                ' StrLclRet field as it stands, holding whatever an earlier call on this instance
                ' left.
                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet
            Catch ex As Exception
                ' Rolls back only when a transaction began in this call, then rethrows; Finally
                ' still closes the connection.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function
        ''' <summary>
        ''' Loads screen data by evOprtnTag: M and V merge stored values after key validation, N
        ''' validates the key only, G loads a draft, U a queued change, H history; other tags echo
        ''' the request. No transaction begins, and each branch's connection is closed by Finally.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                colparam = New Collection
                Dim StrStsRet(2) As String
                Dim dsdescs As New DataSet
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strconn = objconfig.GetCnStr
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                struniqueid = strscreen & strCrtdBy & strDatetime
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                stropbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ' Draft, queue and history lookups below are all addressed by this HDU_PK_ID.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                objuna.FuncInitComp()
                strbrid = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID")
                strinvTyp = ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType")
                strRecptNo = ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
                ' Same BrID|InvType|ReceiptNo key as in FnSetToDB, used for the record-status
                ' call.
                strScrMnVal = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") + "|" + ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType") + "|" + CStr(ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))
                ' M and V run identical code. A "-1" from FnKeyvaldtn carries the stored record,
                ' whose CancelChkNo, Reason and Remarks replace the request's ChqNo, Reason and
                ' Remarks; any other status is returned as is, so element 1 is then the
                ' validator's output, not screen XML.
                If strmode = "M" Then
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    ' This local DsMst hides the class field of the same name.
                    Dim dtdet As New DataTable, DsMst As DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "-1" Then
                        DsMst = objtll.FnXMLToDS(StrLclRet(1), "")
                        ' DataSet table lookup ignores case when the name is unique, so
                        ' "TblControl" finds the TBLCONTROL table.
                        ds.Tables("TblControl").Rows(0)("ChqNo") = DsMst.Tables(0).Rows(0)("CancelChkNo")
                        ds.Tables("DEP_tInstrCancDetl").Rows(0)("Reason") = DsMst.Tables(0).Rows(0)("Reason")
                        ds.Tables("DEP_tInstrCancDetl").Rows(0)("Remarks") = DsMst.Tables(0).Rows(0)("Remarks")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        Return StrLclRet

                    Else
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet

                    End If
                ElseIf strmode = "V" Then
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    Dim dtdet As New DataTable, DsMst As DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "-1" Then
                        DsMst = objtll.FnXMLToDS(StrLclRet(1), "")
                        ds.Tables("TblControl").Rows(0)("ChqNo") = DsMst.Tables(0).Rows(0)("CancelChkNo")
                        ds.Tables("DEP_tInstrCancDetl").Rows(0)("Reason") = DsMst.Tables(0).Rows(0)("Reason")
                        ds.Tables("DEP_tInstrCancDetl").Rows(0)("Remarks") = DsMst.Tables(0).Rows(0)("Remarks")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        Return StrLclRet

                    Else
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet

                    End If
                ElseIf strmode = "N" Then
                    ' N only reports key validation: "0" returns its message with the request's
                    ' own data, and every other status is reported as "-1".
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Else
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                ElseIf strmode = "G" Then
                    ' G loads a stored draft. When the result has rows, its first cell is the
                    ' saved screen XML, and HDU_PK_ID is put back so a later NF or GF save updates
                    ' this draft rather than inserting one. With no rows, control falls to the end
                    ' and the request is returned.
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                    If dsdraft.Tables.Item(0).Rows.Count > 0 Then
                        dsdraft = objtll.FnXMLToDS(dsdraft.Tables.Item(0).Rows(0).Item(0), "")
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsdraft, strerrmsg)
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet
                    End If
                ElseIf strmode = "U" Then
                    ' U loads the queued change; the first cell of its first row is the saved
                    ' screen XML, and record status is then looked up with key values from that
                    ' saved data, not the request.
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stropbrid, "N", "N")
                    StrStsRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("DEP_tInstrCancDetl").Rows(0).Item("BrID"), dsnew.Tables("DEP_tInstrCancDetl").Rows(0).Item("InvType"), dsnew.Tables("DEP_tInstrCancDetl").Rows(0).Item("ReceiptNo"))
                    If StrStsRet(0) = "-1" Then
                        Dim dschkstatus As DataSet
                        dschkstatus = objtll.FnXMLToDS(StrStsRet(1), "")
                        ' A "-1" status copies SendToEdit, LstModBy and LstModDt into the entity
                        ' variables returned with the screen.
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschkstatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschkstatus.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschkstatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                ElseIf strmode = "H" Then
                    ' H returns history: rows from FuncSelCerCancel_H become a DEP_tInstrCancDetl
                    ' table in a DETAIL set, with copies of the request's TBLCONTROLDEF and
                    ' TBLOMTASK appended so the reply keeps the screen's control tables.
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                    Dim dschkstatus As DataSet
                    ' Local dt hides the class field; dt1 is the class field and keeps its
                    ' TBLOMTASK copy for later approval calls on this instance.
                    Dim dt As New DataTable
                    dsobj = New DataSet
                    Dim colnTmp As New Collection
                    StrLclRet = objdal.FuncSelCerCancel_H(struniqueid, strPKID)

                    If StrLclRet(0) = "-1" Then
                        dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                        dssel.Tables(0).TableName = "DEP_tInstrCancDetl"
                        dssel.DataSetName = "DETAIL"
                        dt = ds.Tables("TBLCONTROLDEF").Copy()
                        dt1 = ds.Tables("TBLOMTASK").Copy()
                        dssel.Tables.Add(dt)
                        dssel.Tables.Add(dt1)

                    Else
                        ' A non-"-1" history result returns its message with the request data.
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stropbrid, "Y", "N")
                    ' Here the status key comes from the request, unlike mode U.
                    StrStsRet = objdal.FnFetchRecStatus(struniqueid, strbrid, strinvTyp, strRecptNo)
                    If StrStsRet(0) = "-1" Then
                        dschkstatus = objtll.FnXMLToDS(StrStsRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschkstatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschkstatus.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschkstatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    Return StrLclRet

                End If
                ' Tags without their own branch, and G without draft rows, return the parsed
                ' request with messages.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet
            Catch ex As Exception
                Throw
            Finally
                ' Runs for every mode, also after branches that already closed the connection.
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
        ''' <summary>
        ''' Prepares a blank screen. The local ds and StrLclRet hide the class fields, leaving those
        ''' untouched. The user's evBrId goes into TBLCONTROL.opbrid and DEP_tInstrCancDetl.BrID,
        ''' which each need a first row, and status is always "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Dim ds As New DataSet
            Dim StrLclRet(2) As String
            Try
                ds.DataSetName = "DETAIL"
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ds.Tables("TBLCONTROL").Rows(0).Item("opbrid") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ds.Tables("DEP_tInstrCancDetl").Rows(0).Item("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                StrLclRet(0) = "-1"
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet
            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Returns the parsed request with status "-1" in the shared StrRet field; no control- or
        ''' event-specific work is done.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As String = "false")
            Try
                objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                StrRet(0) = "-1"
                StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Replaces the class-level ds, builds struniqueid like the other methods and returns
        ''' objsys's list for strpurpose as an XML string, not a status array. No objtxn connection
        ''' is opened.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
            Try
                ds = New DataSet
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                struniqueid = strscreen & strCrtdBy & strDatetime
                objsys.FuncInitComp()
                ds = objsys.FnRtnListItem(struniqueid, strpurpose, Nothing, Nothing)
                Return objtheysdll.FnDSToXML(ds)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Deletes in one ReadCommitted transaction, passing key parts, combined key, request
        ''' snapshot, tag and menu id to FnDelCertCancel. "-1" commits with P002; any other status
        ''' returns the data layer's message and rolls back. Finally closes the connection.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As String = "false")
            Try
                objxml.FuncGetXMLString(strXML, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strconn = objconfig.GetCnStr

                Dim strrecxml As String
                Dim strIsMfrm As String = "Y"
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                struniqueid = strscreen & strCrtdBy & strDatetime
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                stropbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                objuna.FuncInitComp()
                strbrid = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID")
                strinvTyp = ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType")
                strRecptNo = ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
                strconn = objconfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                strScrMnVal = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") + "|" + ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType") + "|" + CStr(ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strrecxml = objtll.FnDSToXML(ds)
                StrLclRet = objdal.FnDelCertCancel(struniqueid, strbrid, strinvTyp, strRecptNo, strScrMnVal, strrecxml, strmode, strscreen)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    objtxn.FuncCommitTransaction(struniqueid)
                    Return StrLclRet
                Else
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    objtxn.FuncRollbackTransaction(struniqueid)
                    Return StrLclRet
                End If
            Catch ex As Exception
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function
        ''' <summary>
        ''' Adds ItmName as a string column to the first table and sets it in the first row. An
        ''' existing column of that name throws DuplicateNameException and an empty table fails on
        ''' Rows(0); both are rethrown. ItmVal of Nothing fails on ToString.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one control-behaviour row into TBLOMTASK: CTLID, then ENABLE, VISIBLE, READONLY,
        ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL, each set to the supplied value or "" when omitted.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim i As Integer
                ' Targets the last row by default. With IsNewDataRow a row is appended: for 2
                ' existing rows i becomes 2, Count 2 <= 2 holds, and new row 2 is written. Without
                ' it, an empty table gives i = -1 and Rows(-1) throws.
                i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    Dim dr As DataRow
                    i = i + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                        dr = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID

                ' An omitted Char is Nothing, i.e. Chr(0), so passing Chr(0) explicitly also
                ' writes "".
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
                ' String comparison treats Nothing and "" as equal, so an empty FocusToCtlID also
                ' writes "".
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try


        End Function
    End Class

End Namespace

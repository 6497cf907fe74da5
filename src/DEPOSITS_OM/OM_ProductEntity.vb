' Serves one product-master screen on the server. Each public call parses the incoming screen XML
' into the shared `ds` DataSet and the `colnEntVar` entity-variable collection, then branches on
' the operation tag. The save, approve, reject and draft tags go through `FnSetToDB`, and the
' fetch tags (modify, view, new, draft, pending, history) go through `FnFetchFrmDB`. Database work
' is keyed by `struniqueid` (menu id, user id and request timestamp joined together), so the
' connection and any transaction for a request share one key. The data must be parsed before that
' key can be built, and a transaction is committed only when status element 0 is "-1". Each path
' writes its result back into XML through `FuncSetXMLString`, which merges the possibly updated
' entity variables with a DataSet.
Imports System.Data
Imports System
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports DAL_THEMEPROCBS = THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBSGEN = THEMEPROCBS.THEMEPROCBSGEN
Imports BL_ProductEntity = THEMEPROCBS.BL_ProductEntity
Imports THEMEPROCBS

Namespace DEPOSITS_OM
    ''' <summary>
    ''' Keeps all per-request values in instance fields that each entry point overwrites. One
    ''' instance therefore reflects only the most recent call, and values such as `dsobj`,
    ''' `StrLclRet` and `strMsgID` carry over into the next call unless reassigned.
    ''' </summary>
    Public Class OM_ProductEntity
        ''' <summary>
        ''' Collaborators are created once per instance and reused by every call: `objdal` handles
        ''' product-master persistence, `objuna` the pending-approval queue, `objdraft` drafts,
        ''' `objtxn` the connection and transaction keyed by `struniqueid`, and `ObjInt` the
        ''' interest-parameter rows.
        ''' </summary>
        Dim objdal As New DAL_ProductEntity
        Dim objxml As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objsys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
        Dim objTHEMEPROCBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        ''' <summary>
        ''' `objtheysdll` and `objtll` are two separate instances of the same string/XML helper
        ''' type, and the methods below use them interchangeably for XML-to-DataSet conversion.
        ''' </summary>
        Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objtll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        Dim objbl As New BL_ProductEntity
        Dim ObjInt As New THEMEPROCBS.clsintparam

        ''' <summary>
        ''' Operating branch taken from `evBrId`. It is written into `TBLCONTROL.OprnBranch` of
        ''' every returned DataSet and passed to each pending-queue call, so queue entries are
        ''' scoped per branch.
        ''' </summary>
        Private stroprbrid As String
        ''' <summary>
        ''' Result of `FnChkApprv`. Element 0 equal to "0" selects the auto-approve path; any other
        ''' value routes the change through the pending-approval queue.
        ''' </summary>
        Dim StrChkApprove(2) As String
        Dim strerrmsg As String
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String

        Dim strscreenxml As String
        Dim strconn As String
        Dim strunqid As String
        Dim StrRet(2) As String
        Dim strdraft As String
        Dim strstatus As String
        Dim StrMsgParam As String
        ''' <summary>
        ''' Status array threaded through every step. In this class element 0 "-1" means success and
        ''' "0" means a validation or process failure; other codes come back from `FnApprove` and
        ''' `FnFetchFrmUnAuth`. Element 1 carries the payload or the response XML.
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim dss As DataSet
        Dim DsMst As New DataSet
        Dim strchanges As String
        Dim strcashname As String
        Dim struniqueid As String
        Dim strmode As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim strScrChangXML As String
        Dim strScrMnVal As String
        Dim strscreen As String
        Dim strKeyFld As String
        Dim strPKID As String
        Dim strTblName As String
        Dim strid As String
        Dim strMsgID As String
        Dim strlinkid As String
        Dim strprid, strproductid As String
        Dim tranmode1, tranmode2 As Boolean
        Dim strtxnflag, strLang As String
        Dim objds As New DataSet
        Dim dsnew As New DataSet
        Dim dsobj As New DataSet
        Dim objds1 As New DataSet
        Dim dsapp As New DataSet
        Dim dsby As New DataSet
        Dim dsdraft As New DataSet
        Dim ds As New DataSet
        Dim dscashname As New DataSet
        Dim dsHis As New DataSet
        Dim dssel As New DataSet
        Dim strparam(2) As String
        Dim ds1 As New DataSet
        Dim dssupd As New DataSet
        ''' <summary>
        ''' Entity variables (menu id, user, timestamps, operation tag, branch, task name and so on)
        ''' filled by `FuncGetXMLString`. They are read with `FnRtnEntColValue`, changed with
        ''' `FnChngEntColValues`, and serialized back with the DataSet on every response.
        ''' </summary>
        Dim colnEntVar() As Collection
        Dim colparam, colln As Collection
        ''' <summary>
        ''' Request timestamp from `evDateTime`. It forms part of `struniqueid` and is stamped as
        ''' the created, modified and approved date on saved rows, drafts and queue entries.
        ''' </summary>
        Private strDatetime As String

        Dim dt As New DataTable
        Dim dt1 As New DataTable


        ''' <summary>
        ''' XML schema handed to the parser and copied onto `objbl` and `objdal` before their calls.
        ''' The caller must set it before invoking any entry point, because parsing depends on it.
        ''' </summary>
        Property ScrXmlSchema() As String
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
            Get
                Return _ScrXmlSchema
            End Get
        End Property

        ''' <summary>
        ''' Caption XML copied onto `objbl` for validation messages and read by `FnReadCaption` when
        ''' building the id-changed message.
        ''' </summary>
        Property ScrXmlCaption() As String
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
            Get
                Return _ScrXmlCaption
            End Get
        End Property
        ''' <summary>
        ''' Persists the screen according to `evOprtnTag`: NC/GC save a new product (GC also removes
        ''' its draft), R rejects a pending change, MC saves a modification, NF/GF store a draft,
        ''' and A approves a pending entry. `allowoverride` is passed through unchanged to the
        ''' product-master insert or update. Returns the status array, with element 1 holding the
        ''' response XML.
        ''' </summary>
        Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                ' Reset for each call; `colparam` carries the key list used by the select calls.
                colparam = New Collection

                ' Must run first, because every following step reads `colnEntVar` and the tables
                ' in `ds` that this call fills.
                objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                ' Example: menu "S1", user "U7" and timestamp "T9" give the key "S1U7T9". Every
                ' later connection, transaction and data call in this request must pass this same
                ' key.
                struniqueid = strscreen & strCrtdBy & strDatetime
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                ' Overwrites any branch sent by the client with the session branch before the data
                ' is validated or saved.
                ds.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid

                strconn = objconfig.GetCnStr
                ' Opens the connection registered under `struniqueid`. The Finally block closes it
                ' on every exit path, including the early validation returns.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' `HDU_PK_ID` is the row key of a draft or pending-queue entry. It is empty when
                ' the screen was not loaded from one of those stores.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' The product id in the first table is the business key used for the pending
                ' queue, the interest parameters and the status lookups.
                strScrMnVal = ds.Tables(0).Rows(0).Item("PrdID")
                strTblName = ds.Tables(0).TableName
                ' Cleared so the Catch block rolls back only after a transaction has actually been
                ' started in this call.
                strtxnflag = ""
                dsby = New DataSet
                Dim dsTemp As New DataTable
                ' New-record save; GC is the same save when the record was opened from a draft.
                If strmode = "NC" Or strmode = "GC" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption


                    ' Business validation runs before any transaction begins. On failure its
                    ' message becomes the response, and only the connection is closed.
                    StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    ' The approval rule is read outside the transaction; its result decides
                    ' between a direct approved insert and the pending-queue path.
                    StrChkApprove = objuna.FnChkApprv(struniqueid, strscreen)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UserDefined)
                    strtxnflag = "Y"

                    strproductid = ds.Tables(0).Rows(0).Item("InterPrdId")
                    ' `FnSetID` may hand back a different internal id than the one the screen
                    ' carried, for example when the proposed id is already taken.
                    strprid = objdal.FnSetID(struniqueid, strproductid, "PRO", "")

                    ' When the id changed, the new id is written into the row before saving, and
                    ' the P010 message is appended so the user sees the id that was actually
                    ' assigned.
                    If strproductid <> strprid Then
                        ds.Tables(0).Rows(0).Item("InterPrdId") = strprid
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tProductMst", "PrdID")

                        ' The caption is passed twice, joined by "|", to fill both placeholders of
                        ' the P010 resource text.
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objtll.FNReadResource("P010", strLang, "MSG"))
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & strprid, "")
                    End If
                    strScrMnVal = ds.Tables(0).Rows(0).Item("PrdID")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    '//Check Approval \\
                    If StrChkApprove(0) = "0" Then

                        With ds
                            Dim approve As String = "Y"

                            ' Inserts the product as already approved ("Y"). Element 1 of the
                            ' result is kept as the running message text.
                            StrLclRet = objdal.FuncInsProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), approve, allowoverride)
                            strerrmsg = StrLclRet(1)
                            If StrLclRet(0) = "-1" Then

                                ' A copy is needed because a DataTable can belong to only one
                                ' DataSet, and `ds` must stay intact for the final response.
                                dsTemp = ds.Tables("TBLCONTROL").Copy
                                dsobj.Tables.Add(dsTemp)

                                ' The `intparam` column holds the interest-parameter block as
                                ' nested XML. It is parsed into its own DataSet, which replaces
                                ' `dsobj`.
                                strXml = dsobj.Tables("TBLCONTROL").Rows(0)("intparam")
                                dsobj = objtll.FnXMLToDS(strXml, "")

                                ' `FnAssignToDS` adds each name as a new column on the first
                                ' table. This stamps auto-approval audit values onto the
                                ' interest-parameter row before it is re-serialized.
                                FnAssignToDS(dsobj, "LstApprvdBy", "Auto")
                                FnAssignToDS(dsobj, "LstApprvdDt", strDatetime)
                                FnAssignToDS(dsobj, "Approve", "Y")
                                FnAssignToDS(dsobj, "Reject", "N")
                                FnAssignToDS(dsobj, "SendToEdit", "N")
                                FnAssignToDS(dsobj, "CrtdDt", strDatetime)
                                FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                                strXml = objtll.FnXMLInEltFrmt(dsobj)

                                ' Stores the interest parameters under type "P" for this product,
                                ' flagged approved. The result replaces the insert status, so a
                                ' failure here also rolls back the product insert.
                                StrLclRet = ObjInt.FnInsPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", "Y")

                            End If

                        End With

                    Else
                        'Else Portion is added for UnAuthorised 

                        With ds
                            ' Pending path: the product is inserted as not approved, and the
                            ' interest parameters are stored with `SendToEdit` = "Y" and empty
                            ' approver fields.
                            Dim UnApprove As String = "N"
                            StrLclRet = objdal.FuncInsProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), UnApprove, allowoverride)
                            strerrmsg = StrLclRet(1)
                            If StrLclRet(0) = "-1" Then

                                dsTemp = ds.Tables("TBLCONTROL").Copy
                                dsobj.Tables.Add(dsTemp)

                                strXml = dsobj.Tables("TBLCONTROL").Rows(0)("intparam")
                                dsobj = objtll.FnXMLToDS(strXml, "")

                                FnAssignToDS(dsobj, "LstApprvdBy", "")
                                FnAssignToDS(dsobj, "LstApprvdDt", "")
                                FnAssignToDS(dsobj, "Approve", "N")
                                FnAssignToDS(dsobj, "Reject", "N")
                                FnAssignToDS(dsobj, "SendToEdit", "Y")
                                FnAssignToDS(dsobj, "CrtdDt", strDatetime)
                                FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                                strXml = objtll.FnXMLInEltFrmt(dsobj)

                                StrLclRet = ObjInt.FnInsPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", "N")

                            End If
                            ' A snapshot of the whole screen DataSet as XML. This is what the
                            ' pending queue stores and what approval later replays.
                            strScrChangXML = objtll.FnDSToXML(ds)

                            If StrLclRet(0) = "-1" Then

                                ' When a parent screen is set, its record is queued first under
                                ' `ParentMnuId` using `ParentXML`, then this screen's snapshot is
                                ' queued. If the parent already has a pending entry (fetch status
                                ' not "0"), only this screen's entry is added.
                                If Not ParentMnuId = "" Then


                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid)

                                    If StrLclRet(0) = "0" Then

                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, ParentXML)
                                        If StrLclRet(0) = "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                            If StrLclRet(0) <> "-1" Then 'When Field value Contains Large Text

                                            End If

                                        Else


                                        End If
                                    Else

                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                        If StrLclRet(0) <> "-1" Then 'When Field value Contains Large Text
                                        End If
                                    End If
                                Else

                                    If StrLclRet(0) = "-1" Then

                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                        If StrLclRet(0) <> "-1" Then 'When Field value Contains Large Text
                                        End If
                                    End If
                                End If
                            End If

                        End With
                    End If

                    ' After a successful GC save the source draft is deleted. A delete status of 0
                    ' appends P027 and sets status 0, so the whole save is rolled back.
                    If strmode = "GC" And StrLclRet(0) = "-1" Then
                        StrLclRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrLclRet(0) = 0 Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(0) = 0
                        End If
                    End If

                    ' The single commit point for the new-record save: the product row, interest
                    ' parameters, queue entries and draft deletion stand or fall together.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    ' The response is rebuilt from `ds`, which now holds any reassigned internal
                    ' id, together with all messages appended above.
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                    Return StrLclRet

                ElseIf strmode = "R" Then

                    ' Reject opens a transaction before touching the queue, so the queue rejection
                    ' and the master update commit together.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UserDefined)
                    strtxnflag = "Y"

                    ' The pending entry is rejected first; the master row is updated with status
                    ' "R" and the approval flag "N" only if that succeeds.
                    StrLclRet = objuna.FnReject(struniqueid, strscreen, strScrMnVal, stroprbrid)
                    Dim strrejapp As String = "R"
                    Dim strappsend As String = "N"
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, strrejapp, strappsend)
                    End If
                    If StrLclRet(0) = "-1" Then
                        ' P004 confirms the rejection and E001 reports failure. The serialization
                        ' that follows replaces the plain message just stored in element 1.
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
                    ' The response XML is built again after the commit or rollback, from the same
                    ' `ds` and message.
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf strmode = "MC" Then

                    ' Modification save; it validates the same way as the new-record save before
                    ' any transaction begins.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    StrChkApprove = objuna.FnChkApprv(struniqueid, strscreen)
                    Dim dsTemp1 As DataSet
                    dss = New DataSet
                    dsby = New DataSet
                    dsTemp1 = New DataSet
                    ' The master and parameter tables are split into separate DataSets because
                    ' `FnAssignToDS` only writes to a DataSet's first table; each table receives
                    ' the same modification and approval stamps.
                    dsTemp = ds.Tables("SAM_tProductMst").Copy
                    dt1 = ds.Tables("SAM_tPrdParams").Copy
                    dsby.Tables.Add(dsTemp)
                    dsTemp1.Tables.Add(dt1)

                    FnAssignToDS(dsby, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsby, "LSTAPPRVDDT", strDatetime)
                    FnAssignToDS(dsby, "LSTAPPRVDBY", "AUTO")

                    FnAssignToDS(dsTemp1, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsTemp1, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsTemp1, "LSTAPPRVDDT", strDatetime)
                    FnAssignToDS(dsTemp1, "LSTAPPRVDBY", "AUTO")

                    ' The stamped parameter table is copied again because `dt1` now belongs to
                    ' `dsTemp1` and cannot be added to a second DataSet.
                    dt1 = dsTemp1.Tables("SAM_tPrdParams").Copy
                    dsby.Tables.Add(dt1)
                    ' `dsby` now holds the stamped master table followed by the stamped parameter
                    ' table, under the DataSet name expected by the update call.
                    dsby.DataSetName = "DETAIL"

                    ' The transaction starts only after the in-memory stamping is done, so a
                    ' failure in that preparation leaves nothing to roll back.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UserDefined)
                    strtxnflag = "Y"
                    ' Auto-approve: the master is updated with status "N" and the approval flag
                    ' "y", then the stored interest parameters are updated in mode "M" as
                    ' approved.
                    If StrChkApprove(0) = "0" Then
                        Dim strAppSts As String = "N"
                        Dim strIsAppr As String = "y"
                        StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsby, strerrmsg), allowoverride, strAppSts, strIsAppr)

                        If StrLclRet(0) = "-1" Then
                            dsTemp = ds.Tables("TBLCONTROL").Copy
                            dsobj.Tables.Add(dsTemp)

                            strXml = dsobj.Tables("TBLCONTROL").Rows(0)("intparam")
                            dsobj = objtll.FnXMLToDS(strXml, "")

                            ' Only the modification fields are stamped onto the interest-parameter
                            ' row; the approver fields are left as they were stored.
                            FnAssignToDS(dsobj, "LSTMODDT", strDatetime)
                            FnAssignToDS(dsobj, "LSTMODBY", strCrtdBy)

                            strXml = objtll.FnXMLInEltFrmt(dsobj)

                            StrLclRet = ObjInt.FnUpdPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", "M", "Y")
                        End If
                    Else
                        ' Pending path: the unmodified screen snapshot, without the audit stamps,
                        ' is what gets queued for the approver.
                        strscreenxml = objtll.FnDSToXML(ds)

                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid)
                        ' Status "0" means there is no pending entry yet: the master is marked as
                        ' awaiting approval ("Y", "N") and new queue entries are added. Otherwise
                        ' the existing entry's snapshot is replaced and the master is not touched.
                        If StrRet(0) = "0" Then
                            Dim strAppSts As String = "Y"
                            Dim strIsAppr As String = "N"

                            StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsby, strerrmsg), allowoverride, strAppSts, strIsAppr)
                            If StrLclRet(0) = "-1" Then

                                If Not ParentMnuId = "" Then

                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid)
                                    If StrLclRet(0) = "0" Then

                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, ParentXML)
                                        If StrLclRet(0) = "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then 'When Field value Contains Large Text

                                            End If
                                        Else

                                        End If
                                    Else

                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then 'When Field value Contains Large Text
                                        End If
                                    End If
                                Else

                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then 'When Field value Contains Large Text
                                    End If
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)

                        End If
                    End If

                    If StrLclRet(0) = "-1" Then

                        ' P001 reports a successful modification and E001 a failure; only a "-1"
                        ' status reaches the commit below.
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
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
                    Return StrLclRet


                ElseIf strmode = "NF" Or strmode = "GF" Then

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UserDefined)
                    strtxnflag = "Y"
                    strscreenxml = objtll.FnDSToXML(ds)
                    strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' An empty `HDU_PK_ID` creates a new draft; otherwise the draft that the G
                    ' fetch loaded is overwritten in place.
                    If strPKID = "" Then
                        StrLclRet = objdraft.FnInsertDraft(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                    Else
                        StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                    End If

                    If StrLclRet(0) = "-1" Then
                        ' P005 confirms the draft was stored; P026 reports that it failed.
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P026", "PROCESS", objtll.FNReadResource("P026", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If

                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf strmode = "A" Then
                    Dim dsyDRft As New DataSet
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UserDefined)
                    strtxnflag = "Y"
                    ' The copy is the response DataSet used after this branch. It stays as the
                    ' submitted data unless approval returns a snapshot.
                    ds1 = ds.Copy
                    ' Returns status "1" with the entry when approval may proceed; statuses 2 to 5
                    ' are handled in the Else part below.
                    StrLclRet = objuna.FnApprove(struniqueid, strscreen, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)
                    If StrLclRet(0) = "1" Then
                        ' The outer XML is a one-row table: column 0 holds the queued screen XML,
                        ' and the later columns hold fields that are stamped onto every saved
                        ' table.
                        dssupd = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objtheysdll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        ' From here on `ds` is the queued snapshot, so the master, parameter and
                        ' control tables all come from what the maker submitted.
                        ds = ds1.Copy

                        Dim dsMod As DataSet
                        Dim dsParm As DataSet


                        dsTemp = ds.Tables("SAM_tProductMst").Copy
                        dt1 = ds.Tables("SAM_tPrdParams").Copy

                        dsMod = New DataSet
                        dsParm = New DataSet

                        dsMod.Tables.Add(dsTemp)
                        dsParm.Tables.Add(dt1)


                        ' The loop starts at 1 to skip the snapshot column. Example: with three
                        ' columns (snapshot, A, B), i runs 1 to 2 and adds columns A and B with
                        ' their values.
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsMod, dssupd.Tables(0).Columns(i).ToString(), (dssupd.Tables(0).Rows(0).Item(i)))
                        Next

                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsParm, dssupd.Tables(0).Columns(i).ToString(), (dssupd.Tables(0).Rows(0).Item(i)))
                        Next

                        ' Copied again so the stamped parameter table can join `dsMod`, since a
                        ' table can belong to only one DataSet.
                        dt1 = dsParm.Tables("SAM_tPrdParams").Copy
                        dsMod.Tables.Add(dt1)
                        dsMod.DataSetName = "DETAIL"

                        objdal.ScrXmlSchema = _ScrXmlSchema

                        Dim strAppSts As String = "N"
                        Dim IsAppr As String = "Y"

                        ' The master is written as approved: status "N" with the approval flag
                        ' "Y".
                        StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsMod, strerrmsg), allowoverride, strAppSts, IsAppr)

                        If StrLclRet(0) = "-1" Then

                            Dim dtMstBkf As New DataTable
                            dtMstBkf = ds.Tables("TBLCONTROL").Copy
                            dsobj.Tables.Add(dtMstBkf)

                            strXml = dsobj.Tables("TBLCONTROL").Rows(0)("intparam")
                            dsobj = objtll.FnXMLToDS(strXml, "")

                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsobj, dssupd.Tables(0).Columns(i).ToString(), (dssupd.Tables(0).Rows(0).Item(i)))
                            Next

                            strXml = objtll.FnXMLInEltFrmt(dsobj)
                            ' The interest parameters are updated with the operation tag "A" as
                            ' the mode and flagged approved.
                            StrLclRet = ObjInt.FnUpdPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", strmode, "Y")

                        End If
                        If StrLclRet(0) = "-1" Then
                            ' The pending entry is removed only after both writes succeed, so a
                            ' failed approval leaves it in place for another attempt.
                            StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"

                        End If
                    Else
                        ' Status "2" (P014) is turned into success so the transaction commits;
                        ' "3", "4" and "5" keep their codes, so the work rolls back with P007,
                        ' V040 or P008.
                        If StrLclRet(0) = "2" Then
                            strMsgID = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "3" Then
                            strMsgID = "P007"
                        ElseIf StrLclRet(0) = "4" Then
                            strMsgID = "V040"
                        ElseIf StrLclRet(0) = "5" Then
                            strMsgID = "P008"
                        End If
                    End If
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")
                End If
                ' Reached by the A branch, and by any operation tag that none of the branches
                ' above match.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                ' Serializes `ds1`: after a successful approval this is the approved snapshot;
                ' otherwise it is the copy of the submitted screen.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds1, strerrmsg)
                Return StrLclRet

            Catch ex As Exception
                ' A rollback is attempted only if this call began a transaction; the exception is
                ' then rethrown to the caller.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
        ''' <summary>
        ''' Loads data into the screen according to `evOprtnTag`: M for modify, V for view, N for
        ''' new, G to open a draft, U to open a pending entry, and H for history. It runs without a
        ''' transaction and returns the status array with the screen XML in element 1.
        ''' </summary>
        Function FnFetchFrmDB(ByVal strxml) As String()
            Try
                colparam = New Collection

                '----CONNECTION CREATION
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)


                strconn = objconfig.GetCnStr
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                ds.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid

                struniqueid = strscreen & strCrtdBy & strDatetime
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

                strTblName = ds.Tables(0).TableName
                ' The product id is the single key `FuncSelProductMst` uses to select the master
                ' and parameter rows.
                colparam.Add(ds.Tables(0).Rows(0).Item("PrdID"))

                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                objuna.FuncInitComp()
                strScrMnVal = ds.Tables(0).Rows(0).Item("PrdID")
                Dim strPrdID As String = ds.Tables(0).Rows(0).Item("PrdID")

                Dim dsTemp As DataTable
                Dim dsPrdDtl As New DataSet
                Dim strtoplev As String
                Dim strPrdGLHeadSearch() As String = New String(2) {}
                Dim RecModifystr() As String = New String(2) {}
                Dim dtPrdDtl As New DataSet
                Dim strIntParamXml As String

                ' Modify fetch: if the record has a pending change, the queued snapshot is shown
                ' instead of the stored master row, so the user edits the latest submitted values.
                If strmode = "M" Then

                    dsTemp = New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation only; on failure the submitted screen is returned with the
                    ' validation message.
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    dss = New DataSet

                    Dim dsFetchUA As New DataSet
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid)

                    ' Status "6" only appends P010 and returns the submitted screen. Any other
                    ' non-zero status means a queued snapshot exists, and "0" falls through to the
                    ' stored master.
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P010", "Process", objtll.FNReadResource("P010", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    ElseIf StrLclRet(0) <> "0" Then
                        dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                        ' The first cell of the returned table holds the nested screen XML, which
                        ' becomes the DataSet shown to the user.
                        dsFetchUA = objtheysdll.FnXMLToDS((dss.Tables(0).Rows(0)(0)), "")

                        strtoplev = dsFetchUA.Tables("SAM_tProductMst").Rows(0).Item("PrdTopLvl")

                        ' The task name selects which minimum-balance layout the page applies; "Y"
                        ' and "N" map to the two named tasks, and any other value leaves it
                        ' unchanged.
                        If dsFetchUA.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "EnMiniBal")
                        ElseIf dsFetchUA.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "DiMiniBal")
                        End If

                        If dsFetchUA.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                            ' A "Y" flag enables and shows its dependent day field. An "N" flag
                            ' disables it and asks the client to clear it; each call appends a new
                            ' control-task row.
                            FnTaskGroup(dsFetchUA, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf dsFetchUA.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                            FnTaskGroup(dsFetchUA, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        End If

                        If dsFetchUA.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                            FnTaskGroup(dsFetchUA, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf dsFetchUA.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                            FnTaskGroup(dsFetchUA, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                        End If

                        If dsFetchUA.Tables(0).Rows.Count > 0 Then
                            ' Fills the record-status entity variables for this product, branch
                            ' and mode before the response is serialized.
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                            ' Looks up the description of the top-level product, which is shown in
                            ' the display-only column `DPrdTopLvl`.
                            strPrdGLHeadSearch = objdal.FnGetDescFld(struniqueid, strtoplev)
                            If strPrdGLHeadSearch(0) = "-1" Then
                                dtPrdDtl = objtll.FnXMLToDS(strPrdGLHeadSearch(1), "")
                                dsFetchUA.Tables("SAM_tProductMst").Rows(0).Item("DPrdTopLvl") = dtPrdDtl.Tables(0).Rows(0).Item("PrdDesc")

                            End If

                            Dim RecDs As New DataSet
                            ' The edit flag, last modifier and last modification date of the
                            ' stored record are copied into entity variables for display.
                            RecModifystr = objdal.FnFetchRecStatus(struniqueid, strPrdID)
                            If RecModifystr(0) = "-1" Then
                                RecDs = objtll.FnXMLToDS(RecModifystr(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDs.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDs.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDs.Tables(0).Rows(0).Item("LstModDt"))
                            End If


                            dsFetchUA.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsFetchUA, strerrmsg)

                        End If
                    Else
                        StrLclRet = objdal.FuncSelProductMst(struniqueid, colparam)
                        If StrLclRet(0) = "-1" Then
                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                            ' The display-only description columns do not come from the select, so
                            ' they are added empty here and filled after the lookup.
                            FnAssignToDS(dssel, "DPrdTopLvl", "")
                            FnAssignToDS(dssel, "DPrdGLHeadID", "")

                            strtoplev = dssel.Tables("SAM_tProductMst").Rows(0).Item("PrdTopLvl")


                            ' A fresh control table is built with two rows; only row 0 is filled,
                            ' with the interest-parameter XML and the branch.
                            dssel.Tables.Add("TBLCONTROL")
                            Dim row As DataRow = dssel.Tables("TBLCONTROL").NewRow()
                            Dim row1 As DataRow = dssel.Tables("TBLCONTROL").NewRow()
                            dssel.Tables("TBLCONTROL").Rows.Add(row)
                            dssel.Tables("TBLCONTROL").Rows.Add(row1)
                            dssel.Tables("TBLCONTROL").Columns.Add("intparam", Type.GetType("System.String"))
                            dssel.Tables("TBLCONTROL").Columns.Add("OprnBranch", Type.GetType("System.String"))

                            strparam = ObjInt.FnGetPrdIntParam(struniqueid, strScrMnVal, "", "")
                            If strparam(0) = "-1" Then
                                dsPrdDtl = objtll.FnXMLToDS(strparam(1), "")

                                ' The override flags are normalized to "1" or "0" for the client.
                                ' Example: "True" becomes "1", and anything else becomes "0". The
                                ' first flag is compared as a string; the rest rely on late-bound
                                ' conversion to Boolean.
                                If dsPrdDtl.Tables(0).Rows(0).Item("IRTAllowOverride") = "True" Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRTAllowOverride") = "1"
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRTAllowOverride") = "0"
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICmpFAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICmpFAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICmpFAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICFAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICFAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICFAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICFTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICFTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICFTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("PDCTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("PDCTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("PDCTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IRFAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRFAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRFAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IRFTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRFTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRFTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IRepTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRepTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IRepTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICapFAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICapFAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICapFAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("ICapFTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICapFTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("ICapFTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IAFAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IAFAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IAFAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IAFTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IAFTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IAFTAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IDFAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IDFAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IDFAllowOverride") = 0
                                End If

                                If dsPrdDtl.Tables(0).Rows(0).Item("IDFTAllowOverride") = True Then
                                    dsPrdDtl.Tables(0).Rows(0).Item("IDFTAllowOverride") = 1
                                Else
                                    dsPrdDtl.Tables(0).Rows(0).Item("IDFTAllowOverride") = 0
                                End If

                                ' The normalized parameter row is re-serialized and stored in the
                                ' control table, from which the client reads its hidden field.
                                strIntParamXml = objtll.FnXMLInEltFrmt(dsPrdDtl)
                                dssel.Tables("TBLCONTROL").Rows(0)("intparam") = strIntParamXml
                            End If

                            ' The control definition and task tables from the request are attached
                            ' so that `FnTaskGroup` below has a `TBLOMTASK` table to write to.
                            dsTemp = ds.Tables("TBLCONTROLDEF").Copy
                            dt1 = ds.Tables("TBLOMTASK").Copy
                            dssel.Tables.Add(dsTemp)
                            dssel.Tables.Add(dt1)
                            dssel.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid
                            StrLclRet(0) = "-1"
                            If dssel.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "EnMiniBal")
                            ElseIf dssel.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "DiMiniBal")
                            End If

                            If dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                                FnTaskGroup(dssel, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                            ElseIf dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                                FnTaskGroup(dssel, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                            End If

                            If dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                                FnTaskGroup(dssel, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                            ElseIf dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                                FnTaskGroup(dssel, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                            End If
                        Else
                            StrLclRet(0) = "0"
                        End If

                        ' A select failure shows V017; a success fills the record status and the
                        ' description and edit-state variables.
                        If StrLclRet(0) = "0" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "Validation", objtll.FNReadResource("V017", strLang, "MSG"), "")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Else

                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            strPrdGLHeadSearch = objdal.FnGetDescFld(struniqueid, strtoplev)
                            If strPrdGLHeadSearch(0) = "-1" Then
                                dtPrdDtl = objtll.FnXMLToDS(strPrdGLHeadSearch(1), "")
                                dssel.Tables("SAM_tProductMst").Rows(0).Item("DPrdTopLvl") = dtPrdDtl.Tables(0).Rows(0).Item("PrdDesc")

                            End If

                            Dim RecDs As New DataSet
                            RecModifystr = objdal.FnFetchRecStatus(struniqueid, strPrdID)
                            If RecModifystr(0) = "-1" Then
                                RecDs = objtll.FnXMLToDS(RecModifystr(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDs.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDs.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDs.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                        End If
                        ' Runs whether or not the read succeeded, so the returned XML is built
                        ' from `dssel`, with any V017 message appended above.
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf strmode = "V" Then
                    Dim dtMstVal As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If


                    StrLclRet = objdal.FuncSelProductMst(struniqueid, colparam)
                    If StrLclRet(0) = "-1" Then
                        dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                        strtoplev = dssel.Tables("SAM_tProductMst").Rows(0).Item("PrdTopLvl")
                        strparam = ObjInt.FnGetPrdIntParam(struniqueid, strScrMnVal, "", "")
                        ' The control table is added only when the interest parameters are found;
                        ' if either read fails, P019 is returned with the submitted screen.
                        If strparam(0) = "-1" Then
                            dsPrdDtl = objtll.FnXMLToDS(strparam(1), "")
                            strIntParamXml = objtll.FnXMLInEltFrmt(dsPrdDtl)
                            dssel.Tables.Add("TBLCONTROL")
                            Dim row As DataRow = dssel.Tables("TBLCONTROL").NewRow()
                            Dim row1 As DataRow = dssel.Tables("TBLCONTROL").NewRow()
                            dssel.Tables("TBLCONTROL").Rows.Add(row)
                            dssel.Tables("TBLCONTROL").Rows.Add(row1)
                            dssel.Tables("TBLCONTROL").Columns.Add("intparam", Type.GetType("System.String"))
                            dssel.Tables("TBLCONTROL").Columns.Add("OprnBranch", Type.GetType("System.String"))
                            dssel.Tables("TBLCONTROL").Rows(0)("intparam") = strIntParamXml
                            dssel.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid


                            FnAssignToDS(dssel, "DPrdTopLvl", "")
                            FnAssignToDS(dssel, "DPrdGLHeadID", "")

                            dtMstVal = ds.Tables("TBLCONTROLDEF").Copy
                            dssel.Tables.Add(dtMstVal)

                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            strPrdGLHeadSearch = objdal.FnGetDescFld(struniqueid, strtoplev)
                            If strPrdGLHeadSearch(0) = "-1" Then
                                dtPrdDtl = objtll.FnXMLToDS(strPrdGLHeadSearch(1), "")
                                dssel.Tables("SAM_tProductMst").Rows(0).Item("DPrdTopLvl") = dtPrdDtl.Tables(0).Rows(0).Item("PrdDesc")

                            End If


                            Dim RecDs As New DataSet
                            RecModifystr = objdal.FnFetchRecStatus(struniqueid, strPrdID)
                            If RecModifystr(0) = "-1" Then
                                RecDs = objtll.FnXMLToDS(RecModifystr(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", RecDs.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", RecDs.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", RecDs.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                        Else
                            StrLclRet(0) = "0"
                        End If
                    Else
                        StrLclRet(0) = "0"
                    End If
                    If StrLclRet(0) = "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf strmode = "N" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                    Else
                        strid = objdal.FnGenID(struniqueid, "PRO", "")
                        ds.Tables(0).Rows(0).Item("InterPrdId") = strid
                        ' The three dependent fields start disabled and visible. Focus moves to
                        ' the alternate-id text box, and the two day fields are also marked for
                        ' clearing.
                        FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "n", "TXTAlterId", True)
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf strmode = "G" Then
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")

                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                        If dsdraft.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "EnMiniBal")
                        ElseIf dsdraft.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "DiMiniBal")
                        End If

                        If dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                            FnTaskGroup(dsdraft, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                            FnTaskGroup(dsdraft, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        End If

                        If dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                            FnTaskGroup(dsdraft, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                            FnTaskGroup(dsdraft, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)

                        End If
                        dsdraft.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsdraft, strerrmsg)
                        Return StrLclRet
                    End If

                ElseIf strmode = "U" Then
                    ' Opens a pending-queue entry by its key; the queued screen XML becomes the
                    ' response, and the key is kept for the next save.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                    dsnew.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                    Dim dsRecStat As New DataSet
                    ' The record status is looked up by the product id inside the queued snapshot,
                    ' not by the id on the submitted screen.
                    RecModifystr = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("SAM_tProductMst").Rows(0).Item("PrdID"))
                    If RecModifystr(0) = "-1" Then
                        dsRecStat = objtll.FnXMLToDS(RecModifystr(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    dsnew.Tables("TBLCONTROL").Rows(0)("OprnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                    Return StrLclRet

                ElseIf strmode = "H" Then
                    Dim dshis As New DataTable
                    dsobj = New DataSet
                    Dim strlnkid() As String
                    Dim collection As New Microsoft.VisualBasic.Collection
                    collection.Add(strPKID)
                    dsobj = objdal.FuncGetHisProductMst(struniqueid, collection)

                    FnAssignToDS(dsobj, "DPrdTopLvl", "")
                    FnAssignToDS(dsobj, "DPrdGLHeadID", "")

                    Dim dsLnk As New DataSet
                    strlnkid = objdal.FuncGetLnkID(struniqueid, strPKID)
                    ' Only when the link id is found is the response rebuilt with a single-row
                    ' control table (interest parameters only, no branch) and the status set to
                    ' "-1".
                    If strlnkid(0) = "-1" Then
                        dsLnk = objtll.FnXMLToDS(strlnkid(1), "")
                        Dim strHisLnkID As String = dsLnk.Tables(0).Rows(0).Item("LnkID")

                        strparam = ObjInt.FnGetHisIntParam(struniqueid, "P", strScrMnVal, strHisLnkID, "")
                        dsPrdDtl = objtll.FnXMLToDS(strparam(1), "")
                        strIntParamXml = objtll.FnXMLInEltFrmt(dsPrdDtl)
                        dsobj.Tables.Add("TBLCONTROL")
                        Dim row As DataRow = dsobj.Tables("TBLCONTROL").NewRow()
                        dsobj.Tables("TBLCONTROL").Rows.Add(row)
                        dsobj.Tables("TBLCONTROL").Columns.Add("intparam", Type.GetType("System.String"))
                        dsobj.Tables("TBLCONTROL").Rows(0)("intparam") = strIntParamXml

                        dshis = ds.Tables("TBLCONTROLDEF").Copy
                        dsobj.Tables.Add(dshis)
                        ' This local `ds1` shadows the field of the same name and holds only the
                        ' record-status row.
                        Dim ds1 As New DataSet
                        objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                        RecModifystr = objdal.FnFetchRecStatus(struniqueid, strScrMnVal)
                        If RecModifystr(0) = "-1" Then
                            ds1 = objtll.FnXMLToDS(RecModifystr(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", ds1.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", ds1.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", ds1.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg)
                        StrLclRet(0) = "-1"
                    End If

                    Return StrLclRet

                End If
            Catch ex As Exception
                ' Closes the connection and rethrows; the Finally block then runs the close again.
                objtxn.FuncCloseConnection(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' Parses the screen into a fresh DataSet named DETAIL, stamps the session branch, and
        ''' echoes it back with status "-1". It reads and writes no stored data.
        ''' </summary>
        Function FnInitPage(ByVal strxml As String) As String()
            Try
                Dim ObjDs As New DataSet
                Dim StrRet(2) As String
                ObjDs.DataSetName = "DETAIL"
                objxml.FuncGetXMLString(strxml, colnEntVar, ObjDs, strerrmsg, _ScrXmlSchema)
                ObjDs.Tables("TBLCONTROL").Rows(0)("OprnBranch") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                StrRet(0) = "-1"
                StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ObjDs, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Reapplies the enable, visible and clear rules for the dependent fields after a checkbox
        ''' changes. When a flag is "N", its amount or day value is also reset to 0, so a stale
        ''' value is not resubmitted.
        ''' </summary>
        Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            Try
                Dim lclevents As String
                objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                ' Each checkbox branch re-evaluates all three flags, not just the one toggled, so
                ' the returned task list describes the full current state.
                If ctrlname = "CHKIsMinBaln" Then
                    If ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "n", Nothing, True)
                        ds.Tables("SAM_tPrdParams").Rows(0).Item("MinBalnAmt") = 0
                    End If

                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MinIntDueDay") = 0
                    End If

                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MonthBalnDays") = 0
                    End If

                ElseIf ctrlname = "CHKIsReqMinIntDue" Then

                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MinIntDueDay") = 0
                    End If

                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MonthBalnDays") = 0
                    End If



                    If ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "n", Nothing, True)
                        ds.Tables("SAM_tPrdParams").Rows(0).Item("MinBalnAmt") = 0
                    End If

                ElseIf ctrlname = "CHKIsReqMonthBaln" Then

                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MonthBalnDays") = 0
                    End If

                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MinIntDueDay") = 0
                    End If

                ElseIf ctrlname = "BTNIntParameters" And Eventname = "ServerClick" Then
                    ' The script is stored HTML-escaped in `evOMSplValue`. It opens a modal dialog
                    ' with the operation tag and the hidden interest-parameter field, then writes
                    ' the dialog's result back into that field.
                    lclevents = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= '" & strmode & "' ; argobject.str=document.getElementById('HDNintparam').value; argobject.param='P'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');document.getElementById('HDNintparam').value=objAdd.str;&lt;/script&gt;"
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evOMSplValue", lclevents)
                    ' In view mode the control states are left untouched; otherwise they are
                    ' reapplied. Here a minimum-balance flag of "N" also marks the amount for
                    ' clearing.
                    If strmode <> "V" Then
                        If ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                            FnTaskGroup(ds, "TTNMinBalnAmt", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                            FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "y", Nothing, True)
                        End If

                        If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                            FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                            FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", Nothing, True)
                        End If

                        If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                            FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", Nothing, True)
                        ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                            FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", Nothing, True)
                        End If
                    End If
                End If

                ' Returns through the class-level `StrRet` array with status "-1" and the updated
                ' screen XML.
                StrRet(0) = "-1"
                StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Builds a list for a drop-down by purpose: it parses only to obtain the key parts, then
        ''' returns the DataSet from `FnRtnListItem` as XML, replacing `ds`.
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
        Function FnDeleteFrmDB(ByVal strXML As String)

        End Function
        ''' <summary>
        ''' Adds `ItmName` as a new string column on the first table and sets it in row 0. Row 0
        ''' must exist, and adding a column name that is already present throws in ADO.NET, so each
        ''' name can be assigned only once per DataSet.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one control-task row into `TBLOMTASK` for control `CtlID`. Any option left at its
        ''' default is stored as an empty string. With `IsNewDataRow` set to True a row is appended;
        ''' with False the last existing row is overwritten.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                '* yRnClearCtl == True means clear the control which is disabled. not applicable for Hide/Show control.
                '* yRnRowHide == True means hide the row of the control which is disabled

                'index of the last row
                Dim cRow As Integer = (dsTask.Tables("TBLOMTASK").Rows.Count) - 1
                'for a new task row, move to the next index and add the row if needed
                If IsNewDataRow = True Then
                    ' Example: on an empty table, `cRow` goes from -1 to 0 and row 0 is added; the
                    ' next call goes from 0 to 1 and adds row 1. With `IsNewDataRow` False on an
                    ' empty table, index -1 is used and the assignment throws.
                    cRow = cRow + 1
                    If (dsTask.Tables("TBLOMTASK").Rows.Count <= cRow) Then
                        'create a newrow
                        Dim dr As DataRow
                        dr = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(cRow).Item("CTLID") = CtlID
                ' An omitted Char option equals Chr(0), which is treated as "not given". Arguments
                ' such as "y" passed as strings arrive as their first character.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("READONLY") = ""
                End If

                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("ROWHIDE") = ""
                End If

                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("CLEARCTL") = ""
                End If

                ' A Nothing string compares equal to "" in VB, so both an omitted and an empty
                ' focus target store an empty value.
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(cRow).Item("FOCUSTOCTRL") = ""
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Maps "TRUE"/"T" to "Y" and "FALSE"/"F" to "N", case-insensitively, leaving other values
        ''' as they are. It reads from `DSchk` but writes into the class field `ds`, which it
        ''' returns.
        ''' </summary>
        Private Function fnGetBool(ByRef DSchk As DataSet, ByVal tblName As String, ByVal item As String) As DataSet
            Try
                Dim temp As String = DSchk.Tables(tblName).Rows(0)(item)
                If UCase(temp) = "TRUE" Or UCase(temp) = "T" Then
                    temp = "Y"
                ElseIf UCase(temp) = "FALSE" Or UCase(temp) = "F" Then
                    temp = "N"
                End If
                ds.Tables(tblName).Rows(0)(item) = temp
                Return ds
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' The reverse mapping: "Y" becomes "True" and "N" becomes "False", written back into
        ''' `DSchk` itself.
        ''' </summary>
        Private Function fnSetBool(ByRef DSchk As DataSet, ByVal tblName As String, ByVal item As String) As DataSet
            Try
                Dim temp As String = DSchk.Tables(tblName).Rows(0)(item)
                If UCase(temp) = "Y" Then
                    temp = "True"
                ElseIf UCase(temp) = "N" Then
                    temp = "False"
                End If
                DSchk.Tables(tblName).Rows(0)(item) = temp
                Return DSchk
            Catch ex As Exception
                Throw
            End Try
        End Function
        Property ParentScrId() As String
        ''' <summary>
        ''' When not empty, the save paths first queue the record under this menu id, so approval of
        ''' the parent screen precedes this screen's entry.
        ''' </summary>
        Property ParentMnuId() As String
        ''' <summary>
        ''' The parent screen's XML snapshot stored in the pending queue together with
        ''' `ParentMnuId`.
        ''' </summary>
        Property ParentXML() As String

    End Class
End Namespace

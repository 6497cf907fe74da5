Imports System.Data
Imports System.Data.SqlClient
Namespace OM_DEPOSITS

Public Class OM_SplRateDetl
    ''' <summary>
    ''' Starts as an empty ERRMSG element. Branches add messages with FuncAppendMessage, and the
    ''' value is embedded in each response XML. Some branches replace it outright with a message
    ''' returned by a validator or data call. Nothing shown resets it, so text added by one call
    ''' stays in the field for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema and caption strings set through the properties below. They are passed to
    ''' FuncGetXMLString when parsing requests, and copied onto objbl and objdal before validation
    ''' and database calls.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' strscreenxml holds the request DataSet serialised by FnAssgnEvToStr, and FnSetToDB
    ''' reserialises it after changes. strunqid is the user, screen and timestamp joined together,
    ''' and every objDATxn connection and transaction call is keyed by it. strconn comes from
    ''' objconfig.GetCnStr.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Declared with upper bound 2, so each array has three elements, though only elements 0 and 1
    ''' are read or written here. StrRet is the array returned by several public methods, and
    ''' StrLclRet collects results of individual data calls. Both are fields, so they keep values
    ''' between calls.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus, StrLclRet(2) As String
    ''' <summary>
    ''' strmode holds the request's evOprtnTag and chooses the Select Case branch in each public
    ''' method. strScrMVal is the "PrdId|SplRateID|EffDate" key used for unauthorised and draft
    ''' records. strPKID holds HDU_PK_ID from TBLCONTROLDEF.
    ''' </summary>
    Dim strchanges, struniqueid, strmode, strCrtdBy As String, strScrChangXML, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName As String
    Dim strlang As String
    Dim strMnuID As String
    ''' <summary>
    ''' Key values copied from the first row of the request's first table by FnAssgnEvToStr.
    ''' Read-mode branch U overwrites them from the staged record, so later calls in that branch use
    ''' the staged key.
    ''' </summary>
    Dim strxml, strrateid, StrdtTime, streffdate, strprdid, stropbrid, strdispfld As String
    ''' <summary>
    ''' Event-variable collections filled by FuncGetXMLString. Branches change entries with
    ''' FnChngEntColValues, and every response is rebuilt from them with FuncSetXMLString, so edits
    ''' made here reach the caller.
    ''' </summary>
    Dim colnEntVar() As Collection
    ''' <summary>
    ''' Set right after each FuncBeginTransaction. The Finally blocks of FnSetToDB and FnDeleteFrmDB
    ''' roll back while it is still True, so a branch that commits must clear it before returning.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim colparam, colln As Collection
    Dim dss As DataSet, DsMst As New DataSet
    Dim objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds, dsDocType As New DataSet
    Dim dsHis, dssel, ds1, dssupd As New DataSet
    ''' <summary>
    ''' Helper objects created once per instance and shared by every method. Their state, like the
    ''' connection held by objDATxn, is looked up by strunqid.
    ''' </summary>
    Dim objdal As THEMEPROCBS.DAL_DEPOSITS.DAL_SplRateDetl = New THEMEPROCBS.DAL_DEPOSITS.DAL_SplRateDetl
    Dim objxmlmsg As THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage = New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS = New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN = New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As THEMEPROCBSFRW.FRW.TTDeveloper.StrManip = New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft = New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized = New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As TTDataAccess.FRW.TTDataAccess.DAComCon = New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As THEMEPROCBSFRW.FRW.TTDeveloper.StrManip = New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config = New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As THEMEPROCBS.BL_DEPOSITS.BL_SplRateDetl = New THEMEPROCBS.BL_DEPOSITS.BL_SplRateDetl
    Dim objSeqGen As THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' When _ParentMnuId is non-empty, the NC, GC and MC staging paths also create an unauthorised
    ''' record under that parent menu, using _ParentXML as its content.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String

    ' <Summary>
    ' This function Is used For getting the records To be displayed In the Maintenance screen
    ' </Summary>
    ' <Param name="XMLStr"> This parameter holds the input XML </Param>
    ' <Returns> This function returns a string array </Returns> 
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        ' Loads data for display according to strmode. M: edit an existing rate. N: new entry. U:
        ' open a staged unauthorised record. V: view. H: history. G: open a draft. Each path
        ' returns a two-element status and XML response. A mode not handled, or a branch that does
        ' not return, reaches the final Return with StrUnaut as it stands at that point.
        Try
            Dim dsUnAuth, dsunauth_new, Dsret As DataSet
            Dim StrUnaut(), StrDeleteValdtn() As String
            Dim strReject, strauthallow, strSplRateID As String

            StrUnaut = New String(2) {}
            StrDeleteValdtn = New String(2) {}
            dsUnAuth = New DataSet
            dsunauth_new = New DataSet

            ' Must run first. It fills dsobj, colnEntVar, strmode, the key fields, strunqid and
            ' strconn, and everything below reads them.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' strTblName is set to the first table's name by FnAssgnEvToStr, so this reads the
            ' same row as the following line.
            strSplRateID = dsobj.Tables(strTblName).Rows(0).Item("SplRateID")
            strprdid = dsobj.Tables(0).Rows(0).Item("PrdID")
            ' The connection opened here under strunqid is closed in the Finally block, which runs
            ' on every return and on exceptions.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "M"
                    ' objbl needs the screen schema and caption before FnRecValdtn can check the
                    ' request.
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    ' Rebuilds the request XML from the parsed event variables and data, so
                    ' validation sees the same envelope as the other calls.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' In this branch a first element of "1" from validation means continue. Any
                    ' other value sends control to the Else branch, which returns the validator's
                    ' message with status "0".
                    StrUnaut = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrUnaut(0) = "1" Then
                        Dim ds1 As New DataSet
                        ' Checks for a pending unauthorised record under strScrMVal. "6" has its
                        ' own message. "0" means none exists, so the stored row is read. Any other
                        ' value means element 1 carries the staged record's XML.
                        StrUnaut = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrUnaut(0) = "6" Then
                            ' If UnAuth xml already exists
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"), "")
                            StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsUnAuth, StrErrMsg)
                            Return StrUnaut
                        Else
                            If StrUnaut(0) <> "0" Then
                                ' UnAuth xml exists
                                ds1 = objthedll.FnXMLToDS(StrUnaut(1))
                                ' The staged XML is a wrapper whose first cell holds the screen
                                ' XML. For example, a wrapper row whose column 0 contains a DETAIL
                                ' document gives dsunauth_new that document's tables.
                                dsunauth_new = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0).Item(0))
                                If (dsunauth_new.Tables(0).Rows.Count > 0) Then
                                    ' This path passes "N" in the second-to-last argument, while
                                    ' the stored-row path below passes "Y". Those two flags are
                                    ' the only difference between the two calls.
                                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    Dim dsUnAuthStatus As New DataSet
                                    ' When the record-status lookup returns "1", its SendToEdit,
                                    ' LstModBy and LstModDt values are copied into
                                    ' evRecModifiedStatus, evModifiedBy and evModifiedDate. The
                                    ' same block is repeated in the U, V and H branches.
                                    StrDeleteValdtn = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, strSplRateID)
                                    If StrDeleteValdtn(0) = "1" Then
                                        dsUnAuthStatus = objthedll.FnXMLToDS(StrDeleteValdtn(1))
                                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsUnAuthStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModBy"))
                                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    ' Adds product and rate descriptions to the display data. If
                                    ' the staged data has no rows, this block is skipped and
                                    ' control falls through to the final Return.
                                    Call FnAssignDescrFlds(dsunauth_new, strprdid, strrateid)
                                    StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsunauth_new, StrErrMsg)
                                    Return StrUnaut
                                End If
                            Else
                                Dim arrsel() As String
                                ' No staged record exists, so the saved rate is read by product,
                                ' effective date and rate ID. A first element of "1" means a row
                                ' was found.
                                arrsel = objdal.Fngetdata(strunqid, strprdid, streffdate, strSplRateID)
                                If arrsel(0) = "1" Then
                                    dssel = objthedll.FnXMLToDS(arrsel(1))

                                    ' The table is renamed to match the table name FnSetToDB
                                    ' writes. The request's control tables are copied, not moved,
                                    ' because a DataTable can belong to only one DataSet at a
                                    ' time.
                                    dssel.Tables(0).TableName = "SAM_tPrdSPLRates"
                                    Dim tempdt, dtCntrl As New DataTable
                                    tempdt = dsobj.Tables("TBLCONTROLDEF").Copy
                                    dtCntrl = dsobj.Tables("TBLCONTROL").Copy
                                    dssel.Tables.Add(tempdt)
                                    dssel.Tables.Add(dtCntrl)
                                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                    Dim dsUnAuthStatus As New DataSet
                                    StrDeleteValdtn = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, strSplRateID)
                                    If StrDeleteValdtn(0) = "1" Then
                                        dsUnAuthStatus = objthedll.FnXMLToDS(StrDeleteValdtn(1))
                                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsUnAuthStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModBy"))
                                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    FnAssignDescrFlds(dssel, strprdid, strrateid)
                                    dssel.DataSetName = "DETAIL"
                                    StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                                    ' The integer -1 is stored as the string "-1" in the String
                                    ' array.
                                    StrUnaut(0) = -1
                                    Return StrUnaut
                                Else
                                    ' Nothing saved or staged matches the key. The request is
                                    ' echoed back with V017 and status "1".
                                    StrUnaut(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                    StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrUnaut
                                End If
                            End If
                        End If
                    Else
                        ' The validator's message text replaces the accumulated messages before
                        ' the request is echoed back.
                        StrErrMsg = StrUnaut(1)
                        StrUnaut(0) = "0"
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                ' New-entry mode. Here validation signals a pass with "-1", unlike the "1" used by
                ' the M branch. On a pass, description fields are added and the request data is
                ' returned.
                Case "N"
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrUnaut = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrUnaut(0) = "-1" Then
                        FnAssignDescrFlds(dsobj, strprdid, strrateid)
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrUnaut(0) = "-1"
                        Return StrUnaut
                    Else
                        StrErrMsg = StrUnaut(1)
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrUnaut
                    End If

                Case "U"
                    ' A request carrying HDU_PK_ID "-1" has no staged record to open, so V017 is
                    ' returned at once. The status is "0" and the request data is unchanged.
                    If strPKID = "-1" Then
                        StrUnaut(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrUnaut(1) = StrErrMsg
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrUnaut
                    End If
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim StrUnaut_Det() As String
                    ' Reads the staged record by primary key. dsobj is replaced by the stored
                    ' wrapper, and its first cell is unpacked into the record's own DataSet. The
                    ' result of FnGETUnAuth is not checked before use.
                    StrUnaut_Det = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrUnaut_Det(1))

                    Dim dsunauth_bank_modify As New DataSet
                    dsunauth_bank_modify = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    Dim dsUnAuthStatus As New DataSet

                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                    ' Key fields are taken from the staged record, not the request, so the status
                    ' lookup and later calls use the staged key.
                    streffdate = dsunauth_bank_modify.Tables(0).Rows(0).Item("EffDate")
                    strrateid = dsunauth_bank_modify.Tables(0).Rows(0).Item("SplRateID")
                    strprdid = dsunauth_bank_modify.Tables(0).Rows(0).Item("PrdId")

                    StrDeleteValdtn = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, strrateid)
                    If StrDeleteValdtn(0) = "1" Then
                        dsUnAuthStatus = objthedll.FnXMLToDS(StrDeleteValdtn(1))
                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsUnAuthStatus.Tables(0).Rows(0).Item("SendToEdit"))
                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModBy"))
                        Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    Dim UnAuthXML As String
                    UnAuthXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsunauth_bank_modify, StrErrMsg)
                    StrUnaut(0) = "-1"
                    StrUnaut(1) = UnAuthXML

                    Return StrUnaut
                ' View mode. Validation must return "1". Any other value returns the validator's
                ' message with status "1" and the request unchanged.
                Case "V"
                    Dim dsSplRate_Select As New DataSet
                    Dim dtControl As New DataTable

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrDeleteValdtn = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    If StrDeleteValdtn(0) <> "1" Then
                        StrErrMsg = StrDeleteValdtn(1)
                        StrDeleteValdtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrDeleteValdtn(0) = "1"
                        Return StrDeleteValdtn
                    End If

                    Dim arremp() As String
                    ' Here any result other than "-1" from Fngetdata counts as found, while the M
                    ' branch tests for "1". The lookup uses strrateid, which FnAssgnEvToStr reads
                    ' from the same column as strSplRateID.
                    arremp = objdal.Fngetdata(strunqid, strprdid, streffdate, strrateid)
                    If arremp(0) <> "-1" Then
                        dsSplRate_Select = objthedll.FnXMLToDS(arremp(1))
                        dsSplRate_Select.Tables(0).TableName = "SAM_tPrdSPLRates"
                        Dim tempdt As New DataTable
                        tempdt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dtControl = dsobj.Tables("TBLCONTROL").Copy
                        dsSplRate_Select.Tables.Add(tempdt)
                        dsSplRate_Select.Tables.Add(dtControl)
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        dsSplRate_Select.DataSetName = "DETAIL"
                        Dim dsUnAuthStatus As New DataSet
                        StrDeleteValdtn = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, strSplRateID)
                        If StrDeleteValdtn(0) = "1" Then
                            dsUnAuthStatus = objthedll.FnXMLToDS(StrDeleteValdtn(1))
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsUnAuthStatus.Tables(0).Rows(0).Item("SendToEdit"))
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModBy"))
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsSplRate_Select, StrErrMsg)
                        StrUnaut(0) = -1
                        Return StrUnaut

                    Else
                        ' The row could not be read, so the request is echoed with P019 and status
                        ' "1".
                        StrUnaut(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strlang, "MSG"), "")
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrUnaut
                    End If
                Case "H"
                    Dim dsSplRate_Select As New DataSet
                    Dim dtControl As New DataTable
                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    ' History is read by HDU_PK_ID. If FnFetchHis returns "-1", this branch has no
                    ' Else and control reaches the final Return with StrUnaut as allocated, so
                    ' both elements are Nothing.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim arrauth() As String

                    arrauth = objdal.FnFetchHis(strunqid, strPKID)

                    If arrauth(0) <> "-1" Then

                        dssel = objthedll.FnXMLToDS(arrauth(1))
                        ' Same shaping as the edit path: the table is renamed and copies of the
                        ' control tables are added under the DETAIL dataset name.
                        dssel.Tables(0).TableName = "SAM_tPrdSPLRates"
                        Dim dtCntrl As New DataTable
                        dtControl = dsobj.Tables("TBLCONTROLDEF").Copy
                        dtCntrl = dsobj.Tables("TBLCONTROL").Copy
                        dssel.Tables.Add(dtControl)
                        dssel.Tables.Add(dtCntrl)

                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        dssel.DataSetName = "DETAIL"
                        Dim dsUnAuthStatus As New DataSet
                        StrDeleteValdtn = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, strSplRateID)
                        If StrDeleteValdtn(0) = "1" Then
                            dsUnAuthStatus = objthedll.FnXMLToDS(StrDeleteValdtn(1))
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsUnAuthStatus.Tables(0).Rows(0).Item("SendToEdit"))
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModBy"))
                            Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsUnAuthStatus.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        StrUnaut(0) = -1
                        Return StrUnaut
                    End If

                Case "G"
                    Dim arrdraft() As String
                    Dim dsDraft_Log, dsDraft_Under As New DataSet
                    ' Draft mode. FnGetDraft returns a wrapper whose first cell holds the saved
                    ' screen XML, so the XML is parsed twice. Its result is not checked.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    arrdraft = objdraft.FnGetDraft(strunqid, strPKID)
                    dsDraft_Log = objthedll.FnXMLToDS(arrdraft(1))
                    dsDraft_Under = objthedll.FnXMLToDS(dsDraft_Log.Tables(0).Rows(0).Item(0))
                    ' The draft's own HDU_PK_ID is written back into the loaded data, so a later
                    ' GC or GF save carries the key that deletes or updates this draft.
                    dsDraft_Under.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrUnaut(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraft_Under, StrErrMsg)
                    StrUnaut(0) = -1
                    Return StrUnaut
            End Select
            Return StrUnaut
        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace. The Finally block
            ' still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ' <Summary>
    ' This function Is used For setting the records into the database
    ' </Summary>
    ' <Param name="XMLStr"> This parameter holds the input XML </Param>
    ' <Param name="AllowOverride"> This parameter holds the input AllowOverride </Param>
    ' <Returns> This function returns a string array </Returns> 
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ' Saves changes according to strmode. NC/GC: create, with GC also deleting the source
        ' draft. MC: modify. A: approve. NF/GF: insert or update a draft. R: reject. Most paths
        ' run in one transaction, with commit or rollback decided by the step results.
        Try
            Dim dsScrhead_Parent, dsModifyXML_Edit, dsAuthOrg, dsBackupOrg_Non_Prod, dsmodify_Org, dsAuthModify_Non_Prod As DataSet
            Dim strMskFldVal, strDateTime, strOldValsXML, strScrdispfld, StrChklimit As String
            Dim arrdupchk() As String
            Dim strXMLOrg, strModifiedBy, strModifiedDt As String
            Dim strReject, strauthallow, strSplRateID, strDBStatus, strDBModStatus As String
            Dim strnapprovedby, strnapproveddate, Prvage, strApsts As String
            Dim ValidInf, Dupchk, AllowOverrideInf, strQuery, strConnstring, strcolumnname, MultipleCurrInf, strNewCIFXML As String
            Dim strCustid, strAcctid, strnewpkid, strConnIniFilePath, stracNo, strsplinstrnos As String
            Dim arrauth(), arrapp(), arrunauth(), strSAccParAppArr(), strParArchsts() As String
            Dim UnAuth_Child_Records As Integer
            Dim strBankCode, strCntryCode As String
            Dim StrColNames, strMaxLnth, StrColTypes As String
            Dim dsProdTemp, dsDelStatus, Dsdefaults_brapp, DsCol, DSTimestampList, dsRecvd, ds_curcode As DataSet
            Dim strTablename As String

            dsAuthModify_Non_Prod = New DataSet
            ' StrChklimit stays "-1" only while every step returns "-1". Any other result sets it
            ' to "0", and the branch then rolls back instead of committing. StrRet(0) starts at
            ' "-1" and a branch sets it to "0" on rollback.
            StrChklimit = "-1"
            StrRet(0) = "-1"

            ' Fills dsobj, strscreenxml, strmode and the key fields that every branch below reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)


            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim dsmodify_Table, dsETDS_Table, dsAuth_Table, dsnew_Table As New DataSet

            strTablename = "SAM_tPrdSPLRates"
            Select Case strmode
                Case "NC", "GC"
                    strDBStatus = "N"
                    strDBModStatus = "Y"
                    ' Works on a fresh parse of the serialised request so that the column removals
                    ' and SRID assignment below do not change dsobj.
                    dsScrhead_Parent = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsScrhead_Parent, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    strSplRateID = dsScrhead_Parent.Tables(0).Rows(0).Item("SplRateID")
                    TxnFlag = True
                    ' Removes the description columns that FnAssignDescrFlds adds for display, so
                    ' they are not part of the saved XML. strdispfld was already read from
                    ' DSplRateID before this point.
                    dsScrhead_Parent.Tables(0).Columns.Remove("DSplRateID")
                    dsScrhead_Parent.Tables(0).Columns.Remove("DPrdID")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' SRID is taken from the sequence generator inside the open transaction,
                    ' before the XML is serialised, so the stored row and the staged XML carry the
                    ' same value.
                    dsScrhead_Parent.Tables(0).Rows(0).Item("SRID") = FnSetAutoNum(strunqid, "SRID", "")

                    strXMLOrg = objxmlmsg.FuncSetXMLString(colnEntVar, dsScrhead_Parent, StrErrMsg)
                    ' A first element of "0" from FnChkApprv takes the Else path, where the row is
                    ' written as approved by "AUTO". Any other value writes the row and then
                    ' stages an unauthorised record for approval.
                    arrauth = objuna.FnChkApprv(strunqid, strMnuID)
                    If arrauth(0) <> "0" Then
                        ' The insert result is the first step for StrChklimit: "-1" continues, and
                        ' anything else marks the transaction for rollback. Its message text
                        ' replaces StrErrMsg.
                        StrLclRet = objdal.FnInsPrdDetail(strunqid, strMnuID, strXMLOrg, StrdtTime, strUsrID, strDBStatus, strDBModStatus, "N", AllowOverride, strmode, strlang)
                        StrErrMsg = StrLclRet(1)
                        If StrLclRet(0) = "-1" Then
                            StrRet(0) = "-1"
                        Else
                            StrChklimit = "0"
                        End If
                        ' Reserialised after the SRID assignment and the column removals, so the
                        ' staged record matches the inserted row.
                        strscreenxml = objthedll.FnDSToXML(dsScrhead_Parent)
                        ' With a parent menu whose unauthorised record does not exist yet ("0"),
                        ' the parent record from _ParentXML is inserted first. The child record is
                        ' inserted only if that succeeds, and a failed parent insert marks
                        ' rollback. If the parent record already exists, only the child record is
                        ' inserted.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, _ParentXML)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        StrChklimit = "0"
                                    End If
                                Else
                                    StrChklimit = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    StrChklimit = "0"
                                End If
                            End If

                        Else
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                StrChklimit = "0"
                            End If

                        End If
                    Else
                        strDBStatus = "Y"
                        strDBModStatus = "N"
                        ' dsAuth_Table is the same DataSet object as dsScrhead_Parent, so the
                        ' audit columns added next are added to both.
                        dsAuth_Table = dsScrhead_Parent
                        ' FnAssignToDS adds each audit column if it is missing and sets it on
                        ' every row. The approver is the literal "AUTO" and the approval time is
                        ' the request timestamp.
                        FnAssignToDS(dsAuth_Table, "LSTMODBY", strUsrID)
                        FnAssignToDS(dsAuth_Table, "LSTMODDT", StrdtTime)
                        FnAssignToDS(dsAuth_Table, "LSTAPPRVDBY", "AUTO")
                        FnAssignToDS(dsAuth_Table, "LSTAPPRVDDT", StrdtTime)
                        strXMLOrg = objthedll.FnDSToXML(dsAuth_Table)
                        StrLclRet = objdal.FnInsPrdDetail(strunqid, strMnuID, strXMLOrg, StrdtTime, strUsrID, strDBStatus, strDBModStatus, "Y", AllowOverride, strmode, strlang)
                        ' A "-1" result appends P020. Any other result marks the transaction for
                        ' rollback.
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                        Else
                            StrChklimit = "0"
                        End If
                    End If

                    ' For GC, the draft under strPKID is deleted in the same transaction. A result
                    ' other than "-1" appends P027 and marks rollback.
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            StrChklimit = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                        End If
                    End If

                    ' Commits only when every step returned "-1". For example, a successful insert
                    ' followed by a failed unauthorised insert leaves StrChklimit "0", so the
                    ' insert is rolled back too.
                    If (StrChklimit = "-1") Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                    End If
                ' Modify mode. The direct path serialises dsobj, which still has the description
                ' columns. The staging paths use dsScrhead_Parent, the fresh parse of
                ' strscreenxml.
                Case "MC"
                    dsScrhead_Parent = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsScrhead_Parent, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    strSplRateID = dsScrhead_Parent.Tables(0).Rows(0).Item("SplRateID")
                    Dim dtctrltb As DataTable
                    arrauth = objuna.FnChkApprv(strunqid, strMnuID)
                    strXMLOrg = objthedll.FnDSToXML(dsobj)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' "0" from FnChkApprv means no approval is needed. The update is written with
                    ' "AUTO" approval audit columns.
                    If arrauth(0) = "0" Then

                        dsAuthModify_Non_Prod = objthedll.FnXMLToDS(strXMLOrg)
                        FnAssignToDS(dsAuthModify_Non_Prod, "LSTMODBY", strUsrID)
                        FnAssignToDS(dsAuthModify_Non_Prod, "LSTMODDT", StrdtTime)
                        FnAssignToDS(dsAuthModify_Non_Prod, "LSTAPPRVDBY", "AUTO")
                        FnAssignToDS(dsAuthModify_Non_Prod, "LSTAPPRVDDT", StrdtTime)
                        strxml = objthedll.FnDSToXML(dsAuthModify_Non_Prod)

                        StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, strxml, StrdtTime, strUsrID, AllowOverride, "N", "Y", strmode, strlang)
                        If StrLclRet(0) <> "-1" Then
                            StrChklimit = "0"
                        End If
                    Else
                        ' With approval required and no staged record yet ("0"), the saved row is
                        ' updated as modified and a new unauthorised record is staged, with the
                        ' same parent handling as the create path. If a staged record already
                        ' exists, it is overwritten with FnUpdateUnAuth.
                        arrunauth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If arrunauth(0) = "0" Then
                            strDBStatus = "N"
                            strDBModStatus = "Y"
                            strXMLOrg = objthedll.FnDSToXML(dsScrhead_Parent)
                            StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, strXMLOrg, StrdtTime, strUsrID, AllowOverride, strDBModStatus, "N", strmode, strlang)
                            If StrLclRet(0) <> "-1" Then
                                StrChklimit = "0"
                            End If
                            strscreenxml = objthedll.FnDSToXML(dsScrhead_Parent)
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            StrChklimit = "0"
                                        End If
                                    Else
                                        StrChklimit = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        StrChklimit = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    StrChklimit = "0"
                                End If
                            End If
                        Else

                            strscreenxml = objthedll.FnDSToXML(dsScrhead_Parent)
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrdtTime)
                            If StrLclRet(0) <> "-1" Then
                                StrChklimit = "0"
                            End If
                        End If
                    End If
                    ' This branch returns StrLclRet, not StrRet. After a commit its first element
                    ' is the last step's "-1". After a rollback it is forced to "0". P001 is
                    ' appended in both cases.
                    If StrChklimit = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                ' Approve mode. FnApprove returns a wrapper row: column 0 holds the staged screen
                ' XML, and the remaining columns hold values to write onto it.
                Case "A"
                    Dim dsAuthModify_Org, dsAuthModify_Non_Prod_New As New DataSet
                    strDBStatus = "N"
                    strDBModStatus = "Y"

                    objDATxn.FuncBeginTransaction(strunqid, 4096)

                    TxnFlag = True
                    arrapp = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, StrdtTime)

                    ' Status "1" means the staged record was released for approval. Other statuses
                    ' choose a message code without touching the rate row.
                    If arrapp(0) = "1" Then
                        dsAuthModify_Org = objthedll.FnXMLToDS(arrapp(1))
                        dsAuthModify_Non_Prod = objthedll.FnXMLToDS(dsAuthModify_Org.Tables(0).Rows(0).Item(0))
                        dsAuthModify_Non_Prod_New = dsAuthModify_Non_Prod.Copy

                        ' Copies wrapper columns from index 1 onward into every row of the copy.
                        ' For example, a wrapper with columns [xml, A, B] adds or sets columns A
                        ' and B on the staged data.
                        For i As Integer = 1 To dsAuthModify_Org.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsAuthModify_Non_Prod_New, dsAuthModify_Org.Tables(0).Columns(i).ToString(), dsAuthModify_Org.Tables(0).Rows(0).Item(i))
                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strXMLOrg = objthedll.FnDSToXML(dsAuthModify_Non_Prod_New)
                        ' The approved data updates the saved row. The staged record is deleted
                        ' only if that update returned "-1". The final result chooses P003 or
                        ' E014.
                        StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, strXMLOrg, StrdtTime, strUsrID, AllowOverride, strDBStatus, strDBModStatus, strmode, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If

                        If StrLclRet(0) = "-1" Then
                            strauthallow = "P003"
                        Else
                            strauthallow = "E014"
                        End If

                    ElseIf arrapp(0) = "2" Then
                        ' Status "2" sets the result to "-1", so this outcome is committed. It
                        ' reports P014.
                        strauthallow = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf arrapp(0) = "3" Then
                        strauthallow = "P007"
                    ElseIf arrapp(0) = "4" Then
                        strauthallow = "V040"
                    ElseIf arrapp(0) = "5" Then
                        strauthallow = "P008"
                    End If
                    ' Commit or rollback depends on StrLclRet(0) as left by the branch above. A
                    ' rollback also sets StrRet(0) to "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strauthallow, "PROCESS", objthedll.FNReadResource(strauthallow, strlang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsAuthModify_Non_Prod_New, StrErrMsg)
                ' Draft create. The whole StrRet array is replaced by the FnInsertDraft result.
                ' "-1" reports P005 and commits. Any other result reports P026 and rolls back. The
                ' response carries only messages, because dsDtlDraft is empty.
                Case "NF"
                    Dim dsDtlDraft As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrdtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDtlDraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDtlDraft, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "GF"
                    Dim dsDtlDraft As New DataSet
                    ' Draft update by the request's HDU_PK_ID. Results, messages and commit rules
                    ' match the NC-draft branch above.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, StrdtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDtlDraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDtlDraft, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                ' Reject mode. The staged record is rejected first. Only when that returns "-1" is
                ' the saved row updated with status "R" and edit-load 0.
                Case "R"
                    Dim Iseditload As Integer
                    strReject = "R"
                    Iseditload = 0

                    objDATxn.FuncBeginTransaction(strunqid, 4096)

                    TxnFlag = True

                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, strscreenxml, StrdtTime, strUsrID, AllowOverride, strReject, Iseditload, strmode, strlang)
                    End If

                    ' "-1" reports P004. Any other result reports E001, and the transaction below
                    ' is rolled back.
                    If StrLclRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    Else

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrLclRet(0) = "-1"
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If


            End Select
            ' Common tail for every mode except MC, which returns earlier. The response is rebuilt
            ' from dsobj and the accumulated messages. StrRet(0) keeps "-1" unless a branch set it
            ' to "0" or replaced the array.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch exp As Exception
            Throw
        Finally
            ' Rolls back only if a transaction is still marked open, for example after an
            ' exception between begin and commit. The connection is then closed on every path.
            If (TxnFlag) Then

                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ' <Summary>
    ' This function Is used for getting the rendered list Item value by execute the query corresponding to the purpose
    ' </Summary>
    ' <Param name="strPurpose"> This parameter holds the purpose id </Param>
    ' <Param name="strxml"> This parameter holds the input XML </Param>
    ' <Returns> This function returns a string XML </Returns> 
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Fills a list control. The event header is read from the request, and strunqid is built
        ' the same way FnAssgnEvToStr builds it, so objsys works under the same key. The list is
        ' returned as serialised DataSet XML.
        Dim dsTmp As New DataSet
        Dim strLstIDs, strLstDesc As Collection
        strLstIDs = New Collection
        strLstDesc = New Collection
        Try
            Dim dsLstVals As New DataSet
            objxmlmsg.FuncGetXMLString(strxml, dsTmp, dsLstVals, StrErrMsg)
            strScrID = dsTmp.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsTmp.Tables(0).Rows(0).Item("evUsrId")
            StrdtTime = dsTmp.Tables(0).Rows(0).Item("evDateTime")
            strunqid = strUsrID & strScrID & StrdtTime
            ' Both collections are passed in empty. Only the returned DataSet is used for the
            ' result.
            dsLstVals = objsys.FnRtnListItem(strunqid, strPurpose, strLstIDs, strLstDesc)
            Return objthedll.FnDSToXML(dsLstVals)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' <Summary>
    ' This function is used for executing UIEvents on Page Load
    ' </Summary>
    ' <Param name="xmlstr"> This parameter holds the input XML </Param>
    ' <Param name="ctrlname"> This parameter holds the control name </Param>
    ' <Param name="Eventname"> This parameter holds the event name </Param>
    ' <Returns> This function returns a object </Returns> 
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        ' Parses the request into the shared colnEntVar and the field ds. evTASKNAME is set from
        ' the first row's IsParent: "Y" gives "TopLevelDi" and any other value gives "TopLevelEn".
        ' Because the function declares no return type, the StrRet array is returned as Object.
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("IsParent") = "Y" Then
                Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TopLevelDi")
            Else
                Call objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' <Summary>
    ' This function used for Initializing the Default Values to the Screen
    ' </Summary>
    ' <Param name="strxml"> This parameter holds the input XML </Param>
    ' <Returns> This function returns a String array </Returns> 
    Public Function FnInitPage(ByVal strxml As String) As String()
        ' Prepares the screen's starting state. The local ds hides the field of the same name. The
        ' dataset name is set before parsing so the response is rooted at DETAIL.
        Try
            Dim ds As DataSet
            Dim rtarr(2) As String
            ds = New DataSet
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Copies the business date and operating branch from the event variables into the
            ' first TBLCONTROL row. The request must contain that table with at least one row.
            ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ds.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            rtarr(0) = "-1"
            rtarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return rtarr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes a rate record. Only mode "D" does any work. For any other mode the transaction stays
    ''' marked open, the Finally block rolls it back, and StrRet(0) is still "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String)
        Dim StrChklimit, strbranch As String

        Try
            Dim StrDeleteValdtn() As String

            StrRet(0) = "-1"
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, 4096)
            TxnFlag = True

            StrChklimit = "-1"

            strXML = objthedll.FnDSToXML(dsobj)
            Select Case (strmode)
                Case "D"
                    strXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Runs the first check on product, effective date and rate ID. "-1" deletes
                    ' the staged records for the key and then the rate row. Otherwise a second
                    ' check using only product and date decides whether the same deletion may
                    ' proceed, and V099 is reported if not.
                    StrChklimit = objdal.FnSplRateAppChk(strunqid, strprdid, streffdate, strrateid)
                    If StrChklimit = "-1" Then
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            ' A successful delete appends P002. A failure takes the call's message
                            ' and sets the status to "0", which causes the rollback below.
                            StrLclRet = objdal.FnDelPrdRateDetl(strunqid, strprdid, streffdate, strrateid)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnSplRateSeditChk(strunqid, strprdid, streffdate)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelPrdRateDetl(strunqid, strprdid, streffdate, strrateid)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strlang, "MSG"), "")
                        End If
                    End If
                    ' Commits only when the deletion chain ended in "-1". Otherwise it rolls back
                    ' and reports status "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If (TxnFlag) Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Gets the next value for a named sequence. GetNextValue returns XML with a Value column, and
    ''' SetNextValue writes that value back. When SetNextValue's Changed column is not "0", the
    ''' Value it returns replaces the one read. If the first lookup yields no table or row, the
    ''' function ends without a Return and gives Nothing.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim dsXml, dsTxn As New DataSet
        Dim strMax As String
        Try
            With objSeqGen
                dsXml = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose))
                If (dsXml.Tables.Count > 0) Then
                    If (dsXml.Tables(0).Rows.Count > 0) Then
                        strMax = CStr(dsXml.Tables(0).Rows(0).Item("Value"))
                        strMax = CStr(dsXml.Tables(0).Rows(0).Item("Value"))
                        dsTxn = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strMax, strPurpose, "", strBrID))
                        If (dsTxn.Tables(0).Rows(0).Item("Changed") <> "0") Then
                            strMax = CStr(dsTxn.Tables(0).Rows(0).Item("Value"))
                        End If
                        Return strMax
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    ' <Summary>
    ' This function is used for assigning value into variables from the input XML
    ' </Summary>
    ' <Param name="strXML"> This parameter holds the input XML </Param>
    ' <Param name="Coln"> This parameter holds the collection data</Param>
    ' <Param name="DS"> This parameter holds the data source objecct</Param>
    ' <Returns> This function returns a object </Returns> 
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' Parses the request twice. The first pass fills colnEntVar and DS using the screen
        ' schema. The second fills dscur with the event header and loads DS again. Then every
        ' shared field the public methods need is set from those two DataSets, so the request must
        ' contain the ev* header values, the key columns and TBLCONTROLDEF.
        Try
            Dim dscur As DataSet
            DS = New DataSet
            dscur = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dscur, DS, StrErrMsg)
            strScrID = dscur.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dscur.Tables(0).Rows(0).Item("evUsrId")
            strmode = dscur.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dscur.Tables(0).Rows(0).Item("evMnuId")
            stropbrid = dscur.Tables(0).Rows(0).Item("evBrId")
            strlang = dscur.Tables(0).Rows(0).Item("evUsrBrwLang")
            StrdtTime = dscur.Tables(0).Rows(0).Item("evDateTime")
            strTblName = DS.Tables(0).TableName
            ' Concatenated with no separator. For example, user "U1", screen "S2" and timestamp
            ' "T3" give "U1S2T3".
            strunqid = strUsrID & strScrID & StrdtTime
            strconn = objconfig.GetCnStr
            streffdate = DS.Tables(0).Rows(0).Item("EffDate")
            ' Builds the record key with "|" separators. For example, PrdId "P1", SplRateID "R1"
            ' and EffDate "E1" give "P1|R1|E1". strKyFlds receives the same value.
            strScrMVal = DS.Tables(0).Rows(0).Item("PrdId") + "|" + DS.Tables(0).Rows(0).Item("SplRateID") + "|" + DS.Tables(0).Rows(0).Item("EffDate")
            strrateid = DS.Tables(0).Rows(0).Item("SplRateID")
            strprdid = DS.Tables(0).Rows(0).Item("PrdId")
            strdispfld = DS.Tables(0).Rows(0).Item("DSplRateID")
            strKyFlds = strScrMVal
            ' Serialises the parsed data so the save and draft paths can reparse or store it
            ' without touching dsobj.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' <Param name="prdid"> This parameter holds the product id</Param>
    ' <Param name="splrate"> This parameter holds the rate id</Param>
    ' <Returns> This function returns a object </Returns> 
    Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String, ByVal splrate As String)
        ' Looks up display names for a product and rate. When FnGetDescFld returns "-1", table 0's
        ' Prddesc goes into DPrdID and table 1's SplRateName into DSplRateID, on every row of the
        ' first table of ds. Any other result leaves ds unchanged. Because a DataSet is passed by
        ' reference, the caller sees the new columns.
        Try
            Dim arr() As String
            Dim ds_ent As DataSet

            ds_ent = New DataSet
            arr = objdal.FnGetDescFld(strunqid, prdid, splrate)
            If arr(0) = "-1" Then
                ds_ent = objthedll.FnXMLToDS(arr(1))
                Call FnAssignToDS(ds, "DPrdID", ds_ent.Tables(0).Rows(0).Item("Prddesc"))
                Call FnAssignToDS(ds, "DSplRateID", ds_ent.Tables(1).Rows(0).Item("SplRateName"))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ' <Param name="ItmName"> This parameter holds the item name</Param>
    ' <Param name="ItmVal"> This parameter holds the item value</Param>
    ' <Returns> This function returns a object </Returns> 
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        ' Sets one named column on every row of the first table. The column is added as a String
        ' column if no column has exactly that name. With zero rows only the column is added. The
        ' value is converted to a string when passed in.
        Dim i As Integer
        Dim flgExists As Boolean = False
        Dim dtcol As DataColumn

        dtcol = New DataColumn
        Try
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If (DSet.Tables(0).Columns(i).ColumnName = ItmName) Then
                    flgExists = True
                    Exit For
                End If
            Next

            If (flgExists = False) Then

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If (ItmName <> "") Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Read by FuncGetXMLString and copied onto objbl and objdal. Set it before calling the Fn
    ''' methods that parse requests.
    ''' </summary>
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
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes the NC, GC and MC staging paths check for an unauthorised record
    ''' under this menu and insert one if none exists.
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
    ''' The XML stored as the parent's unauthorised record when that record is created during a
    ''' child save.
    ''' </summary>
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

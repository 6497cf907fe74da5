Imports System.IO
Imports System.Convert


Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW
Imports THEMEPROCBS
Imports DAL_DEPOSITS.DAL_FRWIntRateDetl
Imports BL_DEPOSITS.BL_FRWIntRateDetail
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace OM_DEPOSITS

Public Class OM_FRWprdIRDetl
    ''' <summary>
    ''' Every response XML embeds this field through FuncSetXMLString, and message codes are
    ''' appended to it with FuncAppendMessage. Nothing in the class resets it to the empty element.
    ''' Some branches replace it outright with a validator's or data layer's message text.
    ''' Otherwise, messages from earlier calls on the same instance carry into later responses.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

    ''' <summary>
    ''' strDtTime, streffdt, strconn and strunqid are filled by FnAssgnEvToStr. strunqid is the key
    ''' every objDATxn call uses to find its connection and transaction, so it must be set before
    ''' FuncCreateConnection runs.
    ''' </summary>
    Dim strDtTime, streffdt, strconn, strunqid As String

    ''' <summary>
    ''' Class-level result pair used by FnSetToDB, FnCallFrmUIEvent and FnDeleteFrmDB. FnFetchFrmDB
    ''' and FnInitPage declare their own local StrRet, which hides this field inside those methods.
    ''' </summary>
    Dim StrRet(2), strdraft As String

    ' Declare local variables

    Dim StrLclRet(2), struniqueid, strmode, strCrtdBy, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName, stropbrid, strdispfld, strMnuID, strLang As String
    ''' <summary>
    ''' Request state parsed by FnAssgnEvToStr. strprdid, strborrowid, strclaimno, strcyid,
    ''' strirtype and streffdt together form the six-part key passed to every objdal lookup, update
    ''' and delete call.
    ''' </summary>
    Dim strxml, strscreenxml, strprdid, strclaimno, strborrowid, strcyid, strlinkid As String
    Dim strsel() As String
    ''' <summary>
    ''' colnEntVar carries the event variables between objxmlmsg parse and serialize calls. It is
    ''' updated in place through FnChngEntColValues before responses are built.
    ''' </summary>
    Dim colnEntVar() As Collection, colparam, colln As Collection
    ''' <summary>
    ''' dsobj is replaced by a new DataSet on each FnAssgnEvToStr call. In mode U it is replaced
    ''' again by the pending-record wrapper.
    ''' </summary>
    Dim dsun, dsnew, dsobj, dsapp, dsdraft, ds, dsHis, dssel As New DataSet
    Dim strirtype As String
    ''' <summary>
    ''' Set True right after each FuncBeginTransaction and False after every explicit commit or
    ''' rollback. The Finally blocks roll back whenever it is still True, which covers exceptions
    ''' and early exits that leave a transaction open.
    ''' </summary>
    Private TxnFlag As Boolean

    ''' <summary>
    ''' Filled through the ScrXmlSchema and ScrXmlCaption properties. The values are passed to
    ''' FuncGetXMLString when parsing and copied into objbl before each FnRecValdtn call, so they
    ''' must be set before any public method is used.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' _ParentMnuId and _ParentXML are read only by FnSetToDB. When a parent menu id is set and
    ''' that parent has no pending entry, a pending entry for the parent is written first, using
    ''' _ParentXML.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' Taken from the header column IsRevActLvl in FnAssgnEvToStr and passed as the last argument
    ''' to every objdal.FnUpdate call.
    ''' </summary>
    Dim strRev As String

    ' TO CREATE DA AND BL OBJECTS     
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New THEMEPROCBS.BL_DEPOSITS.BL_FRWIntRateDetail
    Dim objdal As New THEMEPROCBS.DAL_DEPOSITS.DAL_FRWIntRateDetl
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator


#Region "Fetch From DB Relevent Methods"


    ' BEGIN OF STD FNFETCHFRMDB METHOD FOR Maker 

    ''' <summary>
    ''' FUNTION FNFETCHFRMDB USED TO FETCH DATA FROM DB.                                                 
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()

        Dim strRefID As String
        Dim dsunAuth As New DataSet
        Dim dtMain As New DataTable
        Dim dtBackup As New DataTable


        ' Every branch below depends on the fields FnAssgnEvToStr fills. The connection opened
        ' here is closed in the Finally block on all paths, including the early Returns.
        Try
            Dim StrRet(2) As String
            Dim ds1 As New DataSet
            Dim StrExeQry() As String
            Dim strUnAuth() As String
            Dim strdraft() As String

            ' This must run before FuncCreateConnection, because it produces both strunqid and
            ' strconn.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            strRefID = dsobj.Tables(strTblName).Rows(0)("RefID")


            ' strmode comes from evOprtnTag. A mode not listed here, or a branch that does not
            ' Return, falls through to the Return after End Select. For an unlisted mode that
            ' returns the local StrRet with both entries Nothing.
            Select Case strmode
                Case Is = "N"

                    ' Mode N validates the incoming record. On success ("-1") it looks up
                    ' description fields and echoes the screen back with "-1". On any other result
                    ' it returns "1" with the validator's message.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' The XML is rebuilt from dsobj so the validator sees the dataset after
                    ' FnAssgnEvToStr has overwritten OpBrid with the session branch.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then

                        ' FnGetDescFld runs on the connection already opened under strunqid, so
                        ' this call has to stay after FuncCreateConnection.
                        Call FnAssignDescrFlds(dsobj, strprdid)

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr

                    Else
                        StrRet(0) = "1"
                        ' This replaces the accumulated message rather than appending to it, so
                        ' only the validator's text reaches the screen.
                        StrErrMsg = StrLclRet(1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(1) = XMLStr

                    End If

                ' In mode M, validation must return "1" to proceed. The code then checks the
                ' pending queue. Result "6" adds P009. Any result other than "0" loads the pending
                ' screen XML. Result "0" loads the authorised rates from the database instead.
                Case Is = "M"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "1" Then

                        ' StrRet is overwritten by the pending-queue result. On the pending-record
                        ' path below, StrRet(0) keeps this code and is not forced to "-1".
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrRet(0) = "6" Then

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", "en-US", "MSG"), "")
                            ' This serializes the class field ds, not dsobj, together with the
                            ' appended P009 message.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        ElseIf Not StrRet(0) = "0" Then

                            ' The pending payload is nested. The first cell of the first row of
                            ' the wrapper dataset holds the stored screen XML, so it is parsed a
                            ' second time.
                            dsun = objthedll.FnXMLToDS(StrRet(1), "")

                            ds = objthedll.FnXMLToDS(CStr(dsun.Tables(0).Rows(0).Item(0)), "")

                            ' If the stored screen's first table is empty, control leaves the
                            ' Select and the method returns the FnFetchFrmUnAuth result as it
                            ' stands.
                            If ds.Tables(0).Rows.Count > 0 Then


                                Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                                Dim dschk As New DataSet
                                ' The record status is looked up by the six-part key. On "1",
                                ' SendToEdit, LstModBy and LstModDt are copied into the event
                                ' variables evRecModifiedStatus, evModifiedBy and evModifiedDate.
                                ' This same block repeats in modes U, V and H.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                                If StrLclRet(0) = "1" Then
                                    dschk = objthedll.FnXMLToDS(StrLclRet(1), "")

                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschk.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschk.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschk.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                ' OpBrid is overwritten so that the returned screen shows the
                                ' caller's branch rather than the one stored with the pending
                                ' record.
                                ds.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                                Return StrRet
                            End If

                        Else
                            ' No pending record exists, so the authorised header and detail rows
                            ' are read directly by the six-part key.
                            strsel = objdal.FnFetchIntDetl(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                            If strsel(0) = "1" Then

                                ' The tables are renamed by position. Table 0 must be the header
                                ' with one row, and table 1 must be the detail rows. Slab types
                                ' and IRID are copied into the screen header; unlike modes V and
                                ' H, IsRevActLvl is not copied. The header table is then dropped,
                                ' and the detail is renamed ITEMDET in a dataset named NewDataSet
                                ' before it is turned into attribute-form grid XML. Example: three
                                ' detail rows become three ITEMDET rows in GrdIRDET_GrdXml.
                                dsHis = objthedll.FnXMLToDS(strsel(1), "")

                                dsHis.Tables(0).TableName = "Ref_tFRWPrdIRHdr"
                                dsHis.Tables(1).TableName = "Ref_tFRWPrdIRDetl"
                                dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                                dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                                dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                                dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("Irid")
                                dsHis.Tables.Remove("Ref_tFRWPrdIRHdr")
                                dsHis.Tables("Ref_tFRWPrdIRDetl").TableName = "ITEMDET"
                                dsHis.DataSetName = "NewDataSet"
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                                Call FnAssignDescrFlds(dsobj, strprdid)

                                Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                Dim dschk As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                                If StrLclRet(0) = "1" Then
                                    dschk = objthedll.FnXMLToDS(StrLclRet(1), "")

                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschk.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschk.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschk.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                dsobj.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid

                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                ' The integer -1 is stored in a String array, so it becomes the
                                ' text "-1" that callers compare against.
                                StrRet(0) = -1
                                Return StrRet

                            Else
                                ' When FnFetchIntDetl does not return "1", the result is "1" with
                                ' the V017 message, and the screen is echoed back unchanged.
                                StrRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")

                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                Return StrRet
                            End If
                        End If


                    Else
                        ' Mode M validation returned something other than "1". The validator's
                        ' message replaces StrErrMsg, and "1" is returned.
                        StrRet(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet


                    End If

                Case Is = "U"
                    ' strPKID was set from HDU_PK_ID by FnAssgnEvToStr. The value "-1" makes the
                    ' method return "0" with V017 before any pending lookup runs.
                    If strPKID = "-1" Then

                        StrRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet

                    End If

                    ' Mode U loads a pending record by its primary key. dsobj becomes the wrapper,
                    ' and dschk becomes the screen stored inside the wrapper's first cell.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strUnAuth(1), "")
                    Dim dschk As New DataSet
                    dschk = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")


                    ' The key fields are reloaded from the pending record itself, so the status
                    ' lookup below uses the stored record's keys, not the request's. strTblName
                    ' still comes from the request's first table, so both datasets must name that
                    ' table the same way.
                    strprdid = dschk.Tables(strTblName).Rows(0)("RefID")
                    strborrowid = dschk.Tables(strTblName).Rows(0)("BorrwID")
                    strclaimno = dschk.Tables(strTblName).Rows(0)("ClaimNo")
                    strcyid = dschk.Tables(strTblName).Rows(0)("CyID")
                    strirtype = dschk.Tables(strTblName).Rows(0)("IRType")
                    streffdt = dschk.Tables("Ref_tFRWPrdIRHdr").Rows(0)("EffDate")

                    Dim dschk1 As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                    If StrLclRet(0) = "1" Then
                        dschk1 = objthedll.FnXMLToDS(StrLclRet(1), "")

                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschk1.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschk1.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschk1.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    ' The response is built from the pending screen dschk, with the session branch
                    ' stamped in, and always returns "-1".
                    dschk.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                    Dim strX As String
                    strX = objxmlmsg.FuncSetXMLString(colnEntVar, dschk, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strX
                    Return StrRet

                Case Is = "G"

                    Dim dsdraft1 As New DataSet
                    ' Mode G loads a draft. Its payload is nested like a pending record: the first
                    ' cell holds the screen XML.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strdraft = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft1 = objthedll.FnXMLToDS(strdraft(1), "")
                    dsdraft = objthedll.FnXMLToDS(dsdraft1.Tables(0).Rows(0).Item(0), "")

                    ' HDU_PK_ID is written back into the draft screen. Mode GF reads this value to
                    ' choose which draft FnUpdateDraft changes.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    dsdraft.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    ' There is no Return here. Control reaches the Return after End Select with
                    ' "-1".
                    StrRet(0) = -1

                Case Is = "V"
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Mode V needs validation result "1". Any other result is returned at once as
                    ' "1" with the validator's message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If Not StrLclRet(0) = "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "1"

                        Return StrLclRet
                    End If
                    ' This follows the same reshaping as mode M, but also copies IsRevActLvl.
                    ' IsRevActLvl is the value FnAssgnEvToStr later reads into strRev.
                    StrExeQry = objdal.FnFetchIntDetl(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                    If StrExeQry(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(StrExeQry(1), "")
                        dsHis.Tables(0).TableName = "Ref_tFRWPrdIRHdr"
                        dsHis.Tables(1).TableName = "Ref_tFRWPrdIRDetl"
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")
                        dsHis.Tables.Remove("Ref_tFRWPrdIRHdr")
                        dsHis.Tables("Ref_tFRWPrdIRDetl").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                        Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dschk As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                        If StrLclRet(0) = "1" Then
                            dschk = objthedll.FnXMLToDS(StrLclRet(1), "")

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschk.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschk.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschk.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid

                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"

                        Return StrRet

                    Else
                        ' The P019 text is read with "en-US" whatever strLang holds.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        StrRet(0) = "1"
                        StrRet(1) = XMLStr

                        Return StrRet


                    End If

                Case Is = "H" 'Case Applci by selecting Primary Key(different than GRID data)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' Mode H fetches by the link id in HDU_PK_ID, not by the six-part key. Here
                    ' success is "-1", unlike FnFetchIntDetl's "1". On any other result, control
                    ' falls through and returns a local StrRet whose entries were never assigned.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    StrExeQry = objdal.FnFetchIntDetl_H(strunqid, strlinkid)


                    If StrExeQry(0) = "-1" Then
                        dsHis = objthedll.FnXMLToDS(StrExeQry(1), "")
                        dsHis.Tables(0).TableName = "Ref_tFRWPrdIRHdr"
                        dsHis.Tables(1).TableName = "Ref_tFRWPrdIRDetl"
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")
                        dsHis.Tables.Remove("Ref_tFRWPrdIRHdr")
                        dsHis.Tables("Ref_tFRWPrdIRDetl").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                        Call objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dschk As New DataSet
                        ' The status lookup still uses the key fields parsed from the request, not
                        ' values from the record fetched by link id. OpBrid is not overwritten in
                        ' this mode.
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                        If StrLclRet(0) = "1" Then
                            dschk = objthedll.FnXMLToDS(StrLclRet(1), "")

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dschk.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dschk.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dschk.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet

                    End If

            End Select
            Return StrRet
        Catch Ex As Exception
            ' Throw with no argument rethrows and keeps the original stack trace. The Finally
            ' block still closes the connection.
            Throw
        Finally
            ' This runs on every exit path, so a connection is never left open for strunqid after
            ' a fetch.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ' END OF FNFETCHFRMDB FUNCTION
#End Region

#Region "Submit To DB Relevent Method"

    ' BEGIN OF STD FNSETTODB FUNCTION FOR MAKER   
    ''' <summary>
    ''' FUNCTION FNSETTODB USED TO INSERT/MODIFY FIELD VALUES TO DB 
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim strChkFlg, strAuthCode, strchkID As String
        Dim strPrimaryXML As String
        Dim dsobj1, ds2, dsepi, dsfreq, dsFqdet, dsIR, dscur As DataSet
        Dim dsauth, dsauth2, dsnew1 As DataSet
        Dim intcnt, intrcnt, intseqno As Integer
        Dim autoFlag As String
        Dim StrAry() As String
        Dim i As Integer
        Dim strApprv() As String
        Dim strFetchAry() As String
        Dim strPKIDAry(2) As String
        Dim strUnAuthAry() As String
        Dim strchkflg1 As String


        Try

            ' Every local dataset is created fresh on each call. Results from an earlier save on
            ' the same instance never leak into these locals.
            dsnew1 = New DataSet
            dsobj1 = New DataSet
            ds2 = New DataSet
            dsepi = New DataSet
            dsfreq = New DataSet
            dsFqdet = New DataSet
            dsIR = New DataSet
            dscur = New DataSet
            dsauth = New DataSet
            dsauth2 = New DataSet
            ' strChkFlg starts as "-1", meaning no step has failed yet. Any step that sets it to
            ' "0" makes the commit decision further down roll back instead.
            StrRet(0) = "-1"
            strChkFlg = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Mode groups are: NC, GC and MC save through validation and approval; NF and GF write
            ' drafts; A approves a pending entry; R rejects one. Any other mode does nothing and
            ' returns Nothing, and the Finally block only closes the connection.
            Select Case strmode
                Case "NC", "GC", "MC"
                    autoFlag = "N"
                    ' This snapshot is what FnRecValdtn sees further down. It is taken before IRID
                    ' generation and before the grid rows are stamped.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' From here on, any early exit or exception leaves TxnFlag True, so the
                    ' Finally block rolls back.
                    Call objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' The copy without TBLCONTROLDEF and TBLOMTASK is read only for its grid XML.
                    ' dsobj itself keeps every table.
                    dsobj1 = dsobj.Copy()
                    dsobj1.Tables.Remove("TBLCONTROLDEF")
                    dsobj1.Tables.Remove("TBLOMTASK")


                    ' A blank header IRID is replaced by a new id from the IRID sequence. An IRID
                    ' already present is kept.
                    If dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = "" Then
                        dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = FuncGenChrgID(strunqid, "IRID")
                    End If
                    strxml = dsobj1.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml")

                    dsnew = objthedll.FnXMLToDS(strxml, "")

                    ' Only rows marked NI get the header IRID. Example: with statuses NI, U, NI,
                    ' rows 0 and 2 take the header IRID and row 1 keeps its own.
                    For intseqno = 0 To dsnew.Tables(0).Rows.Count - 1
                        If dsnew.Tables(0).Rows(intseqno).Item("GrdRecStatus") = "NI" Then

                            dsnew.Tables(0).Rows(intseqno).Item("IRID") = dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID")


                        End If
                    Next

                    strxml = objthedll.FnDSToXML(dsnew)

                    ' The stamped grid goes into dsobj, not the copy, so both the saved XML and
                    ' dsIR below carry the IRIDs.
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = strxml

                    dsIR = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml"), "")

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' Validation result "-1" inserts the record. Result "1" either updates
                    ' directly or queues for approval. Any other result returns the validator's
                    ' message and leaves the open transaction for the Finally block to roll back.
                    If StrLclRet(0) = "-1" Then

                        ' FnChkApprv result "0" means the record is stamped as approved by AUTO.
                        ' Any other result leaves it unapproved with SendToEdit Y. This line
                        ' compares numerically with 0; the check further down compares with the
                        ' text "0".
                        strApprv = objuna.FnChkApprv(strunqid, strMnuID)
                        If Not strApprv(0) = 0 Then
                            ' FnAssignToDS writes the value on every row of dsobj's first table
                            ' only, and adds the column when it is missing.
                            Call FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            Call FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            Call FnAssignToDS(dsobj, "Approve", "N")
                            Call FnAssignToDS(dsobj, "Reject", "N")
                            Call FnAssignToDS(dsobj, "SendToEdit", "Y")
                        Else
                            Call FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            Call FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            Call FnAssignToDS(dsobj, "Approve", "Y")
                            Call FnAssignToDS(dsobj, "Reject", "N")
                            Call FnAssignToDS(dsobj, "SendToEdit", "N")
                            Call FnAssignToDS(dsobj, "LstApprvdBy", "AUTO")
                            Call FnAssignToDS(dsobj, "LstApprvdDt", strDtTime)

                        End If

                        strPrimaryXML = objthedll.FnDSToXML(dsobj)


                        If strApprv(0) = "0" Then

                            ' On the auto-approved path strchkflg1 is never set, so no
                            ' pending-queue entry is written further down.
                            autoFlag = "Y"

                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strPrimaryXML, autoFlag, strmode, strLang)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")

                        Else
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strPrimaryXML, autoFlag, strmode, strLang)
                            If StrLclRet(0) = "-1" Then

                                ' After a successful insert, the new row keys are fetched and
                                ' copied positionally. dsIR row i takes PK_ID from result row i.
                                ' The result must have at least as many rows as the grid, in the
                                ' same order, or the index fails. Example: grid rows 0 to 2 take
                                ' PK_IDs from result rows 0 to 2.
                                strPKIDAry = objdal.FngetPrdIRDetlPKID(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                                If strPKIDAry(0) = "1" Then

                                    dsepi = objthedll.FnXMLToDS(strPKIDAry(1), "")
                                    For intcnt = 0 To dsIR.Tables(0).Rows.Count - 1

                                        dsIR.Tables(0).Rows(intcnt).Item("PKID") = dsepi.Tables(0).Rows(intcnt).Item("PK_ID")

                                    Next
                                End If
                                strxml = objthedll.FnDSToXML(dsIR)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = strxml
                                ' A value of "-1" here asks the queue step below to create a new
                                ' pending entry.
                                strchkflg1 = "-1"

                            End If

                        End If

                        ' Any failed insert marks the whole save for rollback.
                        If Not StrLclRet(0) = "-1" Then

                            strChkFlg = "0"

                        End If

                    ElseIf StrLclRet(0) = "1" Then
                        ' Validation returned "1". With auto approval, the record is updated at
                        ' once with mode "A" and flag "Y". Otherwise it is inserted with autoFlag
                        ' "N". A new pending entry is created when none exists ("0"); an existing
                        ' one is updated otherwise.
                        strApprv = objuna.FnChkApprv(strunqid, strMnuID)
                        If strApprv(0) = "0" Then


                            Call FnAssignToDS(dsobj, "LstModBy", strUsrID)
                            Call FnAssignToDS(dsobj, "LstModDt", strDtTime)

                            strxml = objthedll.FnDSToXML(dsobj)

                            StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, "A", "Y", strLang, strRev)

                            If Not StrLclRet(0) = "-1" Then

                                strChkFlg = "0"

                            End If

                        Else
                            strFetchAry = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            Call FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            Call FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            Call FnAssignToDS(dsobj, "Approve", "N")
                            Call FnAssignToDS(dsobj, "Reject", "N")
                            Call FnAssignToDS(dsobj, "SendToEdit", "Y")
                            strxml = objthedll.FnDSToXML(dsobj)

                            If strFetchAry(0) = "0" Then
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, autoFlag, strmode, strLang)
                                If Not StrLclRet(0) = "-1" Then

                                    strChkFlg = "0"

                                End If

                                ' strchkflg1 is set to "-1" whatever the insert returned. A failed
                                ' insert has already set strChkFlg to "0", so the queue write is
                                ' rolled back together with the rest.
                                strchkflg1 = "-1"

                                If Not StrLclRet(0) = "-1" Then

                                    strChkFlg = "0"

                                End If
                            Else

                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, autoFlag, strmode, strLang)
                                If Not StrLclRet(0) = "-1" Then

                                    strChkFlg = "0"

                                Else
                                    ' This is set only when the insert succeeded, so
                                    ' FnUpdateUnAuth runs only when the record write worked.
                                    strchkflg1 = "1"
                                End If
                            End If
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Exit Function skips the commit logic. The Finally block sees TxnFlag
                        ' True, rolls back and closes the connection.
                        FnSetToDB = StrLclRet
                        Exit Function

                    End If
                    ' The success message is appended before the remaining steps run. It stays in
                    ' the response even when a later step causes a rollback.
                    If strmode = "NC" Or strmode = "GC" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", "en-US", "MSG"), "")


                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                    End If

                    If Not StrLclRet(0) = "-1" Then
                        strChkFlg = "0"
                    End If

                    ' Every grid row is restamped "U" before the screen is stored. A later save of
                    ' this stored screen therefore finds no NI rows, and its IRIDs are left
                    ' untouched.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml")

                    dsnew1 = objthedll.FnXMLToDS(strxml, "")

                    For intrcnt = 0 To dsnew1.Tables(0).Rows.Count - 1

                        dsnew1.Tables(0).Rows(intrcnt).Item("GrdRecStatus") = "U"

                    Next

                    strxml = objthedll.FnDSToXML(dsnew1)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = strxml

                    ' This serialized screen, including the restamped grid, is the payload written
                    ' to the pending queue.
                    strPrimaryXML = objthedll.FnDSToXML(dsobj)


                    If strchkflg1 = "-1" Then
                        ' When a parent menu is set and has no pending entry, the parent's XML is
                        ' queued first. This screen is queued only if that succeeded. When the
                        ' parent already has an entry, only this screen is queued.
                        If Not _ParentMnuId = "" Then
                            StrAry = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)

                            If StrAry(0) = "0" Then
                                StrAry = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)


                                If StrAry(0) = "-1" Then
                                    StrAry = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strPrimaryXML)

                                    If Not StrAry(0) = "-1" Then
                                        strChkFlg = "0"

                                    End If
                                Else
                                    strChkFlg = "0"
                                End If
                            Else
                                StrAry = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strPrimaryXML)

                                If Not StrAry(0) = "-1" Then
                                    strChkFlg = "0"

                                End If
                            End If
                        Else
                            StrAry = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strPrimaryXML)

                            If Not StrAry(0) = "-1" Then
                                strChkFlg = "0"

                            End If
                        End If
                    ElseIf strchkflg1 = "1" Then
                        StrAry = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strPrimaryXML, strUsrID, strDtTime)

                        If Not StrAry(0) = "-1" Then
                            strChkFlg = "0"

                        End If
                    End If

                    ' After a draft is promoted, its row is deleted by the draft key held in
                    ' strPKID. A failed delete adds P027 and rolls back the whole save.
                    If strmode = "GC" Then

                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If Not StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            strChkFlg = "0"
                        End If

                    End If

                    ' Commit happens only when no step set strChkFlg to "0". Clearing TxnFlag on
                    ' both branches stops the Finally block from rolling back a second time.
                    If strChkFlg = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrRet

                ' The NF draft path skips validation. It stores strscreenxml, the full request
                ' dataset serialized by FnAssgnEvToStr, under the six-part key value strScrMVal.
                Case "NF"
                    ' When new draft button is clicked
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    FnSetToDB = StrRet
                ' The response for GF is built from the empty dataset dsec1, so it carries the
                ' messages but no screen data.
                Case "GF"
                    Dim dsec1 As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True
                    ' HDU_PK_ID selects the draft row whose stored screen and display field are
                    ' replaced.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                    If StrRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsec1, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsec1, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    FnSetToDB = StrRet

                Case "A"
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' FnApprove result "1" returns the pending payload. Results 2 to 5 map to the
                    ' message codes P014, P007, V040 and P008.
                    strUnAuthAry = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    strAuthCode = "Y"

                    If strUnAuthAry(0) = "1" Then

                        dsauth = objthedll.FnXMLToDS(strUnAuthAry(1), "")
                        dsauth2 = objthedll.FnXMLToDS(dsauth.Tables(0).Rows(0).Item(0), "")


                        ' The wrapper's first column holds the screen XML and is skipped. Every
                        ' later column is copied onto all rows of the screen's first table.
                        ' Example: with a three-column wrapper, columns 1 and 2 are copied and
                        ' column 0 is not.
                        dsobj1 = dsauth2.Copy()
                        For i = 1 To dsauth.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(dsobj1, dsauth.Tables(0).Columns(i).ToString, dsauth.Tables(0).Rows(0).Item(i))
                        Next

                        strxml = objthedll.FnDSToXML(dsobj1)

                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strAuthCode, strLang, strRev) 'And insert takes place here
                        ' The pending entry is deleted only after the update succeeds. Both steps
                        ' share one transaction, so a failed delete also undoes the update.
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        End If
                        If StrLclRet(0) = "-1" Then
                            strchkID = "P003"
                        Else
                            strchkID = "E014"
                        End If
                    ElseIf strUnAuthAry(0) = "2" Then
                        strchkID = "P014"
                        ' Result "2" still counts as success, so the transaction commits with
                        ' message P014.
                        StrLclRet(0) = "-1"
                    ElseIf strUnAuthAry(0) = "3" Then
                        strchkID = "P007"
                    ElseIf strUnAuthAry(0) = "4" Then
                        strchkID = "V040"
                    ElseIf strUnAuthAry(0) = "5" Then
                        strchkID = "P008"

                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    ' The message text is always read in "en-US", and the code comes from
                    ' whichever FnApprove branch ran.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strchkID, "PROCESS", objthedll.FNReadResource(strchkID, "en-US", "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    FnSetToDB = StrLclRet

                Case "R"
                    autoFlag = "N"


                    ' The tables are removed from dsobj itself, not from a copy. Both the update
                    ' payload and the returned screen lack TBLCONTROLDEF and TBLOMTASK.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    dsobj.Tables.Remove("TBLOMTASK")
                    strxml = objthedll.FnDSToXML(dsobj)
                    objDATxn.FuncBeginTransaction(strunqid, 4096)
                    TxnFlag = True

                    ' The pending entry is rejected first. The main record is updated with mode
                    ' "R" and autoFlag "N" only when the reject succeeds.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, autoFlag, strLang, strRev)

                    End If

                    If StrLclRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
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
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    FnSetToDB = StrLclRet

            End Select

        Catch Ex As Exception
            Throw
        Finally
            ' Every normal path has already cleared TxnFlag. This rollback runs only after an
            ' exception or the early Exit Function on failed validation.
            If TxnFlag Then
                Call objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


    ' END OF FNSETTODB FUNCTION

#End Region

#Region "Fn Call From UI Event Related Methods"


    ' BEGIN OF STD FNCALLFRMUIEVENT 
#Region "FnSetDefaults"
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal CtrlSpecvalue As String = "")


        Try

            ' retrieve xml params
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' The task table is emptied so FnTask rebuilds the control list from scratch.
            ' FnTaskGroup appends after the last row, so without this the rows from earlier events
            ' would pile up.
            ds.Tables("TBLOMTASK").Rows.Clear()


            ' The DataSet is a reference type, so the task rows FnTask adds land in ds and are
            ' serialized on the next line.
            Call FnTask(ds)


            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


            Return StrRet

        Catch ex As Exception
            Throw

        End Try

    End Function

#End Region

    ' END OF FNCALLFRMUIEVENT FUNCTION


#Region "Mapping fn Relevent Function"

    ' BEGIN OF FNTASKGROUP FUNCTION FOR BKEND VALIDTN   

    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As _
                                Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try

            Dim intSeqNo As Integer

            ' intSeqNo starts at the index of the last task row. When IsNewDataRow is False, the
            ' last existing row is overwritten, so at least one row must exist.
            intSeqNo = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            ' A new row is appended only when the incremented index is past the end. Example: with
            ' 2 rows, intSeqNo goes from 1 to 2, Count 2 is not above 2, so row 2 is added and
            ' filled. With 0 rows, index 0 is added.
            If IsNewDataRow Then
                intSeqNo += 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= intSeqNo Then

                    Dim drNewRow As DataRow
                    drNewRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNewRow)

                End If

            End If

            dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("CTLID") = CtlID


            ' An omitted Char argument is Nothing, which for Char is Chr(0). Each flag then writes
            ' an empty string instead of a value. FnTask passes "y" or "n", which are converted to
            ' Char.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("CLEARCTL") = ""
            End If

            ' A String compared with Nothing in Visual Basic treats Nothing as empty. Both an
            ' omitted focus control and an empty string therefore write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSeqNo).Item("FOCUSTOCTRL") = ""
            End If


        Catch Ex As Exception
            Throw

        End Try


    End Function


    ' END OF FNTASKGROUP FUNCTION

#End Region

    ' BEGIN OF STD FNINITPAGE FUNCTION

    Public Function FnInitPage(ByVal strxml As String, ByVal blnallowoverride As Boolean) As String()
        Try

            ' The request is parsed three times. Once with the schema into ds1, which becomes the
            ' response. Once to extract the session dataset into dssess. And once more by
            ' FnAssgnEvToStr, which sets the class fields.
            Dim ds1, dssess As New DataSet


            Dim StrRet(2) As String
            Dim strPKID1 As String

            ' The response dataset is named DETAIL before parsing.
            ds1.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds1, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strxml, dssess, ds1, StrErrMsg)

            FnAssgnEvToStr(strxml, colnEntVar, dsobj)
            strPKID1 = dsobj.Tables(strTblName).Rows(0)("RefID")

            ' The currency on a new screen defaults to INR, and the operating branch is filled
            ' from the session's evBrId.
            ds1.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("CyID") = "INR"
            ds1.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = dssess.Tables(0).Rows(0).Item("evBrId")


            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds1, StrErrMsg)

            Return StrRet
        Catch Ex As Exception
            Throw
        End Try
    End Function

    ' END OF STD FNINITPAGE FUNCTION

    Public Function FnTask(ByVal ds As DataSet) As DataSet

        Try

            ' Each slab text box and its TTF counterpart is enabled only when the header holds
            ' that slab type. All six controls stay visible, not read-only, not hidden and not
            ' cleared. Example: with only DurSlabType filled, TXTDurSlab and TTFTXTDurSlab get
            ' ENABLE y and the other four get n. The DataSet is passed ByVal but is a reference,
            ' so the six appended rows reach the caller.
            If ds.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") <> "" Then
                Call FnTaskGroup(ds, "TXTDurSlab", "y", "y", "n", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTFTXTDurSlab", "y", "y", "n", "n", "n", Nothing, True)
            Else
                Call FnTaskGroup(ds, "TXTDurSlab", "n", "y", "n", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTFTXTDurSlab", "n", "y", "n", "n", "n", Nothing, True)
            End If
            If ds.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") <> "" Then
                Call FnTaskGroup(ds, "TXTAmtSlab", "y", "y", "n", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTFTXTAmtSlab", "y", "y", "n", "n", "n", Nothing, True)
            Else
                Call FnTaskGroup(ds, "TXTAmtSlab", "n", "y", "n", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTFTXTAmtSlab", "n", "y", "n", "n", "n", Nothing, True)
            End If
            If ds.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") <> "" Then
                Call FnTaskGroup(ds, "TXTPerSlab", "y", "y", "n", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTFTXTPerSlab", "y", "y", "n", "n", "n", Nothing, True)
            Else
                Call FnTaskGroup(ds, "TXTPerSlab", "n", "y", "n", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTFTXTPerSlab", "n", "y", "n", "n", "n", Nothing, True)
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' The strunqid parameter hides the class field of the same name, so the caller's key selects
    ''' the connection used by the sequence generator.
    ''' </summary>
    Public Function FuncGenChrgID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Dim strchrgid As String
        Dim dsSeq, dsChrgID As DataSet

        Try
            dsSeq = New DataSet
            dsChrgID = New DataSet

            With objSeqGen
                ' The id is made in two steps. GetNextValue returns ClientVal, and passing that to
                ' SetNextValue returns the Value column used as the id.
                dsSeq = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        Dim strSeq As String = dsSeq.Tables(0).Rows(0).Item("ClientVal")
                        dsChrgID = objthedll.FnXMLToDS(.SetNextValue(strunqid, strSeq, strPurpose, "", ""), "")
                        strchrgid = dsChrgID.Tables(0).Rows(0).Item("Value")
                        ' Exit Try leaves straight to the Return. If the sequence result has no
                        ' table or no rows, strchrgid is never assigned and Nothing is returned.
                        Exit Try
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally


        End Try
        Return strchrgid

    End Function

#End Region

#Region "Delete From DB Related Methods"

    ' BEGIN OF STD  FNDELETEFRMDB FUNCTION
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean)

        Try

            ' StrRet(0) stays "-1" unless the rollback branch below sets "0".
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The transaction begins before the mode is checked. For any mode other than D it is
            ' never committed, and the Finally block rolls it back because TxnFlag is still True.
            objDATxn.FuncBeginTransaction(strunqid, 4096)
            TxnFlag = True
            strxml = objthedll.FnDSToXML(dsobj)

            Select Case strmode
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption


                    ' Only the first slot is assigned from the check result. When it returns "-1",
                    ' pending entries are removed first and the rate record is deleted after.
                    StrLclRet(0) = objdal.FnPrdIRDetAppChk(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt, strLang)


                            If StrLclRet(0) = "-1" Then

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else

                                ' On a failed delete, the data layer's message replaces StrErrMsg
                                ' and the result is forced to "0" so the transaction rolls back.
                                StrErrMsg = StrLclRet(1)

                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' When the first check does not pass, the second check decides. If it
                        ' passes, the same delete sequence runs. Otherwise V099 is added, and the
                        ' check's own result, which is not "-1", causes the rollback.
                        StrLclRet(0) = objdal.FnPrdIRseditChk(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt, strLang)


                                If StrLclRet(0) = "-1" Then


                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                Else

                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If

                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"), "")

                        End If

                    End If

                    ' A failure inside FnDelUnAuthRecs also reaches the rollback here. That case
                    ' appends no message of its own.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If

            End Select

            ' The response is always built from dsobj with the accumulated messages, whatever the
            ' commit outcome.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)

            Return StrRet
        Catch Ex As Exception
            Throw
        Finally
            If TxnFlag Then
                Call objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

#End Region


#Region "Rtn List Related Method"

    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            Dim dsrslt As New DataSet
            Dim colsrchcrit, colsrchresult As New Collection
            Dim val() As Object
            Dim ds1 As New DataSet

            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, ds1, StrErrMsg, _ScrXmlSchema)

            ' The key is built from user, screen and time. FnAssgnEvToStr uses user, menu and time
            ' instead, so the two produce different strunqid values for the same request.
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strunqid = strUsrID & strScrID & strDtTime

            dsobj = New DataSet
            Dim dsxml1 As New DataSet

            Dim dslstitems As New DataSet
            Dim dtlstitms As New DataTable

            objsys.FuncInitComp()

            ' The three slab purposes are answered from the SlabDet XML carried on the screen
            ' without using the database. Any other purpose goes to the shared list lookup.
            If purpose = "Amount" Or purpose = "Duration" Or purpose = "Percentage" Then
                ' A missing or empty SlabDet returns the XML of the new, empty dsobj.
                If IsDBNull(ds1.Tables("TBLCONTROL").Rows(0).Item("SlabDet")) OrElse ds1.Tables("TBLCONTROL").Rows(0).Item("SlabDet") = "" Then
                    Return objthedll.FnDSToXML(dsobj)
                Else
                    strxml = ds1.Tables("TBLCONTROL").Rows(0).Item("SlabDet")
                    dsxml1 = objthedll.FnXMLToDS(strxml, "")
                End If

                Dim dr1 As DataRow
                Dim rowcount As Integer


                dr1 = dtlstitms.NewRow

                Dim xsdString As String
                Dim xsdRead As Object
                Dim objParam() As Object
                ' The schema of the parsed SlabDet is copied into dslstitems by writing it as XSD
                ' text and reading it back. The rows loaded below then fit that schema's first
                ' table.
                xsdString = dsxml1.GetXmlSchema.ToString()
                xsdRead = New System.IO.StringReader(xsdString)
                dslstitems.ReadXmlSchema(xsdRead)


                ' The filter compares SlabType with the purpose, which in this branch can only be
                ' Amount, Duration or Percentage. Example: rows typed Amount, Duration and Amount
                ' with purpose Amount give two list rows.
                objParam = dsxml1.Tables(0).Select("SlabType='" & purpose & "'")

                For rowcount = 0 To objParam.Length - 1


                    val = objParam(rowcount).ItemArray
                    ' LoadDataRow with False does not accept changes, so the loaded rows keep
                    ' Added state when they are serialized.
                    dslstitems.Tables(0).LoadDataRow(val, False)
                Next

                Return objthedll.FnDSToXML(dslstitems)

            Else
                ' Other purposes are passed with empty search collections to the shared list
                ' routine, after FuncInitComp has been called on objsys.
                dsobj = objsys.FnRtnListItem(strunqid, purpose, colsrchcrit, colsrchresult)
                Return objthedll.FnDSToXML(dsobj)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Assign Dataset Related Methods"

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim blnItmExists As Boolean = False
        Dim dcolm As DataColumn = New DataColumn()
        Dim i As Integer

        Try
            ' Only the first table is searched. The column is matched by exact name, and a missing
            ' one is added as a String column.
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnItmExists = True
                    Exit For
                End If
            Next

            If Not blnItmExists Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            ' The same value goes on every row. With no rows, only the column is added. An empty
            ' name skips the write, and ItmVal must not be Nothing when rows exist, since ToString
            ' is called on it.
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmName = "" Then
                    DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)


        Try

            ' The column is added only when RowID is 0. Callers must therefore start at row 0 for
            ' each new column. That row index must already exist, and a second call with 0 for the
            ' same name fails because the column already exists.
            If RowID = 0 Then

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If


            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString

        Catch ex As Exception

            Throw
        End Try
    End Function

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Try


            ' DS is ByRef, so the caller's variable, normally dsobj, is replaced by this new
            ' dataset. Earlier contents are dropped.
            DS = New DataSet
            Dim dsevnt As New DataSet

            ' The first parse fills colnEntVar and DS through the schema. The second pulls out the
            ' event dataset, whose first row supplies the session fields read below.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsevnt, DS, StrErrMsg)

            strScrID = dsevnt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsevnt.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsevnt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsevnt.Tables(0).Rows(0).Item("evMnuId")
            stropbrid = dsevnt.Tables(0).Rows(0).Item("evBrId")
            strDtTime = dsevnt.Tables(0).Rows(0).Item("evDateTime")
            ' The first table's name becomes strTblName. That table must carry RefID, BorrwID,
            ' ClaimNo, CyID, IRType and EffDate, because the key fields are read from it.
            strTblName = DS.Tables(0).TableName

            ' The connection key joins user, menu and time with no separator. Example: U1, M5 and
            ' T9 give "U1M5T9".
            strunqid = strUsrID & strMnuID & strDtTime
            ' The session branch overwrites whatever OpBrid the screen sent, before strscreenxml
            ' is captured.
            DS.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid

            strconn = objconfig.GetCnStr


            strprdid = DS.Tables(strTblName).Rows(0)("RefID")
            strborrowid = DS.Tables(strTblName).Rows(0)("BorrwID")
            strclaimno = DS.Tables(strTblName).Rows(0)("ClaimNo")
            strcyid = DS.Tables(strTblName).Rows(0)("CyID")
            strLang = dsevnt.Tables(0).Rows(0).Item("evUsrBrwLang")

            strirtype = DS.Tables(strTblName).Rows(0)("IRType")
            streffdt = DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("EffDate")
            strKyFlds = DS.Tables(0).Columns("RefID").ColumnName
            strdispfld = DS.Tables(strTblName).Rows(0)("EffDate")
            ' The six header key fields are joined with "|". Example: "P1|B1|C1|INR|T1|E1". This
            ' value identifies pending and draft entries in the objuna and objdraft calls.
            strScrMVal = DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("RefID") + "|" + DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("BorrwID") + "|" + DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("ClaimNo") + "|" + DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("CyID") + "|" + DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("IRType") + "|" + DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("EffDate")
            ' This snapshot of the full request, all tables included, is what NF stores as a draft
            ' and GF writes over an existing one.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' A missing IsRevActLvl column makes this throw, so every request header must carry
            ' it.
            strRev = DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("IsRevActLvl")

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String)
        Try

            Dim ds1 As New DataSet


            Dim strDesc() As String


            ' The lookup runs on the connection already open under strunqid, so this must be
            ' called after FuncCreateConnection. Success here is "-1".
            strDesc = objdal.FnGetDescFld(strunqid, prdid)


            If strDesc(0) = "-1" Then

                ds1 = objthedll.FnXMLToDS(strDesc(1), "")

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Property Methods"
    ''' <summary>
    ''' This is copied into objbl before each validation and passed to FuncGetXMLString on every
    ''' parse, so it must be set before any public method is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String

        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set

    End Property

    Public Property ScrXmlCaption() As String

        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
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
    ''' When this is non-empty, FnSetToDB queues the parent screen's XML before this screen's own
    ''' pending entry.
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
    ''' This is the payload stored for the parent menu's pending entry when that entry does not yet
    ''' exist.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

End Class

End Namespace

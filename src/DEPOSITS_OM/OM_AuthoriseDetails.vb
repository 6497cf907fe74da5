' Screen-level business layer for the authorisers linked to a deposit account, identified by
' branch, product and account. Each public entry point unpacks the request XML into the shared ds
' dataset and colnEntVar environment collection, and builds the struniqueid connection key. It
' opens a connection through objtxn, calls the validation, data, pending-approval, draft and
' address objects, and returns a status code plus reply XML. Authoriser grid rows travel as XML in
' TBLCONTROL.GrdAuthDet_GrdXml, each carrying nested address XML in AuthAddress, which is removed
' before authoriser writes and saved separately. Most working state lives in instance fields that
' each entry point overwrites.
Imports TTDataAccess.FRW
Imports System.xml
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Namespace DEPOSITS_OM
Public Class OM_AuthoriseDetails
    ''' <summary>
    ''' Authoriser data access: inserts and updates authoriser rows from the grid, selects them for
    ''' display, deletes them, and generates new AuthID values.
    ''' </summary>
    Dim objdal As THEMEPROCBS.DEPOSITS_DAL.DAL_AuthoriseDetails
    ''' <summary>
    ''' Converts between request XML and the dataset plus environment collection, wraps replies, and
    ''' appends coded messages to strerrmsg.
    ''' </summary>
    Dim objxml As THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Pending-approval store keyed by menu, screen key and operating branch. It is used for the
    ''' approval check and to fetch, insert, update, approve, reject and delete pending screen
    ''' copies.
    ''' </summary>
    Dim objuna As THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objbl As THEMEPROCBS.DEPOSITS_BL.BL_Authorisedetails

    Private strprdid, strerrmsg As String
    ''' <summary>
    ''' Connection and transaction helper; every call passes struniqueid, so the open connection and
    ''' its transaction are identified by that key string.
    ''' </summary>
    Dim objtxn As TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Used throughout for dataset/XML conversion, attribute-format serialisation and reading
    ''' message text from resources.
    ''' </summary>
    Dim objtll As THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Address store: authoriser addresses are fetched and written here under purpose AUTH and the
    ''' authoriser's AuthID, separately from the authoriser rows.
    ''' </summary>
    Dim objadd As THEMEPROCBS.DAL_Address
    ''' <summary>
    ''' Set through ScrXmlSchema before any entry point runs; it is handed to the request parser and
    ''' to the validation and data objects.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim HDNAdds As String
    Dim strscreenxml As String
    Dim strconn As String
    Dim strunqid As String
    Public Sub New()
        objdal = New THEMEPROCBS.DEPOSITS_DAL.DAL_AuthoriseDetails
        objxml = New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        objsys = New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        objTHEMEPROCBSGEN = New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        objtheysdll = New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        objdraft = New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        objuna = New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        objbl = New THEMEPROCBS.DEPOSITS_BL.BL_Authorisedetails
        objtxn = New TTDataAccess.FRW.TTDataAccess.DAComCon
        objtll = New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        objconfig = New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        objadd = New THEMEPROCBS.DAL_Address
    End Sub
    Dim strDraft As String
    Dim strStatus As String
    ''' <summary>
    ''' Three-element arrays (indexes 0 to 2). Element 0 holds the status code and element 1 the
    ''' message or reply XML. A status of "-1" is what the methods here treat as success and commit
    ''' on.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2), strchanges As String
    Dim strcashname As String
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy, strCrtdDt, strScrChangXML, strScrMnVal As String
    Dim strLang As String
    Dim strscreen As String
    Dim strKeyFld As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strprid As String
    Dim strproductid As String
    Dim strtxnflag As String
    Dim straddxml As String
    Dim stradd As String
    ''' <summary>
    ''' Environment variables parsed from the request (menu, user, dates, browser language, branch,
    ''' operation tag). They are read with FnRtnEntColValue and written back with FnChngEntColValues
    ''' before the reply is built.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colmaster As Collection
    Dim colln As Collection
    Dim Strgrid As String
    Dim straddr, straddress As String
    Dim strXmladd As String
    Dim straccid As String
    Dim strsubid As String
    Dim strbrid As String
    Dim intj As Integer
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID As String
    Dim StrAuthID As String
    Dim stroprbrid As String
    Dim Ret(2) As String
    ''' <summary>
    ''' Class-level datasets shared by the entry points. Several are replaced wholesale during a
    ''' call, so values left from an earlier call on the same instance can still be present in them.
    ''' </summary>
    Dim dsdesc As New DataSet
    Dim objAddrDCol As DataColumn
    Dim dss As DataSet
    Dim DsMst As New DataSet
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    Dim dsobj As DataSet
    Dim objds1 As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft, ds, dscashname As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As DataSet
    Dim dsgur As New DataSet
    Dim dsadd As New DataSet
    Dim drflds As DataRow
    Dim dsgrid As New DataSet
    Dim dsAuth As New DataSet
    Dim dsom As New DataSet
    Dim dsGrdDtls As New DataSet
    Dim dsGrdTp As New DataSet
    Dim dstmp As New DataSet
    Dim dsAddrs As DataSet
    Dim dsaddss As New DataSet
    ''' <summary>
    ''' Class-level loop counters reused across methods; FnFetchFrmDB and FnAssignAddsToDS declare
    ''' their own local inti instead.
    ''' </summary>
    Dim inti, i As Integer
    Dim strguardid As String
    Dim intAuthper As Integer
    Dim strDatetime As String
    ''' <summary>
    ''' Approval check result from FnChkApprv. Element 0 equal to "0" sends a save down the
    ''' auto-approved path (Approve Y, LstApprvdBy AUTO) instead of the pending-approval path.
    ''' </summary>
    Dim strchkapp(2) As String
    Dim tranmode1, tranmode2 As Boolean
    Dim strActionTag As String

    ''' <summary>
    ''' Saves the screen, with the operation tag picking the path. NC, GC and MC validate, then
    ''' write authorisers and addresses in one transaction. NF and GF save a draft, R rejects a
    ''' pending copy and A approves one. blnAllowOverride is passed unchanged to the authoriser
    ''' writes. A returned element 0 of "-1" means the transaction was committed.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try

            Dim strAppAut As String
            Dim k As Integer
            Dim strAppEdit As String
            Dim strDeletedRow As String
            colparam = New Collection
            strtxnflag = ""
            dsby = New DataSet
            Dim dsdeletdval As New DataSet
            ' Fills colnEntVar, ds and strerrmsg from the request; every later read in this method
            ' depends on this parse.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' Connection key built by concatenation: user "USR01", menu "MNU7" and time "T1" give
            ' "USR01MNU7T1". Every objtxn, objdal, objuna and objadd call in this request uses it,
            ' so it must be set before the connection is created below.
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr()
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' These reads assume TBLCONTROLDEF and the first table each have a row. A missing row
            ' or column throws, which reaches the Catch block; the Finally block then closes the
            ' connection.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            straccid = ds.Tables(0).Rows(0).Item("AcctID")
            strprdid = ds.Tables(0).Rows(0).Item("PrdID")
            strbrid = ds.Tables(0).Rows(0).Item("BrID")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The operating branch is written into TBLCONTROL so it returns to the screen inside
            ' the reply XML.
            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
            Dim strdpbrid As String
            ' Branch passed to FuncGenGuarID when new AuthIDs are generated in the NC/GC insert
            ' paths.
            strdpbrid = ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthBrID")
            ' Screen key used for the pending-approval and draft stores. For example, BrID "001",
            ' PrdID "SB" and AcctID "12345" give "001|SB|12345".
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strXml = objtll.FnDSToXML(ds)
            ' dsom is a separate copy: it is decorated with status columns and stripped of
            ' addresses for the authoriser writes. ds stays the screen copy that is stored as
            ' pending data and returned.
            dsom = ds.Copy
            ' Commit modes. A validation result of "0" returns its messages at once, "-1" leads to
            ' the insert path (FuncInsAuthDet) and "1" leads to the update path (FuncUpdAuthtDet).
            If strmode = "NC" Or strmode = "GC" Or strmode = "MC" Then

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                ' Returning here happens before any transaction begins; the Finally block still
                ' closes the connection.
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    strchkapp = objuna.FnChkApprv(struniqueid, strMenuID)
                    ' The transaction starts only after validation passes. strtxnflag "Y" tells
                    ' the Catch block there is something to roll back.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    Strgrid = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If strchkapp(0) = "0" Then
                        ' dsadd comes from ds and dsGrdDtls from dsom, but both parse the same
                        ' grid XML. That is why row index inti matches between them in the address
                        ' loop below.
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")

                        dsGrdTp = dsGrdDtls.Copy
                        ' FnAssignToDS adds each name as a new column on the first table, so none
                        ' of these columns may already exist there or the add throws. The values
                        ' mark the record as approved automatically.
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
                        ' Rows with IfExists "N" are new authorisers. Each gets an AuthID from
                        ' FuncGenGuarID, using prefix AUTH and branch strdpbrid. A PROCESS message
                        ' built from the AuthID caption then reports the new ID.
                        For inti = 0 To dsGrdDtls.Tables(0).Rows.Count - 1
                            If dsGrdDtls.Tables(0).Rows(inti).Item("IfExists") = "N" Then
                                dsGrdDtls.Tables(0).Rows(inti).Item("AuthID") = objdal.FuncGenGuarID(struniqueid, "AUTH", strdpbrid)
                                StrAuthID = dsGrdDtls.Tables(0).Rows(inti).Item("AuthID")
                                StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "DEP_tAuthoriseDetl", "AuthID")
                                StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & StrAuthID)
                                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")

                            End If
                        Next
                        Dim dsAddUpdate As New DataSet
                        ' The authoriser write gets the grid without AuthAddress, since addresses
                        ' are saved separately by objadd. ds keeps the full grid, including the
                        ' generated IDs.
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                        Dim strIfLnkTbl As String = "Y"


                        ' strIfLnkTbl is "Y" here and "N" in the pending path below; that is the
                        ' only argument difference between the two insert calls.
                        StrLclRet = objdal.FuncInsAuthDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), strIfLnkTbl, blnAllowOverride)

                        ' strerrmsg is replaced by the message text returned by the insert.
                        strerrmsg = StrLclRet(1)
                        If StrLclRet(0) = "-1" Then
                            If dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") <> "" Then
                                ' Addresses are saved one authoriser at a time after a successful
                                ' insert. They are keyed by the AuthID from dsGrdDtls, so newly
                                ' generated IDs are used. The first failing save copies its status
                                ' into StrLclRet(0) and stops the loop, which leads to the
                                ' rollback further down.
                                For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                    If dsadd.Tables(0).Rows(inti).Item("AuthAddress") <> "" Then
                                        Dim dsAddrs As New DataSet
                                        FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(inti).Item("AuthID"), 1, dsadd.Tables(0).Rows(inti).Item("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                        StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "N", "")
                                        If StrRet(0) <> "-1" Then
                                            StrLclRet(0) = StrRet(0)
                                            Exit For
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    Else
                        ' Pending path: the record is written with SendToEdit Y and Approve N, and
                        ' the screen copy is queued in the pending store for a later approval.
                        Dim strFndlnkTbl As String = "N"
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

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

                        For inti = 0 To dsGrdDtls.Tables(0).Rows.Count - 1
                            If dsGrdDtls.Tables(0).Rows(inti).Item("IfExists") = "N" Then

                                dsGrdDtls.Tables(0).Rows(inti).Item("AuthID") = objdal.FuncGenGuarID(struniqueid, "AUTH", strdpbrid)
                                ' The generated ID is copied into dsGrdTp too, because dsGrdTp
                                ' becomes the grid of the stored screen copy.
                                dsGrdTp.Tables(0).Rows(inti).Item("AuthID") = dsGrdDtls.Tables(0).Rows(inti).Item("AuthID")
                                StrAuthID = dsGrdDtls.Tables(0).Rows(inti).Item("AuthID")
                                StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "DEP_tAuthoriseDetl", "AuthID")
                                StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & StrAuthID)
                                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")
                            End If
                        Next
                        Dim dsAddUpdate As New DataSet
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)

                        ' In the stored copy, every new row is marked as existing and every row as
                        ' updated (GrdRecStatus U). These rows have just been inserted, and a
                        ' later approval applies the stored copy through the update call.
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(inti).Item("IfExists") = "N" Then
                                dsGrdTp.Tables(0).Rows(inti).Item("IfExists") = "Y"

                            End If
                        Next
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1

                            dsGrdTp.Tables(0).Rows(inti).Item("GrdRecStatus") = "U"
                        Next
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")

                        ' Only row 0's AuthAddress is read here, which needs at least one grid
                        ' row. Its address entries, renamed to table ITEMDET, are each marked
                        ' STATUS U before being written back into row 0 of dsGrdTp.
                        strXmladd = dsadd.Tables(0).Rows(0).Item("AuthAddress")

                        If strXmladd <> "" Then
                            dsaddss = objtll.FnXMLToDS(strXmladd, "")
                            dsaddss.Tables(0).TableName = "ITEMDET"
                            For i = 0 To dsaddss.Tables("ITEMDET").Rows.Count - 1
                                dsaddss.Tables("ITEMDET").Rows(i).Item("STATUS") = "U"
                            Next

                            stradd = objtll.FnXMLInAttrFrmt(dsaddss)
                            dsGrdTp.Tables(0).Rows(0).Item("AuthAddress") = stradd
                        End If
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnDSToXML(dsGrdTp)
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        StrLclRet = objdal.FuncInsAuthDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), strFndlnkTbl, blnAllowOverride)


                        strerrmsg = StrLclRet(1)
                        ' Snapshot of the screen taken after the grid rewrite; this is the XML the
                        ' pending entry stores.
                        strScrChangXML = objtll.FnDSToXML(ds)
                        If StrLclRet(0) = "-1" Then
                            ' When a parent menu is set, a fetch result of "0" is treated as no
                            ' pending entry for the parent yet. The parent's XML is then queued
                            ' first under _ParentMnuId, and this screen's entry only if that
                            ' succeeds. Otherwise only this screen's entry is queued.
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                            End If

                        End If
                    End If
                    ' Address saving for the pending path runs after the pending entry is queued.
                    ' The strchkapp check keeps the auto-approved path from saving its addresses a
                    ' second time. dsadd here was re-parsed from the rewritten grid, and its rows
                    ' still line up with dsGrdDtls.
                    If StrLclRet(0) = "-1" AndAlso strchkapp(0) <> "0" Then
                        If dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") <> "" Then
                            For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                If dsadd.Tables(0).Rows(inti).Item("AuthAddress") <> "" Then
                                    Dim dsAddrs As New DataSet
                                    FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(inti).Item("AuthID"), 1, dsadd.Tables(0).Rows(inti).Item("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                    StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "N", "")
                                    If StrRet(0) <> "-1" Then
                                        StrLclRet(0) = StrRet(0)
                                        Exit For
                                    End If

                                End If
                            Next
                        End If


                    End If
                ElseIf StrLclRet(0) = "1" Then
                    ' Update path for an existing record. The approval check is repeated, and grid
                    ' rows deleted on the screen arrive as XML in GrdAuthDet_DelRows.
                    strchkapp = objuna.FnChkApprv(struniqueid, strMenuID)
                    dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")

                    dsGrdTp = dsGrdDtls.Copy
                    strDeletedRow = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows")

                    ' Deleted rows lose their AuthAddress column so they match the stripped grid
                    ' sent to the update call.
                    If strDeletedRow <> "" Then
                        dsdeletdval = objtll.FnXMLToDS(strDeletedRow, "")
                        dsdeletdval.Tables(0).Columns.Remove("AuthAddress")
                    End If

                    ' Modification stamps go on both the header copy and the grid. These are new
                    ' columns and must not already exist.
                    FnAssignToDS(dsom, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsGrdDtls, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsGrdDtls, "LSTMODBY", strCrtdBy)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    For inti = 0 To dsGrdDtls.Tables(0).Rows.Count - 1
                        If dsGrdDtls.Tables(0).Rows(inti).Item("IfExists") = "N" Then
                            ' New rows added during modification get their AuthID from
                            ' FnSetAutoNum rather than FuncGenGuarID as on insert. The ID is
                            ' mirrored into dsGrdTp for the stored copy.
                            dsGrdDtls.Tables(0).Rows(inti).Item("AuthID") = objdal.FnSetAutoNum(struniqueid, "AUTH", "")
                            dsGrdTp.Tables(0).Rows(inti).Item("AuthID") = dsGrdDtls.Tables(0).Rows(inti).Item("AuthID")
                            StrAuthID = dsGrdDtls.Tables(0).Rows(inti).Item("AuthID")
                            StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "DEP_tAuthoriseDetl", "AuthID")
                            StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & StrAuthID)
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")
                        End If

                    Next
                    ' Auto-approved update: flags "N" and "Y" go to FuncUpdAuthtDet. Addresses are
                    ' saved afterwards with flag "Y" rather than the "N" used when inserting.
                    If strchkapp(0) = "0" Then
                        Dim strIfLnkTbl As String = "N"
                        Dim strifexists As String = "Y"
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        If Not strDeletedRow = "" Then
                            dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdeletdval)
                        End If
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strIfLnkTbl, strifexists)
                        If StrLclRet(0) = "-1" Then

                            If dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") <> "" Then
                                For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                    If dsadd.Tables(0).Rows(inti).Item("AuthAddress") <> "" Then
                                        Dim dsAddrs As New DataSet
                                        FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(inti).Item("AuthID"), 1, dsadd.Tables(0).Rows(inti).Item("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                        StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "Y", "")
                                        If StrRet(0) <> "-1" Then
                                            StrLclRet(0) = StrRet(0)
                                            Exit For
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    Else
                        ' Pending update: as in the insert path, the stored copy marks every row
                        ' as existing and updated before the authoriser write with SendToEdit Y.
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(inti).Item("IfExists") = "N" Then
                                dsGrdTp.Tables(0).Rows(inti).Item("IfExists") = "Y"

                            End If
                        Next
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            dsGrdTp.Tables(0).Rows(inti).Item("GrdRecStatus") = "U"
                        Next
                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")

                        strXmladd = dsadd.Tables(0).Rows(0).Item("AuthAddress")

                        If strXmladd <> "" Then
                            dsaddss = objtll.FnXMLToDS(strXmladd, "")
                            dsaddss.Tables(0).TableName = "ITEMDET"
                            For i = 0 To dsaddss.Tables("ITEMDET").Rows.Count - 1
                                dsaddss.Tables("ITEMDET").Rows(i).Item("STATUS") = "U"
                            Next


                            stradd = objtll.FnXMLInAttrFrmt(dsaddss)
                            dsGrdTp.Tables(0).Rows(0).Item("AuthAddress") = stradd
                        End If
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnDSToXML(dsGrdTp)
                        If Not strDeletedRow = "" Then
                            dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdeletdval)
                        End If

                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)


                        dsGrdDtls.DataSetName = "NewDataSet"
                        dstmp = dsGrdDtls.Copy
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ' The screen snapshot for the pending store is taken after the grid and
                        ' deleted rows are set.
                        strscreenxml = objtll.FnDSToXML(ds)
                        ' A "0" fetch means no pending entry exists for this screen key yet, so a
                        ' new one is inserted, with the same parent handling as on insert.
                        ' Otherwise the existing entry is overwritten through FnUpdateUnAuth.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                        If StrRet(0) = "0" Then
                            Dim strIfLnkTbl As String = "Y"
                            Dim strifexists As String = "N"
                            StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strIfLnkTbl, strifexists)
                            If StrLclRet(0) = "-1" Then

                                For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                    If dsadd.Tables(0).Rows(inti).Item("AuthAddress") <> "" Then
                                        Dim dsAddrs As New DataSet
                                        FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(inti).Item("AuthID"), 1, dsadd.Tables(0).Rows(inti).Item("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                        StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "Y", "")
                                        If StrRet(0) <> "-1" Then
                                            StrLclRet(0) = StrRet(0)
                                            Exit For
                                        End If

                                    End If
                                Next
                            End If


                            If StrLclRet(0) = "-1" Then
                                If Not _ParentMnuId = "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)

                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                End If

                            End If
                        Else
                            Dim strIfLnkTbl As String = "Y"
                            Dim strifexists As String = "N"
                            StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strIfLnkTbl, strifexists)
                            If StrLclRet(0) = "-1" Then
                                ' The existing pending entry is replaced with the new snapshot
                                ' only after the authoriser update succeeds; addresses follow only
                                ' if both succeeded.
                                StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)

                            End If

                            If StrLclRet(0) = "-1" Then

                                For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                    If dsadd.Tables(0).Rows(inti).Item("AuthAddress") <> "" Then
                                        Dim dsAddrs As New DataSet
                                        FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(inti).Item("AuthID"), 1, dsadd.Tables(0).Rows(inti).Item("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                        StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "Y", "")
                                        If StrRet(0) <> "-1" Then
                                            StrLclRet(0) = StrRet(0)
                                            Exit For
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' MC is the only mode that adds a final success or failure message here; NC
                    ' and GC rely on the messages gathered above.
                    If strmode = "MC" Then

                        If StrLclRet(0) = "-1" Then

                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", "en-US", "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                        End If


                    End If


                End If
                ' A commit from a draft removes the draft named by HDU_PK_ID. If FnDeleteDraft's
                ' status equals 0, message P027 is added and the status is set to 0, so the whole
                ' save rolls back.
                If strmode = "GC" And StrLclRet(0) = "-1" Then


                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If (StrRet(0) = 0) Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = 0

                    End If

                End If
                ' Single commit point for NC, GC and MC. The authorisers, addresses, pending
                ' entries and draft delete written above commit together or roll back together.
                If (StrLclRet(0) = "-1") Then

                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' The reply is built from ds, the screen copy with generated IDs, not from dsom.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                Return StrLclRet
            ElseIf strmode = "NF" Or strmode = "GF" Then
                ' Draft save: the whole screen XML is stored. A blank HDU_PK_ID creates a new
                ' draft; otherwise the draft with that ID, as restored by the G fetch, is
                ' overwritten.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                strtxnflag = "Y"

                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                End If
                ' Draft save message: P005 on success, P026 on failure.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objtll.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"

                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P026", "PROCESS", objtll.FNReadResource("P026", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)


                End If
                If (StrLclRet(0) = "-1") Then

                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)

                End If


            ElseIf strmode = "R" Then
                ' Reject: FnReject is run on the pending entry for this screen key. Unless it
                ' returns "0", the stored authoriser rows are updated with flags "R" and "N",
                ' using a copy of dsom whose grid has no addresses. A "0" skips the update and
                ' ends in E001 and a rollback.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                Dim strrej, strsend1 As String
                strrej = "R"
                strsend1 = "N"
                If Not StrLclRet(0) = "0" Then
                    Dim dstmp2 As New DataSet
                    Dim dsAddUpdate As New DataSet
                    dstmp2 = dsom.Copy
                    strGrdDtls = dstmp2.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsAddUpdate = dsGrdDtls.Copy
                    dsAddUpdate.Tables(0).Columns.Remove("AuthAddress")
                    dstmp2.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsAddUpdate)
                    StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dstmp2, strerrmsg), blnAllowOverride, strrej, strsend1)
                End If
                ' Reject message: P004 on success, E001 otherwise.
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

                ' FnApprove codes: "1" returns the pending data, which is applied below. "2" is
                ' reported as P014 and committed with no further write. "3", "4" and "5" give
                ' P007, V040 and P008 and roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)
                If StrLclRet(0) = "1" Then

                    Dim dstmp1, dstmp2 As New DataSet

                    ' FnApprove's XML holds one row whose column 0 is the stored screen XML.
                    ' Parsing that nested value gives the pending screen, which replaces both ds
                    ' and dsom.
                    dstmp1 = objtll.FnXMLToDS(StrLclRet(1), "")
                    dstmp2 = objtll.FnXMLToDS(dstmp1.Tables(0).Rows(0).Item(0), "")

                    ds = dstmp2.Copy
                    dsom = dstmp2.Copy
                    ' dsadd keeps the stored grid with its nested address XML, read per row in the
                    ' address loop below.
                    dsadd = objtll.FnXMLToDS(dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")

                    ' The loop starts at 1 to skip column 0, the nested screen XML. Each remaining
                    ' column of the approval row is added with its value to dsom, and later to the
                    ' grid and to each address set.
                    For k = 1 To dstmp1.Tables(0).Columns.Count - 1

                        FnAssignToDS(dsom, dstmp1.Tables(0).Columns(k).ToString, dstmp1.Tables(0).Rows(0).Item(k))

                    Next
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    strDeletedRow = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows")

                    If strDeletedRow <> "" Then
                        dsdeletdval = objtll.FnXMLToDS(strDeletedRow, "")
                        dsdeletdval.Tables(0).Columns.Remove("AuthAddress")
                    End If

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    FnAssignToDS(dsGrdDtls, "Approve", "Y")
                    FnAssignToDS(dsGrdDtls, "Reject", "N")
                    FnAssignToDS(dsGrdDtls, "SendToEdit", "N")

                    For k = 1 To dstmp1.Tables(0).Columns.Count - 1

                        FnAssignToDS(dsGrdDtls, dstmp1.Tables(0).Columns(k).ToString, dstmp1.Tables(0).Rows(0).Item(k))

                    Next
                    ' Addresses are removed from the grid before the authoriser update, as in the
                    ' commit paths.
                    dsGrdDtls.Tables(0).Columns.Remove("AuthAddress")
                    If Not strDeletedRow = "" Then
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdeletdval)
                    End If

                    dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' Flags for the approval update: "N" and "Y" in the two flag positions.
                    strAppAut = "N"
                    strAppEdit = "Y"
                    StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strAppAut, strAppEdit)
                    If StrLclRet(0) = "-1" Then

                        ' Each authoriser's addresses are saved with mode "A". StrLclRet takes the
                        ' address result directly here, so a failure stops the loop and leads to
                        ' E001 and a rollback.
                        For k = 0 To dsadd.Tables(0).Rows.Count - 1
                            If dsadd.Tables(0).Rows(k).Item("AuthAddress") <> "" Then
                                dsAddrs = New DataSet
                                FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(k).Item("AuthID"), 1, dsadd.Tables(0).Rows(k).Item("AuthAddress"), strCrtdBy, strDatetime, strmode)
                                For intj = 1 To dstmp1.Tables(0).Columns.Count - 1

                                    FnAssignToDS(dsAddrs, dstmp1.Tables(0).Columns(intj).ToString, dstmp1.Tables(0).Rows(0).Item(intj))

                                Next
                                StrLclRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "Y", "A")
                                If StrLclRet(0) <> "-1" Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    ' The pending entry is deleted only after every authoriser and address write
                    ' has succeeded, inside the same transaction.
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If

                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"

                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                Else
                    strMsgID = "E001"

                End If
                ' One message per outcome is appended, chosen by strMsgID above.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            End If
            Return StrLclRet
        Catch ex As Exception
            ' strtxnflag is "Y" only once a transaction has begun, so failures before that
            ' (parsing, validation) only rethrow. The Finally block closes the connection in both
            ' cases.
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
    ''' Loads the screen for the operation tag. M and N validate the key and return a blank entry,
    ''' the stored record or its pending copy. G returns a draft, U a pending copy by ID, V the
    ''' stored record for viewing and H the history rows. No transaction is opened.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim dstmp As DataSet
            Dim inti As Integer
            colparam = New Collection
            colmaster = New Collection
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strbrid = ds.Tables(0).Rows(0).Item("BrID")
            strprid = ds.Tables(0).Rows(0).Item("PrdID")
            straccid = ds.Tables(0).Rows(0).Item("AcctID")
            dss = New DataSet
            Dim dsGrdDtls As DataSet
            dsGrdDtls = New DataSet
            If strmode = "M" Or strmode = "N" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' Key validation result: "0" returns its messages, "-1" prepares an empty entry,
                ' and "1" loads the existing record or its pending copy.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' Each FnTaskGroup call appends a TBLOMTASK row telling the screen how to set
                    ' a control. Here TXTAuthID and its TTF pair are disabled but visible.
                    FnTaskGroup(ds, "TXTAuthID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TTFTXTAuthID", "n", "y", "n", "n", "n", , True)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Branch, product and account descriptions are copied from the first returned
                    ' row into the display fields DBrID, DPrdID and DAcctID. When the call does
                    ' not return "-1", the fields are left as they are.
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                    If Ret(0) = "-1" Then
                        dsdesc = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                ElseIf StrLclRet(0) = "1" Then
                    ' The pending store is checked first. "0" loads the stored authorisers, "6"
                    ' adds message P009, and other nonzero values read the pending copy.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrLclRet(0) = "0" Then
                        Dim strIfLnkTbl As String = "N"
                        ' Stored authorisers for this account are selected with link flag "N"; the
                        ' H mode selects by HDU_PK_ID with flag "Y" instead.
                        StrLclRet = objdal.FuncSelAuthDetLink(struniqueid, strMenuID, strIfLnkTbl, strbrid, strprid, straccid, "")
                        If StrLclRet(0) = "-1" Then

                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                            dssel.DataSetName = "Newdataset"
                            dssel.Tables(0).TableName = "ITEMDET"
                            ' An empty AuthAddress column is added on row 0 and filled for every
                            ' row, so each grid row has a slot for its nested address XML. With no
                            ' rows, the column is not added.
                            For inti = 0 To dssel.Tables(0).Rows.Count - 1

                                FnAssignToDS2(dssel, "AuthAddress", "", inti)
                            Next
                            ' The grid is serialised and parsed again into dsaddr, which then
                            ' receives the address XML row by row.
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                            Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                            Dim dsaddr As New DataSet

                            dsaddr = objtll.FnXMLToDS(Strgrid, "")

                            For inti = 0 To dssel.Tables(0).Rows.Count - 1

                                ' For each authoriser, its AUTH-purpose addresses are fetched by
                                ' AuthID and stored in that row as ITEMDET XML. A failed fetch
                                ' still sets status "-1", so that row keeps an empty address and
                                ' loading goes on.
                                StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(inti).Item("AuthID"), "AUTH", "")
                                If StrLclRet(0) = "-1" Then

                                    dsadd = objtll.FnXMLToDS(StrLclRet(1), "")

                                    dsadd.Tables(0).TableName = "ITEMDET"
                                    dsaddr.Tables(0).Rows(inti).Item("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                                Else
                                    StrLclRet(0) = "-1"

                                End If
                            Next
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsaddr)
                            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid

                        Else
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        End If
                        If StrLclRet(0) = "-1" Then
                            ds.DataSetName = "DETAIL"
                            StrLclRet(0) = "-1"

                            ' Record status entries for the reply are written into colnEntVar
                            ' before the stored status fields are copied in below.
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            Dim dsrw As DataSet
                            ' In modify mode, the environment also receives the stored SendToEdit,
                            ' LstModBy and LstModDt values as evRecModifiedStatus, evModifiedBy
                            ' and evModifiedDate.
                            If strmode = "M" Then
                                dsrw = New DataSet
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsrw = objtll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrw.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrw.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrw.Tables(0).Rows(0).Item("LstModDt"))

                                End If
                            End If
                            Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                            If Ret(0) = "-1" Then
                                dsdesc = objtll.FnXMLToDS(Ret(1), "")
                                ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                                ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                                ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                            End If
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        End If
                    ElseIf StrLclRet(0) = "6" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf Not StrLclRet(0) = "0" Then
                        ' The pending copy is nested XML in column 0 of the first row. When it has
                        ' rows, it is returned in place of ds with its own descriptions and
                        ' operating branch. An empty pending copy falls through to the final reply
                        ' built from ds.
                        dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                        Dim dsRecmodified As DataSet
                        dsRecmodified = objtheysdll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                        If dsRecmodified.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                            If strmode = "M" Then
                                Dim dsrw As DataSet
                                dsrw = New DataSet
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsrw = objtll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrw.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrw.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrw.Tables(0).Rows(0).Item("LstModDt"))

                                End If
                            End If
                            Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                            If Ret(0) = "-1" Then
                                dsdesc = objtll.FnXMLToDS(Ret(1), "")
                                dsRecmodified.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                                dsRecmodified.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                                dsRecmodified.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                            End If
                            dsRecmodified.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsRecmodified, strerrmsg)
                            Return StrLclRet
                        End If
                    End If
                End If
            ElseIf strmode = "G" Then
                ' Draft load: the stored XML is nested in column 0 of the first row. HDU_PK_ID is
                ' written back so a later NF or GF save updates this same draft; with no row, the
                ' status becomes "0".
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    StrLclRet(0) = "0"
                End If
            ElseIf strmode = "U" Then

                ' An ID of "-1" is not looked up; V017 is returned instead.
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                ' Pending copy by ID: the stored screen XML is nested in column 0 of row 0. It is
                ' returned as the reply, with record status taken from the stored record its key
                ' names.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objtll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                Dim dsupd As New DataSet
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), dsnew.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), dsnew.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                If StrLclRet(0) = "-1" Then
                    dsupd = objtll.FnXMLToDS(StrLclRet(1), "")
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsupd.Tables(0).Rows(0).Item("SendToEdit"))
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsupd.Tables(0).Rows(0).Item("LstModBy"))
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsupd.Tables(0).Rows(0).Item("LstModDt"))

                End If
                dsnew.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                Return StrLclRet
            ElseIf strmode = "V" Then
                ' View: after FnViewvaldtn passes, the stored authorisers and their addresses are
                ' loaded as in the M/N path.
                objbl.ScrXmlSchema = _ScrXmlSchema
                StrLclRet = objbl.FnViewvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                dss = New DataSet
                dstmp = New DataSet
                Dim strSelIfLnk As String = "N"
                StrLclRet = objdal.FuncSelAuthDetLink(struniqueid, strMenuID, strSelIfLnk, strbrid, strprid, straccid, "")
                If StrLclRet(0) = "-1" Then

                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    For inti = 0 To dssel.Tables(0).Rows.Count - 1

                        FnAssignToDS2(dssel, "AuthAddress", "", inti)
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    Dim dsaddr As New DataSet

                    dsaddr = objtll.FnXMLToDS(Strgrid, "")

                    For inti = 0 To dssel.Tables(0).Rows.Count - 1

                        StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(inti).Item("AuthID"), "AUTH", "")
                        If StrLclRet(0) = "-1" Then

                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")

                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsaddr.Tables(0).Rows(inti).Item("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = "-1"

                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsaddr)
                    ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid

                Else
                    StrLclRet(0) = "-1"
                End If

                ' StrLclRet(0) is "-1" here even when an address fetch failed; a failed select
                ' also sets "-1".
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"

                    StrLclRet(0) = "-1"

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)
                    If Ret(0) = "-1" Then
                        dsdesc = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                    End If

                    Dim dsnew1 As New DataSet
                    ' StrLclRet is replaced by this status call, so its result becomes the
                    ' returned status; a "0" adds message P019.
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsnew1 = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsnew1.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsnew1.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsnew1.Tables(0).Rows(0).Item("LstModDt"))

                    End If


                    If StrLclRet(0) = "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    End If

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strmode = "H" Then
                ' History: rows are selected by HDU_PK_ID with link flag "Y" and blank key parts,
                ' and addresses come from FuncFetchAddDetail_H.
                dss = New DataSet
                dstmp = New DataSet
                Dim strSelIfLnk As String = "Y"
                StrLclRet = objdal.FuncSelAuthDetLink(struniqueid, strMenuID, strSelIfLnk, "", "", "", strPKID)
                If StrLclRet(0) = "-1" Then

                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"
                    For inti = 0 To dssel.Tables(0).Rows.Count - 1

                        FnAssignToDS2(dssel, "AuthAddress", "", inti)
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    Dim dsaddr As New DataSet
                    dsaddr = objtll.FnXMLToDS(Strgrid, "")

                    For inti = 0 To dssel.Tables(0).Rows.Count - 1

                        StrLclRet = objadd.FuncFetchAddDetail_H(struniqueid, dssel.Tables(0).Rows(inti).Item("AuthID"), "AUTH", "")
                        If StrLclRet(0) = "-1" Then

                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")

                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsaddr.Tables(0).Rows(inti).Item("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = "-1"

                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsaddr)


                End If
                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Dim dsRecStatus As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsRecStatus = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStatus.Tables(0).Rows(0).Item("LstModDt"))

                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            End If
            ' Reached by modes with no reply of their own, by an empty draft or pending copy, and
            ' by an unsuccessful H select; the reply is built from ds.
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            ' Only the connection needs closing here, since the fetch paths begin no transaction.
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function

    ''' <summary>
    ''' Prepares the blank screen. The operating branch becomes the default authoriser branch and
    ''' TBLCONTROL.oprtnbr, and the account key is read into the shared fields. It uses its own
    ''' local StrLclRet rather than the class field.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim dsTmp As New DataSet
            Dim strPropStatus As String
            Dim StrLclRet() As String = New String(2) {}
            Dim dsparent As New DataSet
            Dim straccid As String
            dsTmp.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, dsTmp, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            dsTmp.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsTmp.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            strbrid = dsTmp.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID")
            strprdid = dsTmp.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID")
            straccid = dsTmp.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID")

            ' With parent XML, it must parse into a dataset with at least one table; the reply is
            ' dsTmp with "-1" in each case below.
            If Not _ParentXML = "" Then

                dsparent = objtll.FnXMLToDS(_ParentXML, "")

                If dsparent.Tables(0).Rows.Count > 0 Then
                    If dsparent.Tables.Count > 0 Then
                        ' strPropStatus is fixed at "10"; VB converts it for the comparison with
                        ' 0, so this condition holds and the success reply is returned.
                        strPropStatus = "10"
                        If strPropStatus > 0 Then
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsTmp, strerrmsg)
                            StrLclRet(0) = "-1"
                            Return StrLclRet
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V085", "VALIDATION", objtll.FNReadResource("V085", strLang, "MSG"), "")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsTmp, strerrmsg)
                            StrLclRet(0) = 0
                            Return StrLclRet
                        End If

                    End If
                End If
            Else
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsTmp, strerrmsg)
                StrLclRet(0) = "-1"
                Return StrLclRet
            End If
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsTmp, strerrmsg)

            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function
#Region "codeupdate"

    ''' <summary>
    ''' Reacts to a screen control event and returns StrRet, holding the status plus reply XML.
    ''' CHKIfExists toggles the AuthID controls. TXTAuthID also validates an entered ID and fills
    ''' the authoriser's name fields and addresses from the stored record.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As String = "false")
        Try
            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' Default status "-1", so events for other controls return the unchanged screen as
            ' success.
            StrRet(0) = "-1"
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strconn = objconfig.GetCnStr()
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)


            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            If ctrlname = "CHKIfExists" Then

                ' IfExists "Y" enables TXTAuthID; otherwise it is disabled and cleared, and focus
                ' moves to TXTAuthBrID.
                If ds.Tables("TBLCONTROL").Rows(0).Item("IfExists") = "Y" Then


                    FnTaskGroup(ds, "TXTAuthID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TTFTXTAuthID", "y", "y", "n", "n", "n", , True)
                    StrRet(0) = "-1"
                Else
                    FnTaskGroup(ds, "TXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                    FnTaskGroup(ds, "TTFTXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                    StrRet(0) = "-1"
                End If
            ElseIf ctrlname = "TXTAuthID" Then

                colparam = New Collection
                ' In modify mode the AuthID controls are left as they are.
                If Not strmode = "M" Then
                    If ds.Tables("TBLCONTROL").Rows(0).Item("IfExists") = "Y" Then


                        FnTaskGroup(ds, "TXTAuthID", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTAuthID", "y", "y", "n", "n", "n", , True)
                        StrRet(0) = "-1"
                    Else
                        FnTaskGroup(ds, "TXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                        FnTaskGroup(ds, "TTFTXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                        StrRet(0) = "-1"
                    End If
                End If
                StrAuthID = ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthID")
                Dim strActid As String
                strActid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID")

                ' colparam carries the AuthID as the single parameter for FuncSelAuthrecords.
                colparam.Add(StrAuthID)
                ' A blank AuthID returns at once with status "-1" and no lookup.
                If ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthID") = "" Then
                    StrRet(0) = "-1"
                    StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrRet
                End If
                If Not StrAuthID = "" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' FnAuthIDValdn receives the original request XML, and a result of -1 allows
                    ' the lookup. Title, initial and ApplntLName are then copied from the first
                    ' returned row.
                    StrRet = objbl.FnAuthIDValdn(struniqueid, xmlstr)
                    If StrRet(0) = -1 Then
                        dssel = objdal.FuncSelAuthrecords(struniqueid, colparam)

                        ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("Title") = dssel.Tables(0).Rows(0).Item("Title")
                        ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("initial") = dssel.Tables(0).Rows(0).Item("initial")
                        ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("ApplntLName") = dssel.Tables(0).Rows(0).Item("ApplntLName")

                        ' The authoriser's addresses are reduced to ITEMDET rows without PURPOSE
                        ' and ID and placed in TBLCONTROL.AuthAdd. Status is set to "-1" whatever
                        ' the address fetch returned, so only a failed validation can yield "0"
                        ' below.
                        StrRet = objadd.FuncFetchAddDetail(struniqueid, StrAuthID, "AUTH", "")
                        If StrRet(0) = "-1" Then
                            dsadd = New DataSet
                            dsadd = objtll.FnXMLToDS(StrRet(1), "")

                            dsadd.Tables(0).Columns.Remove("PURPOSE")
                            dsadd.Tables(0).Columns.Remove("ID")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsadd.DataSetName = "NewDataSet"
                            ds.Tables("TBLCONTROL").Rows(0).Item("AuthAdd") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrRet(0) = "-1"
                        End If
                        StrRet(0) = "-1"
                    End If

                    ' A "0" validation result hands its messages to strerrmsg for the reply.
                    If StrRet(0) = "0" Then
                        strerrmsg = StrRet(1)
                        StrRet(0) = "0"
                    End If
                End If
                objtxn.FuncCloseConnection(struniqueid)
            End If
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns list items for a purpose as XML from objsys.FnRtnListItem, passing two empty
    ''' collections. The request is parsed only to build struniqueid, and no connection is opened
    ''' here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        Try

            ds = New DataSet
            Dim colparam As New Collection
            Dim colnew As New DataSet
            Dim col As New Collection


            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            ds = objsys.FnRtnListItem(struniqueid, strpurpose, colparam, col)
            Return objtheysdll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column on the first table and writes ItmVal into every row. With 3
    ''' rows, ("Approve", "Y") gives Approve "Y" on all three; with ItmVal "" the column is added
    ''' but left DBNull. The column must not exist yet, because DataColumnCollection.Add throws on a
    ''' duplicate name.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            Dim intI As Integer

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For intI = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intI).Item(ItmName) = ItmVal.ToString
                End If

            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the authorisers linked to the account in one transaction. FnAuthAppChk "-1" leads to
    ''' deleting pending entries, then the authoriser rows. Any other result requires FnAutheditChk
    ''' to return "-1" before the same two deletes; otherwise its message is returned. P002 reports
    ''' success.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            ' strtxnflag is a String, so False and True are stored as text and converted back to
            ' Boolean by the test in the Finally block.
            strtxnflag = False
            dsby = New DataSet
            objxml.FuncGetXMLString(XMLStr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim RetVal As String
            Dim OutStr() As String = New String(2) {}
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            strconn = objconfig.GetCnStr()
            objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The transaction begins before the checks, so every check and delete runs inside it.
            objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            strtxnflag = True
            Dim dsvalues As New DataSet

            Dim strtorbrid, strtorprid, strtoraccid As Object
            strtorbrid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID")
            strtorprid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID")
            strtoraccid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID")


            ' Same BrID|PrdID|AcctID screen key as in FnSetToDB, used to find this account's
            ' pending entries.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strScrChangXML = objtll.FnDSToXML(ds)

            Dim ds1 As DataSet
            ds1 = New DataSet
            ds1 = objtll.FnXMLToDS(strScrChangXML, "")

            RetVal = objdal.FnAuthAppChk(struniqueid, strtorbrid, strtorprid, strtoraccid)
            If RetVal = "-1" Then
                ' If FnDelUnAuthRecs fails, its result is kept and the transaction rolls back
                ' below.
                OutStr = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                If OutStr(0) = "-1" Then
                    ' FnDelAuthdet receives the whole screen XML as well as the three key parts
                    ' and the operation tag.
                    OutStr = objdal.FnDelAuthdet(struniqueid, strMenuID, strScrChangXML, strmode, strtorbrid, strtorprid, strtoraccid, strLang)
                    If OutStr(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                        OutStr(1) = strerrmsg
                    Else
                        strerrmsg = OutStr(1)
                        OutStr(0) = "0"

                    End If
                End If
            Else
                OutStr = objdal.FnAutheditChk(struniqueid, strtorbrid, strtorprid, strtoraccid)
                If OutStr(0) = "-1" Then
                    OutStr = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                    If OutStr(0) = "-1" Then
                        OutStr = objdal.FnDelAuthdet(struniqueid, strMenuID, strScrChangXML, strmode, strtorbrid, strtorprid, strtoraccid, strLang)
                        If OutStr(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                        Else
                            strerrmsg = OutStr(1)
                            OutStr(0) = "0"
                        End If
                    End If


                Else
                    strerrmsg = OutStr(1)
                End If
            End If
            ' The flag is cleared after an explicit commit or rollback so the Finally block does
            ' not roll back a second time. After an exception it is still set, and the Finally
            ' block rolls back.
            If OutStr(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
                StrRet(0) = "-1"
                strtxnflag = False
            Else

                objtxn.FuncRollbackTransaction(struniqueid)
                StrRet(0) = CStr(0)
                strtxnflag = False
            End If
            OutStr(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            StrRet(1) = OutStr(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If strtxnflag Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Caption XML used to build message text such as the new AuthID notice; set it before calling
    ''' FnSetToDB or FnCallFrmUIEvent.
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
    ''' Schema passed to every request parse and to the validation and data objects; set it before
    ''' any entry point.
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
    ''' Builds the address dataset handed to objadd.FuncSetToDB: the first table of strAddsXml is
    ''' copied with extra columns chosen by Oprtn and added to dsAdds. NC and GC repeat the approval
    ''' check, MC adds modification stamps and A adds only key columns. For any other Oprtn, dsAdds
    ''' gets no table. Callers pass SubID 1, which arrives as "1".
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String)
        Try

            Dim dsTmp As New DataSet
            Dim inti As Integer

            Dim dtAdds As DataTable = New DataTable
            Dim strApp() As String = New String(2) {}
            dsTmp = objtll.FnXMLToDS(strAddsXml, "")
            If (Oprtn = "NC" Or Oprtn = "GC") Then
                strApp = objuna.FnChkApprv(struniqueid, strMenuID)
                ' Auto-approved addresses get approver Auto and Approve Y. Pending ones get
                ' Approve N and SendToEdit Y, and the blank values leave LSTAPPRVDBY, LSTAPPRVDDT
                ' and REJECT as DBNull columns.
                If strApp(0) = "0" Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto")

                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsTmp, "APPROVE", "Y")

                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N")

                    FnAssignToDS(dsTmp, "CRTDBY", AccessdBy)


                    FnAssignToDS(dsTmp, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsTmp, "PURPOSE", Purp)
                    FnAssignToDS(dsTmp, "ID", KeyFldID)
                    FnAssignToDS(dsTmp, "SUBID", SubID)

                    ' A copy is added because a DataTable can belong to only one DataSet, and
                    ' dsTmp's table already belongs to dsTmp.
                    dtAdds = dsTmp.Tables(0).Copy
                    dsAdds.Tables.Add(dtAdds)
                Else
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTmp, "APPROVE", "N")

                    FnAssignToDS(dsTmp, "REJECT", "")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y")

                    FnAssignToDS(dsTmp, "CRTDBY", AccessdBy)


                    FnAssignToDS(dsTmp, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsTmp, "PURPOSE", Purp)
                    FnAssignToDS(dsTmp, "ID", KeyFldID)
                    FnAssignToDS(dsTmp, "SUBID", SubID)

                    dtAdds = dsTmp.Tables(0).Copy
                    dsAdds.Tables.Add(dtAdds)


                End If
            ElseIf Oprtn = "MC" Then

                FnAssignToDS(dsTmp, "LSTMODBY", AccessdBy)

                FnAssignToDS(dsTmp, "LSTMODDT", AccessdDt)

                FnAssignToDS(dsTmp, "CRTDBY", AccessdBy)


                FnAssignToDS(dsTmp, "CRTDDT", AccessdDt)
                ' PURPOSE, ID and SUBID are added when a row has STATUS "I". FnAssignToDSApp
                ' writes them to every row and adds the columns only once, so repeated matches do
                ' not throw.
                For inti = 0 To dsTmp.Tables(0).Rows.Count - 1
                    If dsTmp.Tables(0).Rows(inti).Item("STATUS") = "I" Then
                        FnAssignToDSApp(dsTmp, "PURPOSE", Purp)
                        FnAssignToDSApp(dsTmp, "ID", KeyFldID)
                        FnAssignToDSApp(dsTmp, "SUBID", SubID)


                    End If
                Next
                dtAdds = dsTmp.Tables(0).Copy
                dsAdds.Tables.Add(dtAdds)


            ElseIf Oprtn = "A" Then
                ' Approval uses FnAssignToDSApp because the address XML comes from the stored
                ' pending copy, where these columns may already exist.
                FnAssignToDSApp(dsTmp, "PURPOSE", Purp)
                FnAssignToDSApp(dsTmp, "ID", KeyFldID)
                FnAssignToDSApp(dsTmp, "SUBID", SubID)
                dtAdds = dsTmp.Tables(0).Copy
                dsAdds.Tables.Add(dtAdds)

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets ItmVal in row RowID, adding the column only when RowID is 0. Callers must therefore
    ''' start at row 0; a first call with a higher RowID refers to a column that does not exist and
    ''' throws.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try

            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. With IsNewDataRow True, intCnt becomes the
    ''' row count, so a row is appended: with 2 rows, the new row is index 2. With False, the last
    ''' row is overwritten, which throws on an empty table. Each flag left as vbNullChar is stored
    ''' as "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = vbNullString, Optional ByVal IsNewDataRow As Boolean = False)
        Try

            Dim intCnt As Integer
            Dim drTask As DataRow

            intCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                intCnt = intCnt + 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= intCnt Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("CTLID") = CtlID

            If yRnEnable <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ENABLE") = ""
            End If


            If yRnVisible <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("READONLY") = ""
            End If
            If yRnRowHide <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("CLEARCTL") = ""
            End If
            ' A blank or missing focus target is stored as "", since VB treats an empty string as
            ' equal to vbNullString.
            If Not FocusToCtlID = vbNullString Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    ''' <summary>
    ''' Parent menu for nested screens; when it is set, pending saves also queue the parent screen
    ''' under this menu ID.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId

        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Dim _ParentXML As String
    ''' <summary>
    ''' Parent screen XML: it is queued as the parent's pending entry on pending saves and checked
    ''' by FnInitPage.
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
    ''' Like FnAssignToDS, but it scans the first table's column names and adds the column only if
    ''' it is missing, so repeated calls for the same name are harmless. A blank value leaves the
    ''' rows unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim blnColExist As Boolean = False
        Try
            Dim intI, intColCnt As Integer
            For intColCnt = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intColCnt).ColumnName = strItmName Then
                    blnColExist = True
                    Exit For
                End If
            Next
            If Not blnColExist Then
                DSet.Tables(0).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For intI = 0 To DSet.Tables(0).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(0).Rows(intI).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class
End Namespace

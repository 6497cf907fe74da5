Namespace OM_DEPOSITS
''' <summary>
''' Handles one screen for product interest-rate header and slab details. Every public entry point
''' that touches the database first runs FnAssgnEvToStr, which parses the incoming XML into dsobj
''' and loads the key, user, menu and mode fields that all later steps read. The methods then
''' dispatch on strmode. Results come back as a string array: element 0 holds a status code and
''' element 1 holds screen XML rebuilt by FuncSetXMLString from colnEntVar, a dataset and StrErrMsg.
''' </summary>
Public Class OM_PrdIRDetl
    'Declarations
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strDtTime As String
    Private streffdt As String
    Private strconn As String
    Private strunqid As String
    ''' <summary>
    ''' An upper bound of 2 gives three slots, but the shown code only reads and writes slots 0 and
    ''' 1. Several paths replace the whole array with the one a downstream call returns.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    ''' <summary>
    ''' Scratch result for each downstream call in turn. It is overwritten by whole-array
    ''' assignment, so its contents always belong to the most recent call that assigned it.
    ''' </summary>
    Private StrLclRet(2) As String
    Private struniqueid As String
    Private strmode As String
    Private strCrtdBy As String
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private stropbrid As String
    Private strdispfld As String
    Private strMnuID As String
    Private strLang As String
    Private strxml As String
    Private strscreenxml As String
    Private strprdid As String
    Private strcyid As String
    Private strlinkid As String
    Private strsel() As String
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private colln As Collection
    Private dsun As New DataSet
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsdraft As New DataSet
    ''' <summary>
    ''' Class-level dataset. FnCallFrmUIEvent fills it, and mode M of FnFetchFrmDB reads and
    ''' replaces it, so its contents can carry over from an earlier call.
    ''' </summary>
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private strirtype As String
    ''' <summary>
    ''' Set to True right after each BeginTransaction and back to False after every commit or
    ''' rollback. Any Finally block that finds it still True rolls back, so an exception or early
    ''' return inside a transaction never leaves it open.
    ''' </summary>
    Private TxnFlag As Boolean
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Loaded from the header's IsRevActLvl in FnAssgnEvToStr. It is passed unchanged to every
    ''' objdal.FnUpdate call in FnSetToDB.
    ''' </summary>
    Dim strRev As String


    ''' <summary>
    ''' Helper objects created once per instance and shared by all methods. objDATxn keys its
    ''' connection and transaction by strunqid, so that key must be set before FuncCreateConnection
    ''' is called.
    ''' </summary>
    Private objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Private objbl As New THEMEPROCBS.BL_DEPOSITS.BL_IntRateDetail
    Private objdal As New THEMEPROCBS.DAL_DEPOSITS.DAL_IntRateDetl
    Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

#Region " public properties"
    ''' <summary>
    ''' Passed on to objbl before each FnRecValdtn call, and used as the schema when
    ''' FuncGetXMLString parses incoming XML.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Copied to objbl together with ScrXmlSchema before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Kept for callers. The shown code reads only ParentMnuId and ParentXML, not this value.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When this is non-empty and FnSetToDB reaches its unauthorized-store step with strflag "-1",
    ''' the parent menu's entry is checked and inserted before this screen's own entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' The XML inserted into the unauthorized store under ParentMnuId when the parent has no
    ''' pending entry yet.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Loads a record for display according to strmode. The Finally block closes the connection
    ''' keyed by strunqid on every exit, including the early Returns. Any strmode not listed here
    ''' returns strRtn untouched, with both slots Nothing, as does mode H when its fetch does not
    ''' return "-1".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim strRtn(2) As String
            Dim invdt As New DataTable
            Dim invcdt As New DataTable
            Dim invds As New DataSet
            Dim invcds As New DataSet
            ' Must run first. It sets strmode, strunqid, strconn and the key fields (strprdid,
            ' strcyid, strirtype, streffdt) that every branch below relies on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim prid As String = dsobj.Tables(strTblName).Rows(0).Item("PrdID")
            Select Case strmode
                Case "N"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' In mode N, a result of "-1" leads to description lookup and status "-1". Any
                    ' other result returns status "1" with the validator's message as the error
                    ' XML.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        FnAssignDescrFlds(dsobj, strprdid)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRtn(0) = "-1" : strRtn(1) = XMLStr
                    Else
                        strRtn(0) = "1" : StrErrMsg = StrLclRet(1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRtn(1) = XMLStr
                    End If
                Case "M"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Unlike mode N, mode M continues only when the validator returns "1". Every
                    ' other value falls to the else branch, which returns status "1".
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "1" Then
                        ' Looks up the pending entry for this menu, screen value and branch. Its
                        ' array becomes strRtn, so the codes checked below ("6", "0", other) come
                        ' straight from FnFetchFrmUnAuth.
                        strRtn = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If strRtn(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", "en-US", "MSG"), "")
                            ' On code "6" the reply is built from the class-level ds rather than
                            ' dsobj, together with message P009.
                            strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            If Not strRtn(0) = "0" Then
                                ' The stored entry is nested. The first cell of the outer dataset
                                ' holds another XML document, so two FnXMLToDS passes are needed
                                ' to reach the record itself.
                                dsun = objthedll.FnXMLToDS(strRtn(1), "")
                                ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                                ' When the inner record has no rows, nothing below runs. Control
                                ' then reaches the final Return, and strRtn still holds
                                ' FnFetchFrmUnAuth's raw array.
                                If ds.Tables(0).Rows.Count > 0 Then
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    Dim dsStat As New DataSet
                                    ' Only a result of "1" copies the first row's SendToEdit,
                                    ' LstModBy and LstModDt into the entity variables. Any other
                                    ' result leaves them as they came in.
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                                    If StrLclRet(0) = "1" Then
                                        dsStat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    ds.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                                    strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                    Return strRtn
                                End If
                            Else
                                ' Code "0" means no pending entry, so the saved record is read
                                ' from the tables by product, currency, IR type and effective
                                ' date.
                                strsel = objdal.FnFetchIntDetl(strunqid, strprdid, strcyid, strirtype, streffdt)
                                If strsel(0) = "1" Then
                                    dsHis = objthedll.FnXMLToDS(strsel(1), "")
                                    ' The tables are renamed by position, so the fetch must return
                                    ' the header table first and the detail table second.
                                    dsHis.Tables(0).TableName = "SAM_tPrdIRHdr"
                                    dsHis.Tables(1).TableName = "SAM_tPrdIRDetl"
                                    ' Slab types and IRID come from the stored header, so the
                                    ' screen shows the saved values rather than what the client
                                    ' sent.
                                    dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                                    dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                                    dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                                    dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("Irid")
                                    ' The header is dropped and the detail table is renamed
                                    ' ITEMDET inside NewDataSet. FnXMLInAttrFrmt then produces the
                                    ' grid XML that TBLCONTROL.GrdIRDET_GrdXml carries.
                                    dsHis.Tables.Remove("SAM_tPrdIRHdr")
                                    dsHis.Tables("SAM_tPrdIRDetl").TableName = "ITEMDET"
                                    dsHis.DataSetName = "NewDataSet"
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                                    FnAssignDescrFlds(dsobj, strprdid)
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                    Dim dsStat As New DataSet
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                                    If StrLclRet(0) = "1" Then
                                        dsStat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                                    strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    ' The integer -1 is converted implicitly to the string "-1",
                                    ' which matches the other success returns.
                                    strRtn(0) = -1
                                    Return strRtn
                                Else
                                    strRtn(0) = "1"
                                    ' When nothing is stored, the reply carries status "1" and
                                    ' message V017 read in the user's language.
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                    strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return strRtn
                                End If
                            End If
                        End If
                    Else
                        strRtn(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strRtn
                    End If
                Case "U"
                    ' strPKID comes from TBLCONTROLDEF.HDU_PK_ID in FnAssgnEvToStr. The value "-1"
                    ' returns status "0" with message V017 and fetches nothing.
                    If (strPKID = "-1") Then
                        strRtn(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        strRtn(1) = StrErrMsg
                        strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strRtn
                    Else
                        Dim strFetch() As String
                        ' Re-reads the same key and fetches the pending entry with it. dsobj is
                        ' replaced by the outer wrapper dataset.
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        strFetch = objuna.FnGETUnAuth(strunqid, strPKID)
                        dsobj = objthedll.FnXMLToDS(strFetch(1), "")
                        ' This local dsun hides the class field of the same name, so the field
                        ' keeps whatever value it had before.
                        Dim dsun As New DataSet
                        dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        ' The key fields are reset from the stored record, so FnFetchRecStat below
                        ' looks up the stored record's status, not the incoming screen's. The
                        ' table named by strTblName must also exist in the stored XML.
                        strprdid = dsun.Tables(strTblName).Rows(0).Item("PrdID")
                        strcyid = dsun.Tables(strTblName).Rows(0).Item("CyID")
                        strirtype = dsun.Tables(strTblName).Rows(0).Item("IRType")
                        streffdt = dsun.Tables("SAM_tPrdIRHdr").Rows(0).Item("EffDate")
                        Dim dsStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "1" Then
                            dsStat = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        dsun.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                        Dim XmlStr1 As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                        strRtn(0) = "-1" : strRtn(1) = XmlStr1
                    End If
                Case "G"
                    Dim dsGet As New DataSet
                    Dim strFetch() As String
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' Draft lookup uses the same HDU_PK_ID key. As with the pending store, the
                    ' draft XML is nested in the first cell.
                    strFetch = objdraft.FnGetDraft(strunqid, strPKID)
                    dsGet = objthedll.FnXMLToDS(strFetch(1), "")
                    dsdraft = objthedll.FnXMLToDS(dsGet.Tables(0).Rows(0).Item(0), "")
                    ' Writes the key back into the draft. When this XML returns for GC or GF,
                    ' strPKID then points at this draft for update or delete.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ' OpBrid always reflects the current user's branch, not the branch that was
                    ' saved with the draft.
                    dsdraft.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                    strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    strRtn(0) = "-1"
                Case "V"
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    ' Mode V continues only on "1". Any other result is returned through StrLclRet
                    ' itself, with slot 0 forced to "1" and slot 1 set to the error XML.
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "1"
                        Return StrLclRet
                    Else
                        Dim strFetch() As String
                        ' Same table fetch as the "0" path of mode M. This path also copies
                        ' IsRevActLvl and skips FnAssignDescrFlds.
                        strFetch = objdal.FnFetchIntDetl(strunqid, strprdid, strcyid, strirtype, streffdt)
                        If strFetch(0) = "1" Then
                            dsHis = objthedll.FnXMLToDS(strFetch(1), "")
                            dsHis.Tables(0).TableName = "SAM_tPrdIRHdr"
                            dsHis.Tables(1).TableName = "SAM_tPrdIRDetl"
                            dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                            dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                            dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                            dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                            dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")

                            dsHis.Tables.Remove("SAM_tPrdIRHdr")
                            dsHis.Tables("SAM_tPrdIRDetl").TableName = "ITEMDET"
                            dsHis.DataSetName = "NewDataSet"
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsStat As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                            If StrLclRet(0) = "1" Then
                                dsStat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                            strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            strRtn(0) = "-1"
                            Return strRtn
                        Else
                            ' When no stored record is found, message P019 is appended and status
                            ' "1" is returned.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                            Dim strRtnXML As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            strRtn(0) = "1"
                            strRtn(1) = strRtnXML
                            Return strRtn
                        End If
                    End If
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Mode H reads the detail through the HDU_PK_ID key instead of the four key
                    ' fields. Here the fetch reports success as "-1", not "1".
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strFetch() As String
                    strFetch = objdal.FnFetchIntDetl_H(strunqid, strlinkid)
                    If strFetch(0) = "-1" Then
                        dsHis = objthedll.FnXMLToDS(strFetch(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPrdIRHdr"
                        dsHis.Tables(1).TableName = "SAM_tPrdIRDetl"
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")
                        dsHis.Tables.Remove("SAM_tPrdIRHdr")
                        dsHis.Tables("SAM_tPrdIRDetl").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                        ' FnFetchRecStat below still uses the key fields parsed from the incoming
                        ' screen. This branch also leaves TBLCONTROL.OpBrid as it arrived.
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "1" Then
                            dsStat = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        strRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRtn(0) = "-1"
                        Return strRtn
                    End If
            End Select
            ' Reached by modes N, U and G, by mode M when the pending record has no rows, and by
            ' any unmatched mode or failed H fetch.
            Return strRtn
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, so callers never close the connection themselves.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Saves, drafts, approves or rejects according to strmode, each inside its own RepeatableRead
    ''' transaction. Unmatched modes skip every case and return Nothing after the Finally block
    ''' closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim dsfromdb As New DataSet
        Dim StrUnAuthXML As String
        Dim dsdel As New DataSet
        Dim dsdet As DataSet
        Dim OvrdTask As String
        Dim I As Integer
        Dim XMLstr1 As String
        Dim SlabChk() As String
        Dim dsappr As DataSet
        Dim strAppvRequired() As String
        Dim strUnadded() As String
        Dim LblErrMstr As String
        Dim IsAudit As String
        Dim strflag As String
        Dim i1 As Integer
        Dim strupdate() As String
        Dim dsobj1 As New DataSet
        Dim dsobj2 As New DataSet
        Dim k As Integer
        Dim ds1 As New DataSet
        Dim dsact As New DataSet
        Dim strFlg As String = "-1"
        Dim dsdtls As New DataSet
        Dim dsnote As New DataSet
        StrRet(0) = "-1"
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "NC", "GC", "MC"
                    IsAudit = "N"
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tvRepeatableRead)
                    TxnFlag = True
                    ' The copy without TBLCONTROLDEF and TBLOMTASK is used here only to read the
                    ' grid XML.
                    dsdtls = dsobj.Copy()
                    dsdtls.Tables.Remove("TBLCONTROLDEF")
                    dsdtls.Tables.Remove("TBLOMTASK")
                    ' A blank header IRID gets a new sequence value from FuncGenChrgID with
                    ' purpose "IRID". A non-blank IRID is kept.
                    If dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = "" Then
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = FuncGenChrgID(strunqid, "IRID")
                    End If
                    strxml = dsdtls.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml")
                    dsnew = objthedll.FnXMLToDS(strxml, "")
                    ' Only rows marked "NI" take the header IRID. For example, with rows NI, U, NI
                    ' and a new header IRID, rows 0 and 2 receive it and row 1 keeps its own.
                    For I = 0 To dsnew.Tables(0).Rows.Count - 1
                        If dsnew.Tables(0).Rows(I).Item("GrdRecStatus") = "NI" Then
                            dsnew.Tables(0).Rows(I).Item("IRID") = dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID")
                        End If
                    Next
                    strxml = objthedll.FnDSToXML(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = strxml
                    ds1 = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml"), "")

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' A result of "0" marks the record approved automatically (Approve Y,
                        ' LstApprvdBy AUTO). A non-zero result sets Approve N and SendToEdit Y.
                        ' FnAssignToDS writes these to every row of table 0, the strTblName table.
                        strUnadded = objuna.FnChkApprv(strunqid, strMnuID)
                        If Not strUnadded(0) = 0 Then
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")
                        Else
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "Y")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "N")
                            FnAssignToDS(dsobj, "LstApprvdBy", "AUTO")
                            FnAssignToDS(dsobj, "LstApprvdDt", strDtTime)
                        End If
                        XMLstr1 = objthedll.FnDSToXML(dsobj)
                        ' The "0" path inserts with IsAudit "Y" and never sets strflag, so no
                        ' unauthorized-store entry is written for it.
                        If strUnadded(0) = "0" Then
                            IsAudit = "Y"
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, XMLstr1, IsAudit, strmode, strLang)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                        Else
                            ' The non-zero path inserts with IsAudit "N". On success the database
                            ' PK_IDs are copied into ds1 row by row by position, so the fetch must
                            ' return the same number and order of rows as the grid, or Rows(I)
                            ' throws.
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, XMLstr1, IsAudit, strmode, strLang)
                            If StrLclRet(0) = "-1" Then
                                Dim strdata() As String = objdal.FngetPrdIRDetlPKID(strunqid, strprdid, strcyid, strirtype, streffdt)
                                If strdata(0) = "1" Then
                                    dsfromdb = objthedll.FnXMLToDS(strdata(1), "")
                                    For I = 0 To ds1.Tables(0).Rows.Count - 1
                                        ds1.Tables(0).Rows(I).Item("PKID") = dsfromdb.Tables(0).Rows(I).Item("PK_ID")
                                    Next
                                End If
                                strxml = objthedll.FnDSToXML(ds1)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = strxml
                                strflag = "-1"
                            End If
                        End If
                        If Not StrLclRet(0) = "-1" Then
                            strFlg = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        strUnadded = objuna.FnChkApprv(strunqid, strMnuID)
                        ' When FnChkApprv returns "0", the record is updated directly with mode
                        ' "A" and audit "Y". strflag stays unset, so the unauthorized store is
                        ' left alone.
                        If strUnadded(0) = "0" Then
                            FnAssignToDS(dsobj, "LstModBy", strUsrID)
                            FnAssignToDS(dsobj, "LstModDt", strDtTime)
                            strxml = objthedll.FnDSToXML(dsobj)
                            StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, "A", "Y", strLang, strRev)
                            If Not StrLclRet(0) = "-1" Then
                                strFlg = "0"
                            End If
                        Else
                            strupdate = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")
                            strxml = objthedll.FnDSToXML(dsobj)
                            If strupdate(0) = "0" Then
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, IsAudit, strmode, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    strFlg = "0"
                                End If
                                strflag = "-1"
                                If Not StrLclRet(0) = "-1" Then
                                    strFlg = "0"
                                End If
                            Else
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, IsAudit, strmode, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    strFlg = "0"
                                Else
                                    strflag = "1"
                                End If
                            End If
                        End If
                    Else
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' The message is chosen by mode alone, P006 for NC and GC and P001 for MC,
                    ' whatever the outcome. Failures are reported through the status instead.
                    If strmode = "NC" Or strmode = "GC" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                    End If
                    If Not StrLclRet(0) = "-1" Then
                        strFlg = "0"
                    End If
                    ' Every grid row is re-marked "U" after the save. The XML stored for approval
                    ' and returned to the screen then no longer carries "NI" rows.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml")
                    dsdel = objthedll.FnXMLToDS(strxml, "")
                    For I = 0 To dsdel.Tables(0).Rows.Count - 1
                        dsdel.Tables(0).Rows(I).Item("GrdRecStatus") = "U"
                    Next
                    strxml = objthedll.FnDSToXML(dsdel)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = strxml
                    ' Rebuilt from dsobj so the stored XML includes the CrtdBy, Approve and
                    ' related columns added above.
                    XMLStr = objthedll.FnDSToXML(dsobj)
                    If strflag = "-1" Then
                        ' With a parent menu set, a parent with no pending entry gets ParentXML
                        ' inserted first. This screen's entry is written only if that insert
                        ' returns "-1", and the latch is set otherwise.
                        If Not _ParentMnuId = "" Then
                            strUnadded = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                            If strUnadded(0) = "0" Then
                                strUnadded = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                If strUnadded(0) = "-1" Then
                                    strUnadded = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, XMLStr)
                                    If Not strUnadded(0) = "-1" Then
                                        strFlg = "0"
                                    End If
                                Else
                                    strFlg = "0"
                                End If
                            Else
                                strUnadded = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, XMLStr)
                                If Not strUnadded(0) = "-1" Then
                                    strFlg = "0"
                                End If
                            End If
                        Else
                            strUnadded = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, XMLStr)
                            If Not strUnadded(0) = "-1" Then
                                strFlg = "0"
                            End If
                        End If
                    ElseIf strflag = "1" Then
                        strUnadded = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, XMLStr, strUsrID, strDtTime)
                        If Not strUnadded(0) = "-1" Then
                            strFlg = "0"
                        End If
                    End If
                    ' A GC save also deletes the draft it came from. A failed delete appends P027
                    ' and rolls back the whole save.
                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If ((Not StrLclRet(0) = "-1")) Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            strFlg = "0"
                        End If
                    End If
                    If (strFlg = "-1") Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0" : TxnFlag = False
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrRet
                ' NF stores strscreenxml, the incoming screen as captured in FnAssgnEvToStr, as a
                ' new draft. The draft call's own status decides commit or rollback.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tvRepeatableRead)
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
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If
                    Return StrRet
                Case "GF"
                    Dim dsXml As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tvRepeatableRead)
                    TxnFlag = True
                    ' GF updates the draft whose key is HDU_PK_ID. The reply XML is built from the
                    ' empty dsXml together with the message.
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsXml, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsXml, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If
                    Return StrRet
                Case "A"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tvRepeatableRead)
                    TxnFlag = True
                    ' FnApprove's code selects the branch. "1" applies the approval, "2" to "5"
                    ' only choose a message, and "2" also forces a commit.
                    strUnadded = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    Dim strIsAudit As String = "Y"
                    If strUnadded(0) = "1" Then
                        Dim dsRtvVal As New DataSet
                        Dim dsXml As New DataSet
                        Dim dscstm As New DataSet
                        Dim str As String
                        dsRtvVal = objthedll.FnXMLToDS(strUnadded(1), "")
                        ' The pending record sits as XML in the first cell of the outer result,
                        ' which is why it is parsed a second time.
                        dsXml = objthedll.FnXMLToDS(dsRtvVal.Tables(0).Rows(0).Item(0), "")
                        dscstm = dsXml.Copy()
                        Dim k1 As Integer
                        Dim dscopy As New DataSet
                        ' Every outer column after the first (the XML cell) is copied into dscstm
                        ' as a column set on all rows. An outer row with columns 0 to 3, for
                        ' example, adds columns 1, 2 and 3.
                        For k1 = 1 To dsRtvVal.Tables(0).Columns.Count - 1
                            FnAssignToDS(dscstm, dsRtvVal.Tables(0).Columns(k1).ToString, dsRtvVal.Tables(0).Rows(0).Item(k1))
                        Next
                        strxml = objthedll.FnDSToXML(dscstm)
                        ' A successful update is followed by removal of the pending entry. P003 or
                        ' E014 is picked from the combined result.
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strIsAudit, strLang, strRev)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            LblErrMstr = "P003"
                        Else
                            LblErrMstr = "E014"
                        End If
                    ElseIf strUnadded(0) = "2" Then
                        LblErrMstr = "P014"
                        ' For code "2", slot 0 is forced to "-1" so the transaction commits. Codes
                        ' "3", "4" and "5" leave StrLclRet(0) unchanged, so the commit decision
                        ' uses whatever it already held.
                        StrLclRet(0) = "-1"
                    ElseIf strUnadded(0) = "3" Then
                        LblErrMstr = "P007"
                    ElseIf strUnadded(0) = "4" Then
                        LblErrMstr = "V040"
                    ElseIf strUnadded(0) = "5" Then
                        LblErrMstr = "P008"
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, LblErrMstr, "PROCESS", objthedll.FNReadResource(LblErrMstr, "en-US", "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "R"
                    IsAudit = "N"
                    Dim UnAuthXML As String
                    ' Dropping these two tables keeps them out of strxml. The reply built from
                    ' dsobj afterwards also lacks them.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    dsobj.Tables.Remove("TBLOMTASK")
                    strxml = objthedll.FnDSToXML(dsobj)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tvRepeatableRead)
                    TxnFlag = True
                    ' The table update with mode "R" and audit "N" runs only if the reject returns
                    ' "-1". Either failure appends E001 and rolls back.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, IsAudit, strLang, strRev)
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
                        StrLclRet(0) = "-1" : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : TxnFlag = False
                    End If
                    ' Rebuilt so the reply carries the final StrErrMsg, whichever branch ran.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
            End Select
        Catch
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
        ' Reached only when strmode matches none of the cases.
        Return Nothing
    End Function
    ''' <summary>
    ''' Recomputes the control task list for a UI event without opening a connection or calling
    ''' FnAssgnEvToStr. ctrlname, Eventname and CtrlSpecvalue are not read.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal CtrlSpecvalue As String = "")
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Cleared first because FnTask only appends rows. Without clearing, tasks from the
            ' incoming XML would be returned alongside the new ones.
            ds.Tables("TBLOMTASK").Rows.Clear()
            ' FnTask changes ds in place. Its return value is not used.
            FnTask(ds)
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills one TBLOMTASK row with a control ID and display flags. Any flag left as vbNullChar is
    ''' written as an empty string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim I As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                I += 1
                If Not dsTask.Tables("TBLOMTASK").Rows.Count > I Then
                    Dim newdrTask As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(newdrTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(I).Item("CTLID") = CtlID
            If Not yRnEnable = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ENABLE") = ""
            End If
            If Not yRnVisible = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("READONLY") = ""
            End If
            If Not yRnRowHide = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("CLEARCTL") = ""
            End If
            ' VB treats Nothing as equal to an empty string in string comparison, so both Nothing
            ' and "" produce an empty FOCUSTOCTRL.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(I).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(I).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the first screen for a new record. The header currency is set to "INR" and the
    ''' operating branch comes from the evBrId event value.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnallowoverride As Boolean) As String()
        Try
            Dim dsdet As New DataSet
            Dim dsOperBrn As New DataSet
            Dim strprdid As String
            dsdet.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsdet, StrErrMsg, _ScrXmlSchema)
            ' This second parse fills dsOperBrn, whose first table holds the event values such as
            ' evBrId.
            objxmlmsg.FuncGetXMLString(strxml, dsOperBrn, dsdet, StrErrMsg)
            ' Also sets the shared fields from the same XML. The throw-on-missing checks in
            ' FnAssgnEvToStr therefore apply to the initial screen too.
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)
            strprdid = dsobj.Tables(strTblName).Rows(0).Item("PrdID")
            dsdet.Tables("SAM_tPrdIRHdr").Rows(0).Item("CyID") = "INR"
            dsdet.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = dsOperBrn.Tables(0).Rows(0).Item("evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdet, StrErrMsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds two task rows, a TXT control and a TTF control, for each of the duration, amount and
    ''' percentage slab types, six rows in all. ds is changed in place, and the function itself
    ''' returns Nothing.
    ''' </summary>
    Public Function FnTask(ByVal ds As DataSet) As DataSet
        Try
            ' A non-blank slab type enables its controls with ENABLE "y". A blank one disables
            ' them with "n". VISIBLE is "y" either way, and the other flags are "n".
            If Not ds.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = "" Then
                FnTaskGroup(ds, "TXTDurSlab", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            Else
                FnTaskGroup(ds, "TXTDurSlab", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            End If
            If Not ds.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = "" Then
                FnTaskGroup(ds, "TXTAmtSlab", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            Else
                FnTaskGroup(ds, "TXTAmtSlab", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

            End If

            If Not ds.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = "" Then
                FnTaskGroup(ds, "TXTPerSlab", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

            Else
                FnTaskGroup(ds, "TXTPerSlab", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gets the next sequence value for strPurpose in two steps. GetNextValue supplies ClientVal,
    ''' and SetNextValue with that ClientVal supplies the Value returned.
    ''' </summary>
    Public Function FuncGenChrgID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim dsClntVl As New DataSet
        Dim dsGetValue As New DataSet
        Dim strClntVal As String
        Try
            With objSeqGen
                dsClntVl = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                ' When GetNextValue returns no table or no row, the function ends without a Return
                ' and yields Nothing.
                If dsClntVl.Tables.Count > 0 Then
                    If dsClntVl.Tables(0).Rows.Count > 0 Then
                        strClntVal = dsClntVl.Tables(0).Rows(0).Item("ClientVal")
                        dsGetValue = objthedll.FnXMLToDS(.SetNextValue(strunqid, strClntVal, strPurpose, "", ""), "")
                        Return dsGetValue.Tables(0).Rows(0).Item("Value")
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record for mode D inside one transaction. Any other mode does nothing, leaves
    ''' the transaction for the Finally block to roll back, and still returns status "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean)
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tvRepeatableRead)
            TxnFlag = True
            strxml = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' If the first check returns "-1", pending entries and then the stored record
                    ' are deleted. Otherwise the second check must return "-1" for the same
                    ' deletes to run, and failing that V099 is appended.
                    StrLclRet(0) = objdal.FnPrdIRDetAppChk(strunqid, strprdid, strcyid, strirtype, streffdt)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        ' When the pending-entry delete fails, its array stays in StrLclRet and no
                        ' message is added. The non-"-1" status then triggers the rollback.
                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strcyid, strirtype, streffdt, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' When the table delete fails, its own message replaces StrErrMsg
                                ' and slot 0 becomes "0" so the rollback runs.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnPrdIRseditChk(strunqid, strprdid, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strcyid, strirtype, streffdt, strLang)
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
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid) : StrRet(0) = "0" : TxnFlag = False
                    End If
            End Select
            ' Slot 1 of the result is always the screen XML with the accumulated messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Returns list XML for a drop-down purpose. The three slab purposes filter the SlabDet XML
    ''' carried in TBLCONTROL, and every other purpose is passed to objsys.FnRtnListItem.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            Dim dsTmp As New DataSet
            Dim colRecID As New Collection
            Dim colRecName As New Collection
            Dim ds As New DataSet
            Dim prdIdHis As String
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' This key joins user, screen and time, while FnAssgnEvToStr joins user, menu and
            ' time. The two methods therefore use different keys for the same user.
            strunqid = strUsrID & strScrID & strDtTime
            dsobj = New DataSet
            Dim dsSlab As New DataSet
            Dim dsActDesc As New DataSet
            Dim dtActDesc As New DataTable
            objsys.FuncInitComp()
            Select Case purpose
                Case "Amount", "Duration", "Percentage"
                    ' With no SlabDet, the XML of a new, empty dataset is returned.
                    If IsDBNull(ds.Tables("TBLCONTROL").Rows(0).Item("SlabDet")) = True OrElse ds.Tables("TBLCONTROL").Rows(0).Item("SlabDet") = "" Then
                        Return objthedll.FnDSToXML(dsobj)
                    Else
                        strxml = ds.Tables("TBLCONTROL").Rows(0).Item("SlabDet")
                        dsSlab = objthedll.FnXMLToDS(strxml, "")
                        Dim rwact As DataRow
                        rwact = dtActDesc.NewRow()
                        Dim i As Int32
                        Dim objrows() As Object
                        ' Copying the schema first lets the filtered rows load into a table with
                        ' the same columns as the slab table.
                        Dim str As String = dsSlab.GetXmlSchema.ToString()
                        Dim objst As Object = New System.IO.StringReader(str)
                        dsActDesc.ReadXmlSchema(objst)
                        ' Selects rows whose SlabType equals the purpose. For purpose "Amount" the
                        ' filter is SlabType='Amount'.
                        objrows = dsSlab.Tables(0).Select("SlabType='" & purpose & "'")
                        For i = 0 To objrows.Length - 1
                            Dim objr As Object() = CType(objrows(i), DataRow).ItemArray
                            ' No primary key is defined, so each LoadDataRow call adds a row. With
                            ' False the rows keep the Added state.
                            dsActDesc.Tables(0).LoadDataRow(objr, False)
                        Next
                        Return objthedll.FnDSToXML(dsActDesc)
                    End If
                Case Else
                    dsobj = objsys.FnRtnListItem(strunqid, purpose, colRecID, colRecName)
                    Return objthedll.FnDSToXML(dsobj)
            End Select
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region " Private Functions"

    'Desc   : Function to Add the Items, Before Processing.

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Sets column ItmName to ItmVal on every row of the first table, adding it as a string
        ' column if it is missing. A table with no rows gets the column but no values.
        Dim FldExst As Boolean = False
        Dim c As New DataColumn
        Try
            'To Check whether the Field is Already Exists in the Dataset

            Dim i As Integer
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    FldExst = True
                    Exit For
                End If
            Next
            'if the Field Doesnt Exists, to Add the Coulmn to the Dataset.
            If Not FldExst Then
                ' The added column is typed String, so the value is stored through ToString.
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            'To Assign the Value to the Field for All Rows.
            Dim IntCnt As Integer
            For IntCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmName = "" Then
                    DSet.Tables(0).Rows(IntCnt).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)

        ' Sets one cell in the first table by row index. The column is added only on the call for
        ' row 0, so calls for a new column must begin at row 0, and calling row 0 when the column
        ' already exists throws.
        Try
            'To Add the Coulmn to the Dataset.
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        ' Parses incoming XML into DS and loads every shared field the other methods depend on. A
        ' missing table, row or column throws, and the exception is rethrown to the caller.
        Try
            ' DS is replaced, not reused, so any earlier dsobj contents are discarded on each
            ' call.
            DS = New DataSet
            Dim ds1 As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' This second parse fills ds1, whose first table holds the ev* event values: screen,
            ' user, operation tag, menu, branch, date-time and language.
            objxmlmsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
            strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
            strmode = ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
            stropbrid = ds1.Tables(0).Rows(0).Item("evBrId")
            strDtTime = ds1.Tables(0).Rows(0).Item("evDateTime")
            ' Table 0 is taken as the main table. strTblName then names it for the later PrdID,
            ' CyID and IRType reads, and FnAssignToDS writes to this same table.
            strTblName = DS.Tables(0).TableName
            ' Connection and transaction key. User U1, menu M1 and time T give "U1M1T".
            strunqid = strUsrID & strMnuID & strDtTime
            DS.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
            strconn = objconfig.GetCnStr
            strprdid = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strcyid = DS.Tables(strTblName).Rows(0).Item("CyID")
            strLang = ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
            strirtype = DS.Tables(strTblName).Rows(0).Item("IRType")
            streffdt = DS.Tables("SAM_tPrdIRHdr").Rows(0).Item("EffDate")
            strKyFlds = DS.Tables(0).Columns("PrdID").ColumnName
            strdispfld = DS.Tables(strTblName).Rows(0).Item("EffDate")
            strScrMVal = DS.Tables("SAM_tPrdIRHdr").Rows(0).Item("PrdID") + "|" + DS.Tables("SAM_tPrdIRHdr").Rows(0).Item("CyID") + "|" + DS.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRType") + "|" + DS.Tables("SAM_tPrdIRHdr").Rows(0).Item("EffDate")
            ' Snapshot of the screen as received, except for OpBrid. Modes NF and GF store it as
            ' the draft body.
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") 'assigns the Primary Key 
            strRev = DS.Tables("SAM_tPrdIRHdr").Rows(0).Item("IsRevActLvl")


        Catch ex As Exception
            Throw

        End Try
    End Function

    Private Function FnAssignDescrFlds(ds As DataSet, prdid As String)
        ' Looks up the product description by prdid. Only a result of "-1" adds DPrdID, from the
        ' first row's Prddesc, to every row of table 0. Any other result leaves ds unchanged.
        Try
            Dim dsDescrDtls As New DataSet
            Dim strDesc() As String = objdal.FnGetDescFld(strunqid, prdid)
            If strDesc(0) = "-1" Then
                dsDescrDtls = objthedll.FnXMLToDS(strDesc(1), "")
                FnAssignToDS(ds, "DPrdID", dsDescrDtls.Tables(0).Rows(0).Item("Prddesc"))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace

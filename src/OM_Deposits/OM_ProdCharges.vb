Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.DateTime
Imports System.Exception
Imports System.IO
Imports System.Convert
Imports TTDataAccess.FRW.TTDataAccess


Namespace OM_DEPOSITS

''' <summary>
''' Serves a product-charge maintenance screen that exchanges XML strings with its caller. Each
''' request is turned into a DataSet plus entity variables, and the reply is a status code with a
''' rebuilt XML message. FnFetchFrmDB, FnSetToDB, FnDeleteFrmDB and FnInitPage first call
''' FnAssgnEvToStr, which parses the request and fills the shared mode, key and connection fields
''' read by later steps, so those fields always reflect the latest call. FnFetchFrmDB reads a record
''' from the main, pending-approval, draft or history stores. FnSetToDB saves, drafts, approves or
''' rejects inside one transaction per call. Connections are keyed by strunqid and closed in
''' Finally.
''' </summary>
Public Class OM_ProdCharges

    ''' <summary>
    ''' Messages are added to this with FuncAppendMessage. Because it is a field, messages appended
    ''' by one call stay for later calls on the same instance unless a branch replaces it with a
    ''' validation result.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strDtTime, strconn As String
    ''' <summary>
    ''' Built in FnAssgnEvToStr from user ID, menu ID and timestamp. Every connection, transaction,
    ''' sequence and data-access call is keyed by it, so it must be set before FuncCreateConnection
    ''' runs.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Three-element reply array shared across calls: element 0 carries the status code ("-1" for
    ''' success in most branches) and element 1 the reply XML. FnFetchFrmDB declares a local StrRet
    ''' that hides this field.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    ''' <summary>
    ''' Holds the reply of the latest validation or data-access call. Several branches return this
    ''' array itself after overwriting element 1 with the reply XML.
    ''' </summary>
    Private StrLclRet(2) As String
    ''' <summary>
    ''' strmode is set from evOprtnTag by FnAssgnEvToStr and picks the Select Case branch in each
    ''' database entry point.
    ''' </summary>
    Private struniqueid, strmode, strCrtdBy As String
    ''' <summary>
    ''' strScrMVal is the pipe-joined key PrdID|CyID|ChrgID built in FnAssgnEvToStr. The
    ''' pending-approval and draft calls use it to address the record.
    ''' </summary>
    Private strScrMVal, strScrID As String
    Private strUsrID, strKyFlds, strPKID As String
    Private strTblName, stropbrid As String
    Private strdispfld As String
    Private strMnuID As String
    Private strLang As String
    Private strxml, strscreenxml As String
    Private strprdid, strcyid, strlinkid As String
    Private strsel() As String
    Private colnEntVar() As Collection
    Private colparam, colln As Collection
    Private dsun As New DataSet
    Private dsnew As New DataSet
    ''' <summary>
    ''' The screen DataSet parsed from the current request. FnAssgnEvToStr replaces it on each call,
    ''' and the fetch branches copy stored values into it before it is serialised back.
    ''' </summary>
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private strchrgid As String
    ''' <summary>
    ''' True between FuncBeginTransaction and the matching commit or rollback. The Finally blocks
    ''' roll back while it is still True, which covers an exception or early return in the middle of
    ''' a transaction.
    ''' </summary>
    Private TxnFlag As Boolean
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Helper objects are created once per instance and shared by all methods. objxmlmsg parses
    ''' requests with FuncGetXMLString and builds replies with FuncSetXMLString, and objDATxn owns
    ''' the connection and transaction keyed by strunqid.
    ''' </summary>
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New THEMEPROCBS.BL_DEPOSITS.BL_ProdCharges
    Dim objdal As New THEMEPROCBS.DAL_DEPOSITS.DAL_ProdCharges
    ''' <summary>
    ''' Sequence generator, used by FuncGenChrgID to draw new charge IDs.
    ''' </summary>
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator


    ''' <summary>
    ''' Returns a two-value reply for the mode in evOprtnTag: element 0 is the status and element 1
    ''' the screen XML with any messages. The connection opened here is closed in Finally whatever
    ''' the outcome, and exceptions are rethrown unchanged.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()

        Try
            Dim StrRet(2) As String
            Dim dtCharge, dtPrd As New DataTable
            Dim dschrg, dsPrdUn As New DataSet
            Dim strprd As String

            'Assign values in XML to variables
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            'Function is called to create the connection with the transaction ID
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strprd = dsobj.Tables(strTblName).Rows(0).Item("PrdID")

            'Check if the set is New or Modify
            Select Case strmode
                ' New record: validation must return "-1", and then product and charge
                ' descriptions are filled in before the reply is built. Any other result returns
                ' status "1" with the validation message.
                Case "N"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption

                    ' Call the business validate to validate the values
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    'Validation success if the result of validation is "-1"
                    If StrLclRet(0) = "-1" Then
                        ' FnAssignDescrFlds writes DPrdID and DChrgID into every row of dsobj's
                        ' first table, so the XML built on the next line carries the descriptions.
                        FnAssignDescrFlds(dsobj, strprdid, strchrgid)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Set the value of  result and the XML message as the result of the above call DB and return to Cient
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    Else
                        'If validation has any error then return the error message
                        StrErrMsg = StrLclRet(1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                    End If

                ' Modify: a validation result of "1" goes on to load the record, and any other
                ' value is returned as an error with status "1". The pending-approval store is
                ' checked before the main tables.
                Case "M"
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "1" Then
                        ' The status from FnFetchFrmUnAuth picks the path: "6" adds message P009,
                        ' and "0" means no pending entry, so the main tables are read. Any other
                        ' value means a pending entry exists, and that entry is shown instead.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", "en-US", "MSG"), "")
                            ' The reply is built from the ds field rather than dsobj, and
                            ' StrRet(0) keeps "6".
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        Else
                            If Not (StrRet(0) = "0") Then
                                ' The pending entry arrives wrapped: the first cell of the first
                                ' row holds the record's own XML, so it is parsed twice to reach
                                ' the screen tables.
                                dsun = objthedll.FnXMLToDS(StrRet(1), "")
                                ds = objthedll.FnXMLToDS(CType(dsun.Tables(0).Rows(0)(0), String), "")
                                If ds.Tables(0).Rows.Count > 0 Then
                                    ' Function is called to reset the record status variables and column values  to the default value
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    Dim dsSendToEditStatus As New DataSet


                                    'RecModified Status
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                                    ' FnFetchRecStat returns "1" when it finds status data. Its
                                    ' SendToEdit, LstModBy and LstModDt columns then feed the
                                    ' modified-status, modified-by and modified-date entity
                                    ' variables; otherwise those variables keep the defaults set
                                    ' above.
                                    If StrLclRet(0) = "1" Then
                                        dsSendToEditStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsSendToEditStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModDt"))
                                    End If

                                    FnAssignDescrFlds(ds, strprdid, strchrgid)
                                    ' OpbrId is reset to the caller's branch, so the reply carries
                                    ' the current branch rather than the stored one.
                                    ds.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = stropbrid
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                    ' StrRet(0) returned here is still the status code from
                                    ' FnFetchFrmUnAuth, not "-1". When ds has no rows, execution
                                    ' falls through to the final Return with that same array.
                                    Return StrRet

                                End If
                            Else
                                ' With no pending entry, header and detail rows come from the main
                                ' tables as a two-table DataSet: table 0 is the header and table 1
                                ' the detail.
                                strsel = objdal.FngetPrdChrgDetl(strunqid, strprdid, strcyid, strchrgid)
                                If strsel(0) = "1" Then

                                    dsHis = objthedll.FnXMLToDS(strsel(1), "")
                                    dsHis.Tables(0).TableName = "SAM_tPrdChrgHdr"
                                    dsHis.Tables(1).TableName = "SAM_tPrdChrgDETL"

                                    ' Only the slab types, the override flag and PrdChrgID are
                                    ' taken from the stored header. The other screen fields keep
                                    ' the values the caller sent.
                                    dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                                    dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                                    dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PercSlabType") = dsHis.Tables(0).Rows(0).Item("PercSlabType")
                                    dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("Allowoverride") = dsHis.Tables(0).Rows(0).Item("Allowoverride")
                                    dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdChrgID") = dsHis.Tables(0).Rows(0).Item("PrdChrgID")

                                    ' The header table is dropped, so only the detail rows,
                                    ' renamed ITEMDET under a NewDataSet root, are turned by
                                    ' FnXMLInAttrFrmt into the grid XML held in
                                    ' ChargeDetails_GrdXml. The V and H branches repeat this
                                    ' reshaping.
                                    dsHis.Tables.Remove("SAM_tPrdChrgHdr")
                                    dsHis.Tables("SAM_tPrdChrgDETL").TableName = "ITEMDET"
                                    dsHis.DataSetName = "NewDataSet"
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                                    '1> SendToEdit status is 'N'
                                    'This function will set all the record status variables to the default value
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                    Dim dsSendToEditStatus As New DataSet
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                                    If StrLclRet(0) = "1" Then
                                        dsSendToEditStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsSendToEditStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModDt"))
                                    End If

                                    'If Successfully fetched then return the XML string
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = stropbrid
                                    FnAssignDescrFlds(dsobj, strprdid, strchrgid)
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    StrRet(0) = "-1"
                                    Return StrRet

                                Else
                                    ' When FngetPrdChrgDetl does not return "1", the reply is
                                    ' status "1" with message V017.
                                    StrRet(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrRet
                                End If

                            End If
                        End If


                    Else

                        StrRet(0) = "1"
                        'Else if Unathorized record exists, then return the error message
                        StrErrMsg = StrLclRet(1)
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet

                    End If

                ' Loads the pending-approval copy by HDU_PK_ID. A strPKID of "-1" returns status
                ' "0" with message V017 and skips the lookup.
                Case "U"
                    If strPKID = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strUnAuthRet() As String
                    strUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced by the wrapper returned from FnGETUnAuth. The record XML
                    ' sits in its first cell and is parsed into dsUnAuth.
                    dsobj = objthedll.FnXMLToDS(strUnAuthRet(1), "")
                    Dim dsUnAuth As New DataSet
                    dsUnAuth = objthedll.FnXMLToDS(CType(dsobj.Tables(0).Rows(0).Item(0), String), "")
                    'RecModified Status
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    ' Product, currency and charge keys are re-read from the pending copy and
                    ' overwrite the values from the request, so FnFetchRecStat below looks up the
                    ' stored record's keys.
                    strprdid = CType(dsUnAuth.Tables(strTblName).Rows(0).Item("PrdID"), String)
                    strcyid = CType(dsUnAuth.Tables(strTblName).Rows(0).Item("CyID"), String)
                    strchrgid = CType(dsUnAuth.Tables(strTblName).Rows(0).Item("ChrgID"), String)
                    Dim dsSendToEditStatus As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                    If StrLclRet(0) = "1" Then
                        dsSendToEditStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsSendToEditStatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    dsUnAuth.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = stropbrid
                    Dim str As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsUnAuth, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = str
                    Return StrRet

                Case "G"      'Value Fetched from the Draft Table
                    Dim dsDr As New DataSet
                    Dim strDraftRet() As String
                    ' The draft XML is unwrapped by the same two-step parse. HDU_PK_ID and OpbrId
                    ' are then re-stamped, so a later "GF" or "GC" call addresses this draft and
                    ' the current branch. This branch has no Return of its own and leaves through
                    ' the final Return StrRet.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsDr = objthedll.FnXMLToDS(strDraftRet(1), "")
                    dsdraft = objthedll.FnXMLToDS(CType(dsDr.Tables(0).Rows(0).Item(0), String), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    dsdraft.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = stropbrid
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    StrRet(0) = "-1"

                ' Here validation must return "1" to continue. Any other result is returned with
                ' status "1" and the validation message. The stored record then fills the grid as
                ' in the modify path.
                Case "V"
                    objbl.ScrXmlCaption = ScrXmlCaption
                    objbl.ScrXmlSchema = ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If Not (StrLclRet(0) = "1") Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "1"
                        Return StrLclRet
                    End If

                    Dim strPrdDetl() As String
                    strPrdDetl = objdal.FngetPrdChrgDetl(strunqid, strprdid, strcyid, strchrgid)
                    If strPrdDetl(0) = "1" Then

                        dsHis = objthedll.FnXMLToDS(strPrdDetl(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPrdChrgHdr"
                        dsHis.Tables(1).TableName = "SAM_tPrdChrgDETL"

                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PercSlabType") = dsHis.Tables(0).Rows(0).Item("PercSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("Allowoverride") = dsHis.Tables(0).Rows(0).Item("Allowoverride")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdChrgID") = dsHis.Tables(0).Rows(0).Item("PrdChrgID")

                        dsHis.Tables.Remove("SAM_tPrdChrgHdr")

                        dsHis.Tables("SAM_tPrdChrgDETL").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                        'RecModified Status
                        '1> SendToEdit status is 'N'
                        'This function will set all the record status variables to the default value
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsSendToEditStatus As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                        If StrLclRet(0) = "1" Then

                            dsSendToEditStatus = objthedll.FnXMLToDS(StrLclRet(1), "")

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsSendToEditStatus.Tables(0).Rows(0).Item("SendToEdit"))

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModBy"))

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        'If Successfully fetched then return the XML string
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = stropbrid
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        ' When the record cannot be read, the reply is status "1" with message
                        ' P019.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                        Return StrRet
                    End If


                ' HDU_PK_ID is used as the link ID for FngetPrdChrgDetl_H. When that call does not
                ' return "1", the branch falls through to the final Return with StrRet untouched.
                ' The later FnFetchRecStat call still uses the keys from the request, not those of
                ' the history row.
                Case "H"

                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption


                    strlinkid = CType(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)

                    Dim strPrdDetl() As String
                    strPrdDetl = objdal.FngetPrdChrgDetl_H(strunqid, strlinkid)
                    If strPrdDetl(0) = "1" Then

                        dsHis = objthedll.FnXMLToDS(strPrdDetl(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPrdChrgHdr"
                        dsHis.Tables(1).TableName = "SAM_tPrdChrgDETL"

                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PercSlabType") = dsHis.Tables(0).Rows(0).Item("PercSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("Allowoverride") = dsHis.Tables(0).Rows(0).Item("Allowoverride")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdChrgID") = dsHis.Tables(0).Rows(0).Item("PrdChrgID")

                        dsHis.Tables.Remove("SAM_tPrdChrgHdr")
                        dsHis.Tables("SAM_tPrdChrgDETL").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"

                        dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsSendToEditStatus As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                        If StrLclRet(0) = "1" Then
                            dsSendToEditStatus = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsSendToEditStatus.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsSendToEditStatus.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    End If

            End Select
            ' Reached by "N", by "G", by the "M" paths without their own Return, by "H" when
            ' nothing is found, and by any unlisted mode, where both elements are still Nothing.
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and failure alike, so the connection for strunqid is always
            ' released. This method begins no transaction, so nothing is rolled back here.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Writes the screen record for the mode in evOprtnTag. Each listed mode opens a transaction
    ''' and commits only when all its steps report success. The reply's element 1 is the screen XML
    ''' with the accumulated messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()


        Try
            Dim strgetid() As String
            Dim strgetpk(2) As String
            Dim dsun As New DataSet
            Dim dsInp, dsRec As New DataSet
            Dim strrecst() As String
            Dim dsCutOff As New DataSet
            Dim StrRetUn() As String
            Dim strreckst As String
            Dim strApproveReject, strRecModStatus As String
            Dim i As Integer
            Dim dsdom As New DataSet
            Dim strRowXml As String
            Dim dsXmlOut As New DataSet
            Dim dsgrid As New DataSet
            Dim AppRejStatus As String
            Dim idx As Integer

            ' strreckst starts at "-1" (success), and any failing step sets it to "0". The commit
            ' decision at the end of the NC/GC/MC branch reads only this flag.
            strreckst = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            'Data Access object creation and connection creation
            objDATxn.FuncCreateConnection(strunqid, strconn)

            'Check the mode selected
            Select Case strmode

                ' NC, GC and MC share one save path. GC also deletes the draft at strPKID, NC and
                ' GC report P006, and MC reports P001. strRecModStatus "N" is what inserts needing
                ' approval receive.
                Case "NC", "GC", "MC"
                    strRecModStatus = "N"

                    ' Function to set Record status 
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption

                    ' Begin Transaction
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True

                    ' dsXmlOut is a copy without the control-definition and task tables. It is
                    ' used only to read the grid XML, so removing its tables leaves dsobj intact.
                    dsXmlOut = dsobj.Copy
                    dsXmlOut.Tables.Remove("TBLCONTROLDEF")
                    dsXmlOut.Tables.Remove("TBLOMTASK")

                    ' An empty PrdChrgID gets the next "CHRGID" sequence value. An existing ID is
                    ' kept, so saving an existing header draws no new number.
                    If dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdChrgID") = "" Then

                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdChrgID") = FuncGenChrgID(strunqid, "CHRGID")


                    End If

                    strxml = dsXmlOut.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml")
                    dsnew = objthedll.FnXMLToDS(strxml, "")


                    ' Only grid rows marked "NI" receive the header's PrdChrgID. For example, with
                    ' ID 105 and rows marked NI, U, NI, rows 0 and 2 get 105 and row 1 keeps its
                    ' own value. The updated grid is then written back and parsed again into
                    ' dsCutOff.
                    For i = 0 To dsnew.Tables(0).Rows.Count - 1
                        If dsnew.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                            dsnew.Tables(0).Rows(i).Item("PrdChrgID") = dsobj.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdChrgID")
                        End If
                    Next
                    strxml = objthedll.FnDSToXML(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml") = strxml
                    dsCutOff = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml"), "")

                    'BL Validation
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    'Check the status of validation
                    If StrLclRet(0) = "-1" Then
                        'Success
                        ' Check configuration maintenance to know if authorisation flow is required or not
                        strgetid = objuna.FnChkApprv(strunqid, strMnuID)
                        ' A first element of "0" from FnChkApprv means no approval step, and the
                        ' record is stamped approved with LstApprvdBy "AUTO". Any other value
                        ' stamps it pending with Approve "N" and SendToEdit "Y".
                        If strgetid(0) <> 0 Then
                            'Authorization flow required. Set record status variables and column values
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")
                        Else
                            'No Authorization required. Set record status variables and column values
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "Y")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "N")
                            FnAssignToDS(dsobj, "LstApprvdBy", "AUTO")
                            FnAssignToDS(dsobj, "LstApprvdDt", strDtTime)
                        End If

                        ' strRowXml captures dsobj after the status stamps. It is rebuilt further
                        ' down after the grid statuses change, and that later copy is what the
                        ' pending-approval store receives.
                        strRowXml = objthedll.FnDSToXML(dsobj)

                        ' If Configuration maintanance is not zero then - insert into unauth table else insert into main table
                        If strgetid(0) = "0" Then   'Auth. not required
                            ' Without an approval step, the insert receives "Y" as record-modified
                            ' status. The approval path passes the "N" set at the top of the
                            ' branch.
                            strRecModStatus = "Y"
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strRowXml, strRecModStatus, strmode, strLang)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                        Else
                            'Insert to Unauth table if system is configured to authorize the record
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strRowXml, strRecModStatus, strmode, strLang)
                            If StrLclRet(0) = "-1" Then
                                ' After an insert that needs approval, the stored primary keys are
                                ' read back and copied into dsCutOff by row position: row i of the
                                ' grid gets PK_ID from row i of the result. The result must
                                ' therefore have at least as many rows as the grid.
                                ' strApproveReject "-1" then requests a new pending-approval
                                ' entry.
                                strgetpk = objdal.FngetPrdChrgPKID(strunqid, strprdid, strcyid, strchrgid)

                                If strgetpk(0) = "1" Then
                                    dsdom = objthedll.FnXMLToDS(strgetpk(1), "")
                                    For i = 0 To dsCutOff.Tables(0).Rows.Count - 1
                                        dsCutOff.Tables(0).Rows(i).Item("PKID") = dsdom.Tables(0).Rows(i).Item("PK_ID")
                                    Next
                                End If
                                strxml = objthedll.FnDSToXML(dsCutOff)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml") = strxml
                                strApproveReject = "-1"
                            End If
                        End If
                        'Success
                        If StrLclRet(0) <> "-1" Then
                            strreckst = "0"
                        End If
                    Else
                        ' A validation result of "1" takes the existing-record path. Without
                        ' approval, LstModBy and LstModDt are stamped and the main tables are
                        ' updated directly with mode "A". With approval, the pending store is
                        ' checked and the record is stamped pending.
                        If StrLclRet(0) = "1" Then

                            strgetid = objuna.FnChkApprv(strunqid, strMnuID)
                            'Check whether record exists in controlling table 
                            If strgetid(0) = "0" Then
                                FnAssignToDS(dsobj, "LstModBy", strUsrID)
                                FnAssignToDS(dsobj, "LstModDt", strDtTime)

                                strxml = objthedll.FnDSToXML(dsobj)
                                'Update in master table if record exists in master.
                                StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, "A", "Y", strLang)
                                If StrLclRet(0) <> "-1" Then
                                    strreckst = "0"
                                End If
                            Else

                                'get status of record present in unauth table
                                strrecst = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                                FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                                FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                                FnAssignToDS(dsobj, "Approve", "N")
                                FnAssignToDS(dsobj, "Reject", "N")
                                FnAssignToDS(dsobj, "SendToEdit", "Y")

                                strxml = objthedll.FnDSToXML(dsobj)
                                ' FnInsert is called whether or not a pending entry exists. What
                                ' differs is strApproveReject: "-1" adds a new pending entry
                                ' below, and "1" overwrites the existing one.
                                If strrecst(0) = "0" Then

                                    'if record does not exist in Unauth, insert record
                                    StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strRecModStatus, strmode, strLang)


                                    If StrLclRet(0) <> "-1" Then
                                        strreckst = "0"

                                    Else
                                        strApproveReject = "-1"
                                    End If
                                Else
                                    'if record exists in Unauth, it is updated there
                                    StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strRecModStatus, strmode, strLang)
                                    If StrLclRet(0) <> "-1" Then
                                        strreckst = "0"
                                    Else
                                        strApproveReject = "1"
                                    End If
                                End If
                            End If
                        Else
                            ' Any validation result other than "-1" or "1" returns at once with
                            ' the validation message. TxnFlag is still True, so the Finally block
                            ' rolls the open transaction back.
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet

                        End If
                    End If
                    If strmode = "NC" Or strmode = "GC" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                    End If
                    If StrLclRet(0) <> "-1" Then
                        strreckst = "0"
                    End If
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml")
                    dsgrid = objthedll.FnXMLToDS(strxml, "")
                    ' Every grid row is marked "U" before the record is serialised, so the copy
                    ' stored for approval and the reply both show all rows as existing.
                    For i = 0 To dsgrid.Tables(0).Rows.Count - 1
                        dsgrid.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                    Next
                    strxml = objthedll.FnDSToXML(dsgrid)


                    dsobj.Tables("TBLCONTROL").Rows(0).Item("ChargeDetails_GrdXml") = strxml

                    strRowXml = objthedll.FnDSToXML(dsobj)

                    'Check the status of approval and reject
                    If strApproveReject = "-1" Then
                        ' Product charges maintenance  maintenance is allowed in only one frame - A lookup based the key fields (PrdID, CyID and ChrgID)
                        ' As of now - the screen will contain only a lookup and grid. So - there is no other tab. So - if _ParentMnuId is not null (""), this implies that 
                        ' this is called from different screen. This is provied for safer side
                        If Not (_ParentMnuId = "") Then
                            'get status of record present in unauth table
                            StrRetUn = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)

                            ' The parent entry, holding _ParentXML, is added only when
                            ' FnFetchFrmUnAuth reports none ("0") under the parent menu, and the
                            ' screen's own entry follows only if that insert succeeds. When the
                            ' parent entry already exists, only the own entry is added.
                            If StrRetUn(0) = "0" Then

                                StrRetUn = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                If StrRetUn(0) = "-1" Then
                                    StrRetUn = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strRowXml)
                                    If StrRetUn(0) <> "-1" Then
                                        strreckst = "0"
                                    End If
                                Else
                                    strreckst = "0"
                                End If
                            Else
                                StrRetUn = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strRowXml)
                                If StrRetUn(0) <> "-1" Then
                                    strreckst = "0"
                                End If
                            End If
                        Else
                            StrRetUn = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strRowXml)
                            If StrRetUn(0) <> "-1" Then
                                strreckst = "0"
                            End If

                        End If
                    ElseIf strApproveReject = "1" Then

                        ' strApproveReject "1" overwrites the existing pending entry with the new
                        ' record XML. When strApproveReject was never set, as in the no-approval
                        ' path, neither branch runs.
                        StrRetUn = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strRowXml, strUsrID, strDtTime)
                        If StrRetUn(0) <> "-1" Then
                            strreckst = "0"
                        End If
                    End If

                    'Delete record from draft table also
                    If strmode = "GC" Then
                        ' GC removes the draft the record was opened from, keyed by strPKID from
                        ' HDU_PK_ID. A failure here marks the whole save failed and adds message
                        ' P027.
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strreckst = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                        End If
                    End If

                    ' This is the single commit point for the branch. All writes above share one
                    ' transaction, so any step that set strreckst to "0" undoes the main, pending
                    ' and draft writes together.
                    If strreckst = "-1" Then
                        'Successfully committed the transaction
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        'Transaction rollback in case of any failure
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        ' The returned array is StrLclRet, so its status is forced to "0" on
                        ' rollback. On commit it holds the "-1" left by the successful writes.
                        StrLclRet(0) = "0"
                        TxnFlag = False
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' Saves the screen XML captured by FnAssgnEvToStr as a new draft, with no
                ' validation. Success gives P005 and a commit, and failure gives P026 and a
                ' rollback.
                Case "NF"
                    ' Begin Transaction
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True

                    ' Insert call is made to insert the data entered into the draft table
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)

                    'Check if the insert was success or not 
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
                        'Transaction roll back in any case of failure
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrRet


                ' Overwrites the draft at HDU_PK_ID with the current screen XML. On failure,
                ' message E001 is added and the reply is built from the empty dsDr.
                Case "GF"

                    Dim dsDr As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"

                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDr, StrErrMsg)

                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    Return StrRet

                ' FnApprove's status decides the outcome. "1" moves the record to the main tables
                ' and deletes the pending entry. "2" commits with P014 and writes nothing here.
                ' "3", "4" and "5" roll back with P007, V040 and P008.
                Case "A"

                    ' Take the record from Un-Auth table based on the screen value and move it to main table
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True
                    StrRetUn = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    ' StrLclRet starts at "0", so every status except a fully successful "1" and
                    ' "2" leads to rollback.
                    StrLclRet = New String(2) {"0", "", ""}

                    strRecModStatus = "Y"
                    If StrRetUn(0) = "1" Then
                        dsInp = objthedll.FnXMLToDS(StrRetUn(1), "")
                        dsRec = objthedll.FnXMLToDS(dsInp.Tables(0).Rows(0)(0), "")
                        dsun = dsRec.Copy
                        ' The wrapper's first column holds the record XML. Each further column is
                        ' copied by name into every row of the record's first table, adding the
                        ' column if it is absent, before FnUpdate runs with record-modified status
                        ' "Y".
                        For idx = 1 To dsInp.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsun, dsInp.Tables(0).Columns(idx).ToString, dsInp.Tables(0).Rows(0)(idx))
                        Next

                        strxml = objthedll.FnDSToXML(dsun)

                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strRecModStatus, strLang)

                        If StrLclRet(0) = "-1" Then
                            ' The pending entry is deleted only after the main update succeeds.
                            ' P003 reports both steps succeeding, and E014 reports either one
                            ' failing.
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            AppRejStatus = "P003"
                        Else
                            AppRejStatus = "E014"
                        End If
                    ElseIf StrRetUn(0) = "2" Then
                        AppRejStatus = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf StrRetUn(0) = "3" Then
                        AppRejStatus = "P007"
                    ElseIf StrRetUn(0) = "4" Then
                        AppRejStatus = "V040"
                    ElseIf StrRetUn(0) = "5" Then
                        AppRejStatus = "P008"
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, AppRejStatus, "PROCESS", objthedll.FNReadResource(AppRejStatus, "en-US", "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                ' The control-definition and task tables are removed from dsobj before
                ' serialising, so the update receives only record tables. FnReject runs first,
                ' then the main tables are updated with record-modified status "N". The reply
                ' carries P004 on success and E001 otherwise.
                Case "R"
                    strRecModStatus = "N"
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    dsobj.Tables.Remove("TBLOMTASK")

                    ' Function is called to xml string to variable
                    strxml = objthedll.FnDSToXML(dsobj)

                    ' Begin Transaction
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strRecModStatus, strLang)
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
                    Return StrLclRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' This also runs after a Return. TxnFlag is still True only after an exception or an
            ' early return inside a transaction, and the rollback then undoes partial writes
            ' before the connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Recomputes control states for the screen. The request is parsed into the ds field, and the
    ''' existing TBLOMTASK rows are cleared so the rows FnTask appends are the only instructions.
    ''' The rebuilt XML is returned with status "-1". No connection is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal CtrlSpecvalue As String = "")
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
            ds.Tables("TBLOMTASK").Rows.Clear()
            FnTask(ds)
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. With IsNewDataRow True, a row is appended and
    ''' filled. With False, the last existing row is overwritten, which needs at least one row in
    ''' the table. Each flag left at vbNullChar is stored as "", as is a FocusToCtlID of Nothing.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim RwCount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dr As DataRow

            If IsNewDataRow = True Then
                RwCount = RwCount + 1

                ' RwCount now equals Rows.Count, so this test holds and the new row lands at index
                ' RwCount.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RwCount Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("CTLID") = CtlID

            If Not yRnEnable = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("ENABLE") = ""
            End If


            If Not yRnVisible = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("READONLY") = ""
            End If

            If Not yRnRowHide = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("CLEARCTL") = ""
            End If

            ' VB string comparison treats "" as equal to Nothing, so an empty ID also takes the
            ' Else branch and is stored as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwCount).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function


    'Initialise the form
    Public Function FnInitPage(ByVal strxml As String) As String()
        ' Prepares the opening screen in three parses: once into dsprd with the entity variables,
        ' once more for the header variables in DSet, and a third time through FnAssgnEvToStr to
        ' set the shared fields. The header currency is then preset to "INR" and OpbrId to the
        ' caller's branch, and the reply is returned with status "-1".
        Try
            Dim dsprd, DSet As New DataSet
            Dim strProductID As String
            Dim strReturn(2) As String
            dsprd.DataSetName = "DETAIL"

            'Assigning values in XMLstring to ds
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsprd, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strxml, DSet, dsprd, StrErrMsg)
            'Assgin values in xml to variables 
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)

            strProductID = dsobj.Tables(strTblName).Rows(0).Item("PrdID")

            dsprd.Tables("SAM_tPrdChrgHdr").Rows(0).Item("CyID") = "INR"
            dsprd.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = DSet.Tables(0).Rows(0).Item("evBrId")
            strReturn(0) = "-1"
            strReturn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsprd, StrErrMsg)

            Return strReturn

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets the enable state of the three slab control pairs from the header. A non-empty
    ''' DurSlabType, AmtSlabType or PercSlabType enables its two controls ("y"), and an empty one
    ''' disables them ("n"). All stay visible and are not made read-only, hidden or cleared. Each
    ''' call appends six TBLOMTASK rows; for example, with only AmtSlabType set, TXTAmtSlab and
    ''' TTFTXTAmtSlab are enabled and the other four are disabled. The DataSet is changed in place.
    ''' </summary>
    Public Function FnTask(ByVal ds As DataSet) As DataSet

        Try
            If ds.Tables("SAM_tPrdChrgHdr").Rows(0).Item("DurSlabType") <> "" Then
                FnTaskGroup(ds, "TXTDurSlab", "y", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "y", "y", "n", "n", "n", , True)

            Else
                FnTaskGroup(ds, "TXTDurSlab", "n", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "n", "y", "n", "n", "n", , True)
            End If
            If ds.Tables("SAM_tPrdChrgHdr").Rows(0).Item("AmtSlabType") <> "" Then
                FnTaskGroup(ds, "TXTAmtSlab", "y", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "y", "y", "n", "n", "n", , True)

            Else
                FnTaskGroup(ds, "TXTAmtSlab", "n", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "n", "y", "n", "n", "n", , True)

            End If
            If ds.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PercSlabType") <> "" Then
                FnTaskGroup(ds, "TXTPerSlab", "y", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "y", "y", "n", "n", "n", , True)
            Else
                FnTaskGroup(ds, "TXTPerSlab", "n", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "n", "y", "n", "n", "n", , True)

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Draws the next sequence value for strPurpose, records it through SetNextValue, and returns
    ''' the Value column from that second reply. Both calls are keyed by the caller's strunqid. When
    ''' the first reply has no table or no row, the function ends without a Return and yields
    ''' Nothing.
    ''' </summary>
    Public Function FuncGenChrgID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Try
            Dim dsCode, dsCodeSet As New DataSet
            Dim strCodeGen As String

            dsCode = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If dsCode.Tables.Count > 0 Then
                If dsCode.Tables(0).Rows.Count > 0 Then
                    strCodeGen = dsCode.Tables(0).Rows(0).Item("Value")
                    dsCodeSet = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCodeGen, strPurpose, "", ""), "")
                    Return dsCodeSet.Tables(0).Rows(0).Item("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Deletes a product charge in mode "D" within one transaction. It returns StrRet with status
    ''' "-1" on success or "0" after a rollback, plus the reply XML. For any other mode nothing is
    ''' written and TxnFlag stays True, so Finally rolls back the empty transaction.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String)

        Try
            StrRet(0) = "-1"

            'used to assign o the xml string to variables and return ds
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            'creating connection using transaction id
            objDATxn.FuncCreateConnection(strunqid, strconn)

            'begin a transaction 
            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)

            'set txnflag value as true
            TxnFlag = True
            strxml = objthedll.FnDSToXML(dsobj)

            'check if mode is delete
            Select Case strmode

                Case "D"

                    'object bl assigned to schema and caption
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption

                    'To cheak if the product is Configured                
                    StrLclRet(0) = objdal.FnPrdChrgAppChk(strunqid, strprdid, strcyid, strchrgid)
                    If StrLclRet(0) = "-1" Then

                        ' Pending entries for the screen key are removed before the main rows, so
                        ' both go in the same commit. If the pending delete fails, the main delete
                        ' is skipped and everything rolls back.
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then
                            'Delete the product charges Associated with corresponding product

                            StrLclRet = objdal.FnDelProdChrg(strunqid, strprdid, strcyid, strchrgid, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                ' Forces status "0" so the rollback below runs, with the
                                ' data-access message kept as the reply message.
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        'if it is configured then check if that product charges is maintained in the currentdate 
                        StrLclRet(0) = objdal.FnPrdChrgseditChk(strunqid, strprdid, strcyid, strchrgid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelProdChrg(strunqid, strprdid, strcyid, strchrgid, strLang)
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
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
            End Select
            ' The reply XML is built for every mode, unlisted ones included, from dsobj and the
            ' accumulated messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function


    'Returns the Control id along with the value
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        ' Returns list data as XML for the given purpose. "Amount", "Duration" and "Percentage"
        ' filter the slab rows held in TBLCONTROL's SlabDet XML, and any other purpose is passed
        ' to objsys.FnRtnListItem. No connection is opened here.
        Try
            Dim MinCr As New Collection
            Dim MaxDr As New Collection
            Dim dsConfig As New DataSet
            Dim dsparamset As New DataSet
            Dim dsslabOut As DataSet
            Dim SlabAra() As Object
            Dim RowCount As Integer

            objxmlmsg.FuncGetXMLString(XMLStr, dsConfig, dsparamset, StrErrMsg)
            strScrID = dsConfig.Tables(0).Rows(0)("evScrId")
            strUsrID = dsConfig.Tables(0).Rows(0)("evUsrId")
            strDtTime = dsConfig.Tables(0).Rows(0)("evDateTime")
            ' This key joins user ID, screen ID and timestamp, e.g. "U1", "S2" and "T3" give
            ' "U1S2T3". FnAssgnEvToStr uses the menu ID instead of the screen ID.
            strunqid = strUsrID + strScrID + strDtTime
            dsobj = New DataSet
            dsslabOut = New DataSet
            Dim dsdup As New DataSet
            Dim dtCloneTable As New DataTable
            objsys.FuncInitComp()

            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsparamset, StrErrMsg, ScrXmlSchema)
            If purpose = "Amount" Or purpose = "Duration" Or purpose = "Percentage" Then


                ' A null or empty SlabDet returns the XML of the freshly created, empty dsobj
                ' instead of slab rows.
                If IsDBNull(dsparamset.Tables("TBLCONTROL").Rows(0).Item("SlabDet")) OrElse dsparamset.Tables("TBLCONTROL").Rows(0).Item("SlabDet") = "" Then
                    Return objthedll.FnDSToXML(dsobj)
                Else

                    strxml = dsparamset.Tables("TBLCONTROL").Rows(0).Item("SlabDet")
                    dsslabOut = objthedll.FnXMLToDS(strxml, "")

                    Dim drnew As DataRow = dtCloneTable.NewRow
                    ' dsdup takes the schema of the slab XML, so the matching rows can be loaded
                    ' into the same columns while the other slab types are left out.
                    Dim dtSchema As String = dsslabOut.GetXmlSchema().ToString()
                    Dim schr As Object = New StringReader(dtSchema)
                    dsdup.ReadXmlSchema(schr)

                    ' The filter compares SlabType with purpose, e.g. "Amount" becomes
                    ' SlabType='Amount'. LoadDataRow with False adds each match to dsdup's first
                    ' table in the source's column order.
                    SlabAra = dsslabOut.Tables(0).Select("SlabType='" & purpose & "'")
                    For RowCount = 0 To SlabAra.Length - 1
                        Dim arrDrVal() As Object = SlabAra(RowCount).ItemArray
                        dsdup.Tables(0).LoadDataRow(arrDrVal, False)
                    Next
                    Return objthedll.FnDSToXML(dsdup)

                End If

            Else
                dsobj = objsys.FnRtnListItem(strunqid, purpose, MinCr, MaxDr)
                Return objthedll.FnDSToXML(dsobj)
            End If

        Catch Ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Sets column ItmName to ItmVal in every row of the DataSet's first table only, adding a
    ''' string column when the name is missing. The status stamps in FnSetToDB and the descriptions
    ''' from FnAssignDescrFlds therefore land in whichever table comes first. An empty ItmName
    ''' writes no values.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Dim bFieldExist As Boolean = False
        Dim col As New DataColumn
        Dim Ctr As Integer

        Try
            For Ctr = 0 To DSet.Tables(0).Columns.Count - 1

                'For Checkup column exist or not. If column exist then make bFieldExist=True
                If DSet.Tables(0).Columns(Ctr).ColumnName = ItmName Then
                    bFieldExist = True
                    Exit For
                End If
            Next

            If bFieldExist = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            For Ctr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(Ctr).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one cell in row RowID of the first table. The column is created only when RowID is 0,
    ''' so for each name the row-0 call must come first, and a second row-0 call for the same name
    ''' throws a duplicate-column exception.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)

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
    ''' Parses a request and sets the shared fields that the database methods rely on. DS gets the
    ''' screen tables and colnEntVar the entity variables, and a second parse yields the header
    ''' variables such as evOprtnTag, evMnuId and evBrId. It must run before any connection is
    ''' opened, since strunqid and strconn are set here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            DS = New DataSet
            Dim dsProdChHdr As New DataSet

            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsProdChHdr, DS, StrErrMsg)
            strScrID = dsProdChHdr.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsProdChHdr.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsProdChHdr.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsProdChHdr.Tables(0).Rows(0).Item("evMnuId")
            stropbrid = dsProdChHdr.Tables(0).Rows(0).Item("evBrId")
            strDtTime = dsProdChHdr.Tables(0).Rows(0).Item("evDateTime")
            ' strTblName is whichever table comes first in the parsed screen DataSet. The keys are
            ' read from it, while strScrMVal below reads SAM_tPrdChrgHdr by name.
            strTblName = DS.Tables(0).TableName


            ' Example: user "U1", menu "M2" and timestamp "T3" give strunqid "U1M2T3".
            strunqid = strUsrID & strMnuID & strDtTime
            strconn = objconfig.GetCnStr

            ' OpbrId is overwritten with the caller's branch before strscreenxml is captured, so
            ' saved drafts carry the current branch.
            DS.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = stropbrid

            strprdid = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strcyid = DS.Tables(strTblName).Rows(0).Item("CyID")

            strLang = dsProdChHdr.Tables(0).Rows(0).Item("evUsrBrwLang")
            strchrgid = DS.Tables(strTblName).Rows(0).Item("ChrgID")

            strKyFlds = DS.Tables(0).Columns("PrdID").ColumnName


            strdispfld = DS.Tables(strTblName).Rows(0).Item("DChrgID")

            ' Joins the header keys with "|"; e.g. PrdID "P1", CyID "INR" and ChrgID "C7" give
            ' "P1|INR|C7".
            strScrMVal = DS.Tables("SAM_tPrdChrgHdr").Rows(0).Item("PrdID") + "|" + DS.Tables("SAM_tPrdChrgHdr").Rows(0).Item("CyID") + "|" + DS.Tables("SAM_tPrdChrgHdr").Rows(0).Item("ChrgID")

            ' strscreenxml is the full screen XML, control tables included, that the "NF" and "GF"
            ' modes save as a draft.
            strscreenxml = objthedll.FnDSToXML(DS)

            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up the product and charge descriptions. On status "-1", Prddesc from the first result
    ''' table becomes DPrdID and ChargeName from the second becomes DChrgID, on every row of ds's
    ''' first table. On any other status ds is left unchanged. The caller sees the change because a
    ''' DataSet is a reference type.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String, ByVal chrgid As String)

        Try
            Dim dsdesc As New DataSet
            Dim StrRet() As String

            StrRet = objdal.FnGetDescFld(strunqid, prdid, chrgid)
            If StrRet(0) = "-1" Then
                dsdesc = objthedll.FnXMLToDS(StrRet(1), "")
                FnAssignToDS(ds, "DPrdID", CType(dsdesc.Tables(0).Rows(0).Item("Prddesc"), String))
                FnAssignToDS(ds, "DChrgID", CType(dsdesc.Tables(1).Rows(0).Item("ChargeName"), String))
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema passed to FuncGetXMLString on each parse and copied to objbl before validation. It is
    ''' read at call time, so setting it affects only later calls.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption text handed to objbl before each validation call.
    ''' </summary>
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
    ''' When non-empty, FnSetToDB also files a pending-approval entry under this menu ID before the
    ''' screen's own entry, if none exists yet.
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
    ''' XML stored as the parent menu's pending-approval entry when ParentMnuId is set.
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

Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Namespace DEP_OM
Public Class OM_LienMarking

    ''' <summary>
    ''' Message buffer that FuncAppendMessage extends and FuncSetXMLString embeds in every reply. It
    ''' starts as an empty ERRMSG element, and no public method resets it to that value. On a reused
    ''' instance, earlier messages therefore stay unless a branch replaces the whole string with a
    ''' message returned by a lower layer.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String, _ScrXmlCaption As String
    Dim strscreenxml As String
    ''' <summary>
    ''' StrRet and StrLclRet are three-slot arrays (indexes 0 to 2), but only slots 0 and 1 are
    ''' used: slot 0 carries a status text and slot 1 the XML or a message. Calls to lower layers
    ''' often replace the whole array with the one they return. strunqid is the key under which
    ''' objDATxn holds the connection and transaction for the current call.
    ''' </summary>
    Dim strconn As String, strunqid As String, StrRet(2) As String, strdraft As String, strstatus As String
    Dim StrLclRet(2) As String, struniqueid As String, strmode As String                     'TTOMParam
    ''' <summary>
    ''' strScrMVal is the record key in the form "BrID|PrdID|AcctID" under which the approval queue
    ''' and drafts store this record. strParentMval is the key used when the parent screen is
    ''' queued.
    ''' </summary>
    Dim strCrtdBy As String, strScrChangXML As String, strScrMVal As String, strParentMval As String
    Dim strScrID As String, strUsrID As String, strKyFlds As String, strPKID As String
    Dim strTblName As String, strMsgID As String, strlinkid As String, strtxnflag As String
    Dim strMnuID As String, strxml As String, strlogdate As String, strDtTime As String, strlang As String
    Dim strdispfld As String, stropbrid As String, strgroupid As String
    ''' <summary>
    ''' colnEntVar holds the event parameters parsed from the request (evScrId, evUsrId, evOprtnTag
    ''' and the others). Methods read them through FnRtnEntColValue, change the record-status
    ''' entries through FnChngEntColValues, and FuncSetXMLString writes them back into every reply.
    ''' </summary>
    Dim colnEntVar() As Collection, colparam As Collection, colln As Collection
    ''' <summary>
    ''' dsobj holds the screen tables (SAM_tLienRefDet, TBLCONTROL, TBLCONTROLDEF) after
    ''' FnAssgnEvToStr. ds, dsnew and dsparent are reused as scratch sets by several methods, so
    ''' their contents depend on which method ran last. The allowoverride field is hidden by the
    ''' parameters of the same name, because VB names ignore case.
    ''' </summary>
    Dim dss As DataSet, DsMst As New DataSet, dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet, dsHis As New DataSet, dssel As New DataSet, ds1 As New DataSet, dssupd As New DataSet, allowoverride As Boolean = False
    ''' <summary>
    ''' Branch, product and account start as the values on the screen (set by FnAssgnEvToStr). They
    ''' are overwritten from the parent screen for "SHR", from the queued copy in mode U, and with
    ''' the lien account values in FnCallFrmUIEvent.
    ''' </summary>
    Dim strbrid As String
    Dim strprdid As String
    Dim stracctid As String
    ''' <summary>
    ''' TxnFlag is set to True right after each transaction begins and back to False after each
    ''' commit or rollback. The Finally blocks of FnSetToDB and FnDeleteFrmDB roll back whenever it
    ''' is still True, which covers exceptions and any Return taken while the transaction is open.
    ''' </summary>
    Dim TxnFlag As Boolean
    ''' <summary>
    ''' Filled through the ParentMnuId and ParentXML properties. A non-empty _ParentMnuId with group
    ''' "SHR" makes the fetch take branch, product and account from the parent XML. A non-empty
    ''' _ParentMnuId alone makes the save queue the parent screen for approval as well.
    ''' </summary>
    Dim _ParentMnuId As String, _ParentScrId As String, _ParentXML As String, dsparent As New DataSet
    ''' <summary>
    ''' Collaborators created once per instance. objdal runs the lien reads and writes, objbl the
    ''' record validation, objuna the approval queue calls, objdraft the drafts, objDATxn the
    ''' connection and transaction keyed by strunqid, and objthedll the XML and DataSet conversions
    ''' and resource texts.
    ''' </summary>
    Dim objdal As New THEMEPROCBS.DEP_DAL.DAL_LienMarking
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon  'Using the DAL Class for Trasaction Mgmt
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip    'To Assign String type Parameter to the caap from the procedure file.
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config       'Set,GetCnString
    Dim objbl As New THEMEPROCBS.DEP_BL.BL_LienMarking
    ''' <summary>
    ''' Sequence source used only by FuncGenLienID to number new lien rows.
    ''' </summary>
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim ObjDepAccInt As New THEMEPROCBS.clsIRC_IntRoutine

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnFetchFrmDB
    ' Arguments         :   ByVal XMLStr As String
    '                       ByVal allowoverride As Boolean=False
    ' PURPOSE           :   Function to retrieve the lien details of an account
    '                       for the requested operation mode. This procedure makes
    '                       a call to the DALayer File, fetches the related
    '                       information and passes it to the View layer.
    '-----------------------------------------------------------------------------

    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal allowoverride As Boolean = False) As String()
        ' Reads a lien record for display, choosing the source by strmode (from evOprtnTag). N and
        ' M read the approval queue or the master tables, U reads one queued entry, V reads the
        ' master tables, H reads history by primary key, and G reads a draft. The Finally closes
        ' the connection even when a branch returns early or an exception is rethrown.
        Try

            '-------------------------------------------------------------------------
            ' Call FnAssgnEvToStr Function to Assign the Event Collection
            ' Parameters to the String variables and the DataSetObject.
            ' colnEntVar -> Parameter coming from PL Layer.
            ' dsobj -> The DataSet Object in which the XML Structure that
            '          comes from Presentation Layer is converted to Dataset.
            '-------------------------------------------------------------------------
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            '-------------------------------------------------------------------------

            '-------------------------------------------------------------------------
            'Creation of the connection used by the Business/DA Layer
            '-------------------------------------------------------------------------
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' The group id of the screen is passed to every lien query and validator, so one class
            ' serves several account groups. Group "SHR" also takes the account from the parent
            ' screen.
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' Runs only for an "SHR" screen opened from a parent. The parent XML must contain
            ' CUS_tCusMst with BrId and CUS_tShrAcctMst with PrdID and AcctID, or the row lookups
            ' throw. The copied values overwrite the account typed on the screen.
            If strgroupid = "SHR" And _ParentMnuId <> "" Then
                ParentXML = _ParentXML

                dsparent = objthedll.FnXMLToDS(ParentXML, "")
                dsobj.Tables("SAM_tLienRefDet").Rows(0)("BrID") = dsparent.Tables("CUS_tCusMst").Rows(0)("BrId")
                dsobj.Tables("SAM_tLienRefDet").Rows(0)("PrdID") = dsparent.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                dsobj.Tables("SAM_tLienRefDet").Rows(0)("AcctID") = dsparent.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
                strbrid = dsobj.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                strprdid = dsobj.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                stracctid = dsobj.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                ' The key is rebuilt in the same "branch|product|account" form FnAssgnEvToStr
                ' produces. For example, BrId 001, PrdID 20 and AcctID 55 give "001|20|55", the
                ' key used for the queue search below.
                strScrMVal = strbrid + "|" + strprdid + "|" + stracctid
            End If
            ' A mode not listed here reaches Case Else and then the end of the function without a
            ' Return, so the caller receives Nothing.
            Select Case strmode
                Case "N", "M"
                    Dim ds As New DataSet
                    Dim dsQry As New DataSet
                    Dim dsItmDet As New DataSet
                    Dim dsLnPrin As New DataSet
                    Dim dsLnExp As New DataSet
                    Dim dttbl As New DataTable
                    ' objbl is given the schema and captions before it validates the record.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' The request XML is rebuilt from the collection and dsobj, so validation sees
                    ' any account values copied from the parent.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' FnRecValdtn has three outcomes here. "-1" fills the description fields and
                    ' returns the screen with status "-1". "0" returns the validator's message
                    ' with status "1". Any other value searches the approval queue and then the
                    ' master data.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr, strgroupid)
                    If StrLclRet(0) = "-1" Then
                        ' FnGetDesc must return a first table whose first row has BrName, Prddesc
                        ' and AccountName. These fill the display columns DBrID, DPrdID and
                        ' DAcctID next to the ids.
                        StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)
                        ds = objthedll.FnXMLToDS(StrRet(1), "")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = ds.Tables(0).Rows(0)("Prddesc")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = ds.Tables(0).Rows(0)("AccountName")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                        Return StrRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                        Return StrRet
                    Else
                        ' The queue is searched by menu, record key and operating branch. "6"
                        ' appends message P010 and returns. "0" means nothing is queued, so the
                        ' master tables are read below. Any other value shows the queued copy
                        ' instead of the master data.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        ElseIf StrRet(0) <> "0" Then
                            ' The queue result is nested XML: the first cell of its first table
                            ' holds the whole saved screen, which is parsed a second time to get
                            ' the screen tables.
                            dsItmDet = objthedll.FnXMLToDS(StrRet(1), "")
                            ds = objthedll.FnXMLToDS(dsItmDet.Tables(0).Rows(0)(0), "")
                            ' If the saved screen's first table has no rows, no Return is reached
                            ' on this path and the function ends returning Nothing.
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' Record-status entries for a queued copy are set with the flags
                                ' "N","N". The master-data paths below pass "Y","N".
                                objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim dsunAuth As New DataSet
                                ' When FnFetchRecStat returns "1", its SendToEdit, LstModBy and
                                ' LstModDt are copied into evRecModifiedStatus, evModifiedBy and
                                ' evModifiedDate, so the screen shows who last changed the record.
                                ' On any other result those entries keep their earlier values.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                                If StrLclRet(0) = "1" Then
                                    dsunAuth = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsunAuth.Tables(0).Rows(0)("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsunAuth.Tables(0).Rows(0)("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsunAuth.Tables(0).Rows(0)("LstModDt"))
                                End If
                                ' Slot 0 still holds the code returned by FnFetchFrmUnAuth, so for
                                ' a queued copy the caller sees that code rather than "-1".
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return StrRet
                            End If

                        Else
                            Dim StrDFDArr() As String
                            ' On "-1", FnDEP_sLienDet_Sel returns three tables matched by row
                            ' position: the lien rows; the deposit amount and maturity date per
                            ' row; and the loan amount and expiry date per row.
                            StrDFDArr = objdal.FnDEP_sLienDet_Sel(strunqid, strbrid, strprdid, stracctid, strgroupid)
                            If StrDFDArr(0) = "-1" Then
                                ds = objthedll.FnXMLToDS(StrDFDArr(1), "")
                                ' The lien rows become the grid table ITEMDET. The other two
                                ' tables are copied into their own DataSets so their columns can
                                ' be merged into it.
                                dsQry.Tables.Add(ds.Tables(0).Copy)
                                dsQry.Tables(0).TableName = "ITEMDET"
                                dsItmDet.Tables.Add(ds.Tables(1).Copy)
                                dsLnPrin.Tables.Add(ds.Tables(2).Copy)
                                ' Columns of the two detail tables are added only while iCnt is 0.
                                ' Then each row copies DepAmt, MatDt, LnAmt and ExpiryDt from the
                                ' row at the same index, so lien row 1 takes its amounts from row
                                ' 1 of each detail table. A detail table with fewer rows makes the
                                ' index throw; zero lien rows leaves ITEMDET without the extra
                                ' columns.
                                For iCnt As Integer = 0 To dsQry.Tables(0).Rows.Count - 1
                                    For CCnt As Integer = 0 To dsItmDet.Tables(0).Columns.Count - 1
                                        If iCnt = 0 Then
                                            dsQry.Tables("ITEMDET").Columns.Add(dsItmDet.Tables(0).Columns(CCnt).ColumnName)
                                        End If
                                    Next
                                    For CCnt As Integer = 0 To dsLnPrin.Tables(0).Columns.Count - 1
                                        If iCnt = 0 Then
                                            dsQry.Tables("ITEMDET").Columns.Add(dsLnPrin.Tables(0).Columns(CCnt).ColumnName)
                                        End If
                                    Next
                                    dsQry.Tables(0).Rows(iCnt)("DepAmt") = dsItmDet.Tables(0).Rows(iCnt)("DepAmt")
                                    dsQry.Tables(0).Rows(iCnt)("MatDt") = dsItmDet.Tables(0).Rows(iCnt)("MatDt")
                                    dsQry.Tables(0).Rows(iCnt)("LnAmt") = dsLnPrin.Tables(0).Rows(iCnt)("LnAmt")
                                    dsQry.Tables(0).Rows(iCnt)("ExpiryDt") = dsLnPrin.Tables(0).Rows(iCnt)("ExpiryDt")
                                Next
                                ' The merged grid is stored as attribute-format XML in
                                ' GrdLienDetails_GrdXml. This single TBLCONTROL cell is how grid
                                ' rows travel to and from the screen.
                                strxml = objthedll.FnXMLInAttrFrmt(dsQry)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml
                                '9809 
                                objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                Dim dsunAuth1 As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                                If StrLclRet(0) = "1" Then
                                    dsunAuth1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsunAuth1.Tables(0).Rows(0)("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsunAuth1.Tables(0).Rows(0)("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsunAuth1.Tables(0).Rows(0)("LstModDt"))
                                End If
                                ' Descriptions are looked up after the grid is built. StrRet is
                                ' replaced here, so anything the array held before is dropped.
                                StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)

                                ds = objthedll.FnXMLToDS(StrRet(1), "")

                                dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                                dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = ds.Tables(0).Rows(0)("Prddesc")
                                dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = ds.Tables(0).Rows(0)("AccountName")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                ' Option Strict Off lets the integer -1 be stored in the String
                                ' slot. It becomes "-1", the same text other branches set.
                                StrRet(0) = -1
                                Return StrRet
                            Else
                                ' Nothing was found in the master tables, so the reply has status
                                ' "1" and validation message V017.
                                StrRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If

                        End If
                    End If
                Case "U"

                    ' A child "SHR" screen looks up the queued entry id by menu and record key.
                    ' When found, the id is written into TBLCONTROLDEF so the read of HDU_PK_ID
                    ' below picks it up.
                    If strgroupid = "SHR" And _ParentMnuId <> "" Then
                        StrLclRet = objdal.FnGetUnAuthorizedId(strunqid, strMnuID, strScrMVal)
                        If StrLclRet(0) = "-1" Then
                            strPKID = StrLclRet(1)
                            dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        End If
                    End If
                    ' strPKID comes from FnAssgnEvToStr or from the lookup above. The text "-1" in
                    ' it stops the read with message V017 and status "0".
                    If strPKID = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet

                    End If
                    ' FnGETUnAuth fetches the queued entry by id. As with the queue search, the
                    ' first cell holds the saved screen XML, which is parsed into dsunAuth. dsobj
                    ' is replaced by the outer result here.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim StrUnAuthArr() As String
                    StrUnAuthArr = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrUnAuthArr(1), "")

                    Dim dsunAuth As New DataSet
                    dsunAuth = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    'UNIQUE KEY

                    strprdid = dsunAuth.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                    ' Branch, product and account are taken from the queued copy rather than the
                    ' request, so the status lookup below targets the queued record.
                    strbrid = dsunAuth.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                    stracctid = dsunAuth.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                    ' The screen id is re-read from the collection (key evScrid), after dsobj has
                    ' been replaced.
                    strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrid")
                    '8306
                    Dim dsunAuth1 As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                    If StrLclRet(0) = "1" Then
                        dsunAuth1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsunAuth1.Tables(0).Rows(0)("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsunAuth1.Tables(0).Rows(0)("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsunAuth1.Tables(0).Rows(0)("LstModDt"))
                    End If

                    Dim strXML As String
                    ' The reply is built from the queued copy, not from the request screen.
                    strXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsunAuth, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strXML
                    Return StrRet

                Case "V"
                    Dim dsDFD As New DataSet
                    Dim dsQry As New DataSet
                    Dim dsItmDet As New DataSet
                    Dim dsLnPrin As New DataSet
                    Dim dttbl As New DataTable

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' View mode treats FnRecValdtn the other way round from N and M. "0" and "-1"
                    ' both end with status "1", with "-1" adding message V017. Only any other
                    ' result reads the master tables.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strgroupid)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet


                    Else
                        'DFD part and end
                        Dim StrDFDArr() As String
                        StrDFDArr = objdal.FnDEP_sLienDet_Sel(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        'DFD Part
                        If StrDFDArr(0) = "-1" Then
                            dsDFD = objthedll.FnXMLToDS(StrDFDArr(1), "")
                            dsQry.Tables.Add(dsDFD.Tables(0).Copy)
                            dsQry.Tables(0).TableName = "ITEMDET"
                            ' The second and third result tables are copied only when tables named
                            ' Table1 and Table2 exist. Otherwise FnAssignToDS is called for the
                            ' missing column names.
                            If dsDFD.Tables.Contains("Table1") Then
                                dsItmDet.Tables.Add(dsDFD.Tables(1).Copy)
                            Else
                                FnAssignToDS(dsItmDet, "DepAmt", "")
                                FnAssignToDS(dsItmDet, "MatDt", "")

                            End If

                            If dsDFD.Tables.Contains("Table2") Then
                                dsLnPrin.Tables.Add(dsDFD.Tables(2).Copy)
                            Else
                                FnAssignToDS(dsItmDet, "LnAmt", "")
                                FnAssignToDS(dsItmDet, "ExpiryDt", "")
                            End If
                            ' This is the same positional merge as in modes N and M: columns are
                            ' added on the first pass, then four values are copied per row index.
                            For iCnt As Integer = 0 To dsQry.Tables(0).Rows.Count - 1
                                For CCnt As Integer = 0 To dsItmDet.Tables(0).Columns.Count - 1
                                    If iCnt = 0 Then
                                        dsQry.Tables("ITEMDET").Columns.Add(dsItmDet.Tables(0).Columns(CCnt).ColumnName)
                                    End If
                                Next
                                For CCnt As Integer = 0 To dsLnPrin.Tables(0).Columns.Count - 1
                                    If iCnt = 0 Then
                                        dsQry.Tables("ITEMDET").Columns.Add(dsLnPrin.Tables(0).Columns(CCnt).ColumnName)
                                    End If
                                Next
                                dsQry.Tables(0).Rows(iCnt)("DepAmt") = dsItmDet.Tables(0).Rows(iCnt)("DepAmt")
                                dsQry.Tables(0).Rows(iCnt)("MatDt") = dsItmDet.Tables(0).Rows(iCnt)("MatDt")
                                dsQry.Tables(0).Rows(iCnt)("LnAmt") = dsLnPrin.Tables(0).Rows(iCnt)("LnAmt")
                                dsQry.Tables(0).Rows(iCnt)("ExpiryDt") = dsLnPrin.Tables(0).Rows(iCnt)("ExpiryDt")
                            Next
                            'Till Here for DFD.
                            strxml = objthedll.FnXMLInAttrFrmt(dsQry)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml
                            '9809 
                            objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsunAuth1 As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                            If StrLclRet(0) = "1" Then
                                dsunAuth1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsunAuth1.Tables(0).Rows(0)("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsunAuth1.Tables(0).Rows(0)("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsunAuth1.Tables(0).Rows(0)("LstModDt"))
                            End If
                            ' Descriptions use branch, product and account from the request, as
                            ' set by FnAssgnEvToStr.
                            StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)
                            ds = objthedll.FnXMLToDS(StrRet(1), "")
                            dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                            dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = ds.Tables(0).Rows(0)("Prddesc")
                            dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = ds.Tables(0).Rows(0)("AccountName")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = -1
                            Return StrRet
                        Else
                            ' Nothing was found in the master tables, so view mode replies with
                            ' status "1" and message P019.
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strlang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet

                        End If
                    End If

                Case "H"
                    Dim dsQry As New DataSet
                    Dim dsItmDet As New DataSet
                    Dim dsLnPrin As New DataSet
                    Dim dttbl As New DataTable

                    ' History is read by the primary key HDU_PK_ID, not by account.
                    ' FnDEP_sLienDet_Sel_H returns the same three-table layout as the master read,
                    ' so the same merge follows.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim StrArr() As String
                    Dim dsTemp As New DataSet
                    StrArr = objdal.FnDEP_sLienDet_Sel_H(strunqid, strPKID, strgroupid)

                    If StrArr(0) = "-1" Then
                        dsTemp = objthedll.FnXMLToDS(StrArr(1), "")
                        dsQry.Tables.Add(dsTemp.Tables(0).Copy)
                        dsQry.Tables(0).TableName = "ITEMDET"
                        dsItmDet.Tables.Add(dsTemp.Tables(1).Copy)
                        dsLnPrin.Tables.Add(dsTemp.Tables(2).Copy)
                        For iCnt As Integer = 0 To dsQry.Tables(0).Rows.Count - 1
                            For CCnt As Integer = 0 To dsItmDet.Tables(0).Columns.Count - 1
                                If iCnt = 0 Then
                                    dsQry.Tables("ITEMDET").Columns.Add(dsItmDet.Tables(0).Columns(CCnt).ColumnName)
                                End If
                            Next
                            For CCnt As Integer = 0 To dsLnPrin.Tables(0).Columns.Count - 1
                                If iCnt = 0 Then
                                    dsQry.Tables("ITEMDET").Columns.Add(dsLnPrin.Tables(0).Columns(CCnt).ColumnName)
                                End If
                            Next
                            dsQry.Tables(0).Rows(iCnt)("DepAmt") = dsItmDet.Tables(0).Rows(iCnt)("DepAmt")
                            dsQry.Tables(0).Rows(iCnt)("MatDt") = dsItmDet.Tables(0).Rows(iCnt)("MatDt")
                            dsQry.Tables(0).Rows(iCnt)("LnAmt") = dsLnPrin.Tables(0).Rows(iCnt)("LnAmt")
                            dsQry.Tables(0).Rows(iCnt)("ExpiryDt") = dsLnPrin.Tables(0).Rows(iCnt)("ExpiryDt")
                        Next
                        strxml = objthedll.FnXMLInAttrFrmt(dsQry)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml
                        '9809 
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsunAuth1 As New DataSet
                        ' The status and description lookups here still use branch, product and
                        ' account from the request, not from the history rows.
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        If StrLclRet(0) = "1" Then
                            dsunAuth1 = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsunAuth1.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsunAuth1.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsunAuth1.Tables(0).Rows(0)("LstModDt"))
                        End If

                        StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)
                        ds = objthedll.FnXMLToDS(StrRet(1), "")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = ds.Tables(0).Rows(0)("Prddesc")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = ds.Tables(0).Rows(0)("AccountName")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        ' No history rows were returned, so the reply has status "1" and message
                        ' V017.
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "G"
                    '-------------------------------------------------------------------------
                    ' Retrieve the record saved as draft
                    '-----------------------------------------------------------------------------
                    Dim ds As New DataSet

                    Dim dsdraft As New DataSet
                    ' FnGetDraft reads the draft by HDU_PK_ID. The first cell of its first table
                    ' holds the saved screen XML, which is parsed again.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim StrArr() As String
                    StrArr = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(StrArr(1), "")
                    ds = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ' The draft id is written back into the restored screen, so a later draft
                    ' update (GF) or confirm from draft (GC) can find the same draft.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    'Assigning XML Values to the Collection
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    'Actual Return Value of Fn
                    StrRet(0) = -1
                    Return StrRet

                Case Else
            End Select
        Catch ex As Exception
            ' Throw rethrows the original exception unchanged. The Finally still closes the
            ' connection.
            Throw
        Finally
            'Cleaning the Conn Objects
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnSetToDB
    ' Arguments         :   ByVal XMLStr As String
    '                       ByVal AllowOverride As Boolean
    ' PURPOSE           :   Function to save the lien details of an account
    '                       (new, modify, draft, approve and reject). This procedure
    '                       makes a call to the DALayer File and returns to PL
    '-----------------------------------------------------------------------------

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        '-------------------------------------------------------------------------
        ' Call FnAssgnEvToStr Function to Assign the Event Collection
        ' Parameters to the String variables and the DataSetObject.
        ' colnEntVar -> Parameter coming from PL Layer.
        ' dsobj -> The DataSet Object in which the XML Structure that
        '          comes from Presentation Layer is converted to Dataset.
        '-------------------------------------------------------------------------

        Try
            ' Saves lien changes inside one serializable transaction per call. strSaveSts starts
            ' at "-1", and any failing step sets it to "0"; only a value still "-1" at the end
            ' commits. NC, GC and MC validate and then insert or modify rows; NF and GF save
            ' drafts; A approves and R rejects a queued entry.
            Dim StrApprvRet(2) As String
            Dim strSaveSts As String = "-1"
            Dim dsITMDET As New DataSet
            Dim StrUnAuthRet() As String
            ' This must run first: it sets strmode, the record key, strPKID, strscreenxml and
            ' strunqid, which everything below uses.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn) 'Creation of the connection with Transactional Properties

            'DFD part
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' For an "SHR" screen with a parent, the parent key is "BrId|CusID" from CUS_tCusMst;
            ' for example, BrId 001 and CusID 900 give "001|900". Otherwise the parent key equals
            ' this record's key. It is used when the parent screen is queued for approval.
            If strgroupid = "SHR" And _ParentMnuId <> "" Then
                ParentXML = _ParentXML
                dsparent = objthedll.FnXMLToDS(ParentXML, "")
                strParentMval = dsparent.Tables("CUS_tCusMst").Rows(0)("BrId") + "|" + dsparent.Tables("CUS_tCusMst").Rows(0)("CusID")
            Else
                strParentMval = strScrMVal
            End If

            Select Case strmode
                Case "NC", "GC", "MC"
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' The transaction begins before validation, so validation reads and the later
                    ' writes share it. TxnFlag is raised at once, so any Return before the commit
                    ' ends in the rollback of the Finally block.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_) 'Begin the Transaction

                    TxnFlag = True
                    ' FnRecValdtn decides the path. "-1" inserts new lien rows and "1" modifies
                    ' existing ones. Any other result is returned unchanged, and the Finally rolls
                    ' the transaction back.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr, strgroupid)  'Error Check either

                    If StrLclRet(0) = "-1" Then
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' On the insert path a second validation runs. Under Option Strict Off its
                        ' result is compared with the number 0, so the text "0" matches. That
                        ' result is returned at once, and the open transaction is rolled back by
                        ' the Finally.
                        StrLclRet = objbl.FnRecordValidation(strunqid, XMLStr, strgroupid)

                        If StrLclRet(0) = 0 Then
                            Return StrLclRet  'Error is found
                        Else
                            'Insert
                            Dim strItmDetXml As String
                            Dim strLineID As String
                            Dim strXML As String

                            ' Every grid row gets a fresh LienID. Each FuncGenLienID call advances
                            ' the sequence once, so three rows use three sequence values.
                            strItmDetXml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml")
                            dsITMDET = objthedll.FnXMLToDS(strItmDetXml, "")
                            For i As Integer = 0 To dsITMDET.Tables(0).Rows.Count - 1
                                strLineID = FuncGenLienID(strunqid, "LienID")
                                dsITMDET.Tables(0).Rows(i)("LienID") = strLineID
                            Next
                            ' The grid XML with the new ids stays in strItmDetXml. It is reused
                            ' below, before any audit columns are added, as the base of the queued
                            ' copy.
                            strItmDetXml = objthedll.FnXMLInAttrFrmt(dsITMDET)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml
                            strscreenxml = objthedll.FnDSToXML(dsobj)

                            ' FnAssignToDS stamps branch, product and account on every grid row,
                            ' adding the columns where they are missing.
                            FnAssignToDS(dsITMDET, "BrID", strbrid)
                            FnAssignToDS(dsITMDET, "PrdID", strprdid)
                            FnAssignToDS(dsITMDET, "AcctID", stracctid)
                            StrApprvRet = objuna.FnChkApprv(strunqid, strMnuID)
                            ' If FnChkApprv returns "0", the rows are saved as already approved by
                            ' "Auto" at strDtTime. Any other result saves them with Approve "N"
                            ' and SendToEdit "Y". The empty-string calls only add the LstApprvdBy,
                            ' LstApprvdDt and Reject columns, because FnAssignToDS writes no empty
                            ' value.
                            If StrApprvRet(0) = "0" Then
                                FnAssignToDS(dsITMDET, "LstApprvdBy", "Auto")
                                FnAssignToDS(dsITMDET, "LstApprvdDt", strDtTime)
                                FnAssignToDS(dsITMDET, "Approve", "Y")
                                FnAssignToDS(dsITMDET, "Reject", "N")
                                FnAssignToDS(dsITMDET, "SendToEdit", "N")
                            Else
                                FnAssignToDS(dsITMDET, "LstApprvdBy", "")
                                FnAssignToDS(dsITMDET, "LstApprvdDt", "")
                                FnAssignToDS(dsITMDET, "Approve", "N")
                                FnAssignToDS(dsITMDET, "Reject", "")
                                FnAssignToDS(dsITMDET, "SendToEdit", "Y")
                            End If
                            FnAssignToDS(dsITMDET, "CrtdDt", strDtTime)
                            FnAssignToDS(dsITMDET, "CrtdBy", strUsrID)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsITMDET)
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            strXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            'BRANCH ID SHOULD ALSO COME FROM THE SECURITY DB
                            StrLclRet = objdal.FnDEP_sLienDet_Ins(strunqid, strXML, AllowOverride, strgroupid)
                            StrErrMsg = StrLclRet(1)
                            If StrLclRet(0) <> "-1" Then
                                strSaveSts = "0"
                            End If
                            '--------------------------------------

                            'Chk For Maker checker Flag
                            'If at any stage Maker Checker returns < 0 then rollback only and exit
                            'If Maker Checker option is on then do the Operation and do an insert
                            'into unauthorised status else directy modify in the Master

                            '<-------------------------------Added because senttoedit field need to update in itm det table during insert -------->
                            dsnew = objthedll.FnXMLToDS(strItmDetXml, "")
                            ' The queued copy is built from the grid as it was before the audit
                            ' columns were added, with every row's GrdRecStatus set to "U".
                            ' strItmDetXml then becomes the whole screen XML that is queued.
                            For i As Integer = 0 To dsnew.Tables(0).Rows.Count - 1
                                dsnew.Tables(0).Rows(i)("GrdRecStatus") = "U"
                            Next
                            strItmDetXml = objthedll.FnXMLInAttrFrmt(dsnew)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml

                            strItmDetXml = objthedll.FnDSToXML(dsobj)
                            If StrApprvRet(0) = "0" Then
                                ' No checker on the menu: the liens stand approved and nothing is queued.
                            ElseIf _ParentMnuId <> "" Then
                                ' With a parent, FnFetchFrmUnAuth returning "0" (parent not yet
                                ' queued) queues the parent screen first, and this screen only if
                                ' that succeeded. If the parent is already queued, only this
                                ' screen is queued. Any failed insert marks the save as failed.
                                StrUnAuthRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid)
                                If StrUnAuthRet(0) = "0" Then

                                    StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)

                                    If StrUnAuthRet(0) = "-1" Then

                                        StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strItmDetXml)
                                        If StrUnAuthRet(0) <> "-1" Then
                                            strSaveSts = "0"
                                        End If
                                    Else
                                        strSaveSts = "0"
                                    End If
                                Else

                                    StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strItmDetXml)

                                    If StrUnAuthRet(0) <> "-1" Then
                                        strSaveSts = "0"
                                    End If
                                End If
                            Else
                                ' Without a parent, only this screen is queued, under its own
                                ' record key.
                                StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strItmDetXml)
                                If StrUnAuthRet(0) <> "-1" Then
                                    strSaveSts = "0"
                                End If
                            End If

                            ' Confirming from a draft deletes the draft by strPKID in the same
                            ' transaction. A failed delete appends P027 and marks the save as
                            ' failed, so the inserted rows are rolled back too.
                            If strmode = "GC" Then
                                StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                                If StrLclRet(0) <> "-1" Then
                                    strSaveSts = "0"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                                End If
                            End If
                            ' Status is "-1" after a commit and "0" after a rollback. This insert
                            ' path adds no success message, unlike the modify path below.
                            If strSaveSts = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                StrLclRet(0) = -1


                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                StrLclRet(0) = "0"
                                TxnFlag = False
                            End If
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        If StrLclRet(0) = 0 Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrUnAuthRet(1)
                            Return StrLclRet
                        Else
                            'Modify
                            Dim strItmDetXml As String
                            Dim strLineID As String
                            Dim strGrdXml As String

                            ' On the modify path, only rows whose GrdRecStatus is "NI" receive a
                            ' new LienID; other rows keep the ids they were loaded with. With four
                            ' rows of which one is "NI", one sequence value is used.
                            strItmDetXml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml")
                            dsITMDET = objthedll.FnXMLToDS(strItmDetXml, "")

                            For i As Integer = 0 To dsITMDET.Tables(0).Rows.Count - 1
                                If dsITMDET.Tables(0).Rows(i)("GrdRecStatus") = "NI" Then
                                    strLineID = FuncGenLienID(strunqid, "LienID")
                                    dsITMDET.Tables(0).Rows(i)("LienID") = strLineID
                                End If
                            Next
                            strItmDetXml = objthedll.FnXMLInAttrFrmt(dsITMDET)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml
                            strscreenxml = objthedll.FnDSToXML(dsobj)

                            StrApprvRet = objuna.FnChkApprv(strunqid, strMnuID)
                            ' When no approval is needed, the rows are written directly through
                            ' FnDEP_sLienDet_Upd. FnAssignToDS works on the whole table, so
                            ' whenever at least one row is "NI", the creation and approval values
                            ' set in the loop reach every grid row.
                            If StrApprvRet(0) = "0" Then
                                FnAssignToDS(dsITMDET, "LstModBy", strUsrID)
                                FnAssignToDS(dsITMDET, "LstModDt", strDtTime)
                                FnAssignToDS(dsITMDET, "BrID", strbrid)
                                FnAssignToDS(dsITMDET, "PrdID", strprdid)
                                FnAssignToDS(dsITMDET, "AcctID", stracctid)

                                For i As Integer = 0 To dsITMDET.Tables(0).Rows.Count - 1
                                    If dsITMDET.Tables(0).Rows(i)("GrdRecStatus") = "NI" Then
                                        FnAssignToDS(dsITMDET, "LstApprvdBy", "Auto")
                                        FnAssignToDS(dsITMDET, "LstApprvdDt", strDtTime)
                                        FnAssignToDS(dsITMDET, "Approve", "Y")
                                        FnAssignToDS(dsITMDET, "Reject", "N")
                                        FnAssignToDS(dsITMDET, "SendToEdit", "N")
                                        FnAssignToDS(dsITMDET, "BrID", strbrid)
                                        FnAssignToDS(dsITMDET, "PrdID", strprdid)
                                        FnAssignToDS(dsITMDET, "AcctID", stracctid)
                                        FnAssignToDS(dsITMDET, "CrtdDt", strDtTime)
                                        FnAssignToDS(dsITMDET, "CrtdBy", strUsrID)
                                    End If
                                Next
                                strItmDetXml = objthedll.FnXMLInAttrFrmt(dsITMDET)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                StrLclRet = objdal.FnDEP_sLienDet_Upd(strunqid, XMLStr, AllowOverride, strgroupid)

                                If StrLclRet(0) <> "-1" Then
                                    strSaveSts = "0"
                                    StrErrMsg = StrLclRet(1)
                                End If

                            Else
                                '---------------------------------------
                                StrUnAuthRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                                ' When approval is needed, the rows are stamped as pending. "0"
                                ' means the record is not queued yet: the rows are inserted and a
                                ' queue entry is created, with the same parent handling as the
                                ' insert path. Otherwise the rows are inserted and the existing
                                ' queue entry is replaced through FnUpdateUnAuth.
                                FnAssignToDS(dsITMDET, "Approve", "N")
                                FnAssignToDS(dsITMDET, "Reject", "N")
                                FnAssignToDS(dsITMDET, "SendToEdit", "Y")
                                FnAssignToDS(dsITMDET, "BrID", strbrid)
                                FnAssignToDS(dsITMDET, "PrdID", strprdid)
                                FnAssignToDS(dsITMDET, "AcctID", stracctid)
                                FnAssignToDS(dsITMDET, "CrtdDt", strDtTime)
                                FnAssignToDS(dsITMDET, "CrtdBy", strUsrID)
                                If StrUnAuthRet(0) = "0" Then
                                    strGrdXml = objthedll.FnXMLInAttrFrmt(dsITMDET)
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrdXml
                                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    StrLclRet = objdal.FnDEP_sLienDet_Ins(strunqid, XMLStr, AllowOverride, strgroupid)
                                    If StrLclRet(0) <> "-1" Then
                                        strSaveSts = "0"
                                        StrErrMsg = StrLclRet(1)
                                    End If

                                    '<-------------------------------Added because senttoedit field need to update in itm det table during insert -------->
                                    dsnew = objthedll.FnXMLToDS(strItmDetXml, "")
                                    ' The queued copy is built from the grid XML that has the new
                                    ' ids but not the pending stamps, with every row set to "U".
                                    For i As Integer = 0 To dsnew.Tables(0).Rows.Count - 1
                                        dsnew.Tables(0).Rows(i)("GrdRecStatus") = "U"
                                    Next
                                    strItmDetXml = objthedll.FnXMLInAttrFrmt(dsnew)
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml

                                    strItmDetXml = objthedll.FnDSToXML(dsobj)
                                    If _ParentMnuId <> "" Then
                                        StrUnAuthRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid)
                                        If StrUnAuthRet(0) = "0" Then

                                            StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)

                                            If StrUnAuthRet(0) = "-1" Then

                                                StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strItmDetXml)
                                                If StrUnAuthRet(0) <> "-1" Then
                                                    strSaveSts = "0"
                                                End If
                                            Else
                                                strSaveSts = "0"
                                            End If
                                        Else

                                            StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strItmDetXml)

                                            If StrUnAuthRet(0) <> "-1" Then
                                                strSaveSts = "0"
                                            End If
                                        End If
                                    Else
                                        StrUnAuthRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strItmDetXml)
                                        If StrUnAuthRet(0) <> "-1" Then
                                            strSaveSts = "0"
                                        End If
                                    End If

                                Else
                                    strGrdXml = objthedll.FnXMLInAttrFrmt(dsITMDET)
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrdXml
                                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    StrLclRet = objdal.FnDEP_sLienDet_Ins(strunqid, XMLStr, AllowOverride, strgroupid)
                                    If StrLclRet(0) <> "-1" Then
                                        strSaveSts = "0"
                                        StrErrMsg = StrLclRet(1)
                                    End If
                                    dsnew = objthedll.FnXMLToDS(strItmDetXml, "")
                                    For i As Integer = 0 To dsnew.Tables(0).Rows.Count - 1
                                        dsnew.Tables(0).Rows(i)("GrdRecStatus") = "U"
                                    Next
                                    strItmDetXml = objthedll.FnXMLInAttrFrmt(dsnew)
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml
                                    strItmDetXml = objthedll.FnDSToXML(dsobj)
                                    ' The queue entry is updated only if the insert succeeded; a
                                    ' failed insert has already marked the save as failed.
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strItmDetXml, strUsrID, strDtTime)
                                        If StrLclRet(0) <> "-1" Then
                                            strSaveSts = "0"
                                        End If
                                    End If
                                End If

                            End If
                            ' Success commits and appends message P001; failure rolls back. Either
                            ' way, slot 1 carries the screen XML with StrErrMsg.
                            If strSaveSts = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                            Else

                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                            End If
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        End If

                    End If


                    'Commited Transaction
                    Return StrLclRet
                Case "NF"
                    Dim ds As New DataSet
                    ' A new draft stores strscreenxml, the request screen as FnAssgnEvToStr
                    ' received it, with DAcctID as its display field. No validation runs.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_)
                    TxnFlag = True

                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)


                    ' "-1" appends P005 and commits the draft. Any other result appends P026 and
                    ' rolls back.
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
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
                    Return StrRet


                Case "GF"

                    ds = New DataSet

                    ' A draft update uses the id in HDU_PK_ID. Messages here are read in "en-US"
                    ' whatever the user's language.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_) 'Begin the Transaction
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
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
                    Return StrRet
                Case "A"
                    Dim dsTxn As New DataSet
                    Dim dsObjTmp, dsApp As New DataSet
                    Dim strPurpose, strItmDetXml As String

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_) 'Begin the Transaction
                    TxnFlag = True

                    ' FnApprove returning "1" delivers the queued entry. The first cell of its
                    ' first row holds the saved screen, and the remaining columns hold approval
                    ' values.
                    StrUnAuthRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrUnAuthRet(0) = "1" Then
                        dsTxn = objthedll.FnXMLToDS(StrUnAuthRet(1), "")
                        dsObjTmp = objthedll.FnXMLToDS(dsTxn.Tables(0).Rows(0)(0), "")
                        dsApp = dsObjTmp.Copy
                        '--------Implementing Maker Checker
                        strItmDetXml = dsApp.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml")
                        dsITMDET = objthedll.FnXMLToDS(strItmDetXml, "")
                        ' Starting at column 1 skips the screen XML. Each remaining column of the
                        ' approval row is copied by name onto every grid row; for example, a
                        ' column Approve with value Y sets Approve to Y on all rows.
                        For i As Integer = 1 To dsTxn.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsITMDET, dsTxn.Tables(0).Columns(i).ToString, dsTxn.Tables(0).Rows(0)(i))
                        Next
                        FnAssignToDS(dsITMDET, "BrID", strbrid)
                        FnAssignToDS(dsITMDET, "PrdID", strprdid)
                        FnAssignToDS(dsITMDET, "AcctID", stracctid)
                        strItmDetXml = objthedll.FnXMLInAttrFrmt(dsITMDET)
                        dsApp.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strItmDetXml
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsApp, StrErrMsg)
                        ' The approved rows overwrite the lien tables, and only if that succeeds
                        ' is the queue entry deleted. P003 reports success and E014 failure; a
                        ' failure rolls everything back.
                        StrLclRet = objdal.FnDEP_sLienDet_Upd(strunqid, XMLStr, AllowOverride, strgroupid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strPurpose = "P003"
                        Else
                            strPurpose = "E014"
                        End If
                    Else

                        ' The other FnApprove codes map to messages. Code "2" sets status "-1", so
                        ' that case commits.
                        If StrUnAuthRet(0) = "2" Then
                            strPurpose = "P014" 'UnAuth MisMatch
                            StrLclRet(0) = "-1"
                        ElseIf StrUnAuthRet(0) = "3" Then
                            strPurpose = "P007" 'Approvd
                        ElseIf StrUnAuthRet(0) = "4" Then
                            strPurpose = "V040" 'al App by U
                        ElseIf StrUnAuthRet(0) = "5" Then
                            strPurpose = "P008" 'Application for Auth Deleted Frm Ur Login
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    ' The message is chosen by strPurpose. The reply is built from the request
                    ' screen in dsobj, not from the approved copy.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strPurpose, "PROCESS", objthedll.FNReadResource(strPurpose, strlang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                Case "R"
                    Dim dsTxn As New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_) 'Begin the Transaction
                    TxnFlag = True
                    ' FnReject runs first. The grid is then restamped as rejected either way, but
                    ' the lien update below runs only when the reject returned "-1".
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ' dsTxn keeps a copy of the request screen taken before the changes below, and
                    ' the reply is built from that copy.
                    dsTxn = dsobj.Copy

                    '--------Implementing Maker Checker
                    'Retreving values from the authorized table(the one which is displayed in the
                    'front end) and setting values to be made for modification to the same row.
                    ds = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml"), "")
                    strxml = objthedll.FnDSToXML(ds)
                    FnAssignToDS(ds, "Approve", "N")
                    FnAssignToDS(ds, "Reject", "Y")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    FnAssignToDS(ds, "BrID", strbrid)
                    FnAssignToDS(ds, "PrdID", strprdid)
                    FnAssignToDS(ds, "AcctID", stracctid)
                    strxml = objthedll.FnXMLInAttrFrmt(ds)
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml
                    ' TBLCONTROLDEF is removed so it is not part of the XML sent to
                    ' FnDEP_sLienDet_Upd. The reply copy in dsTxn still contains it.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnDEP_sLienDet_Upd(strunqid, strxml, AllowOverride, strgroupid)
                    End If
                    ' Success adds P004 and failure adds E001. The commit or rollback that follows
                    ' uses the same status.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTxn, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTxn, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrLclRet
                Case Else
            End Select

        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still True after an exception, or after a Return taken before the commit
            ' or rollback (a failed validation, or a first validation result that is neither "-1"
            ' nor "1"). The open transaction is then rolled back before the connection closes.
            If TxnFlag = True Then
                'Rollback All Transaction -- Only when the Transaction Blocks Open and 
                'There are no Commits happened and still there is a Exception
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            'THIS THE PLACE WHERE CONNECTION CLOSES
            objDATxn.FuncCloseConnection(strunqid) 'Close the Connection
        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnDeleteFrmDB
    ' Arguments         :   ByVal XMLStr As String
    '                       ByVal allowoverride As Boolean=False
    ' PURPOSE           :   Function to delete the lien details of an account.
    '                       This procedure makes a call to the DALayer File and
    '                       does the delete operation.
    '-----------------------------------------------------------------------------

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal allowoverride As Boolean = False)

        '-------------------------------------------------------------------------
        ' Call FnAssgnEvToStr Function to Assign the Event Collection
        ' Parameters to the String variables and the DataSetObject.
        ' colnEntVar -> Parameter coming from PL Layer.
        ' dsobj -> The DataSet Object in which the XML Structure that
        '          comes from Presentation Layer is converted to Dataset.
        '-------------------------------------------------------------------------

        Try
            '-------------------------------------------------------------------------
            'Assume no error
            StrRet(0) = "-1"
            'Assign Each Event Parameter to A variable or an object.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            'Creation of the connection used by the Business/DA Layer
            objDATxn.FuncCreateConnection(strunqid, strconn)

            'Begin the Transaction
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_)

            ' The delete runs in one serializable transaction begun before the mode is checked.
            ' Only mode "D" does work; for any other mode the function returns StrRet with status
            ' "-1", and the Finally rolls back the untouched transaction. With no declared return
            ' type, the function returns Object holding the string array.
            TxnFlag = True
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            strxml = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "D"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' FnLienAppChk returning "-1" allows the delete at once. Otherwise
                    ' FnLienseditChk is checked; if it too is not "-1", message V099 is added and
                    ' nothing is deleted.
                    StrLclRet(0) = objdal.FnLienAppChk(strunqid, strbrid, strprdid, stracctid, strgroupid)
                    If StrLclRet(0) = "-1" Then
                        ' Queue entries for this record are removed before the lien rows, in the
                        ' same transaction, so a failure in either step rolls both back.
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelLien(strunqid, strbrid, strprdid, stracctid, strgroupid, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnLienseditChk(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelLien(strunqid, strbrid, strprdid, stracctid, strgroupid, strlang)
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
                    ' Only a final "-1" commits. Any failure rolls back and sets StrRet(0) to "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
            End Select
            ' The reply always carries the request screen together with StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            'Cleaning the Conn Objects
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnInitPage
    ' Arguments         :   ByVal strxml As String
    '                       ByVal allowoverride As Boolean=False
    ' PURPOSE           :   Function to Initialise the Screen.
    '-----------------------------------------------------------------------------
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal allowoverride As Boolean = False) As String()
        ' Prepares an empty lien screen. It parses the request into a local DataSet, builds the
        ' same connection key as FnAssgnEvToStr, and fills default values. The connection is
        ' opened only for the group-id lookup and is closed in the Finally.
        Try

            ' These locals hide the class fields dsobj, strgroupid and StrLclRet, so this method
            ' leaves those fields unchanged.
            Dim dsobj As New DataSet, dtTemp As New DataSet
            Dim strgroupid As String
            Dim StrLclRet(2) As String

            dsobj.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            '-------------------------------------------------------------------------
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strconn = objconfig.GetCnStr
            ' The connection key joins user id, menu id and date-time without separators; for
            ' example, U1, M5 and T9 give "U1M5T9".
            strunqid = strUsrID + strMnuID + strDtTime

            '-------------------------------------------------------------------------

            objDATxn.FuncCreateConnection(strunqid, strconn) 'Creation of the connection with Transactional Properties

            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' The Scrid column receives the group id, not the screen id.
            dsobj.Tables("TBLCONTROL").Rows(0)("Scrid") = strgroupid
            dsobj.Tables("TBLCONTROL").Rows(0)("OpBrId") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ' The operating branch becomes the default lien branch, and the business date is the
            ' default for both the marking and cancellation dates.
            dsobj.Tables("SAM_tLienRefDet").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsobj.Tables("SAM_tLienRefDet").Rows(0)("LienMrkDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsobj.Tables("SAM_tLienRefDet").Rows(0)("LienCancDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            StrLclRet(0) = "-1"
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet


        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid) 'Close the Connection
        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnCallFrmUIEvent
    ' Arguments         :  xmlstr As String
    '                      ctrlname As String
    '                      Eventname As String
    '                      Optional ByVal allowoverride As Boolean=False
    ' PURPOSE           :   Function to validate the account entered on the screen
    '                       and retrieve the deposit and lien account details
    '                       related to it.
    '-----------------------------------------------------------------------------
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal allowoverride As Boolean = False)

        ' Handles a field event on the screen. When the lien account field TXTLienAcctID is left
        ' with a value, it reads the deposit amount and maturity date and the names of the lien
        ' branch, product and account. Every path that completes returns the screen from ds.
        Try

            '-------------------------------------------------------------------------
            Dim dsTemp As New DataSet

            Dim dsobjDP As New DataSet, strDepGroupId As String
            Dim dsTempDP As New DataSet, dsTempLN As New DataSet
            Dim strDepAcctID As String, strBusnsdt As String
            Dim strDepBrID As String, strDepPrdID As String
            Dim strLnAcctID As String, strLnBrID As String, strLnPrdID As String

            '-------------------------------------------------------------------------
            'Assigning the event collection parameter to the Global variable 
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)


            'ds stores the screen data and all the parameter values being passed (evScrId,evMnuId,evUsrBrwLang etc.,)
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' ds, parsed just above from the same request, holds the screen that is changed and
            ' returned. dsobj from FnAssgnEvToStr is only read for LienAcctID.
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            '-------------------------------------------------------------------------
            'Retreiving system attributes from the collection to the local variables
            '-------------------------------------------------------------------------
            strBusnsdt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strBusnsdt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            ' The lien account typed on the screen decides whether any lookup runs. When it is
            ' empty, the screen is returned with only LienMrkDt changed.
            strLnAcctID = dsobj.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")

            'Creation of the connection used by the Business/DA Layer
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)

            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable_)

            ' The marking date is reset to the business date on every event, before any branch is
            ' taken.
            ds.Tables("SAM_tLienRefDet").Rows(0)("LienMrkDt") = strBusnsdt
            '30-06-2009
            'On the event on Account ID is leaving
            If ctrlname = "TXTLienAcctID" Then

                If strLnAcctID <> "" Then
                    'Changes on 24/11/2008
                    If strgroupid = "DEP" Or strgroupid = "SHR" Then
                        strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                        strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                        strLnAcctID = ds.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                        ' For "DEP" and "SHR", a "-1" from FnFetchDepAmt is the error case:
                        ' message V002, built with the caption of the AcctID field, is returned
                        ' with status "0". Any other result fills DepAmt and MatDt of
                        ' DEP_tDepAcctMst from its first row.
                        StrRet = objdal.FnFetchDepAmt(strunqid, strbrid, strprdid, strLnAcctID, strgroupid)
                        If StrRet(0) = "-1" Then
                            Dim FieldName As String, StrCaption As String, StrMsg As String
                            Dim StrMsgParam As String
                            FieldName = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tLienRefDet", "AcctID")
                            StrMsg = objthedll.FNReadResource("V002", "en-US", "MSG")
                            StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(FieldName, StrMsg)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam, "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        Else
                            dsnew = objthedll.FnXMLToDS(StrRet(1), "")
                            ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = dsnew.Tables(0).Rows(0)("DepAmt")
                            ds.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") = dsnew.Tables(0).Rows(0)("MatDt")
                            StrRet(0) = "-1"
                        End If
                        'Changes on 24/11/2008
                        strLnAcctID = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")
                        ' After the amounts are read, the branch and product switch to the lien
                        ' fields.
                        strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienBrID")
                        strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienPrdID")

                    Else
                        ' "LON" and "INT" first read the same amounts for the account. Then, only
                        ' for two fixed product ids, FnFetchLienDepAmt reads the amounts of the
                        ' lien account and overwrites them. Any other group id reads nothing here.
                        If strgroupid = "LON" Or strgroupid = "INT" Then

                            strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                            strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                            strLnAcctID = ds.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                            StrRet = objdal.FnFetchDepAmt(strunqid, strbrid, strprdid, strLnAcctID, strgroupid)
                            If StrRet(0) = "-1" Then
                                Dim FieldName As String, StrCaption As String, StrMsg As String
                                Dim StrMsgParam As String
                                FieldName = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tLienRefDet", "AcctID")
                                StrMsg = objthedll.FNReadResource("V002", "en-US", "MSG")
                                StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(FieldName, StrMsg)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                StrLclRet(0) = "0"
                                Return StrLclRet
                            Else
                                dsTempDP = objthedll.FnXMLToDS(StrRet(1), "")
                                ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = dsTempDP.Tables(0).Rows(0)("DepAmt")
                                ds.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") = dsTempDP.Tables(0).Rows(0)("MatDt")

                                'Changes on 24/11/2008
                                strDepGroupId = objdal.FnFetchGroupID(strunqid, "DEP_sAcctOpn")

                                strDepAcctID = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")
                                strDepBrID = ds.Tables("SAM_tLienRefDet").Rows(0)("LienBrID")
                                strDepPrdID = ds.Tables("SAM_tLienRefDet").Rows(0)("LienPrdID")
                                ' The product id is read from the first table of ds and compared
                                ' as text with the two fixed values.
                                If ds.Tables(0).Rows(0)("PRDID") = "735" Or ds.Tables(0).Rows(0)("PRDID") = "70" Then
                                    If strLnAcctID <> "" Then
                                        StrRet = objdal.FnFetchLienDepAmt(strunqid, strDepBrID, strDepPrdID, strDepAcctID, strgroupid)
                                        ' Here too "-1" is the error case. Message V002 is added
                                        ' without a field caption.
                                        If StrRet(0) = "-1" Then
                                            Dim StrMsg As String
                                            StrMsg = objthedll.FNReadResource("V002", "en-US", "MSG")
                                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsg, "")
                                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                            StrLclRet(0) = "0"
                                            Return StrLclRet
                                        Else
                                            dsTemp = objthedll.FnXMLToDS(StrRet(1), "")
                                            ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = dsTemp.Tables(0).Rows(0)("DepAmt")
                                            ds.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") = dsTemp.Tables(0).Rows(0)("MatDt")
                                        End If
                                    End If
                                Else

                                End If
                            End If
                        Else

                        End If
                    End If
                Else


                End If

            End If
1:
            If ctrlname = "TXTLienAcctID" Then
                If strLnAcctID <> "" Then
                    ' A second lookup fills DLienBrID, DLienPrdID and DLienAcctID with the names
                    ' of the lien branch, product and account. dsobj is replaced by the lookup
                    ' result, so after this event the class-level dsobj no longer holds the
                    ' screen.
                    strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienBrID")
                    strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienPrdID")
                    strLnAcctID = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")
                    StrRet = objdal.FnGetLienDesc(strunqid, strbrid, strprdid, strLnAcctID)
                    dsobj = objthedll.FnXMLToDS(StrRet(1), "")
                    ds.Tables("SAM_tLienRefDet").Rows(0)("DLienBrID") = dsobj.Tables(0).Rows(0)("BrName")
                    ds.Tables("SAM_tLienRefDet").Rows(0)("DLienPrdID") = dsobj.Tables(0).Rows(0)("Prddesc")
                    ds.Tables("SAM_tLienRefDet").Rows(0)("DLienAcctID") = dsobj.Tables(0).Rows(0)("AccountName")
                End If
            End If

            If ctrlname = "btnHidden" And Eventname = "ServerClick" Then
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            End If
            '-------------------------------------------------------------------------
            'Return the screen XML to the calling UI
            StrRet(0) = "-1"
            ' Slot 0 is "-1" whenever this point is reached, whatever the blocks above set.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnTaskGroup
    ' Arguments         :  ByRef dsTask As DataSet
    '                       CtlID As String
    '                       Optional ByVal yRnEnable As Char = Nothing
    '                       Optional ByVal yRnVisible As Char = Nothing
    '                       Optional ByVal yRnReadOnly As Char = Nothing
    '                       Optional ByVal yRnRowHide As Char = Nothing
    '                       Optional ByVal yRnClearCtl As Char = Nothing
    '                       Optional ByVal FocusToCtlID As String = Nothing
    '                       Optional ByVal IsNewDataRow As Boolean = False
    ' PURPOSE           :   Function for FnTaskGroup.
    '                       Datatables can be accessed only using indexes not names.
    '                       so this function pick the correct row in tblomTask (based on the ctl id passed) and
    '                       assign appropriate values.
    '-----------------------------------------------------------------------------
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)


        ' Writes one control-behaviour row into TBLOMTASK of dsTask and returns nothing; the
        ' result is the changed DataSet. i starts at the last existing row, so without
        ' IsNewDataRow the last row is overwritten. With an empty table and IsNewDataRow False,
        ' the index -1 throws.
        Try

            Dim i As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ' With IsNewDataRow, i becomes the current row count, which is never below the
                ' count, so a new row is always appended and then filled. For example, with 2
                ' rows, i becomes 2, a third row is added, and index 2 is written.
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim iNewTaskRow As System.Data.DataRow
                    iNewTaskRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(iNewTaskRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            ' A Char compared with Nothing is compared with the null character. An omitted flag,
            ' or an explicit Chr(0), therefore stores an empty string instead.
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

            ' For strings, Nothing equals "" in this comparison, so both an empty and an omitted
            ' FocusToCtlID store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    : FnRtnListItem
    ' Arguments         : ByVal strPurpose As String
    '                     ByVal strxml As String
    ' PURPOSE           :   This function returns the list items for a list control as xml.
    '-----------------------------------------------------------------------------
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ds As New DataSet
        ' The request is parsed only to fill the collection; the parsed DataSet is replaced by the
        ' list result below.
        objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

        Try
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' This key joins user id, screen id and date-time, unlike the user, menu and date-time
            ' key used elsewhere. No connection is opened under it in this method.
            strunqid = strUsrID + strScrID + strDtTime


            ' The list items for strPurpose come back as a DataSet and are returned as XML.
            ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)


            Dim str As String
            'Storing Resultset into DataSet
            str = objthedll.FnDSToXML(ds)

            Return str

        Catch ex As Exception
            Throw
        End Try

    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE  : FuncGenLienID
    ' Arguments         :   ByVal strunqid As String
    '                       ByVal strPurpose As String
    ' PURPOSE           :   This function is used to generate the NextVal for the Lien Id
    '-----------------------------------------------------------------------------
    Private Function FuncGenLienID(ByVal strunqid As String, ByVal strPurpose As String) As String
        ' Uses two steps on the sequence. GetNextValue reads the current Value for strPurpose, and
        ' SetNextValue, given that value, returns the new Value that becomes the id. Both calls
        ' get the caller's connection key. If the first result has no table or no row, nothing is
        ' assigned and the function returns Nothing.
        Try
            Dim dsSequest As New DataSet, dsUpdate As New DataSet
            Dim strPrevSeqID As String
            With objSeqGen
                dsSequest = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                '-------------------------------------------------------------------------
                ' Generates the next value of the sequence ( ADM_tSeqNos )
                '-------------------------------------------------------------------------
                If dsSequest.Tables.Count > 0 Then
                    If dsSequest.Tables(0).Rows.Count > 0 Then
                        strPrevSeqID = dsSequest.Tables(0).Rows(0)("Value")
                        dsUpdate = objthedll.FnXMLToDS(.SetNextValue(strunqid, strPrevSeqID, strPurpose, "", ""), "")
                        FuncGenLienID = dsUpdate.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnAssgnEvToStr
    ' Arguments         :   ByVal strXML As String
    '                       ByRef Coln() As Collection
    '                       ByRef DS As DataSet
    ' PURPOSE           :   Function to Assign all the Collection to the Global Variables
    '-----------------------------------------------------------------------------
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' Parses the request twice: once into the collection and DS using _ScrXmlSchema, and once
        ' into dsL, whose first table's first row holds the ev parameters. DS is ByRef and is
        ' replaced by a new DataSet, so the caller's dsobj field is swapped. This is the only
        ' place strmode and strlang are set, so every mode-driven method must call it first.
        Try
            '-------------------------------------------------------------------------
            Dim dsL, dst As New DataSet
            Dim strTable As String
            DS = New DataSet
            '----------------------------------------------------------------------------------------------------
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)

            '-------------------------------------------------------------------------
            ' TTOMParam.. Array of Collections.
            ' Declaration : Public colnEntVar() As Collection
            objxmlmsg.FuncGetXMLString(strXML, dsL, dst, StrErrMsg)
            '------------------------------------------------------------------------
            ' Assign Event Parameters to a Variable or an Object
            '-------------------------------------------------------------------------
            strScrID = CType(dsL.Tables(0).Rows(0)("evScrId"), String)
            strUsrID = CType(dsL.Tables(0).Rows(0)("evUsrId"), String)
            strmode = CType(dsL.Tables(0).Rows(0)("evOprtnTag"), String)
            strMnuID = CType(dsL.Tables(0).Rows(0)("evMnuId"), String)
            strDtTime = CType(dsL.Tables(0).Rows(0)("evDateTime"), String)
            strlang = CType(dsL.Tables(0).Rows(0)("evUsrBrwLang"), String)
            '-------------------------------------------------------------------

            strTblName = DS.Tables(0).TableName
            ' Same key formula as FnInitPage (user id, menu id, date-time). objDATxn tracks the
            ' connection under this key for the rest of the call.
            strunqid = strUsrID + strMnuID + strDtTime

            '----------------------------------------------------------------
            ' For the Connection string is created from the - ConfigPath
            '-----------------------------------------------------------------------

            strconn = objconfig.GetCnStr
            '----------------------------------------------------------------------------------------------------


            strprdid = DS.Tables(strTblName).Rows(0)("PrdID")
            ' strTblName is whatever table comes first in the screen. It must carry PrdID, BrID,
            ' AcctID and DAcctID, or these lookups throw.
            strbrid = DS.Tables(strTblName).Rows(0)("BrID")
            stracctid = DS.Tables(strTblName).Rows(0)("AcctID")
            ' The record key is built with + on the cell values; for example, 01, 5 and 77 give
            ' "01|5|77". An empty account still keeps the separators, giving "01|5|".
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID")
            ' DAcctID is the display field stored with queue entries and drafts.
            strdispfld = CType(DS.Tables(strTblName).Rows(0)("DAcctID"), String)

            ' strscreenxml snapshots the screen as received; draft saves store exactly this text.
            strscreenxml = objthedll.FnDSToXML(DS)


            ' TBLCONTROLDEF with HDU_PK_ID must be present. This is the id used for queued
            ' entries, drafts and history.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = CType(dsL.Tables(0).Rows(0)("evBrId"), String)
            '-------------------------------------------------------------------------
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' PROCEDURE NAME    :  FnClearTask
    ' Arguments         : Nothing
    ' PURPOSE           :   Function for FnClearTask
    '-----------------------------------------------------------------------------

    Private Function FnClearTask() As DataTable
        ' Builds an empty TBLOMTASK table with the seven string columns that FnTaskGroup writes.
        Dim dtTask As DataTable
        Try
            dtTask = New DataTable
            With dtTask.Columns
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            dtTask.TableName = "TBLOMTASK"
            Return dtTask
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Caption XML of the screen. It is handed to objbl before validation and read by FnReadCaption
    ''' to name fields in messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String

        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set

    End Property

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            ' Adds ItmName as a string column to the first table if it is missing, then writes
            ' ItmVal into that column on every row. An empty ItmVal writes nothing, so a new
            ' column stays DBNull and existing values are kept. For example, three rows with
            ' "Approve","Y" all get Y. The DataSet must have at least one table, or Tables(0)
            ' throws.
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For j As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(j)(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema XML of the screen. It is passed to FuncGetXMLString when requests are parsed, and to
    ''' objbl and objdal before validation and writes.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    '_ScrXmlSchema
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value switches on the parent handling in both the fetch and the save.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Parent screen XML. It is read for branch, product and account in an "SHR" fetch and is
    ''' queued as the parent entry during a save.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value

        End Set
    End Property
End Class
End Namespace

' Serves a deposit-account screen that recalculates the ROI, interest and maturity amount of an
' account, and saves, approves or rejects the change. FnFetchFrmDB and FnSetToDB first call
' FnAssgnEvToStr, which parses the request XML into shared fields that every later step reads,
' then branch on the operation tag it found. Those fields include the operation tag, user, menu,
' language, the branch, product and account key, and the connection key strUnqID. Replies are
' three-element string arrays whose first element is "-1" on success and whose second is response
' XML built by FuncSetXMLString. fnMatAmtCalc and fnROICalc work on a copy of the screen data set
' and write ROI, GROSSROI, NetROI, MatAmt and DepAmt back into the caller's set. Saves run in a
' ReadCommitted transaction that a Finally block rolls back when no path has committed or rolled
' it back.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports THEMEPROCBSFRW
Imports THEMEPROCBS

Namespace OM_Deposits

    ''' <summary>
    ''' One instance holds the state of a single request: the fields set by FnAssgnEvToStr are read
    ''' by every later step, so a call that parses a new request overwrites what an earlier call
    ''' left behind.
    ''' </summary>
    Public Class OM_ChangeROI

        ''''Collection required for processing
        Private StrRet(2), StrLclRet(2), strXML, strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, StringXml, strScrMVal, strConn, strUnqID, strPkid, strDtTime, stropbrid As String
        Private strdispfld As String = ""
        ''' <summary>
        ''' Serialized screen data set written by FnAssgnEvToStr; the M, V, H and MC paths parse it
        ''' again so each works on a fresh set, and the rejection path passes it on as it is.
        ''' </summary>
        Private strscreenxml As String
        ''' <summary>
        ''' Entity variables parsed from the request; they are changed through FnChngEntColValues
        ''' and passed to every FuncSetXMLString call, so they travel back in each reply.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ScrXmlSchema, _ScrXmlCaption As String
        ''' <summary>
        ''' Messages are appended to this element with FuncAppendMessage, and as a field it keeps
        ''' what earlier calls on the same instance appended. Spellings such as strErrMsg name this
        ''' same field, because Visual Basic identifiers ignore case.
        ''' </summary>
        Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
        ''' <summary>
        ''' Screen data set filled by FnAssgnEvToStr; its TBLCONTROLDEF table supplies HDU_PK_ID.
        ''' The U path replaces it with the set that wraps the unauthorized record.
        ''' </summary>
        Private dsobj As New DataSet()
        ''' <summary>
        ''' Used by FnSetToDB: the MC path parses the screen XML into it, and the R path writes it
        ''' into the reply.
        ''' </summary>
        Private ds As New DataSet()
        Private strLang As String
        Private StrMsgParam As String
        ''' <summary>
        ''' Account key read from the first table of the screen data in FnAssgnEvToStr; the U path
        ''' overwrites it from the pending record. strPrdType comes from FnGetPrdType and feeds only
        ''' the history lookup.
        ''' </summary>
        Private strret1, Strbrid, strprdid, strPrdType, stracctid As String
        Private _ParentMnuId, _ParentScrId, _ParentXML As String
        ''' <summary>
        ''' Helper objects live for the whole instance and are shared by all methods. Every objDATxn
        ''' call names its connection or transaction by strUnqID, so that field must be set before
        ''' any of them run.
        ''' </summary>
        Private objTheDll As New FRW.TTDeveloper.StrManip
        Private objDraft As New FRW.TTDraft.DAL_Draft
        Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
        Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
        Private objdal As New DAL_Deposits.DAL_ChangeROI
        Private objBSGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Private objIRC As New clsIRC_IntRoutine
        Private objBConfg As New FRW.CBS_Config.CBS_Config
        Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objbl As New BL_Deposits.BL_ChangeROI
        Private objparam As New clsintparam
        Private objsys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
        Private objbr As New BRValidation.ClsBRValidation
        '''Property Procedures
        '''''''''''''''''''''''''''''''''''''''''''
        ''' Name         :   ScrXmlSchema
        ''' Params Used  :   None
        ''' Purpose      :   For getting the Schema for Screen or 
        ''' controls
        '''''''''''''''''''''''''''''''''''''''''''
        Public Property ScrXmlSchema() As String
            Set(ByVal Schema As String)
                ' Schema passed to FuncGetXMLString when FnAssgnEvToStr, FnCallFrmUIEvent,
                ' FnDeleteFrmDB and FnInitPage parse request XML into the entity collection.
                _ScrXmlSchema = Schema
            End Set
            Get
                ScrXmlSchema = _ScrXmlSchema
            End Get
        End Property
        '''''''''''''''''''''''''''''''''''''''''''
        ''' Name         :   ScrXmlCaption
        ''' Params Used  :   None
        ''' Purpose      :   For getting the Caption for Screen or
        '''''''''''''''''''''''''''''''''''''''''''
        Public Property ScrXmlCaption() As String
            Set(ByVal Caption As String)
                ' Handed to the business layer before validation, and to each FnupdInstEnt write
                ' and override validation during saves.
                _ScrXmlCaption = Caption
            End Set
            Get
                ScrXmlCaption = _ScrXmlCaption
            End Get
        End Property
        '''''''''''''''''''''''''''''''''''''''''''

        Public Property ParentScrId() As String
            Set(ByVal Schema As String)
                _ParentScrId = Schema
            End Set
            Get
                ParentScrId = _ParentScrId
            End Get
        End Property
        '''''''''''''''''''''''''''''''''''''''''''
        Public Property ParentMnuId() As String
            Set(ByVal Schema As String)
                _ParentMnuId = Schema
            End Set
            Get
                ParentMnuId = _ParentMnuId
            End Get
        End Property
        '''''''''''''''''''''''''''''''''''''''''''
        Public Property ParentXML() As String
            Set(ByVal Schema As String)
                _ParentXML = Schema
            End Set
            Get
                ParentXML = _ParentXML
            End Get
        End Property

        ''''*********************************************************************************
        ''''Signature:   Public Function FnFetchFrmDB(ByVal strXML as string ) as string()
        ''''Input       :   XMl String
        ''''Output      :   String & Error Array
        ''''Objective   :   To Fetch a record from the backened table checks Unauthorized and formats the XML
        ''''                and send to presentation layer.
        Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
            ' Loads data for the screen according to the operation tag. M and V merge stored
            ' account details into the screen data after business-rule validation, U loads the
            ' pending unauthorized record, and H loads history. Any other tag matches no case, and
            ' the function returns Nothing.
            Try
                Dim strGetParam(2) As String
                Dim dsGetData, dsOMDtls As New DataSet
                Dim ds As New DataSet
                ' These locals hide the StrRet field of the same name; once fnMatAmtCalc's result
                ' is assigned, the local refers to the field's array.
                Dim StrRet(2), StrGetAccDet(2) As String
                'Read XML Form collections to individual variables
                objXMLMsg.FuncGetXMLString(XMLStr, dsGetData, ds, StrErrMsg)
                ' Must run before the connection is created, since it sets strUnqID, strConn,
                ' strOPRTN and the account key used below. It opens and closes its own connection
                ' under the same key for the product-type lookup.
                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                'Create Database Connection
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                Select Case strOPRTN
                    ' Modify: the screen is validated, then stored account details, interest
                    ' parameters and the current ROI are merged into it before it is returned.
                    Case "M"
                        dsOMDtls = objTheDll.FnXMLToDS(strscreenxml, "")

                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)
                        ' Validation runs with mode M and no override; only a first element of
                        ' "-1" lets the fetch go ahead.
                        StrRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(dsOMDtls), "M", strUnqID, strLang, False, "", "", "", "", "")
                        If StrRet(0) = "-1" Then
                            'Fetch from database
                            StrRet = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid) 'Fetch Details
                            If StrRet(0) = "-1" Then
                                Dim DsAccDet As New DataSet
                                DsAccDet = objTheDll.FnXMLToDS(StrRet(1), "")

                                ' Every value is read from row 0 of TBLCONTROL in the fetched
                                ' details. OldROI and IntRepayFreq go into TBLCONTROL, the rest
                                ' into DEP_tDepAcctMst, and DAcctID receives the ApplntLName
                                ' column. Both sets need row 0 of these tables, or an exception is
                                ' thrown.
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("DepEffDt")
                                dsOMDtls.Tables("TBLCONTROL").Rows(0).Item("OldROI") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("OldROI")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("MatDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("MatDt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctID") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("ApplntLName")
                                dsOMDtls.Tables("TBLCONTROL").Rows(0).Item("IntRepayFreq") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("IntRepayFreq")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("LstApprvdDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("LstApprvdDt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("DepDt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("DepAmt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("InstallAmt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("InstallAmt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PerdDays")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PerdMnth")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdYrs") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PerdYrs")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdSplRateID") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PrdSplRateID")

                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("AcctCyID")

                                ' Interest parameters for the account; when this fetch fails, the
                                ' param column keeps the value that came from the screen.
                                strGetParam = objparam.FnGetActIntParam(strUnqID, Strbrid, strprdid, stracctid) 'Fetch Param

                                If strGetParam(0) = "-1" Then
                                    Dim dsChangeColl As New DataSet
                                    dsChangeColl = objTheDll.FnXMLToDS(strGetParam(1), "")
                                    ' The first table is renamed ITEMDET before it is written
                                    ' back, in attribute format, into the param column.
                                    dsChangeColl.Tables(0).TableName = "ITEMDET"
                                    dsOMDtls.Tables("TBLCONTROL").Rows(0).Item("param") = objTheDll.FnXMLInAttrFrmt(dsChangeColl)
                                End If

                                ' With tag M, fnMatAmtCalc only refreshes ROI, GROSSROI and
                                ' NetROI, because its maturity block runs for other tags only.
                                StrRet = fnMatAmtCalc(dsOMDtls, strOPRTN)
                                If StrRet(0) = "0" Then
                                    strErrMsg = StrRet(1)
                                End If
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, strErrMsg)
                                FnFetchFrmDB = StrRet
                                Exit Function

                            End If
                            ' FnGetData did not return "-1": its status is passed back unchanged,
                            ' and the payload is the screen data without the merge.
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, strErrMsg)
                            FnFetchFrmDB = StrRet
                            Exit Function
                        Else
                            ' Validation failed: the validator's second element becomes the error
                            ' message, and the status is set to 0.
                            StrRet(0) = "0"
                            strErrMsg = StrRet(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, strErrMsg)
                            FnFetchFrmDB = StrRet
                            Exit Function

                        End If
                    ' Unauthorized record: HDU_PK_ID from the request selects the pending entry,
                    ' and its stored data replaces the screen data.
                    Case "U"
                        strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        Dim strUnAuth() As String = objuna.FnGETUnAuth(strUnqID, strPkid) 'Fetch the unauthorsed data
                        dsobj = objTheDll.FnXMLToDS(strUnAuth(1), "")
                        ' The first cell of the fetched set holds the pending screen data as XML,
                        ' so it is parsed a second time.
                        dsOMDtls = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")

                        ' The record-status flags differ by path: U passes N, N while V and H pass
                        ' Y, N.
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")

                        ' The account key is taken from the pending record and overwrites the
                        ' values FnAssgnEvToStr read, so the status lookup below reads that
                        ' record's account.
                        Strbrid = dsOMDtls.Tables(0).Rows(0).Item("BrID")
                        stracctid = dsOMDtls.Tables(0).Rows(0).Item("AcctID")
                        strprdid = dsOMDtls.Tables(0).Rows(0).Item("PrdID")

                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            Dim dsrecstat As New DataSet
                            dsrecstat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            ' The last-modified status, user and date from the record-status
                            ' result are copied into the entity collection so they reach the
                            ' screen.
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsrecstat.Tables(0).Rows(0).Item("SendToEdit")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                        ' U reports "-1" whether or not the record status was found.
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)
                        FnFetchFrmDB = StrRet
                        Exit Function
                    ' V runs the same validation and detail merge as M, then sets the record
                    ' status; it fetches no interest parameters and does no maturity calculation.
                    Case "V"
                        dsOMDtls = objTheDll.FnXMLToDS(strscreenxml, "")
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)

                        StrLclRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(dsOMDtls), "M", strUnqID, strLang, False, "", "", "", "", "")
                        If StrLclRet(0) = "-1" Then
                            StrGetAccDet = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid) 'Fetch Details
                            If StrGetAccDet(0) = "-1" Then
                                Dim DsAccDet As New DataSet
                                DsAccDet = objTheDll.FnXMLToDS(StrGetAccDet(1), "")

                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("DepEffDt")
                                dsOMDtls.Tables("TBLCONTROL").Rows(0).Item("OldROI") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("OldROI")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("MatDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("MatDt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctID") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("ApplntLName")
                                dsOMDtls.Tables("TBLCONTROL").Rows(0).Item("IntRepayFreq") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("IntRepayFreq")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("LstApprvdDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("LstApprvdDt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("DepDt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("DepAmt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("InstallAmt") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("InstallAmt")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PerdDays")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PerdMnth")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdYrs") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PerdYrs")
                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdSplRateID") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("PrdSplRateID")

                                dsOMDtls.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID") = DsAccDet.Tables("TBLCONTROL").Rows(0).Item("AcctCyID")
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                                StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "-1" Then
                                    Dim dsrecstat As New DataSet
                                    dsrecstat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsrecstat.Tables(0).Rows(0).Item("SendToEdit")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                                End If

                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)
                                ' The integer -1 is stored as the string "-1" in this String
                                ' array.
                                StrRet(0) = -1 'Indicate Pageload fired from atom

                                FnFetchFrmDB = StrRet
                                Exit Function
                            End If
                            ' Reached when FnGetData fails: status 0 with message P019, read from
                            ' resources in the user's language.
                            StrRet(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)
                            FnFetchFrmDB = StrRet
                            Exit Function
                        Else
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, strErrMsg)
                            FnFetchFrmDB = StrLclRet
                            Exit Function
                        End If
                    ' History: after validation, the rows for the product type and HDU_PK_ID are
                    ' returned together with the request's TBLCONTROLDEF table.
                    Case "H"

                        dsOMDtls = objTheDll.FnXMLToDS(strscreenxml, "")
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)

                        StrLclRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(dsOMDtls), "M", strUnqID, strLang, False, "", "", "", "", "")
                        If StrLclRet(0) = "-1" Then
                            strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                            Dim strArrGetHist() As String = objdal.FnGetHist(strUnqID, strPrdType, strPkid)
                            If strArrGetHist(0) = "-1" Then
                                Dim dsGetHist As DataSet
                                dsGetHist = New DataSet
                                Dim dtGetHist As DataTable
                                dtGetHist = New DataTable
                                dsGetHist = objTheDll.FnXMLToDS(strArrGetHist(1), "")
                                ' A copy is needed because a DataTable can belong to only one
                                ' DataSet, and the original still belongs to dsobj.
                                dtGetHist = dsobj.Tables("TBLCONTROLDEF").Copy
                                dsGetHist.Tables.Add(dtGetHist)
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N") 'Disables Buttons
                                Dim dsrecstat As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "-1" Then
                                    dsrecstat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsrecstat.Tables(0).Rows(0).Item("SendToEdit")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                                End If
                                ' The reply is built from the history set, not from the screen
                                ' data.
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsGetHist, StrErrMsg)
                                StrRet(0) = -1 'Indicate Pageload fired from atom

                                FnFetchFrmDB = StrRet
                                Exit Function
                            End If
                            StrRet(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMDtls, StrErrMsg)
                            FnFetchFrmDB = StrRet
                            Exit Function
                        Else
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                            ' On validation failure this path replies with the request set dsobj,
                            ' while V replies with the reparsed screen set.
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            FnFetchFrmDB = StrLclRet
                            Exit Function
                        End If
                End Select

            Catch Ex As Exception
                Throw
            Finally
                ' Closes the connection keyed by strUnqID on every exit, including a rethrown
                ' exception and an unmatched tag.
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''''**************************************************************************************************************************''''
        '''' Name   :- Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ''''  I/p  :-  XML String & Override String                               O/p  :-   String Array                 
        '''' Function saves new / modified data to DB, Also integrates with THEMEPROCBS for Validations and Approval scenario
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            ' Saves the screen according to the operation tag: MC writes or queues a change, A
            ' applies a queued change, R rejects one. Each branch begins a ReadCommitted
            ' transaction and sets blnStatus True. Every branch that commits or rolls back resets
            ' it to False, so Finally rolls back only when an exception or an early failure left
            ' the transaction open.
            Dim StrError, strHistReq, StrTrnsStrStatus, StrTrnsStrMode, StrmodXMLStr As String
            Dim strAuth(), StrArrStatus(2), StrarrUnAuth() As String
            Dim blnStatus As Boolean
            Dim dsResult, dsXml As DataSet

            Try
                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                dsXml = New DataSet
                dsResult = New DataSet
                objXMLMsg.FuncGetXMLString(XMLStr, dsResult, dsXml, StrErrMsg)
                ' History is set per screen and menu; when FnChkApprv returns "-1", a "Y" is
                ' switched to "N" for this save.
                StrHistReq = objdal.FnIsHistoryReq(strUnqID, strScrID, strMnuID)
                strAuth = objuna.FnChkApprv(strUnqID, strMnuID)
                If strAuth(0) = "-1" And strHistReq = "Y" Then strHistReq = "N"
                Select Case strOPRTN
                    ' MC: recalculate maturity, validate, then write directly or through the
                    ' unauthorized queue, depending on FnChkApprv.
                    Case "MC"
                        StrTrnsStrMode = "Y"
                        StrTrnsStrStatus = "-1"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        blnStatus = True
                        ds = objTheDll.FnXMLToDS(strscreenxml, "")
                        StrmodXMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                        ' Maturity is computed before validation, so validation sees the new ROI
                        ' and MatAmt. On failure, validation and the write are skipped and the
                        ' open transaction is rolled back in Finally.
                        StrRet = fnMatAmtCalc(ds, strOPRTN)


                        If StrRet(0) = "-1" Then

                            objbl.ScrXmlSchema = _ScrXmlSchema
                            objbl.ScrXmlCaption = _ScrXmlCaption

                            ' StrRet now holds the validator's result; its second element is the
                            ' message on failure.
                            StrRet = objbr.FnBrValidation(strMnuID, objTheDll.FnDSToXML(ds), "M", strUnqID, strLang, False, "", "", "", "", "")


                            If StrRet(0) = "-1" Then

                                ' strConn is reloaded from objsys; the connection already opened
                                ' under strUnqID stays in use for this save.
                                strConn = objsys.GetCnStr

                                ' The set is serialized again after fnMatAmtCalc changed it, so
                                ' the write carries the recalculated values.
                                StrmodXMLStr = objTheDll.FnDSToXML(ds)

                                ' When FnChkApprv returns "0", the change is written straight to
                                ' the account with mode Y.
                                If strAuth(0) = "0" Then
                                    StrRet = objdal.FnupdInstEnt(strMnuID, strUnqID, StrmodXMLStr, strDtTime, strUsrID, strTrnsStrMode, strHistReq, Me.strOPRTN, strLang, CBool(AllowOverride), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)

                                    If StrRet(0) <> "-1" Then
                                        StrTrnsStrStatus = "0"
                                    End If

                                Else
                                    ' Otherwise the queue is checked for an entry under
                                    ' strScrMVal. On "0" the change is written and a new queued
                                    ' entry inserted; on any other result the change is validated
                                    ' again and the queued entry is updated.
                                    StrArrStatus = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                                    If StrArrStatus(0) = "0" Then
                                        strRet = objdal.FnupdInstEnt(strMnuID, strUnqID, StrmodXMLStr, strDtTime, strUsrID, strTrnsStrMode, strHistReq, Me.strOPRTN, strLang, CBool(AllowOverride), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                                        If StrRet(0) <> "-1" Then
                                            StrTrnsStrStatus = "0"
                                        End If
                                        If StrRet(0) = "-1" Then
                                            StrRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, StrmodXMLStr)
                                            If StrRet(0) <> "-1" Then
                                                StrTrnsStrStatus = "0"
                                            End If
                                        End If
                                    Else
                                        ' This second validation uses the operation tag, the
                                        ' override flag and the caption; its failure message
                                        ' becomes strErrMsg.
                                        StrRet = objbr.FnBrValidation(strMnuID, StrmodXMLStr, Me.strOPRTN, strUnqID, strLang, CBool(AllowOverride), _ScrXmlCaption, strDtTime, strUsrID, strMnuID, stropbrid)

                                        ' StrRet(0) holds a string, so this comparison converts it
                                        ' to a number, and "-1" passes.
                                        If StrRet(0) = -1 Then

                                            StrRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, StrmodXMLStr, strUsrID, strDtTime)
                                            If StrRet(0) <> "-1" Then
                                                StrTrnsStrStatus = "0"

                                            End If

                                        Else
                                            strErrMsg = StrRet(1)
                                            StrTrnsStrStatus = "0"

                                        End If
                                    End If
                                End If
                                ' All steps succeeded: commit, then append P001 in the user's
                                ' language.
                                If StrTrnsStrStatus = "-1" Then

                                    objDATxn.FuncCommitTransaction(strUnqID)
                                    blnStatus = False

                                    strErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")

                                End If
                                ' Any failed step: roll back, and show the second element of the
                                ' last step's result as the message.
                                If StrTrnsStrStatus <> "-1" Then
                                    objDATxn.FuncRollbackTransaction(strUnqID)
                                    ''RollBack the transaction
                                    blnStatus = False


                                    strErrMsg = StrRet(1)
                                End If

                            Else
                                StrRet(0) = "0"
                                StrTrnsStrStatus = "0"
                                strErrMsg = StrRet(1)
                            End If
                        Else
                            ' The maturity calculation failed; its message is taken from the
                            ' shared StrRet.
                            StrRet(0) = "0"
                            StrTrnsStrStatus = "0"
                            strErrMsg = StrRet(1)

                        End If

                        ' The reply is built from dsXml, filled from the request at the start,
                        ' with the status from the transaction outcome.
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXml, StrErrMsg)
                        StrRet(0) = StrTrnsStrStatus

                        FnSetToDB = StrRet


                    ' Approval: on "1" from FnApprove the queued change is applied; codes 2 to 5
                    ' only set a message code.
                    Case "A"
                        '************************Auth code starts
                        Dim dsUnAuth, dsFinal, dsModified As New DataSet


                        StrTrnsStrMode = "N"

                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        blnStatus = True 'Begin the transaction


                        strArrUnAuth = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                        ' Defaults to status "0" with an empty message, so any code other than
                        ' "1", or a failed write or delete, ends in rollback.
                        StrLclRet = New String(2) {"0", "", ""}

                        If strArrUnAuth(0) = "1" Then 'Approval done from Backend
                            dsUnAuth = objTheDll.FnXMLToDS(strArrUnAuth(1), "")
                            ' The first cell holds the queued screen data as XML; the remaining
                            ' columns of the same row carry extra values.
                            dsModified = objTheDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0).Item(0), "")
                            dsFinal = dsModified.Copy
                            ' Each column after the first is copied onto every row of the first
                            ' table and added as a string column if missing. With columns Data, A
                            ' and B, only A and B are copied.
                            For cnt As Integer = 1 To dsUnAuth.Tables(0).Columns.Count - 1

                                FnAssignToDS(dsFinal, dsUnAuth.Tables(0).Columns(cnt).ToString, dsUnAuth.Tables(0).Rows(0).Item(cnt))

                            Next
                            'Now the structure is same insert into final setdata()
                            strXML = objTheDll.FnDSToXML(dsFinal)

                            ' Written with mode N; the queued entry is deleted only after this
                            ' write returns "-1".
                            StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strXML, strDtTime, strUsrID, StrTrnsStrMode, strHistReq, strOPRTN, strLang, CBool(AllowOverride), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            End If
                            If StrLclRet(0) = "-1" Then
                                ' P003 is appended after the commit below.
                                StrError = "P003"
                            End If
                        ElseIf strArrUnAuth(0) = "2" Then
                            StrError = "P014"
                        ElseIf strArrUnAuth(0) = "3" Then
                            StrError = "P007"
                        ElseIf strArrUnAuth(0) = "4" Then
                            StrError = "V040" 'No Record Found
                        ElseIf strArrUnAuth(0) = "5" Then
                            StrError = "P008" 'Record authorized by another user
                        End If

                        ' These codes are shown before the rollback below; an unknown code leaves
                        ' StrError unset and adds no message.
                        If StrError = "P014" Or StrError = "P007" Or StrError = "V040" Or StrError = "P008" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrError, "PROCESS", objTheDll.FNReadResource(StrError, strLang, "MSG"), "")
                        End If
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            blnStatus = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strError, "PROCESS", objTheDll.FNReadResource(strError, strLang, "MSG"), "")    'Transaction Commited, Data Authorised
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            blnStatus = False

                            ' An empty second element keeps the messages already gathered, such as
                            ' a code appended above.
                            If StrLclRet(1) <> "" Then
                                StrErrMsg = StrLclRet(1) 'Rollback Transaction
                            End If
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXml, StrErrMsg)

                        FnSetToDB = StrLclRet

                    ' Rejection: the queued entry is rejected, then the screen XML is written with
                    ' mode R; success appends P004 and failure appends E001.
                    Case "R"
                        StrTrnsStrMode = "R"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        blnStatus = True 'Rejection Code
                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" Then
                            ' Runs only after FnReject returns "-1".
                            StrLclRet = objdal.FnupdInstEnt(strMnuID, strUnqID, strscreenxml, strDtTime, strUsrID, StrTrnsStrMode, StrHistReq, strOPRTN, strLang, CBool(AllowOverride), _ScrXmlCaption, strDtTime, strUsrID, strScrID, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        End If
                        ' Commits or rolls back on the final status; both branches reset
                        ' blnStatus.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            blnStatus = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            blnStatus = False

                        End If
                        ' Replaces the earlier payloads: the reply is built from dsXml with the
                        ' accumulated messages.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXml, StrErrMsg)

                        FnSetToDB = StrLclRet

                    ' No transaction was begun, so Finally only closes the connection, and the
                    ' function returns Nothing.
                    Case Else

                End Select
            Catch ex As Exception
                Throw
            Finally
                ' True only when a branch began a transaction and did not finish it, as on an
                ' exception or an MC failure before the commit.
                If blnStatus = True Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                objDATxn.FuncCloseConnection(strUnqID)


            End Try


        End Function
        ' FnCallFrmUIEvent
        '  - Gets the XMLString and a control name as inputs
        '  - Based on the UI control name,identifies the backend event handler name for the particual UI control
        '  - Based on the different cases calls the appropriate handlers
        '''''''''''''''''''''''''''''''''''''''''''
        ''' Name         :   FnCallFrmUIEvent
        ''' Params Used  :   Xml ,ControlName
        ''' Purpose      :   For handling the events for UIControls
        '''''''''''''''''''''''''''''''''''''''''''
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean)
            ' Every control and event gets the same reply: the request XML parsed into the entity
            ' collection and written back with status "-1". ctrlname, Eventname and AllowOverride
            ' do not change the result.
            Dim dsTempData As New DataSet
            Dim StrRetVal(2) As String

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsTempData, StrErrMsg, _ScrXmlSchema)
            StrRetVal(0) = "-1"
            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsTempData, StrErrMsg)
            Return StrRetVal

        End Function

        '' Name         :  FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String() 
        ''Params Used  :  XMLString,Boolean
        ''Purpose      : This is to delete the records
        ''Retruen        :String()
        '''''''''''''''''''''''''''''''''''''''''''    
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            ' Parses the request and returns it with status "-1"; no data-access call is made
            ' here.
            Dim DsFrmDB As New DataSet
            Dim StrRetVal(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DsFrmDB, StrErrMsg, _ScrXmlSchema)
            StrRetVal(0) = "-1"
            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsFrmDB, StrErrMsg)
            FnDeleteFrmDB = StrRetVal
        End Function

        ''This Function is used to initialise the page with the values
        Public Function FnInitPage(ByVal strxml As String, ByVal blnAllowOverride As Boolean) As String()
            ' Fills the new screen with the operator's branch from evBrId, as both OprBrID and the
            ' account BrID. After parsing, TBLCONTROL and DEP_tDepAcctMst must each have a row 0.
            Try

                Dim StrListItems2(2) As String
                Dim dsempData As New DataSet

                dsempData.DataSetName = "DETAIL"

                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsempData, StrErrMsg, _ScrXmlSchema)
                dsempData.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsempData.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                StrListItems2(0) = "-1"
                StrListItems2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsempData, StrErrMsg)
                FnInitPage = StrListItems2
            Catch ex As Exception
                Throw
            End Try

        End Function


        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' Name         :  FnRtnListItem(ByVal strPurpose As String, strxml As String) As String
        ''Params Used  :  String & String
        ''Return        :string
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            ' Reads screen, user and date-time from the first table of the request and returns
            ' list items from objsys as XML. These values overwrite the instance fields, and
            ' strUnqID here keeps any spaces, unlike the key built in FnAssgnEvToStr.
            Dim dsScreenData, dsTemp As New DataSet
            Dim EnvtVar, ColArr As New Collection
            Try
                objXMLMsg.FuncGetXMLString(strxml, dsScreenData, dsTemp, StrErrMsg)
                strScrID = dsScreenData.Tables(0).Rows(0).Item("evScrId")
                strUsrID = dsScreenData.Tables(0).Rows(0).Item("evUsrId")
                strDtTime = dsScreenData.Tables(0).Rows(0).Item("evDateTime")
                strUnqID = strUsrID & strScrID & strDtTime
                ' Passed empty collections.
                dsTemp = objsys.FnRtnListItem(strUnqID, strPurpose, ColArr, EnvtVar)
                Return objTheDll.FnDSToXML(dsTemp)
            Catch ex As Exception
                Throw
            End Try
        End Function


        '''' Name   :- Private Function fnMatAmtCalc(ByVal StrOprtn As String) As String
        ''''  I/p  :- String (to identify mode)                             O/p  :-   Mat Amt Based on change of Date
        '''' Function calculates the Interest and Maturity Amounts for the A/c.


        Private Function fnMatAmtCalc(ByRef ds As DataSet, ByVal StrOprtn As String) As String()
            ' Looks up the product's group and refreshes ROI for every group except SB and NOSB.
            ' For tags other than M it also computes MatAmt: FD uses DepAmt plus interest when
            ' interest is repaid once, and RD uses InstallAmt times PerdMnth plus interest. Status
            ' and message go into the shared StrRet, which is returned; StrRet(1) is written only
            ' on failure.
            Try

                Dim strGroupID, strDepAmt, StrMaxMinParam, NewDSParam, strROIXml As String
                Dim dsgrouID, dsOMdtls, dsIntParam, dsROI As New DataSet
                Dim strArrChangeROI() As String
                Dim strDAmt, strInstallAmt, strInt, strMatDt, strMatAmt, strParamVal As String
                Dim dtCol As DataColumn

                ' Success is assumed; only a missing INTEREST column below sets "0".
                StrRet(0) = "-1"

                ' When the group lookup does not return "-1", strGroupID stays Nothing, which
                ' Visual Basic compares as an empty string. It then matches neither FD nor RD but
                ' passes the SB and NOSB test below.
                strArrChangeROI = objdal.FnGetGroupID(strUnqID, strprdid)
                If strArrChangeROI(0) = "-1" Then
                    dsgrouID = objTheDll.FnXMLToDS(strArrChangeROI(1), "")
                    strGroupID = dsgrouID.Tables(0).Rows(0).Item("GroupID")

                End If
                If strGroupID = "FD" Or strGroupID = "RD" Then
                    strDepAmt = ds.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                End If
                ' SB and NOSB accounts come back with no changes and status "-1".
                If strgroupID <> "SB" And strgroupID <> "NOSB" Then
                    ' The work is done on a copy, so the table removals and renames below do not
                    ' alter the caller's set; only ROI, GROSSROI, NetROI, MatAmt and DepAmt are
                    ' written back.
                    dsOMdtls = ds.Copy()
                    strDAmt = ds.Tables(0).Rows(0).Item("DepAmt")
                    ''Calculation of ROI and Setting parameter values Starts///
                    fnROICalc(strUnqID, strgroupID, strprdid, stracctid, dsOMdtls)

                    ' fnROICalc fills ROI in the copy with attribute-format XML or "0.00"; that
                    ' value is copied to the caller's set.
                    ds.Tables("TBLCONTROL").Rows(0).Item("ROI") = dsOMdtls.Tables("TBLCONTROL").Rows(0).Item("ROI")

                    strROIXml = ds.Tables("TBLCONTROL").Rows(0).Item("ROI")

                    ' ROI is the plain text "0.00" when no rate was found (see fnROICalc); it is not
                    ' XML, so GROSSROI and NetROI are then left as they are.
                    If strROIXml <> "0.00" Then
                    dsROI = objTheDll.FnXMLToDS(strROIXml, "")
                    ' Columns are switched to element mapping so GetXml writes each value as a
                    ' child element, and the set parsed from that XML has GROSSROI and NetROI as
                    ' columns of its first table.
                    For Each dtCol In dsROI.Tables(0).Columns
                        dtCol.ColumnMapping = Data.MappingType.Element
                    Next
                    strROIXml = dsROI.Tables(0).DataSet.GetXml
                    dsROI = objTheDll.FnXMLToDS(strROIXml, "")
                    ds.Tables("TBLCONTROL").Rows(0).Item("GROSSROI") = dsROI.Tables(0).Rows(0).Item("GROSSROI")
                    ds.Tables("TBLCONTROL").Rows(0).Item("NetROI") = dsROI.Tables(0).Rows(0).Item("NetROI")
                    End If

                    ''Calculation of ROI and Setting parameter values Ends  ///
                    ''Calculating Mat Date, Mateft and Once Date Starts ///////                   
                    If (StrOprtn <> "M") Then
                        ' Tables.Remove by name throws if the table is absent, so the screen set
                        ' must contain TBLCONTROLDEF and TBLOMTASK here.
                        dsOMdtls.Tables.Remove("TBLCONTROLDEF")
                        dsOMdtls.Tables.Remove("TBLOMTASK")
                        ' The first table is renamed ACCTINST, and TBLCONTROL becomes INTPARAMS,
                        ' with its param column replaced by a NewDataSet column holding the
                        ' parameter block taken from the attribute-format XML.
                        dsOMdtls.Tables(0).TableName = "ACCTINST"

                        StrMaxMinParam = dsOMdtls.Tables("TBLCONTROL").Rows(0).Item("param")

                        dsIntParam = objTheDll.FnXMLToDS(StrMaxMinParam, "")
                        StrMaxMinParam = objTheDll.FnXMLInAttrFrmt(dsIntParam)
                        strParamVal = FRW.TTXMLMessage.clsXMLMessage.GetTagValue(StrMaxMinParam, "NewDataSet")
                        dsOMdtls.Tables("TBLCONTROL").Columns.Remove("param")
                        dsOMdtls.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                        dsOMdtls.Tables("TBLCONTROL").Rows(0).Item("NewDataSet") = strParamVal
                        dsOMdtls.Tables("TBLCONTROL").TableName = "INTPARAMS"


                        ' MatDt is read from the renamed first table and passed to FnCalcMatAmt.
                        strMatDt = dsOMdtls.Tables(0).Rows(0).Item("MatDt")
                        ''Calculating Mat Date, Mateft and Once Date Ends///////
                        ''Cal Mat Amt basedon Calc mat Amt Ent

                        If strGroupID = "FD" Then
                            NewDSParam = objTheDll.FnDSToXML(dsOMdtls)
                            ' Writing the set to XML escapes the nested parameter markup held in
                            ' NewDataSet. Turning &lt; and &gt; back into brackets passes it on as
                            ' markup rather than as text.
                            NewDSParam = Replace(NewDSParam, "&lt;", "<")
                            NewDSParam = Replace(NewDSParam, "&gt;", ">")

                            ' IntRepayFreq is read from the first table of the parsed parameters;
                            ' only ONE leads to the interest call.
                            If dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" Then
                                dsOMdtls = objIRC.FnCalcMatAmt(strUnqID, NewDSParam, strMatDt, strLogDt, strLogDt, strUsrID, "ONSCR")
                                If dsOMdtls.Tables(0).Columns.Contains("INTEREST") Then
                                    strInt = dsOMdtls.Tables(0).Rows(0).Item("INTEREST")

                                    ' Example: INTEREST 250.50 and DepAmt 10000 give MatAmt
                                    ' 10250.5, both strings being converted with CDbl.
                                    ds.Tables(0).Rows(0).Item("MatAmt") = CDbl(strInt) + CDbl(strDamt)


                                    StrRet(0) = "-1"
                                Else
                                    ' Without an INTEREST column, the first cell of the result is
                                    ' taken as a message code and looked up in resources, and the
                                    ' status becomes "0".
                                    strErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsOMdtls.Tables(0).Rows(0).Item(0), "Validation", objTheDll.FNReadResource(dsOMdtls.Tables(0).Rows(0).Item(0), strLang, "MSG"), "")
                                    StrRet(0) = "0"
                                    StrRet(1) = strErrMsg


                                End If
                            Else
                                ' For FD with any other repayment frequency, MatAmt is set to the
                                ' deposit amount.
                                strDamt = ds.Tables(0).Rows(0).Item("DepAmt")
                                ds.Tables(0).Rows(0).Item("MatAmt") = ""
                                ds.Tables(0).Rows(0).Item("MatAmt") = strDamt
                                StrRet(0) = "-1"
                            End If
                        ElseIf strGroupID = "RD" Then
                            ' RD: in the copy, DepAmt becomes the installment, and the total paid
                            ' is InstallAmt times PerdMnth.
                            strInstallAmt = dsOMdtls.Tables(0).Rows(0).Item("InstallAmt")
                            dsOMdtls.Tables(0).Rows(0).Item("DepAmt") = strInstallAmt
                            ' Example: InstallAmt 500 and PerdMnth 12 give 6000; with INTEREST
                            ' 210, MatAmt becomes 6210 and DepAmt in the caller's set becomes
                            ' 6000.
                            strMatAmt = dsOMdtls.Tables(0).Rows(0).Item("InstallAmt") * dsOMdtls.Tables(0).Rows(0).Item("PerdMnth")
                            NewDSParam = objTheDll.FnDSToXML(dsOMdtls)
                            NewDSParam = Replace(NewDSParam, "&lt;", "<")
                            NewDSParam = Replace(NewDSParam, "&gt;", ">")


                            dsOMdtls = objIRC.FnCalcMatAmt(strUnqID, NewDSParam, strMatDt, strLogDt, strLogDt, strUsrID, "ONSCR")


                            If dsOMdtls.Tables(0).Columns.Contains("INTEREST") Then
                                strInt = dsOMdtls.Tables(0).Rows(0).Item("INTEREST")
                                ds.Tables(0).Rows(0).Item("MatAmt") = ""
                                ds.Tables(0).Rows(0).Item("MatAmt") = CDbl(strInt) + CDbl(strMatAmt)
                                ds.Tables(0).Rows(0).Item("DepAmt") = strMatAmt

                                StrRet(0) = "-1"
                            Else
                                strErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsOMdtls.Tables(0).Rows(0).Item(0), "Validation", objTheDll.FNReadResource(dsOMdtls.Tables(0).Rows(0).Item(0), strLang, "MSG"), "")
                                StrRet(0) = "0"

                                StrRet(1) = strErrMsg


                            End If
                        End If

                    End If
                End If

                ' Returns the shared StrRet array itself, not a copy.
                Return StrRet
            Catch ex As Exception
                Throw
            End Try


        End Function
        ' Name         :  fnROICalc
        ' Params Used  :  String, DataSet
        ' Purpose      :  Fetches the ROI for the account and sets it in the dataset

        'Fn to Get the ROI
        Private Function fnROICalc(ByVal strUnqID As String, ByVal strgroupID As String, ByVal strprid As String, ByVal stracctid As String, ByRef dsOM As DataSet)
            ' Puts the ROI for the account into TBLCONTROL.ROI of dsOM: the rate lookup as
            ' attribute-format XML, or "0.00" when the lookup fails or returns no tables. It reads
            ' the class field strOPRTN rather than a parameter, and Strbrid comes from the field
            ' while the other key parts come from the arguments.
            Dim dsparam As New DataSet
            Dim StrGetROI(2), StrXML As String

            Try

                ' Tags other than V look up the product rate with the period and amount that
                ' matter for the group. SB and NOSB pass "0" for all of them, FD passes PerdMnth,
                ' PerdDays and DepAmt, and RD passes only PerdMnth.
                If strOPRTN <> "V" Then
                    If strgroupID = "SB" Or strgroupID = "NOSB" Then

                        ' Table names here are spelled Dep_tDepAcctMst; DataSet lookup by name
                        ' falls back to a case-insensitive match, so it finds DEP_tDepAcctMst.
                        StrGetROI = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", "0", "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))
                    ElseIf strgroupID = "FD" Then
                        StrGetROI = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))
                    ElseIf strgroupID = "RD" Then
                        StrGetROI = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))
                    End If
                Else
                    If strgroupID = "SB" Or strgroupID = "NOSB" Then

                        ' For V the stored account rate is read instead, with the same arguments
                        ' for all three groups.
                        StrGetROI = objparam.FnGetAcctROI(strUnqID, Strbrid, strprid, stracctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))
                    ElseIf strgroupID = "FD" Then
                        StrGetROI = objparam.FnGetAcctROI(strUnqID, Strbrid, strprid, stracctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))
                    ElseIf strgroupID = "RD" Then
                        StrGetROI = objparam.FnGetAcctROI(strUnqID, Strbrid, strprid, stracctid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))
                    End If
                End If
                ' StrGetROI(0) is compared as a number, so "-1" passes.
                If StrGetROI(0) = -1 Then
                    dsparam = objTheDll.FnXMLToDS(StrGetROI(1), "")
                    If dsparam.Tables.Count > 0 Then
                        StrXML = objTheDll.FnXMLInAttrFrmt(dsparam)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = StrXML
                    Else
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                    End If
                Else
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Parses the request twice: once into the entity collection Coln and the set DS with the
        ''' screen schema, once into DsEvTmp for the event values. It then sets the shared fields
        ''' and builds strUnqID. It opens a connection under that key for the product-type lookup
        ''' and closes it in Finally. DS is given a new set first, so the caller's set is replaced
        ''' rather than reused.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Dim DsEvTmp As New DataSet
            Try
                DS = New DataSet
                DsEvTmp = New DataSet
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strXML, DsEvTmp, DS, StrErrMsg)
                strScrID = DsEvTmp.Tables(0).Rows(0).Item("evScrId")
                strUsrID = DsEvTmp.Tables(0).Rows(0).Item("evUsrId")
                strOPRTN = DsEvTmp.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = DsEvTmp.Tables(0).Rows(0).Item("evMnuId")
                strLogDt = DsEvTmp.Tables(0).Rows(0).Item("evLogDt")
                ' The browser language is used; the branch default language applies only when it
                ' is empty.
                strLang = DsEvTmp.Tables(0).Rows(0).Item("evUsrBrwLang")
                If strlang = "" Then
                    strlang = DsEvTmp.Tables(0).Rows(0).Item("evBrDefLangId")
                End If
                strDtTime = DsEvTmp.Tables(0).Rows(0).Item("evDateTime")
                ' Example: user U1, screen S9 and evDateTime "a b" give "U1S9a b", and the Replace
                ' below drops the space, giving U1S9ab.
                strUnqID = strUsrID & strScrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                strConn = objBConfg.GetCnStr
                ' Branch, account and product come from the first table of DS, so that table must
                ' have BrID, AcctID and PrdID; stropbrid is the operator's branch from the event
                ' data.
                Strbrid = DS.Tables(0).Rows(0).Item("BrID")
                stracctid = DS.Tables(0).Rows(0).Item("AcctID")
                strprdid = DS.Tables(0).Rows(0).Item("PrdID")
                stropbrid = DsEvTmp.Tables(0).Rows(0).Item("evBrId")
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strPrdType = objdal.FnGetPrdType(strUnqID, strprdid)
                ' Example: branch 01, product P5 and account 778 give 01|P5|778.
                strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
                strPkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Serialized after all the reads, so later paths can reparse a fresh copy.
                strScreenXML = objTheDll.FnDSToXML(DS)
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Sets ItmName to ItmVal in every row of the first table, and first adds a String column
        ''' when no column has that name. An empty ItmName writes no value.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim blnColmnExist As Boolean = False
            Dim DtCol1 As DataColumn
            DtCol1 = New DataColumn
            Dim IntColCnt, IntRowCnt As Integer
            Try
                For IntColCnt = 0 To DSet.Tables(0).Columns.Count - 1
                    If DSet.Tables(0).Columns(IntColCnt).ColumnName = ItmName Then
                        blnColmnExist = True
                        Exit For
                    End If
                Next
                If blnColmnExist = False Then
                    DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                For IntRowCnt = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmName <> "" Then
                        DSet.Tables(0).Rows(IntRowCnt).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try

        End Function


    End Class
End Namespace

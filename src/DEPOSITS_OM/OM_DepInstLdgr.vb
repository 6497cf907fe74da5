' Backs a deposit instruction-ledger screen. The main entry points take the screen's XML, have
' objXMLMsg split it into the entity collection ColnEntVar and the DataSet dsDep, adjust those,
' and return a string array whose slot 0 is "-1" on success or "0" on failure and slot 1 the
' re-serialised XML with any messages. FnInitPage seeds a blank page and, for screen DS130 with a
' parent menu, takes the operator from the parent XML. FnFetchFrmDB sets up new mode or loads a
' stored record, FnSetToDB dispatches confirm, draft, reject and print actions, and FnDeleteFrmDB
' deletes an instruction group inside a transaction. Database calls go through objTxn under the
' key strUniqueID, and connections opened in these methods are closed in Finally blocks. The
' DataSet, operation code and keys live in instance fields, so later calls depend on what earlier
' ones left.
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess


Namespace DEPOSITS_OM

    Partial Public Class OM_DepInstLdgr

#Region "Variable declarations"

        Dim dsCus As New DataSet
        Dim DsOprDet As New DataSet
        Dim cul As New System.Globalization.CultureInfo("hi-IN", True)
        Dim strApprove As String
        Dim strReject As String
        Dim DsVald As DataSet
        Private dsGLHd As DataSet
        Private dsDum As DataSet
        ''' <summary>
        ''' Screen DataSet shared across calls: FnFetchFrmDB, FnRtnListItem and FnInitPage replace
        ''' it, while FnSetToDB and FnDeleteFrmDB use it as last built.
        ''' </summary>
        Private dsDep As DataSet
        Private dsApproval As DataSet
        Private dsHdrUnqDet As DataSet
        Private dsResult As DataSet
        Private dsHdrDet As DataSet
        ''' <summary>
        ''' Entity-variable collection filled by objXMLMsg.FuncGetXMLString from the incoming XML
        ''' and written back by FuncSetXMLString; values such as evMnuId, evBrId and evOprtnTag are
        ''' read and changed through objBnkSysGen by key name.
        ''' </summary>
        Private ColnEntVar() As Collection
        ''' <summary>
        ''' Operation code that picks the branch in FnFetchFrmDB and FnSetToDB; FnGrabOprIdFrmPrnt
        ''' can force it to "N".
        ''' </summary>
        Private strOperation As String
        Private colParam As Collection
        Private strMnuId As String
        Private strPKID As String
        'strKYVal is for Key Val of Respective Screen and strMNVal is for Value of Key Field of Respective Maintainence Screen
        'eg. strScrKeyVal='OpnLdgTrnmst|BrID|strprodCode|strAcNo' and similarly strScrMnVal='01|MST|P|222000' 
        'strScrChangXML is based strScrKeyVal. It carries changed XmlValue of Maintaince Screen
        Private strScrMnVal As String
        Private strMnVal As String
        Private strScrKeyVal As String
        Private strOprBrID As String
        Private strScrChangXML As String
        Private strMode As String
        Private strCrtdBy As String
        Private strCrtdDt As String
        Private strBusnDt As String
        Private strVchEntry As String
        Private inti As Integer
        Private intj As Integer
        Private strCyID As String
        Private strVchNo As String
        Private strVchType As String
        Private strTxnID As String
        Private strIDHFetch As String
        Private strFASTxnID As String
        Private strFASID() As String
        Private strPenAmt(2) As String
        Private strBsnsXML As String
        Private strBOXml As String
        Private strDelXml As String
        Private strBrID As String
        Private strGLHeadXML As String
        Private stroprID As String
        Private strPrdID As String
        Private strAcctID As String
        Private intInsGrp As Integer
        Private IntHdrCnt As Integer
        Private strsetlmntID As String
        Private strHdrPK As String
        Private strJVNo As String
        Private XMLSchema As String
        Private ScrCaptnSchema As String
        Private StrErrMsg As String
        Private strResult() As String
        Private strUserID As String
        Private strLogDt As String
        ''' <summary>
        ''' Key under which objTxn holds the connection and transaction. FnRtnListItem builds it as
        ''' menu ID + user ID + login date-time, and the other methods reuse whatever value the
        ''' field already holds.
        ''' </summary>
        Private strUniqueID As String
        Private strConn As String
        Private strLinkID As String
        Private strScrID As String
        Private strMsgID As String
        Private strLang As String
        ''' <summary>
        ''' Set to "Y" once a connection or transaction has been started, so the Catch in
        ''' FnDeleteFrmDB knows a rollback is due.
        ''' </summary>
        Private strTxnFlg As String
        Private strSendToEdit As String
        Private strAppTag As String
        Private strOprtnType As String
        Private strMsgs As String
        Private strTName As String
        Private strPendingApp As String
        Private strActualApp As String
        Dim _ParentMnuId As String
        Dim _ParentScrId As String
        Dim _ParentXML As String
        Private StrRptCode As String
        Private strParentMnuId As String
        Private StrPrntBrID As String
        Private StrPrntPrdId As String
        Private StrPrntAcctID As String
        Private strPrntScrMVal As String
        ''' <summary>
        ''' objDalTxn and objDal are two separate DAL_DepInstLdgr instances; the parent-screen
        ''' lookups go through objDalTxn and the product and DDC lookups through objDal.
        ''' </summary>
        Private objDalTxn As New THEMEPROCBS.DEPOSITS_DAL.DAL_DepInstLdgr
        Private ObjILP As New THEMEPROCBS.clsInstLdgrPosting
        Private objDal As New THEMEPROCBS.DEPOSITS_DAL.DAL_DepInstLdgr
        Private objDraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        Private objTdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Private objTxn As New DAComCon
        Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objseq As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        Private objApprval As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private ObjChrgCal As New THEMEPROCBS.clsDmdChrgCalc
        Private ObjIntCalc As New THEMEPROCBS.clsIRC_IntRoutine
        Private objBRVld As New THEMEPROCBS.BRValidation.ClsBRValidation
        Private objBLCom As New THEMEPROCBS.clsBLBusnValidation
        Private objDALCom As New THEMEPROCBS.clsDALBusnValidation
        Private objBsnscmp As New THEMEPROCBS.clsBusnsOprtnComp
        Private objBnkSys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Private objBnkSysGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Private objVchEntry As New THEMEPROCBS.FAS.clsDAL_VoucherEntry
        Private ObjApprptn As New THEMEPROCBS.DALAppropriation.clsDALAppropriation
        Private objReports As New THEMEPROCBS.DAL_Reports.DAL_ViewReport
        Private objViewReport As New THEMEPROCBS.OM_Reports.Report

        ''' <summary>
        ''' Three-element array (indexes 0 to 2) that receives the result of the parent-approval
        ''' lookup in FnDelParentFrmUnAuth.
        ''' </summary>
        Private StrApp(2) As String
#End Region

#Region " Purpose: Properties"

        ''' <summary>
        ''' Schema passed to FuncGetXMLString whenever incoming XML is parsed into dsDep.
        ''' </summary>
        Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Caption schema passed to FnGetMsg when the V031 message is built in FnFetchFrmDB.
        ''' </summary>
        Property ScrXmlCaption() As String
            Get
                Return ScrCaptnSchema
            End Get
            Set(ByVal Value As String)
                ScrCaptnSchema = Value
            End Set
        End Property
        Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal strParentScreenId As String)
                _ParentScrId = strParentScreenId
            End Set
        End Property
        ''' <summary>
        ''' A non-empty value makes FnInitPage on screen DS130 pull the operator from the parent
        ''' screen; FnDelParentFrmUnAuth also uses it when deleting the parent's pending entry.
        ''' </summary>
        Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal strParentMenuID As String)
                _ParentMnuId = strParentMenuID
            End Set
        End Property
        ''' <summary>
        ''' Raw XML of the parent screen; FnGetParentXmlInDS loads it into a DataSet, so it must be
        ''' set before FnGrabOprIdFrmPrnt runs.
        ''' </summary>
        Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal strParentXML As String)
                _ParentXML = strParentXML
            End Set
        End Property

#End Region

#Region "Tran Fetch Func "
        '' Purpose :Function to fetch the Values from Back Office Tables
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean _
                    = False) As String()
            ' Returns slot 0 as "-1" on success or "0" when the operation is refused, and slot 1
            ' as the screen XML with messages. The connection is closed in Finally on every exit,
            ' including a rethrown exception.
            Dim strMsg As String
            Dim strResults(2) As String
            Try
                ' This local dsDum hides the dsDum field; it stays an empty DataSet when the
                ' product lookup fails, which the Tables.Count checks below rely on.
                Dim dsDum As New DataSet
                dsDep = New DataSet
                strTxnFlg = ""
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                ' When strIDHFetch is "Y", new mode is switched to "M", so the request takes the
                ' view branch and loads the stored record instead of a blank one.
                If strIDHFetch = "Y" And strOperation = "N" Then
                    strOperation = "M"
                End If
                Select Case strOperation

                    Case "N" 'New Mode Settings

                        ' New mode opens its own connection because the permission, product and
                        ' DDC lookups below all run under strUniqueID.
                        strConn = objBConfg.GetCnStr
                        objTxn.FuncCreateConnection(strUniqueID, strConn)
                        strTxnFlg = "Y"
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")

                        ' Checks that operator stroprID may perform this menu at branch
                        ' strOprBrID; any result other than "-1" skips all setup and returns "0"
                        ' with message V031.
                        strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                        If strResult(0) = "-1" Then

                            ' Looks up the product tied to the header's OprID; PrdID and
                            ' ShowApprop from the first row feed the header and TBLCONTROL further
                            ' down.
                            strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, CStr(dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID")), strMnuId)
                            If strResult(0) = "-1" Then
                                dsDum = objTdll.FnXMLToDS(strResult(1))
                            End If

                            ' The DDC control is configured only when the header schema carries a
                            ' DDCID column and a product was found.
                            If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") AndAlso dsDum.Tables.Count <> 0 Then
                                Dim strOPFeaturesResult(2) As String
                                Dim dsOPFeatures As New DataSet
                                strOPFeaturesResult = objDal.Fn_SAM_sSelIsDDCReq(strUniqueID, CStr(dsDum.Tables(0).Rows(0)("PrdID")))
                                If strOPFeaturesResult(0) = "-1" Then

                                    ' Remove throws if TBLOMTASK is absent, so the incoming XML
                                    ' must already contain it. The table is rebuilt with one empty
                                    ' row before its columns are added, and FnTaskGroup then
                                    ' writes into that row since IsNewDataRow is left False.
                                    dsDep.Tables.Remove("TBLOMTASK")
                                    dsDep.Tables.Add("TBLOMTASK")
                                    Dim rNew As DataRow
                                    rNew = dsDep.Tables("TBLOMTASK").NewRow()
                                    dsDep.Tables("TBLOMTASK").Rows.Add(rNew)
                                    With dsDep.Tables("TBLOMTASK").Columns
                                        .Add("CTLID", Type.GetType("System.String"))
                                        .Add("ENABLE", Type.GetType("System.String"))
                                        .Add("VISIBLE", Type.GetType("System.String"))
                                        .Add("READONLY", Type.GetType("System.String"))
                                        .Add("ROWHIDE", Type.GetType("System.String"))
                                        .Add("CLEARCTL", Type.GetType("System.String"))
                                        .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                                    End With

                                    dsOPFeatures = objTdll.FnXMLToDS(strOPFeaturesResult(1))
                                    ' IsDDCReq "Y" leaves TXTDDCID enabled and visible; otherwise
                                    ' it is disabled, hidden, its row hidden and its value cleared
                                    ' (flags in order enable, visible, readonly, rowhide,
                                    ' clearctl).
                                    If dsOPFeatures.Tables(0).Rows(0)("IsDDCReq") = "Y" Then
                                        FnTaskGroup(dsDep, "TXTDDCID", "y", "y", "n", "n", "n")
                                    Else
                                        FnTaskGroup(dsDep, "TXTDDCID", "n", "n", "n", "y", "y")
                                    End If
                                    ' A second blank row is appended so the next FnTaskGroup call
                                    ' lands there instead of overwriting the TXTDDCID instruction.
                                    dsDep.Tables("TBLOMTASK").Rows.Add(dsDep.Tables("TBLOMTASK").NewRow())
                                End If
                            End If

                            ' A new entry always starts at instruction group 1.
                            dsDep.Tables(strTName).Rows(0)("InsGrpID") = 1
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt") = strBusnDt
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                            ' With IsNewDataRow left False, this writes into the last TBLOMTASK
                            ' row and replaces any instruction already there; the TXTDDCID one set
                            ' above sits in an earlier row. Only focus to TXTAcctID is set; the other flags go
                            ' blank.
                            FnTaskGroup(dsDep, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID")
                            ' If a product was found, its PrdID and ShowApprop are copied. If the
                            ' lookup returned a table with no rows, both are blanked. With no
                            ' table at all, the fields are left as received.
                            If Not dsDum.Tables.Count = 0 Then
                                If Not dsDum.Tables(0).Rows.Count = 0 Then
                                    dsDep.Tables(strTName).Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                                    dsDep.Tables(strTName).Rows(0)("BrID") = strOprBrID
                                Else
                                    dsDep.Tables(strTName).Rows(0)("PrdID") = ""
                                    dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                                End If
                            End If

                            strResults(0) = "-1"

                        Else
                            strResults(0) = "0"
                            'V031:Operation is not allowed for the concerned menu
                            strMsg = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strMsg)
                        End If

                    Case "V", "U", "M", "H", "G" ' View Mode Settings

                        ' Modes V, U, M, H and G all load the stored record through FnSelect. Any
                        ' status other than "0" is normalised to "-1" (a returned "1" still yields
                        ' "-1"), and DynTlBrChange is set to "P|Y".
                        strResults = FnSelect(strXml)
                        If strResults(0) <> "0" Then

                            dsDep.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                            strResults(0) = "-1"
                        End If


                End Select

                ' Reached for every operation; for a code matching neither branch strResults(0)
                ' stays Nothing and only the XML is returned.
                strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                Return strResults

            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region

#Region "TASK GROUP MANIPULATION"

        ''' <summary>
        ''' Writes one control instruction into TBLOMTASK of dsTask, which must already have the
        ''' seven columns. Omitted flags (Char Nothing, i.e. Chr(0)) are stored as empty strings, so
        ''' each call fully replaces the target row's settings.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                           Optional ByVal yRnEnable As Char = Nothing, _
                           Optional ByVal yRnVisible As Char = Nothing, _
                           Optional ByVal yRnReadOnly As Char = Nothing, _
                           Optional ByVal yRnRowHide As Char = Nothing, _
                           Optional ByVal yRnClearCtl As Char = Nothing, _
                           Optional ByVal FocusToCtlID As String = Nothing, _
                           Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim iCnt As Integer
                ' The target is the last row. With IsNewDataRow False and an empty table the index
                ' is -1 and Rows(-1) throws, so the caller must add a row first. With two rows,
                ' False overwrites row 1; True moves to index 2 and appends a row, since Count (2)
                ' is always <= 2 at that point.
                iCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                If IsNewDataRow = True Then
                    iCnt = iCnt + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= iCnt Then
                        Dim rNew As DataRow
                        rNew = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(rNew)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(iCnt)("CTLID") = CtlID
                ' Comparing a Char with Nothing tests for Chr(0), so passing Chr(0) explicitly
                ' also blanks the flag.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("CLEARCTL") = ""
                End If
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iCnt)("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function

#End Region

#Region "TRANSACTION SAVE FUNCTIONS"


        ''' <summary>
        ''' Dispatches a save-time action by strOperation: confirm, authorise or reject go to
        ''' FnConfirm, back-navigation to FnSetDraft, "VR" to FnReject and "P" to Fnprint.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

            Dim strResults(2) As String
            Try
                ' Default result for an unmatched operation: status "-1" with the XML returned
                ' unchanged.
                strResults(0) = "-1"
                strResults(1) = strXml
                ' strXml is not parsed into dsDep here; FnAsgnXMLToStrVar receives dsDep as an
                ' earlier call left it.
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                Select Case strOperation

                    Case "NC", "MC", "GC", "VA", "A", "R" 'User Confirmed(Authorised/Rejected) mode

                        strResults = FnConfirm(strXml, AllowOverride)

                    Case "NF", "GF" 'Back Btn/Function
                        strResults = FnSetDraft(strXml)

                    Case "VR" 'Reject Mode
                        strResults = FnReject(strXml, AllowOverride)

                    Case "P"
                        strResults = Fnprint(strXml, AllowOverride)

                End Select
                Return strResults
            Catch
                Throw
            End Try
        End Function
#End Region

#Region "TRANSACTION DELETE FUNCTION"

        '' Purpose : Function to Delete  Tran Details From Tables
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean _
                     = False) As String()

            ' strResults holds the posting routine's answer, while strTemp is what is returned, so
            ' the caller sees "-1" or "0" plus the rebuilt XML rather than the raw routine output.
            Dim strResults(2) As String
            Dim strTemp(2) As String
            Try
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' The delete runs in a ReadCommitted transaction, so the changes made by
                ' FnDeleteInstLdgrEntry are either committed together or rolled back together.
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Deletes instruction group intInsGrp for branch strOprBrID on business date
                ' strBusnDt, passing "DEP" and "Y". On failure strResults(1) is treated as a
                ' message code and looked up as a resource.
                strResults = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "DEP", "Y")
                If strResults(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    strTemp(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strTemp(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResults(1), "Process", objTdll.FNReadResource(strResults(1), strLang, "MSG"), "")
                End If
                strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                Return strTemp
            Catch
                ' Rolls back only when the flag shows a connection and transaction were started in
                ' this call path.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region

#Region " Purpose : Function to fetch the Listitems"
        ''' <summary>
        ''' Returns list items as XML for strPurpose. The connection key strUniqueID is rebuilt here
        ''' from menu ID, user ID and login date-time before the lookup.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim Wherecollection As New Collection

                colParam = New Collection
                dsDep = New DataSet
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUniqueID = strMnuId + strUserID + strLogDt
                Select Case strPurpose

                    Case Is = "BSOPR"   'Branch Search

                        ' Values and parameter names pair up by position: menu ID to @p_MnuID,
                        ' branch to @p_BrID and an empty string to @p_OprID.
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                        colParam.Add("")
                        Wherecollection.Add("@p_MnuID")
                        Wherecollection.Add("@p_BrID")
                        Wherecollection.Add("@p_OprID")

                    ' CY, CUID and any other purpose pass both collections empty to the shared
                    ' lookup.
                    Case Is = "CY"
                    Case "CUID"
                End Select

                objBnkSys.FuncInitComp()
                ' dsDep is replaced by the lookup result, so the screen DataSet parsed above is no
                ' longer held after this call.
                dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colParam, Wherecollection)
                Return objTdll.FnDSToXML(dsDep)
            Catch
                Throw
            End Try
        End Function
#End Region

#Region "GET PARENT XML"
        ''' <summary>
        ''' Parses ParentXML into a new DataSet, inferring the schema from the XML
        ''' (XmlReadMode.Auto). A Nothing ParentXML makes the StringReader constructor throw
        ''' ArgumentNullException.
        ''' </summary>
        Private Function FnGetParentXmlInDS() As DataSet
            Try
                Dim dsParentXml As New DataSet

                Dim strParentXML As New StringReader(ParentXML)
                dsParentXml.ReadXml(strParentXML, XmlReadMode.Auto)

                Return dsParentXml
            Catch
                Throw
            End Try
        End Function
#End Region

#Region "Delete from Unauthorised if Co-Frm Fn To Btch is Pressed"

        ''' <summary>
        ''' Clears the parent screen's pending-approval entry and opens no connection itself. The
        ''' lookup uses strParentMnuId while the delete uses the ParentMnuId backing field, and the
        ''' lookup result is kept in StrApp and not inspected here.
        ''' </summary>
        Private Function FnDelParentFrmUnAuth()

            Try
                Dim strTemp(2) As String
                Dim dsPenAuthChk As DataSet
                dsPenAuthChk = New DataSet

                StrApp = objDalTxn.Fn_SAM_sParentAppr1(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
                objApprval.FnDeleteUnAuth(strUniqueID, _ParentMnuId, strPrntScrMVal, StrPrntBrID)

            Catch
                Throw
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Fills the header's operator and instruction group from the parent account screen. The
        ''' ByRef dsDep parameter hides the dsDep field, so the caller's DataSet is the one updated.
        ''' </summary>
        Private Function FnGrabOprIdFrmPrnt(ByRef dsDep As DataSet)

            Dim dsOprDet As New DataSet


            Dim dsDepParent As DataSet
            Dim strBrID, strEVBusnsDt As String
            Dim StrAppr(2) As String
            dsDepParent = New DataSet
            dsDepParent = FnGetParentXmlInDS()
            strBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")


            ' PrdID and AcctID come from the first DEP_tDepAcctMst row of the parent; these reads
            ' sit outside the Try, before any connection is opened.
            StrPrntPrdId = CStr(dsDepParent.Tables("DEP_tDepAcctMst").Rows(0)("PrdID"))

            StrPrntAcctID = CStr(dsDepParent.Tables("DEP_tDepAcctMst").Rows(0)("AcctID"))


            strEVBusnsDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                ' Looks up the operator for branch, product, account and business date; a status
                ' other than "-1" leaves dsDep unchanged.
                StrAppr = objDalTxn.Fn_Dep_sSelOprtnIDFrmPrnt(strUniqueID, strBrID, StrPrntPrdId, StrPrntAcctID, strEVBusnsDt)

                If StrAppr(0) = "-1" Then
                    dsOprDet = objTdll.FnXMLToDS(StrAppr(1), "")

                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID") = dsOprDet.Tables("Table").Rows(0)("OprtnID")
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DOprID") = dsOprDet.Tables("Table").Rows(0)("OprtnName")
                    'InsGrpiD is taken from Parent tran when Opearator is being same in both the Screens(DS090 & DS130)
                    'Hence its N when 0
                    If dsOprDet.Tables("Table").Rows(0)("InsGrpID") = 0 Then
                        ' Both the entity tag and the field are changed, so the serialised XML and
                        ' later calls on this instance agree on new mode; the header's InsGrpID is
                        ' left as it was.
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                        strOperation = "N"
                    Else
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = dsOprDet.Tables("Table").Rows(0)("InsGrpID")
                    End If


                End If
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Prepares a blank page by copying business date, branch and currency from the entity
        ''' values into the header and TBLCONTROL, then returns "-1" with the XML. It opens no
        ''' connection itself; only the parent path below does.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, _
                    Optional ByVal AllowOverride As Boolean = False) As String()

            Dim strResults(2) As String
            Try
                dsDep = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideDepAmt")
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' When evOprtnTag is "U" the header keeps the BrID it arrived with.
                If Not objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "U" Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                End If

                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")

                dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsDep.Tables("TBLCONTROL").Rows(0)("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")

                strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Screen DS130 opened from menu DM198 runs under menu DM130; the entity value and
                ' strMnuId are changed together so the returned XML carries DM130.
                If strScrID = "DS130" And strMnuId = "DM198" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evMnuId", "DM130")
                    strMnuId = "DM130"
                End If

                'Pass the Parent screens MnuID Coded Operator ID's to the Child Screen
                If strScrID = "DS130" And _ParentMnuId <> "" Then
                    FnGrabOprIdFrmPrnt(dsDep)
                End If

                strResults(0) = "-1"

                strResults(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                Return strResults
            Catch
                Throw
            End Try
        End Function


    End Class
End Namespace

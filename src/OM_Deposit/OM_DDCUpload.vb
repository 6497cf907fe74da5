' Handles the branch-side life of a DDC file upload: it reads the screen XML into datasets and an
' entity collection, validates it, sends the file over FTP, and writes the upload record either
' directly or into an approval queue before queuing the file for posting. FnSetToDB, FnFetchFrmDB
' and FnDeleteFrmDB each start with FnAssgnEvToStr, which fills the class fields that later steps
' read, such as the operation tag, the user, the connection string and the per-call key strUnqID.
' That key names the connection and the transaction on objTxn, so create, begin, commit or roll
' back, and close must all use the same value within one call. Results are three-slot string
' arrays: slot 0 is "-1" on success and "0" or another code otherwise, and slot 1 carries the
' rebuilt screen XML with any appended messages. All working state lives in fields, so each public
' call overwrites what the previous call left behind.
Imports BL_DEPOSITS.BL_Deposits
Imports TTDataAccess.FRW
Imports System.Configuration
Imports System.IO

Namespace OM_Deposit
''' <summary>
''' Keeps one screen call's working state in the fields at the end of the class; the helper objects
''' below are created once with the instance and reused by every call.
''' </summary>
Public Class OM_DDCUpload


#Region "DLL Objects"

    ''' <summary>
    ''' objTHEMEPROCBSGEN and objBnkSysGen are two separate instances of the same type; in this
    ''' class both are used only to read values from, or change values in, the entity collection
    ''' ColnEntVar.
    ''' </summary>
    Private objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    ''' <summary>
    ''' Converts in both directions between screen XML and the ColnEntVar/dataset pair, and appends
    ''' coded messages to the StrErrMsg XML; the steps below round-trip through it.
    ''' </summary>
    Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ObjTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objTDll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Owns the database connection and transaction, looked up by strUnqID; the DAL and
    ''' approval-queue calls below receive the same key as their first argument.
    ''' </summary>
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objBbkConfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Its calls below all take the menu id, strScrMnVal and the operating branch as the key of a
    ''' pending entry, so every method that touches the queue must build strScrMnVal the same way.
    ''' </summary>
    Private objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Private objAdds As New THEMEPROCBS.DAL_Address
    Private objDAL As New THEMEPROCBS.DAL_Deposits.DAL_DDCUpLoad
    Private objBL As New THEMEPROCBS.BL_Deposits.BL_DDCUpLoad
    Private objCS As Configuration.ConfigurationSettings
    ''' <summary>
    ''' UploadFile returns an array whose slot 0 is "-1" when the transfer worked; on failure, slot
    ''' 1 may hold a message code that is then looked up as a resource.
    ''' </summary>
    Private objFTP As New THEMEPROCBS.clsFTPConn
    Private objBRVld As New THEMEPROCBS.BRValidation.ClsBRValidation
    Private objBnkSysGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN

#End Region

    ''' <summary>
    ''' Caption XML for the screen; it is copied onto objBL before key validation, passed to BR
    ''' validation on create, and used to find the FileName caption for message V025, so set it
    ''' before calling the public methods.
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
    ''' Schema used by every FuncGetXMLString parse in this class; it is also copied onto objBL and
    ''' objDAL before they run, so it must be set before any public call.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    'This function initialises the class specified

    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fills a new screen's defaults from the incoming entity values: the operating branch goes
        ' into the control table, and the branch and business date go into the upload row. Both
        ' tables need at least one row, otherwise Rows(0) throws.
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, ScrXmlSchema)
            DsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' No connection is opened here; the caller gets "-1" and the screen XML rebuilt with
            ' the defaults.
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    'This Function calls the insert and Update methods causes updation to database

    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim StrResult As String
        Dim StrFTPRet As String()
        Dim StrFTPMsgCd As String
        Dim strSendToEdit, strApproved, strTASKNAME As String
        Dim strMsg As String
        Dim strtmprel, strMsgVal As String

        Try
            ' Pre-sized so the checks on slot 0 further down always have an array. When BR
            ' validation fails the upload is skipped, so slot 0 stays Nothing; VB compares that as
            ' an empty string, not "-1", so the code takes the no-transfer path and returns "0"
            ' with the BR message.
            StrFTPRet = New String(2) {}
            ' StrResult is this method's running status: it starts at "-1", and any failing step
            ' sets it to "0"; that value later decides between commit and rollback.
            StrResult = "-1"
            ' StrApprove is a field, so it is cleared on each call; only the auto-approve branch
            ' sets it to "0", which later selects message P020 over P006.
            StrApprove = ""
            ' Parses the XML into Ds and copies the operation tag, user, time, language, branch
            ' and connection string into fields; strOPRTN and strUnqID, used below, are set here.
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            ' Parses the same XML again into DsRtn, so Ds and DsRtn start out identical; the
            ' create path works on copies of DsRtn, while the modify path mostly uses Ds.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, ScrXmlSchema)
            ' These lines read table 0 as the upload table, while later lines address
            ' Dep_tDDCUpLoad by name; both expect the schema to put the upload row first.
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrDDCID = DsRtn.Tables(0).Rows(0)("DDCID")
            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Builds the queue key from branch, DDC id, serial number and business date joined by
            ' pipes. For example, branch 101, DDC 7 and serial 3 give "101|7|3|" followed by the
            ' business date.
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("DDCID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            strTblName = DsRtn.Tables(0).TableName
            StrDispFld = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            strBusnsDt = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")
            ' DispFileName keeps the file name exactly as it was chosen; the server paths built
            ' below use only its last part, taken through FileInfo.Name.
            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DispFileName") = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Opens the connection under strUnqID; the Finally block closes it on every exit,
            ' including the early returns after key validation.
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)

            ' Operation codes: NC and GC create an upload (GC also drops the saved draft), MC
            ' modifies one, A approves a pending one, R rejects it. NF and GF only return without
            ' database work.
            Select Case strOPRTN
                Case "NC", "GC" 'Create New DDCUpload

                    ' Turns single-escaped and then double-escaped angle brackets back into real
                    ' ones, and wraps the whole text in one MAINTAG root element before it is
                    ' handed to the BR validator.
                    strXml = strXml.Replace("&lt;", "<")
                    strXml = strXml.Replace("&gt;", ">")
                    strXml = strXml.Replace("&amp;gt;", ">")
                    strXml = strXml.Replace("&amp;lt;", "<")
                    strXml = "<MAINTAG>" + strXml + "</MAINTAG>"
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    ' Key validation receives DsRtn re-serialized with the entity values. A "0" in
                    ' slot 0 returns that result unchanged, before any FTP or database work; the
                    ' Finally block still closes the connection.
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        Return StrBLRet
                    End If

                    ' BR validation runs on the unescaped XML. If it returns "0", nothing is
                    ' uploaded and its slot 1 becomes the message text sent back.
                    strLclRet = objBRVld.FnBrValidation(StrMnuId, strXml, strOPRTN, strUnqID, strlang, AllowOverride, ScrXmlCaption, strLogDt, strUserID)
                    If strLclRet(0) = "0" Then
                        StrErrMsg = strLclRet(1)
                    Else

                        ' Upload The file to FTP Server
                        StrFileName = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
                        ' FileInfo supplies only the bare file name; the server path is rebuilt
                        ' under the FTPDDCPath setting for this branch. For example, a chosen file
                        ' C:\in\a.txt with branch 101 becomes the FTPDDCPath value followed by
                        ' 101\Upload\a.txt.
                        fs = New FileInfo(StrFileName)
                        StrFileName = FnBrFilePath(ConfigurationSettings.AppSettings.Get("FTPDDCPath"), fs.Name)
                        StrFTPRet = objFTP.UploadFile(StrFileName, StrBrID)
                        If StrFTPRet(0) = "-1" Then
                            ' The transaction begins only after the file is on the server, so a
                            ' failed transfer never leaves a transaction open.
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId) ' checks whether the transaction needs to be appoved
                            strtxnflag = "Y"
                            If strLclRet(0) = "0" Then 'insert in unauth amd his tables
                                StrApprove = "0"
                                ' Works on a copy, so DsRtn, which goes back to the screen, keeps
                                ' the values the user sent. These stamps mark the row as approved
                                ' by AUTO at creation time, with history on. FnAssignToDS writes
                                ' only columns it has to add, so a column already in the schema
                                ' keeps the screen's value.
                                DsBy = DsRtn.Copy
                                FnAssignToDS(DsBy, "LstApprvdDt", strCrtdDtTime)
                                FnAssignToDS(DsBy, "LstApprvdBy", "AUTO")
                                FnAssignToDS(DsBy, "SendToEdit", "N")
                                FnAssignToDS(DsBy, "Approve", "Y")
                                FnAssignToDS(DsBy, "CrtdDt", strCrtdDtTime)
                                FnAssignToDS(DsBy, "CrtdBy", strCrtdBy)
                                FnAssignToDS(DsBy, "Reject", "N")

                                StrHist = "Y"
                                StrDALRet = objDAL.Fn_DEP_sInsDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                                If StrDALRet(0) <> "-1" Then
                                    StrResult = "0"
                                End If
                            Else
                                ' Pending path: the row is written with Approve N and SendToEdit Y
                                ' and no history, and the same stamped copy is queued for a
                                ' checker through FnInsertUnAuth. A failure in either call fails
                                ' the create.
                                DsBy = DsRtn.Copy
                                FnAssignToDS(DsBy, "LstApprvdDt", "", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "LstApprvdBy", "", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "SendToEdit", "Y", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "Approve", "N", "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "CrtdDt", strCrtdDtTime, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "CrtdBy", strCrtdBy, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "Reject", "N", "Dep_tDDCUpLoad")
                                StrHist = "N"
                                StrDALRet = objDAL.Fn_DEP_sInsDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                                If StrDALRet(0) <> "-1" Then
                                    StrResult = "0"
                                End If

                                ' The queued screen XML is taken from DsBy after stamping, so the
                                ' queue entry carries the creator and the creation time.
                                strScrChangXML = objTDll.FnDSToXML(DsBy)
                                StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                If StrRet(0) <> "-1" Then
                                    StrResult = "0"
                                End If
                            End If
                        End If
                        ' GC starts from a saved draft, so the draft row keyed by HDU_PK_ID is
                        ' deleted inside the same transaction; a failed delete fails the whole
                        ' create.
                        If strOPRTN = "GC" AndAlso StrFTPRet(0) = "-1" Then
                            StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                            If StrRet(0) <> "-1" Then
                                StrResult = "0"
                            End If
                        End If

                        ' Posting rows are added only when every earlier step succeeded and the
                        ' file reached the server. Fn_DEP_sInsDDCDataPost returning "0" or "1"
                        ' fails the call, each with its own message; any other code leaves
                        ' StrResult at "-1".
                        If StrResult = "-1" AndAlso StrFTPRet(0) = "-1" Then

                            ' Insert In the to the Table Dep_tDDCUpLoad_Dtl for Posting
                            fs = New FileInfo(StrFileName)
                            ' The posting step gets the path under FTPDBFilePath rather than
                            ' FTPDDCPath. With branch 101 and a.txt, it is the FTPDBFilePath value
                            ' followed by 101\Upload\a.txt.
                            StrFileName = FnBrFilePath(ConfigurationSettings.AppSettings.Get("FTPDBFilePath"), fs.Name)
                            StrDALRet = objDAL.Fn_DEP_sInsDDCDataPost(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            If StrDALRet(0) = "0" Then
                                StrResult = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V209", "VALIDATION", objTDll.FNReadResource("V209", strlang, "MSG"))
                                StrRet(0) = "0"

                            ElseIf StrDALRet(0) = "1" Then
                                StrResult = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V228", "VALIDATION", objTDll.FNReadResource("V228", strlang, "MSG"))
                                StrRet(0) = "0"
                            End If
                        End If
                    End If

                    ' Messages and the commit or rollback are handled only when the transfer
                    ' worked, because that is the only case in which a transaction was begun.
                    If StrFTPRet(0) = "-1" Then
                        If StrResult = "-1" Then
                            ' On success, StrApprove "0" (the auto-approved branch) selects P020;
                            ' the queued branch selects P006.
                            If StrApprove = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"))
                                StrRet(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"))
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrRet(0) = "0"
                        End If

                        ' On failure, the main work is rolled back and a log row is written in a
                        ' fresh transaction, so the log entry is kept even though the upload
                        ' itself is not.
                        If StrResult = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            ' StrFileName is whichever path was built last: the FTPDBFilePath one
                            ' if the posting step ran, otherwise the FTPDDCPath one.
                            StrDALRet = objDAL.Fn_DEP_sInsLogFile(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            ' If the log insert also fails, that transaction is rolled back and
                            ' the call returns "0" with the messages gathered so far. If it
                            ' succeeds, the log is committed and StrRet(0) stays "0" from the
                            ' earlier failure.
                            If StrDALRet(0) <> "-1" Then
                                StrResult = "0"
                                StrRet(0) = "0"
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                ' Earlier messages are discarded, so V227 is the only message
                                ' returned after a logged failure.
                                StrErrMsg = "<ERRMSG></ERRMSG>"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V227", "VALIDATION", objTDll.FNReadResource("V227", strlang, "MSG"))
                                objTxn.FuncCommitTransaction(strUnqID)
                                strtxnflag = "N"
                            End If
                        End If
                    Else
                        ' Transfer failed: no transaction exists, the FTP result's message code
                        ' (when present) becomes the message, and the call returns "0".
                        StrFTPMsgCd = StrFTPRet(1)
                        If StrFTPMsgCd IsNot Nothing Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrFTPMsgCd, "VALIDATION", objTDll.FNReadResource(StrFTPMsgCd, strlang, "MSG"))
                        End If
                        StrRet(0) = "0"
                    End If


                Case "MC" 'Modify DDCUpload details
                    ' Same unescaping and root wrapping as the create path, for the BR validator.
                    strXml = strXml.Replace("&lt;", "<")
                    strXml = strXml.Replace("&gt;", ">")
                    strXml = strXml.Replace("&amp;gt;", ">")
                    strXml = strXml.Replace("&amp;lt;", "<")
                    strXml = "<MAINTAG>" + strXml + "</MAINTAG>"
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    ' Unlike create, key validation here serializes Ds, the parse made by
                    ' FnAssgnEvToStr; Ds and DsRtn come from the same XML.
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        Return StrBLRet
                    End If

                    ' BR validation is called without the caption, log time and user that the
                    ' create path passes.
                    strLclRet = objBRVld.FnBrValidation(StrMnuId, strXml, strOPRTN, strUnqID, strlang, AllowOverride)
                    If strLclRet(0) = "0" Then
                        StrErrMsg = strLclRet(1)
                    Else

                        ' Upload The file to FTP Server
                        StrFileName = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
                        fs = New FileInfo(StrFileName)
                        StrFileName = FnBrFilePath(ConfigurationSettings.AppSettings.Get("FTPDDCPath"), fs.Name)
                        StrFTPRet = objFTP.UploadFile(StrFileName, StrBrID)
                        If StrFTPRet(0) = "-1" Then
                            ' As on create, the transaction begins only after a successful
                            ' transfer and is marked open through strtxnflag.
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            strtxnflag = "Y"
                            StrAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                            ' When FnChkApprv returns "0", the main row is updated straight from a
                            ' stamped copy of Ds, with SendToEdit "Y" and Approved "N" passed to
                            ' the update.
                            If StrAppRet(0) = "0" Then

                                'modify in main table
                                strSendToEdit = "Y"
                                strApproved = "N"
                                DsBy = Ds.Copy
                                FnAssignToDS(DsBy, "LSTMODDT", strCrtdDtTime, "Dep_tDDCUpLoad")
                                FnAssignToDS(DsBy, "LSTMODBY", strCrtdBy, "Dep_tDDCUpLoad")
                                strLclRet = objDAL.FN_DEP_sUPDDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), AllowOverride, strSendToEdit, strApproved, strOPRTN)
                                If strLclRet(0) <> "-1" Then
                                    StrResult = "0"
                                End If
                            Else
                                ' Otherwise the change goes to the queue. A "0" from
                                ' FnFetchFrmUnAuth leads to a new upload row without history plus
                                ' a new queue entry; any other result replaces the entry already
                                ' held under the same key.
                                StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                                If StrUnRet(0) = "0" Then
                                    strTASKNAME = "Y"
                                    StrHist = "N"
                                    DsBy = DsRtn.Copy
                                    FnAssignToDS(DsBy, "LSTMODDT", strCrtdDtTime, "Dep_tDDCUpLoad")
                                    FnAssignToDS(DsBy, "LSTMODBY", strCrtdBy, "Dep_tDDCUpLoad")
                                    strScrChangXML = objTDll.FnDSToXML(DsBy)
                                    strLclRet = objDAL.Fn_DEP_sInsDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsBy, StrErrMsg), StrHist, AllowOverride, strOPRTN)
                                    If strLclRet(0) <> "-1" Then
                                        StrResult = "0"
                                    End If
                                    StrUnRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                    If StrUnRet(0) <> "-1" Then
                                        StrResult = "0"
                                    End If
                                Else
                                    strApproved = "N"
                                    ' This branch stamps DsRtn itself rather than a copy, so any
                                    ' stamp columns it adds also appear in the screen XML returned
                                    ' at the end.
                                    FnAssignToDS(DsRtn, "LSTMODDT", strCrtdDtTime, "Dep_tDDCUpLoad")
                                    FnAssignToDS(DsRtn, "LSTMODBY", strCrtdBy, "Dep_tDDCUpLoad")
                                    strScrChangXML = objTDll.FnDSToXML(DsRtn)
                                    StrUnRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                                    If StrUnRet(0) <> "-1" Then
                                        StrResult = "0"
                                    End If
                                End If
                            End If
                        End If
                        ' Posting step as on create: the FTPDBFilePath path is used, and codes "0"
                        ' and "1" each fail the call with their own message.
                        If StrResult = "-1" AndAlso StrFTPRet(0) = "-1" Then
                            ' Insert In the to the Table Dep_tDDCUpLoad_Dtl for Posting
                            fs = New FileInfo(StrFileName)
                            StrFileName = FnBrFilePath(ConfigurationSettings.AppSettings.Get("FTPDBFilePath"), fs.Name)
                            StrDALRet = objDAL.Fn_DEP_sInsDDCDataPost(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            If StrDALRet(0) = "0" Then
                                StrResult = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V209", "VALIDATION", objTDll.FNReadResource("V209", strlang, "MSG"))
                                StrRet(0) = "0"

                            ElseIf StrDALRet(0) = "1" Then
                                StrResult = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V228", "VALIDATION", objTDll.FNReadResource("V228", strlang, "MSG"))
                                StrRet(0) = "0"
                            End If
                        End If
                    End If

                    ' Commit, rollback and the separate log transaction follow the same rules as
                    ' on create; P001 is appended when everything succeeded.
                    If StrFTPRet(0) = "-1" Then
                        If StrResult = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                            strLclRet(1) = StrErrMsg
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                        End If

                        If StrResult = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            StrDALRet = objDAL.Fn_DEP_sInsLogFile(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                            If StrDALRet(0) <> "-1" Then
                                StrResult = "0"
                                StrRet(0) = "0"
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                StrErrMsg = "<ERRMSG></ERRMSG>"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V227", "VALIDATION", objTDll.FNReadResource("V227", strlang, "MSG"))
                                objTxn.FuncCommitTransaction(strUnqID)
                                strtxnflag = "N"
                            End If
                        End If
                    Else
                        StrFTPMsgCd = StrFTPRet(1)
                        If StrFTPMsgCd IsNot Nothing Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrFTPMsgCd, "VALIDATION", objTDll.FNReadResource(StrFTPMsgCd, strlang, "MSG"))
                        End If
                        StrRet(0) = "0"
                    End If


                ' NF and GF skip straight to the common ending: slot 0 "-1" and the screen XML
                ' rebuilt from DsRtn. A connection is opened and closed, but no transaction is
                ' begun.
                Case "NF"

                    StrRet(0) = "-1"

                Case "GF"

                    StrRet(0) = "-1"

                Case "A"

                    Dim StrTask As String()
                    StrTask = New String(2) {}
                    Dim DsOne As DataSet
                    ' The key is read from Ds here, which holds the same parse as DsRtn.
                    strPKID = Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    ' The transaction begins before FnApprove, and every branch below ends it with
                    ' a commit or a rollback, including the early return after a failed update.
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    StrTask = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If StrTask(0) = "1" Then   'Success scenario 
                        'checking if BR is Success
                        Dim DsApprRes As DataSet
                        Dim DsApprScr As DataSet
                        ' FnApprove's slot 1 is XML whose first row holds the queued screen XML in
                        ' column 0 and extra fields in the other columns. The screen is rebuilt
                        ' from column 0, and each later column is merged into its upload table.
                        ' For example, a three-column row copies columns 1 and 2 into every upload
                        ' row, since the loop starts at 1.
                        DsApprRes = objTDll.FnXMLToDS(StrTask(1))
                        DsApprScr = objTDll.FnXMLToDS(DsApprRes.Tables(0).Rows(0).Item(0))
                        DsOne = DsApprScr.Copy()
                        For i As Int32 = 1 To DsApprRes.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(DsOne, DsApprRes.Tables(0).Columns(i).ToString(), DsApprRes.Tables(0).Rows(0).Item(i), "Dep_tDDCUpLoad")
                        Next
                        objDAL.ScrXmlSchema = ScrXmlSchema
                        Dim APPROVED, sendtoedit As String
                        sendtoedit = "N"
                        APPROVED = "Y"
                        ' The posting path is built under FTPDBFilePath from the queued file name
                        ' before the main row is updated.
                        StrFileName = DsOne.Tables("Dep_tDDCUpLoad").Rows(0)("FileName")
                        fs = New FileInfo(StrFileName)
                        StrFileName = FnBrFilePath(ConfigurationSettings.AppSettings.Get("FTPDBFilePath"), fs.Name)
                        ' The update receives SendToEdit "N" and Approved "Y", plus the caption.
                        StrDALRet = objDAL.FN_DEP_sUPDDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsOne, StrErrMsg), AllowOverride, sendtoedit, APPROVED, strOPRTN, ScrXmlCaption)
                        If StrDALRet(0) <> "-1" Then
                            StrResult = "0"
                        End If
                        ' A failed update ends the approval at once: the DAL's message replaces
                        ' StrErrMsg, the transaction is rolled back, and "0" is returned before
                        ' the posting step.
                        If StrResult = "0" Then
                            StrErrMsg = StrDALRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
                            objTxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrRet(0) = "0"
                            Return StrRet
                        Else

                            'Delete from unauth
                            If StrDALRet(0) = "-1" Then
                                StrUnRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                                If StrUnRet(0) <> "-1" Then
                                    StrResult = "0"
                                End If
                            End If
                        End If

                        ' Insert In the to the Table Dep_tDDCUpLoad_Dtl for Posting
                        StrDALRet = objDAL.Fn_DEP_sInsDDCDataPost(strUnqID, StrFileName, strBusnsDt, StrSLNo, strOPRTN, StrDDCID, StrBrID, strCrtdBy)
                        ' A posting failure fails the approval with message V025, whose text is
                        ' built with the FileName caption read from ScrXmlCaption.
                        If StrDALRet(0) <> "-1" Then
                            StrResult = "0"
                            StrtblNm = "Dep_tDDCUpLoad"
                            StrFldNm = "FileName"
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strtmprel = objTDll.FNReadResource("V025", strlang, "MSG")
                            strMsgVal = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strtmprel)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strMsgVal)
                            strLclRet(1) = StrErrMsg
                            StrRet(0) = "0"
                        End If

                        'If Transaction Successfully Happens
                        If StrResult = "-1" Then
                            ' On full success P003 is appended and the transaction is committed;
                            ' otherwise E001 is appended and the transaction is rolled back.
                            strMsg = "P003"
                            StrRet(0) = "-1"
                        Else
                            strMsg = "E001"
                            StrRet(0) = "0"
                        End If

                    ElseIf StrTask(0) = "2" Then 'In BR  

                        ' Code 2 leaves StrResult at "-1", so the transaction is committed after
                        ' P014 is appended; codes 3 to 5 set it to "0" and are rolled back.
                        strMsg = "P014"

                    ElseIf StrTask(0) = "3" Then 'commited by syste, ie it failed

                        strMsg = "P007"
                        StrResult = "0"

                    ElseIf StrTask(0) = "4" Then 'Hit and is waiting

                        strMsg = "V040"
                        StrResult = "0"

                    ElseIf StrTask(0) = "5" Then

                        strMsg = "P008"
                        StrResult = "0"
                    End If

                    ' Exactly one message is appended, for whichever FnApprove outcome was
                    ' reached; its code selects the resource text in the user's language.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsg, "Process", objTDll.FNReadResource(strMsg, strlang, "MSG"))

                    If StrResult = "-1" Then

                        objTxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(1) = "-1"

                    Else

                        objTxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"

                    End If


                Case "R"

                    ' The checker turns the pending upload down: it leaves the queue, and the upload
                    ' drops the lines it brought.
                    tranmode2 = objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    StrRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    ' The upload row is updated only after FnReject succeeds, with SendToEdit and
                    ' Approved both "N".
                    If StrRet(0) = "-1" Then StrRet = objDAL.FN_DEP_sUPDDDCUpLoad(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg), AllowOverride, "N", "N", strOPRTN)
                    strMsg = If(StrRet(0) = "-1", "P004", "Err006")
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsg, "Process", objTDll.FNReadResource(strMsg, strlang, "MSG"))
                    ' In this single-line If, everything after Else, meaning the rollback and
                    ' StrRet(0) = "0", runs only on failure; the flag is cleared afterwards in
                    ' either case.
                    If StrRet(0) = "-1" Then objTxn.FuncCommitTransaction(strUnqID) Else objTxn.FuncRollbackTransaction(strUnqID) : StrRet(0) = "0"
                    strtxnflag = "N"

            End Select

            ' Every path that reaches this point returns the screen XML from DsRtn, with all
            ' appended messages, in slot 1.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw

        Finally
            ' A flag still at "Y" makes the Finally block roll back before closing the connection;
            ' this covers an exception thrown while a transaction is open.
            If strtxnflag = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    'This function fetchs information from database

    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim DsDesc, DsTmp As DataSet
        Dim StrDescRet() As String
        Dim DsObj As DataSet
        Dim DsOut As DataSet

        Try

            ' Parsing mirrors FnSetToDB: fields come from FnAssgnEvToStr and the key values from a
            ' second parse into DsRtn. This method opens a connection but never a transaction.
            StrDescRet = New String(2) {}
            DsDesc = New DataSet
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, ScrXmlSchema)
            StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
            StrDDCID = DsRtn.Tables(0).Rows(0)("DDCID")
            strPKID = DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Built exactly as in FnSetToDB, so queue lookups here find the entries written there.
            strScrMnVal = DsRtn.Tables(0).Rows(0)("BrID") + "|" + DsRtn.Tables(0).Rows(0)("DDCID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")

            ' SLNo is read from table 0, while the key above reads it from the upload table by
            ' name; both expect table 0 to be that table.
            StrSLNo = DsRtn.Tables(0).Rows(0)("SLNo")
            strTblName = DsRtn.Tables(0).TableName
            StrDispFld = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, StrConn)
            Select Case strOPRTN
                ' Prepares a new upload: after key validation, the next serial number for this
                ' branch, DDC and business date is placed in the row, and branch and DDC names are
                ' added for display.
                Case "N"
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        StrRet(0) = StrBLRet(0)
                        StrRet(1) = StrBLRet(1)
                        Return StrRet
                    End If
                    If StrBLRet(0) = "-1" Then
                        ' Slot 0 "-1" means the lookup worked, and slot 1 holds a number that is
                        ' incremented: "0" gives 1 and "4" gives 5. A failed lookup also starts at
                        ' 1.
                        StrDALRet = objDAL.Fn_DEP_sFetchDDCSlNo(strUnqID, StrBrID, StrDDCID, strBusnsDt)
                        If StrDALRet(0) = "-1" Then
                            If StrDALRet(1) = "0" Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") = "1"
                            Else
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") = CInt(StrDALRet(1)) + 1
                            End If
                        Else
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") = "1"
                        End If
                        ' The description query's BrName and DDCName columns are renamed DBrID and
                        ' DDDCID, then copied into the first upload row. The columns are added to
                        ' DsRtn first if the screen schema lacks them.
                        StrDescRet = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                        If StrDescRet(0) = "-1" Then
                            DsDesc = objTDll.FnXMLToDS(StrDescRet(1))
                            DsDesc.Tables(0).TableName = "Dep_tDDCUpLoad"
                            DsDesc.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                            DsDesc.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                            If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") = False Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                            End If
                            If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") = False Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                            End If
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")
                        End If
                        StrRet(0) = "-1"
                    End If

                ' Loads a record for modification: key validation first, then FnChkExists. A "0"
                ' from FnChkExists is returned with slot 0 changed to "1".
                Case "M"
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        strLclRet(1) = StrBLRet(1)
                        strLclRet(0) = "0"
                        Return strLclRet
                    End If
                    If StrBLRet(0) = "-1" Then

                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet
                        End If

                        If strLclRet(0) = "-1" Then
                            ' The queue is checked under the same key: result "6" stops with P010,
                            ' "0" stops with V038, and any other result carries the queued screen
                            ' XML, which replaces DsRtn.
                            strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) = "6" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"))
                                StrRet(0) = "0"
                            ElseIf strLclRet(0) <> "0" Then
                                DsTmp = objTDll.FnXMLToDS(strLclRet(1))
                                DsRtn = objTDll.FnXMLToDS(DsTmp.Tables(0).Rows(0)(0))
                                ' FnReturnRecStatusEnt runs first; the three FnChngEntColValues
                                ' calls then set the modified status, modifier and time from the
                                ' record's SendToEdit, LstModBy and LstModDt.
                                ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                                If StrDALRet(0) = "-1" Then
                                    DsObj = objTDll.FnXMLToDS(StrDALRet(1))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CType(DsObj.Tables(0).Rows(0)("SendToEdit"), String))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CType(DsObj.Tables(0).Rows(0)("LstModBy"), String))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CType(DsObj.Tables(0).Rows(0)("LstModDt"), String))
                                End If
                                StrRet(0) = "-1"
                                StrDescRet = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                                If StrDescRet(0) = "-1" Then
                                    DsDesc = objTDll.FnXMLToDS(StrDescRet(1))
                                    DsDesc.Tables(0).TableName = "Dep_tDDCUpLoad"
                                    DsDesc.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                                    DsDesc.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                                    If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") = False Then
                                        DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                                    End If
                                    If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") = False Then
                                        DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                                    End If
                                    DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                                    DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")
                                End If
                            Else
                                StrRet(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATION", objTDll.FNReadResource("V038", strlang, "MSG"))
                            End If

                        End If
                    End If


                ' G needs no lookup and returns the parsed screen with "-1".
                Case "G"
                    StrRet(0) = "-1"

                ' Shows a queued change: the queue entry is fetched by the HDU_PK_ID key, column 0
                ' of its first row becomes the screen, and that key is written back into the
                ' loaded screen's control row.
                Case "U"
                    Dim DsUnAuth As DataSet
                    DsUnAuth = New DataSet
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    DsUnAuth = objTDll.FnXMLToDS(strLclRet(1))
                    DsRtn = objTDll.FnXMLToDS(DsUnAuth.Tables(0).Rows(0)(0))
                    DsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrBrID = DsRtn.Tables(0).Rows(0)("BrID")
                    StrDDCID = DsRtn.Tables(0).Rows(0)("DDCID")
                    StrSLNo = DsRtn.Tables(0).Rows(0)("SLNo")
                    ' The business date for the status lookup comes from the entity values, not
                    ' from the queued row.
                    strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    Dim Ds1 As DataSet
                    Ds1 = New DataSet
                    StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                    If StrDALRet(0) = "-1" Then
                        Ds1 = objTDll.FnXMLToDS(StrDALRet(1))
                        objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CType(Ds1.Tables(0).Rows(0)("SendToEdit"), String))
                        objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CType(Ds1.Tables(0).Rows(0)("LstModBy"), String))
                        objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CType(Ds1.Tables(0).Rows(0)("LstModDt"), String))
                    End If
                    StrRet(0) = "-1"
                    StrDescRet = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                    If StrDescRet(0) = "-1" Then
                        DsDesc = objTDll.FnXMLToDS(StrDescRet(1))
                        DsDesc.Tables(0).TableName = "Dep_tDDCUpLoad"
                        DsDesc.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                        DsDesc.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                        If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") = False Then
                            DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                        End If
                        If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") = False Then
                            DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                        End If
                        DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                        DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")
                    End If

                ' History view: when FN_DEP_sSelDDCUpLoad_H returns any table, its upload table
                ' replaces the one in DsRtn. The status call passes "Y" as the first flag here,
                ' where U and M pass "N".
                Case "H"
                    Dim DsSplit As DataSet
                    Dim DsTBOne As DataTable
                    DsSplit = objDAL.FN_DEP_sSelDDCUpLoad_H(strUnqID, strPKID)
                    If DsSplit.Tables.Count > 0 Then

                        DsTBOne = DsSplit.Tables("Dep_tDDCUpLoad").Copy
                        ' The old table is removed before the copy is added, because a DataSet
                        ' cannot hold two tables with the same name.
                        DsRtn.Tables.Remove("Dep_tDDCUpLoad")
                        DsRtn.Tables.Add(DsTBOne)

                        StrBrID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID")
                        StrDDCID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
                        StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")
                        strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                        ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                        Dim Ds1 As DataSet
                        Ds1 = New DataSet
                        StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                        If StrDALRet(0) = "-1" Then
                            Ds1 = objTDll.FnXMLToDS(StrDALRet(1))
                            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CType(Ds1.Tables(0).Rows(0)("SendToEdit"), String))
                            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CType(Ds1.Tables(0).Rows(0)("LstModBy"), String))
                            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CType(Ds1.Tables(0).Rows(0)("LstModDt"), String))
                        End If
                        StrRet(0) = "-1"
                        StrDescRet = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                        If StrDescRet(0) = "-1" Then
                            DsDesc = objTDll.FnXMLToDS(StrDescRet(1))
                            DsDesc.Tables(0).TableName = "Dep_tDDCUpLoad"
                            DsDesc.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                            DsDesc.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                            If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") = False Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                            End If
                            If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") = False Then
                                DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                            End If
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                            DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")
                        End If
                    End If


                ' View from the main table: after key and existence checks on Ds, the detail
                ' query's upload table replaces the one in DsRtn; a result with no tables gives
                ' P019.
                Case "V"
                    Dim DsTBOne As DataTable
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    StrBLRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                    If StrBLRet(0) = "0" Then
                        strLclRet(0) = StrBLRet(0)
                        strLclRet(1) = StrBLRet(1)
                        ' A failed key validation is returned directly, without the screen XML.
                        Return StrBLRet
                    End If
                    If StrBLRet(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet
                        End If
                        DsOut = objTDll.FnXMLToDS(objDAL.Fn_DEP_sSelDDCUpLoadDetl(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt))
                        If DsOut.Tables.Count > 0 Then

                            DsTBOne = DsOut.Tables("Dep_tDDCUpLoad").Copy

                            DsRtn.Tables.Remove("Dep_tDDCUpLoad")
                            DsRtn.Tables.Add(DsTBOne)

                            StrBrID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID")
                            StrDDCID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
                            StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")
                            strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                            ObjTHEMEPROCBS.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            Dim Ds1 As DataSet
                            Ds1 = New DataSet
                            StrDALRet = objDAL.FnFetchRecStatus(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt)
                            If StrDALRet(0) = "-1" Then
                                Ds1 = objTDll.FnXMLToDS(StrDALRet(1))
                                objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CType(Ds1.Tables(0).Rows(0)("SendToEdit"), String))
                                objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CType(Ds1.Tables(0).Rows(0)("LstModBy"), String))
                                objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CType(Ds1.Tables(0).Rows(0)("LstModDt"), String))
                            End If
                            StrRet(0) = "-1"
                            StrDescRet = objDAL.Fn_DEP_sUpLoadDesc(strUnqID, StrBrID, StrDDCID)
                            If StrDescRet(0) = "-1" Then
                                DsDesc = objTDll.FnXMLToDS(StrDescRet(1))
                                DsDesc.Tables(0).TableName = "Dep_tDDCUpLoad"
                                DsDesc.Tables("Dep_tDDCUpLoad").Columns("BrName").ColumnName = "DBrID"
                                DsDesc.Tables("Dep_tDDCUpLoad").Columns("DDCName").ColumnName = "DDDCID"
                                If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DBrID") = False Then
                                    DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DBrID")
                                End If
                                If DsRtn.Tables("Dep_tDDCUpLoad").Columns.Contains("DDDCID") = False Then
                                    DsRtn.Tables("Dep_tDDCUpLoad").Columns.Add("DDDCID")
                                End If
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DBrID")
                                DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID") = DsDesc.Tables("Dep_tDDCUpLoad").Rows(0)("DDDCID")
                            End If
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        End If
                    End If
            End Select
            ' Slot 1 is rebuilt from DsRtn, which may now hold queued, history or detail data
            ' instead of what the screen sent.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception

            Throw

        Finally

            ' Only the connection is closed, because this method never begins a transaction.
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    'This function deletes the information from database

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim StrErrCd As String
        Dim TRANMODE As Boolean

        Try

            ' Both result slots start at "-1", and StrErrCd tracks failure; StrErrCd alone decides
            ' between commit and rollback.
            StrRet(0) = "-1"
            strLclRet(0) = "-1"
            StrErrCd = "-1"
            ' Fields come from this parse into DsObj; the key values below come from the second
            ' parse into DsRtn, read by table name.
            FnAssgnEvToStr(strXml, ColnEntVar, DsObj)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsRtn, StrErrMsg, ScrXmlSchema)

            strScrMnVal = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo") + "|" + DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            strTblName = DsRtn.Tables("Dep_tDDCUpLoad").TableName
            StrBrID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BrID")
            StrDDCID = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            StrDispFld = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("DDCID")
            strBusnsDt = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("BusnsDt")
            StrSLNo = DsRtn.Tables("Dep_tDDCUpLoad").Rows(0)("SLNo")
            objTxn.FuncCreateConnection(strUnqID, StrConn)
            ' The transaction begins before the operation is checked, and TRANMODE marks it as
            ' open; any tag other than D leaves it open, so the Finally block rolls it back.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            TRANMODE = True
            Select Case strOPRTN
                Case "D"
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    ' Key validation receives the raw XML. On "-1", the queued entries are deleted
                    ' first, and the upload row is deleted only if that worked, so a failed queue
                    ' delete leaves the row in place.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, strXml)
                    If strLclRet(0) = "-1" Then


                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If strLclRet(0) <> "-1" Then
                            StrErrCd = "0"
                        End If

                        If strLclRet(0) = "-1" Then

                            ' P002 is appended on success; on failure the DAL's message replaces
                            ' StrErrMsg and slot 0 becomes "0".
                            strLclRet = objDAL.Fn_DEP_sDDCUpLoad_DEL(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt, strlang)
                            If strLclRet(0) <> "-1" Then
                                StrErrCd = "0"
                            End If

                            If strLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                                strLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = strLclRet(1)
                                strLclRet(0) = "0"
                            End If

                        End If

                    Else

                        ' When key validation does not return "-1", the same two deletes run only
                        ' if Fn_DEP_sDDCUpLoad_Sedit_chk returns "-1". Otherwise nothing is
                        ' deleted, StrErrCd stays "-1", and the check's code is returned in slot
                        ' 0.
                        strLclRet(0) = objDAL.Fn_DEP_sDDCUpLoad_Sedit_chk(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt, strlang)

                        If strLclRet(0) = "-1" Then

                            strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            If strLclRet(0) <> "-1" Then
                                StrErrCd = "0"
                            End If

                            If strLclRet(0) = "-1" Then

                                strLclRet = objDAL.Fn_DEP_sDDCUpLoad_DEL(strUnqID, StrBrID, StrDDCID, StrSLNo, strBusnsDt, strlang)
                                If strLclRet(0) <> "-1" Then
                                    StrErrCd = "0"
                                End If

                                If strLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                                    strLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = strLclRet(1)
                                    strLclRet(0) = "0"
                                End If

                            End If

                        End If

                    End If

                    ' Commit only if no delete step failed; TRANMODE is cleared either way, so the
                    ' Finally block does nothing more than close the connection.
                    If StrErrCd = "-1" Then

                        objTxn.FuncCommitTransaction(strUnqID)
                        TRANMODE = False

                    Else

                        objTxn.FuncRollbackTransaction(strUnqID)
                        TRANMODE = False

                    End If
                Case Else

            End Select
            ' Slot 1 is rebuilt from DsRtn with StrErrMsg included, replacing the message-only
            ' value set above; slot 0 takes strLclRet(0).
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsRtn, StrErrMsg)
            StrRet(1) = strLclRet(1)
            StrRet(0) = strLclRet(0)

            Return StrRet

        Catch ex As Exception

            Throw

        Finally

            ' TRANMODE is still True here when the tag was not D or an exception escaped, so the
            ' open transaction is rolled back before the connection closes.
            If TRANMODE = True Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    'This function is called from the UI Hander of VB script

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        ' Parses into Ds without FnAssgnEvToStr, sets evTASKNAME from the IsParent value in the
        ' first row of table 0, and returns the screen XML; IsParent must hold a value that
        ' compares with True.
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, Ds, StrErrMsg, ScrXmlSchema)
        If Ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objTHEMEPROCBSGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
        Return StrRet
    End Function

    'This method assigns the entity values back to the variables

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)

        Try

            ' Parses into the given dataset and the shared ColnEntVar, then copies entity values
            ' into fields that the callers' operation switches and DAL calls read.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, ScrXmlSchema)

            StrMnuId = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCurrID = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            ' The connection string comes from the configuration object, not from the screen XML.
            StrConn = objBbkConfig.GetCnStr()

            ' The call key joins user, menu and time, then drops every space. For example, "U1",
            ' "M5" and "10 30" give "U1M51030"; two calls by the same user on the same menu with
            ' the same time value get the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function

    'This method assigns values to the dataset

    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblName As String = "0")

        ' Adds a String column when the named table lacks it, then writes the value into every
        ' row; an empty value leaves the rows as they were. Unlike FnAssignToDS, an existing
        ' column is overwritten, which lets approval values replace the queued screen's values.
        Dim ExColName As Boolean = False
        Try
            For i As Int32 = 0 To DSet.Tables(StrTblName).Columns.Count - 1

                If DSet.Tables(StrTblName).Columns(i).ColumnName = strItmName Then
                    ExColName = True
                    Exit For
                End If
            Next

            If ExColName = False Then

                DSet.Tables(StrTblName).Columns.Add(strItmName, GetType(System.String))

            End If

            For i As Int32 = 0 To DSet.Tables(StrTblName).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblName).Rows(i)(strItmName) = strItmVal.ToString
                End If
            Next

        Catch
            Throw
        Finally


        End Try
    End Function

    'This method assigns values to the dataset

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "Dep_tDDCUpLoad")
        Dim RowCtr As Int32
        Try
            ' The value is written only when the column has to be added: the column is created as
            ' String and every row receives the value, while an existing column is left unchanged.
            ' An empty value adds the column but leaves its cells null.
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, GetType(System.String))
                For RowCtr = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(RowCtr)(ItmName) = ItmVal.ToString()
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    'This method builds the branch upload path for a file name

    Private Function FnBrFilePath(ByVal StrBasePath As String, ByVal StrName As String) As String
        ' The branch id must be a bare name. Path.GetFileName drops any directory part, so an id
        ' containing a separator differs from it and is rejected, as are "." and "..". The base is
        ' joined without adding a separator: base "Root\", branch 101 and a.txt give
        ' "Root\101\Upload\a.txt". A Nothing branch id passes the check and adds nothing to the
        ' path.
        If StrBrID IsNot Nothing AndAlso (StrBrID <> Path.GetFileName(StrBrID) OrElse StrBrID = "." OrElse StrBrID = "..") Then
            Throw New ArgumentException("Invalid branch id")
        End If
        Return StrBasePath & StrBrID & "\Upload\" & StrName
    End Function

#Region "Class Level Variables"
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private _ScrXmlCaption As String
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Filled from the entity collection by FnAssgnEvToStr; these values stay set until the next
    ''' call overwrites them.
    ''' </summary>
    Private StrMnuId As String
    Private strCrtdBy As String
    Private strCrtdDtTime As String
    Private strlang As String
    Private strOPRTN As String
    Private StrOprBrId As String
    Private strCurrID As String
    Private strBusnsDt As String
    Private strScrID As String
    Private strUnqID As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private StrPrdID As String
    Private StrBrID As String
    Private StrAcctID As String
    Private StrConn As String
    Private strCusId As String
    Private strPKID As String
    Private strScrMnVal As String
    Private strTblName As String
    Private StrDispFld As String
    Private StrtblNm As String
    Private StrFldNm As String
    Private StrMsgParam As String
    ''' <summary>
    ''' "Y" while FnSetToDB holds an open transaction; its Finally block rolls back when the flag is
    ''' still "Y".
    ''' </summary>
    Private strtxnflag As String
    Private StrApprove As String
    Private StrHist As String
    Private strScrChangXML As String
    Private SelectedItems As String
    Private StrChrgId As String
    Private strscreenxml As String
    Private strLogDt As String
    Private strUserID As String

    ''' <summary>
    ''' Filled by each FuncGetXMLString call and written back into the XML by FuncSetXMLString, so
    ''' status and task-name changes made on it reach the returned screen.
    ''' </summary>
    Private ColnEntVar() As Microsoft.VisualBasic.Collection
    Private colparam As Microsoft.VisualBasic.Collection
    Private colParamName As Microsoft.VisualBasic.Collection

    Private Ds As New DataSet
    Private DsObj As New DataSet
    Private DsRtn As New DataSet
    Private dsAutoGen As New DataSet
    Private DsBy As New DataSet
    ''' <summary>
    ''' Result arrays shared by all calls. StrRet is returned by reference, so a caller that keeps
    ''' an earlier result will see it change on the next call to this instance.
    ''' </summary>
    Private StrRet(2) As String
    Private StrBLRet(2) As String
    Private StrUnRet(2) As String
    Private strPurpose(2) As String
    Private strLclRet(2) As String
    Private StrDALRet(2) As String
    Private StrAppRet(2) As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private inti As Int32
    Private DRW As DataRow
    Private dsAddUpd As DataSet
    Private dsAddRef As DataSet
    Private dsadd As DataSet
    Private StrDDCID As String
    Private StringXml As String
    Private StrSLNo As String
    Private count As Integer
    Private i As Integer
    Private j As Integer
    ''' <summary>
    ''' Holds the last server path built in FnSetToDB; the log insert after a failure uses whichever
    ''' path was assigned last.
    ''' </summary>
    Private StrFileName As String
    Private fs As System.IO.FileInfo

#End Region

End Class

End Namespace

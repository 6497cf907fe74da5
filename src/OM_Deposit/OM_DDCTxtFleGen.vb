' Generates the DDC file. For operation tag "E" it validates the keys, then inserts the DDC inside
' a read-committed transaction. When the insert reports "-1", it writes the returned dataset as
' XML into a per-branch Download folder under the configured FTPDDCPath. FnAssgnEvToStr must run
' first, since it sets strUnqID (the connection and transaction key), strConn, strOPRTN, strLang
' and the event time used in the file name. ChkFilePath builds the folder, and IsPlainName checks
' both the file name and the branch name for path characters.
Imports System.IO
Imports System.Configuration
Imports System.Security.Principal
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_Deposits
Imports THEMEPROCBS.BL_Deposits
Imports THEMEPROCBSFRW.FRW.TTDeveloper


Namespace OM_Deposit
Public Class OM_DDCTxtFleGen

    Dim objXMLMsg As New clsXMLMessage
    Dim objTHEMEPROCBSGEN As New clsTHEMEPROCBSGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objBL As New BL_DDCTxtFleGen
    Dim objdal As New DAL_DDCTxtFleGen
    Dim objTDll As New StrManip
    Private _ScrXmlCaption As String
    Private _ScrXmlSchema As String
    Dim StrErrmsg As String
    Dim ds As New DataSet
    Dim ColnEntVar() As Microsoft.VisualBasic.Collection
    Dim StrRet(2) As String
    Dim StrScrId As String, strUsrID As String, strLang As String, strOPRTN As String, strMnuID As String
    Dim strbusnsdt As String, strDtTime As String, strUnqID As String, StrOprBrId As String, strConn As String
    Dim dsRtn As DataSet = New DataSet
    Dim dsobj As DataSet = New DataSet
    Dim StrCommitFld As String, strTblName As String, StrDispFld As String, StrBrid As String, StrDDCNo As String, strScrMVal As String, strPkid As String
    Dim StrLclRet(2) As String
    Dim tranmode1 As Boolean, tranmode2 As Boolean
    ''' <summary>
    ''' "Y" while the transaction is open; the commit path sets "N", so a "Y" that reaches the
    ''' finally block means rollback.
    ''' </summary>
    Dim strtxnflag As String

    ''' <summary>
    ''' Defaults the screen by stamping the request branch on the first entity row and the control
    ''' row, then returns "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal Allowoverride As Boolean = True) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, StrErrmsg, _ScrXmlSchema)
            ds.Tables("DEP_tDDCEntity").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1" : StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrmsg)
            Return StrRet
        Catch
            Throw
        Finally
        End Try
    End Function

    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal Allowoverride As Boolean = True) As String()

    End Function

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim StrSucessMsg As String
        Dim StrparamMsg As String
        Dim StrFolder As String
        Dim strFile As String
        ' Declared outside the Try so the finally block can close the writer if writing throws.
        Dim SW1 As StreamWriter = Nothing
        Try
            ' Parses the event fields, then the screen data. It reads the display number, branch
            ' and DDC number from the first entity row and forms strScrMVal as branch|number (for
            ' example "B1|7"). It then stamps the operator branch and opens the connection, which
            ' must come after FnAssgnEvToStr because it uses strUnqID and strConn.
            StrCommitFld = "-1" : FnAssgnEvToStr(strXml, ColnEntVar, dsobj) : objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, StrErrmsg, _ScrXmlSchema) : strTblName = dsRtn.Tables("DEP_tDDCEntity").TableName : StrDispFld = dsRtn.Tables("DEP_tDDCEntity").Rows(0)("DDDCNo") : StrBrid = dsRtn.Tables("DEP_tDDCEntity").Rows(0)("BrID") : StrDDCNo = dsRtn.Tables("DEP_tDDCEntity").Rows(0)("DDCNo") : strScrMVal = StrBrid + "|" + StrDDCNo : strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") : dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrId : objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Only tag "E" is handled; any other tag returns Nothing after the finally block runs.
            Select Case strOPRTN
                Case "E"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A key validation status of "0" is returned as is, before any transaction is
                    ' begun.
                    StrLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg))
                    If StrLclRet(0) = "0" Then
                        Return StrLclRet
                    Else
                        ' The transaction is begun and marked open before the insert, so any
                        ' exception or non-"-1" status after this point is rolled back in the
                        ' finally block.
                        tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted) : strtxnflag = "Y" : StrLclRet = objdal.FuncIns_DDC(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg), AllowOverride)
                        If StrLclRet(0) <> "-1" Then StrCommitFld = "0"
                        ' On "-1", slot 1 holds the insert's result XML; it replaces the class
                        ' dataset ds and becomes the file's content.
                        If StrLclRet(0) = "-1" Then
                            'ds=returning dataset
                            ds = objTDll.FnXMLToDS(StrLclRet(1), "")
                            StrDDCNo = dsRtn.Tables("DEP_tDDCEntity").Rows(0)("DDCNo")
                            Dim i As Integer
                            ' Needs a "." in the event time: everything from the first "." is
                            ' dropped, then double spaces, ":" and "." become "_". For example,
                            ' branch "B1", DDC "7" and time "10:15:30.250" give
                            ' "B1_7_10_15_30.Xml".
                            i = InStr(strDtTime, ".") : strDtTime = Left(strDtTime, i - 1) : strFile = StrBrid + "_" + StrDDCNo + "_" + Replace(Replace(Replace(strDtTime, "  ", "_"), ":", "_"), ".", "_") + ".Xml"
                            ' A rejected name throws while the transaction is still marked open,
                            ' so the finally block rolls the insert back.
                            If Not IsPlainName(strFile) Then Throw New ArgumentException("Invalid file name.", "strXml")
                            ' The base path is joined to the branch by plain concatenation in
                            ' ChkFilePath, so it needs a trailing separator.
                            Dim temp As String = ConfigurationSettings.AppSettings.Get("FTPDDCPath")
                            If System.IO.Directory.Exists(temp) = True Then
                                temp = ChkFilePath(temp)
                            Else
                                ' A missing base folder returns status "0" with the V136 text
                                ' under code P036. The flag is still "Y", so the insert is rolled
                                ' back.
                                StrSucessMsg = objTDll.FNReadResource("V136", strLang, "MSG") : StrErrmsg = objXMLMsg.FuncAppendMessage(StrErrmsg, "P036", "PROCESS", StrSucessMsg) : StrLclRet(1) = StrErrmsg : StrLclRet(0) = "0" : StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg) : Return StrLclRet
                            End If
                            ' The full path is also stored in DDCFilePath, so the returned XML
                            ' reports where the file was written.
                            StrFolder = temp + strFile : dsRtn.Tables("DEP_tDDCEntity").Rows(0)("DDCFilePath") = StrFolder : Dim sam As New THEMEPROCBS.SAM.ClsSecurity
                            ' When IsImpersonation is True for the current Windows identity, the
                            ' write runs between Logon and Logoff. Logoff sits in a Finally, so it
                            ' runs even if the write throws.
                            If sam.IsImpersonation(WindowsIdentity.GetCurrent.Name) = True Then
                                sam.Logon(THEMEPROCBS.Global_asax.MachineName)
                                Try
                                    SW1 = New StreamWriter(StrFolder, False) : SW1.Write(ds.GetXml())
                                Finally
                                    sam.Logoff()
                                End Try
                            Else
                                SW1 = New StreamWriter(StrFolder, False) : SW1.Write(ds.GetXml())
                            End If
                            ' On success, V139 is added under P036 with the DDC number filled in
                            ' by FnAssgnMsgParam, and the status is "-1".
                            SW1.Close() : StrSucessMsg = objTDll.FNReadResource("V139", strLang, "MSG") : StrparamMsg = clsXMLMessage.FnAssgnMsgParam(StrDDCNo, StrSucessMsg) : StrErrmsg = objXMLMsg.FuncAppendMessage(StrErrmsg, "P036", "PROCESS", StrparamMsg) : StrLclRet(1) = StrErrmsg : StrLclRet(0) = "-1"
                            ' Inside this branch StrCommitFld is still "-1", so the commit runs
                            ' and the flag is cleared before the finally block.
                            If StrCommitFld = "-1" Then objDATxn.FuncCommitTransaction(strUnqID) : strtxnflag = "N" Else objDATxn.FuncRollbackTransaction(strUnqID) : strtxnflag = "N"
                        Else
                            ' For any other insert status, V017 is added, the status stays as
                            ' returned, and the still-open transaction is rolled back in the
                            ' finally block.
                            StrErrmsg = objXMLMsg.FuncAppendMessage(StrErrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strLang, "MSG")) : StrLclRet(1) = StrErrmsg
                        End If
                        ' Slot 1 becomes the rebuilt XML, which carries the messages and the
                        ' DDCFilePath set above.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                        Return StrLclRet
                    End If
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only a transaction that was begun and not committed; the connection and
            ' the writer are closed on every path.
            If strtxnflag = "Y" Then objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
            If SW1 IsNot Nothing Then SW1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ensures base + branch + "\Download" exists and returns it with a trailing backslash: base
    ''' "X\" and branch "B1" give "X\B1\Download\". It overwrites the shared StrBrid with the
    ''' request's evBrId. An empty branch passes the name check, and because the base exists,
    ''' Download is then placed directly under the base.
    ''' </summary>
    Function ChkFilePath(ByVal StrFolder As String) As String
        StrBrid = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId") : Dim objinfo As DirectoryInfo = New DirectoryInfo(StrFolder)
        ' A branch name containing separators or other invalid file-name characters throws before
        ' any folder is created.
        If Not String.IsNullOrEmpty(StrBrid) AndAlso Not IsPlainName(StrBrid) Then Throw New ArgumentException("Invalid branch folder name.", "StrFolder")
        If System.IO.Directory.Exists(StrFolder + StrBrid) = True Then
            StrFolder = StrFolder + StrBrid : objinfo = New DirectoryInfo(StrFolder)
            If (System.IO.Directory.Exists(StrFolder + "\Download") = False) Then objinfo.CreateSubdirectory("Download")
        Else
            ' A missing branch folder is created first, then its Download subfolder.
            objinfo.CreateSubdirectory(StrBrid) : StrFolder = StrFolder + StrBrid : objinfo = New DirectoryInfo(StrFolder)
            If (System.IO.Directory.Exists(StrFolder + "\Download") = False) Then objinfo.CreateSubdirectory("Download")
        End If
        StrFolder = StrFolder + "\Download\"
        Return StrFolder
    End Function

    ''' <summary>
    ''' Returns True only for a single non-empty path segment. It rejects Nothing, empty, "." and
    ''' "..", and any character from Path.GetInvalidFileNameChars, which includes the directory
    ''' separators.
    ''' </summary>
    Private Function IsPlainName(ByVal strName As String) As Boolean
        If String.IsNullOrEmpty(strName) OrElse strName = "." OrElse strName = ".." Then Return False
        Return strName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal Allowoverride As Boolean = True) As String()

    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal Allowoverride As Boolean = True)
        Try
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Copies the first event row into the shared fields; strUnqID is user + screen + event time
    ''' with spaces removed. For example, "u1", "s2" and "10 30" give "u1s21030".
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
        Try
            Dim dsevent As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsevent, DS, StrErrmsg)
            StrScrId = dsevent.Tables(0).Rows(0)("evScrId") : strUsrID = dsevent.Tables(0).Rows(0)("evUsrId") : strLang = dsevent.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = dsevent.Tables(0).Rows(0)("evOprtnTag") : strMnuID = dsevent.Tables(0).Rows(0)("evMnuId") : strbusnsdt = dsevent.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsevent.Tables(0).Rows(0)("evDateTime") : strUnqID = strUsrID + StrScrId + strDtTime : strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsevent.Tables(0).Rows(0)("evBrId") : strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passed to every parse and copied into the business object before key validation.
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
End Class
End Namespace

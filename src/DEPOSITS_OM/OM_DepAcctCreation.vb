' Handles deposit account master records for one screen. Each public method parses the request XML
' into the shared entity collection ColnEntVar and the DataSet dsOM, reads the user, menu,
' operation and timestamp values, then branches on the operation tag. FnFetchFrmDB opens a
' connection and hands view-style tags to FnView. FnSetToDB hands confirm, draft and print tags on
' with the raw XML. FnDeleteFrmDB runs the delete inside a read-committed transaction. All three
' overwrite the same class-level fields, so an instance holds only the latest request's state, and
' results are string arrays carrying a status in element 0 and response XML in element 1.
Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation
#Region " "
    ''' <summary>
    ''' Backing field for ScrXmlCaption only; ScrXmlSchema reads and writes the separate XMLSchema
    ''' field declared below.
    ''' </summary>
    Private _XMLSchema As String

    ''' <summary>
    ''' Replaced on every call by FuncGetXMLString; edits made to it reach the caller only when
    ''' FuncSetXMLString serializes it again.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables looked up by key ("evScrId", "evUsrId", "evOprtnTag" and so on) through
    ''' FnRtnEntColValue.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String, strTxnFlg As String = "N"
    Dim strKeyID As String 'used for table details
    Dim strScrMVal As String 'used for table control
    Dim strConn As String
    ''' <summary>
    ''' StrErrMsg collects messages through FuncAppendMessage and is embedded in the response XML;
    ''' XMLSchema is passed to every parse and exposed by ScrXmlSchema.
    ''' </summary>
    Dim StrErrMsg, XMLSchema As String
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strLogDt As String
    ''' <summary>
    ''' Key that names the connection and transaction in objTxn, built as user &amp; menu &amp;
    ''' datetime; user "U1", menu "M5" and datetime "0930" give "U1M50930".
    ''' </summary>
    Dim strUnqID As String
    Dim dsAddress As DataSet
    Dim dt As New DataTable
    Dim dsparam As New System.Data.DataSet
    Dim strparam As String
    Dim strprid As String
    Dim strAccparam(2) As String
    Dim strAcctid As String
    Dim dtintR As New DataTable
    Dim DsIntR As New DataSet
    Dim StrIntRt As String
    Dim StrIntRtd(2) As String
    Dim strDatetime As String
    Dim strXmladd As String
    Dim dsCusAdds As New DataSet
    Dim strdelGrdDtls As String
    Dim dsdelGrdDtls As New DataSet
    Dim dsIntRate As New DataSet
    Dim strerrmsg1 As String
    Dim strScreenID As String
    Dim StrMsg As String
    Dim StrMsgParam As String
    Dim Strappend As String
    Dim DsVald As New DataSet
    Dim strIntRate(2) As String
    Dim HDNROI As String
    Dim IntVald As Integer
    Dim stroprbrid As String
    Dim RateofInterest As String

    Dim dsgroup As DataSet
    Dim strgroup(2) As String
    Dim strgroupID As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Public Property ScrXmlCaption() As String
        Get
            Return _XMLSchema
        End Get
        Set(ByVal value As String)
            _XMLSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike ScrXmlCaption, this property shares its field with the parser call, so a parse can
    ''' change what it returns.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal XMLvalue As String)
            XMLSchema = XMLvalue
        End Set
    End Property
    Dim dsflds As New DataSet
    Dim BrId As String
    Dim PrdId As String
    Dim AcctId As String
    Dim CBOINTTYPE As String
    Dim strret1 As String
  
    ''' <summary>
    ''' Helper objects are created once per instance and reused across calls.
    ''' </summary>
    Dim objAdds As New THEMEPROCBS.DAL_Address

    Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS

    Dim objBL As New THEMEPROCBS.BL_FDAcctCreation
    Dim objDAL As New THEMEPROCBS.DEPOSITS_DAL.DAL_DepAcctCreation
    Dim objIRC As New THEMEPROCBS.clsIRC_IntRoutine

    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage

    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config

    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip

    Dim objbr As New THEMEPROCBS.BRValidation.ClsBRValidation

    Dim objDrafts As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft


    Dim objparam As New THEMEPROCBS.clsintparam
    Dim objViewReport As New THEMEPROCBS.OM_Reports.Report
    Dim objReports As New THEMEPROCBS.DAL_Reports.DAL_ViewReport
#End Region
    ''' <summary>
    ''' Returns FnView's array for tags N, V, U, M, H and G; for any other tag the three-element
    ''' array comes back with every element Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strVal(2) As String
            ' Must run first, because every lookup below reads ColnEntVar and dsOM as filled here.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            Dim strSender As String
            ' DEP_tDepAcctMst must exist and hold at least one row; otherwise an exception is
            ' raised before any connection is opened.
            strSender = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")

            ' The same key is used to open the connection here and to close it in Finally.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Dim objDS, DsAcc, dsint, dsBrsy, dsSeqno As New DataSet
            Dim strVald(2), strint(2), strprdval(2) As String

            Select Case strOPRTN
                Case "N"
                    strVal = FnView(strUnqID, XMLStr)
                Case "V", "U", "M", "H", "G"
                    strVal = FnView(strUnqID, XMLStr)
                    ' For M the status from FnView is kept, but the response XML is rebuilt after
                    ' two TBLCONTROLDEF flags are set; that table needs at least one row.
                    If strOPRTN = "M" Then
                        dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D|Y" 'ChangeBrnchHelp
                        dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DisableAll") = "N"
                        strVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
            End Select
            Return strVal
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure, so the connection never outlives the call.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Opens no connection itself; the called functions receive the original XMLStr. A tag outside
    ''' the listed cases returns an array of Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim str(2) As String
            ' Fills the shared fields before dispatch, so the called functions see this request's
            ' values.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            Select Case strOPRTN

                Case "NC", "MC", "A", "GC", "R"
                    str = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    str = FnSetDraft(XMLStr)

                Case "P"
                    str = Fnprint(XMLStr, AllowOverride)

            End Select
            Return str
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Deletes one account inside a transaction. The transaction is committed only when the final
    ''' status is "-1"; a status of "0" or an early validation return ends in rollback.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Dim blnTransbegin As Boolean
        Dim strVald(2), strRetVal(2) As String
        Dim strAssgnMsg As String
        ' Status elements start at "-1" and are overwritten by the data-layer results below.
        strVald(0) = "-1" : strRetVal(0) = "-1"
        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' Builds "BrID|PrdID|AcctID", for example "001|SB|12345", which is stamped into
            ' TBLCONTROL and passed to the delete.
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")

            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strDatetime
            Dim STRBRID, STRPRID, STRACCTID
            Dim strXMLCommon As String
            STRBRID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
            STRPRID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            STRACCTID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            ' Snapshot of the request, round-tripped below so that TBLOMTASK is dropped and
            ' TBLCONTROL carries this menu and key; Remove throws if TBLOMTASK is absent.
            strXMLCommon = objTTDepr.FnDSToXML(dsOM)
            objTxn.FuncCreateConnection(strUnqID, strConn)
            'Trans Begin Section Begins
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Lets Finally roll back if an exception or early return leaves the transaction open.
            blnTransbegin = True
            'Trans Begin Section Ends
            Dim dsData As New DataSet
            Dim Strmessage As String = "-1"
            Dim ds As DataSet
            ds = New DataSet
            ds = objTTDepr.FnXMLToDS(strXMLCommon, "")
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = strMnuID
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMVal
            strXMLCommon = objTTDepr.FnDSToXML(ds)
            ' A "-1" result selects the path that checks for child records before deleting; any
            ' other result deletes straight away.
            Strmessage = objDAL.FnDepAcctMstAppChk(strUnqID, STRBRID, STRPRID, STRACCTID)
            If Strmessage = "-1" Then

                ' Any status other than "-1" means strVald(1) is XML listing blocking records by
                ' ERRORNO and VALUE.
                strVald = objDAL.FnDEPChkChildexist(strUnqID, STRBRID, STRPRID, STRACCTID)

                If strVald(0) <> "-1" Then
                    dsData = objTTDepr.FnXMLToDS(strVald(1), "")
                    ' Each row becomes a localized VALIDATION message with its VALUE filled in,
                    ' and the status is forced to "0"; with zero rows the status stays as
                    ' returned.
                    For IntVald = 0 To dsData.Tables(0).Rows.Count - 1
                        strerrmsg1 = objTTDepr.FNReadResource(dsData.Tables(0).Rows(IntVald)("ERRORNO"), strLang, "MSG")
                        strAssgnMsg = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam((dsData.Tables(0).Rows(IntVald)("VALUE")), strerrmsg1)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsData.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strAssgnMsg, "")
                        strVald(0) = "0"
                    Next
                    strVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    ' Returns without commit or rollback, so Finally sees blnTransbegin still True
                    ' and rolls the transaction back.
                    Return strVald
                Else
                    strVald = objDAL.FnDelDepAcctMst(strUnqID, strMnuID, strXMLCommon, _
                                                         strOPRTN, _
                                                         STRBRID, _
                                                         STRPRID, _
                                                         STRACCTID, _
                                                         strScrMVal, strLang)
                    ' With "-1" the P002 message is appended and the later check commits the
                    ' transaction.
                    If strVald(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                        strVald(0) = "-1"
                        strVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' A non-"-1" status carries the message text in element 1, which replaces
                        ' everything in StrErrMsg, and the transaction is rolled back.
                        StrErrMsg = strVald(1)
                        strVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                  
                End If
            Else
                strVald = objDAL.FnDelDepAcctMst(strUnqID, strMnuID, strXMLCommon, _
                                                         strOPRTN, _
                                                         STRBRID, _
                                                         STRPRID, _
                                                         STRACCTID, _
                                                         strScrMVal, strLang)
                If strVald(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                    strVald(0) = "-1"
                    strVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Here a successful delete is still reported as V573 with status "0", so the
                    ' transaction is rolled back.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V573", "validation", objTTDepr.FNReadResource("V573", strLang, "MSG"), "")
                    strVald(0) = "0"
                    strVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                End If
                ' Serializes again with the same StrErrMsg, giving the same XML as either branch
                ' above.
                strVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            ' Commit only on "-1"; for example, a P002 result commits and returns "-1", while V573
            ' rolls back and returns "0".
            If strVald(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                blnTransbegin = False
                strRetVal(0) = "-1"
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                blnTransbegin = False
                strRetVal(0) = "0"
            End If
            strRetVal(1) = strVald(1)
            Return strRetVal

        Catch ex As Exception
            Throw
        Finally
            ' Reached after commit or rollback with the flag cleared, so a rollback here happens
            ' only for the early return or an exception.
            If blnTransbegin Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
End Class
End Namespace

' Saves and approves deposit installment ledger transactions, using class-level state such as
' strUniqueID, dsDep, strBsnsXML, StrErrMsg, intInsGrp and strTxnFlg, which must be set before
' either function is called. Both functions open a connection keyed by strUniqueID and load the
' request XML into dsDep. They rewrite the ledger rows carried in strBsnsXML, pass them to ObjILP,
' and then commit or roll back according to a status string where "-1" means success and "0" means
' failure. strTxnFlg tells the Catch block whether a transaction is open, and the Finally block
' closes the connection on every exit, including early returns. Each function returns a string
' array holding the status in element 0 and dsDep, serialized with the accumulated messages, in
' element 1.
Imports System.xml
Imports System.data
Imports System.data.sqlclient
Imports System.Math

Imports DAL_DEPOSITS
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW.TTDataaccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports BrokenRules
Imports THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized


Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

    ''' <summary>
    ''' Validates and saves an edited ledger entry. A "0" status while strDDCexists is still "N"
    ''' gets the generic E001 message, while validation failures set strDDCexists to "Y" so that
    ''' only their own messages are returned.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

        Const StrFnName As String = "FnUpdateTransDet"

        Try
            Dim StrException As String
            ' strRetVal is later replaced by arrays returned from objApprval and objDal, so its
            ' final element 0 is whatever the last of those calls produced.
            Dim strRetVal() As String = New String(2) {}
            Dim StrVal() As String = New String(2) {}
            Dim StrAcctMsg() As String = New String(4) {}
            Dim StrMsgArr() As String = New String(2) {}
            Dim strRefTxninfo() As String = New String(2) {}
            Dim strDDCexists As String = "N"
            DsVald = New DataSet
            Dim StrMsg As String
            Dim DDCID As String
            Dim strValue As String
            Dim DsAcct As DataSet
            Dim dsIDHDet As New DataSet
            Dim strAccount As String
            Dim StrCaption As String
            Dim strparamval As String
            Dim strparam As String
            Dim FirstInstAuto As String

            Dim intCounter As Integer
            Dim strCounterTmp As String
            Dim DDCChkArr(2) As String

            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            ' Fills dsDep from strXML; every later read of DEP_tInstLdgrHdr and TBLCONTROL depends
            ' on this step.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            ' Only for operation MC: a non-empty DDCID is checked against the branch unless
            ' strPrdID is one of the listed cash product codes. A rejection here returns before
            ' any transaction starts, so only the Finally close runs.
            If strOperation = "MC" And dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                DDCID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DDCID")
                strBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                If (DDCID <> "") Then
                    '----- to not validate DDCNO in case of Cash (Ex-Counter Debit)
                    If strPrdID <> "102" And strPrdID <> "203" And strPrdID <> "204" And _
                       strPrdID <> "205" And strPrdID <> "206" And strPrdID <> "207" And _
                       strPrdID <> "208" And strPrdID <> "209" And strPrdID <> "210" And _
                       strPrdID <> "211" And strPrdID <> "212" And strPrdID <> "213" Then

                        DDCChkArr = objDal.FunDDCNoChk(strUniqueID, strBrID, DDCID)
                        ' A "0" from FunDDCNoChk rejects the number, and message V002 is built
                        ' with the screen caption of DDCID as its parameter.
                        If DDCChkArr(0) = "0" Then
                            StrCaption = "DEP_tInstLdgrHdr"
                            strparam = "DDCID"
                            strValue = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrCaption, strparam)
                            StrMsg = objTdll.FNReadResource("V002", strLang, "MSG")
                            strparamval = clsXMLMessage.FnAssgnMsgParam(strValue, StrMsg)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strparamval, "")
                            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strRetVal(0) = "0"
                            Return strRetVal
                        End If
                    End If
                End If
            End If

            ' When strBsnsXML is empty nothing is saved and strRetVal(0) stays Nothing. Nothing
            ' matches neither "-1" nor "0", so the final Else rolls back without adding a message.
            If strBsnsXML <> "" Then
                ' Only strAppTag ("Y" when the check returns "0") is kept from this call; it later
                ' decides whether the header row is inserted.
                strRetVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
                If strRetVal(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                ' MC skips business validation by setting the pass value "-1" directly.
                If strOperation <> "MC" Then
                    StrVal = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                Else
                    StrVal(0) = "-1"
                End If


                If StrVal(0) = "-1" Then
                    ' Removes single and double entity escaping so FnBrValidation receives raw
                    ' markup, then wraps it in a MAINTAG root. For example, "&amp;lt;Row&amp;gt;"
                    ' is untouched by the first two replacements and becomes "<Row>" through the
                    ' last two.
                    StrException = strXML.Replace("&lt;", "<")
                    StrException = StrException.Replace("&gt;", ">")
                    StrException = StrException.Replace("&amp;gt;", ">")
                    StrException = StrException.Replace("&amp;lt;", "<")
                    StrException = "<MAINTAG>" + StrException + "</MAINTAG>"
                    StrVal = objBRVld.FnBrValidation(strMnuId, StrException, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, "", "")
                    ' A "0" means broken rules failed, and FnBrValidation's own array is returned
                    ' with dsDep's XML in element 1.
                    If StrVal(0) = "0" Then
                        StrErrMsg = StrVal(1)
                        If (dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0) Then
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                        End If
                        StrVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUniqueID)
                        objTxn.FuncCloseConnection(strUniqueID)
                        Return StrVal
                    End If
                    DsAcct = New DataSet
                    DsAcct = objTdll.FnXMLToDS(strBsnsXML, "")
                    ' Each Auto row takes its AutoCr value from the row that follows it and is
                    ' marked with GrdRecStatus "I".
                    For intCounter = 0 To DsAcct.Tables(0).Rows.Count - 1
                        If DsAcct.Tables(0).Rows(intCounter)("Purpose") = "Auto" Then
                            DsAcct.Tables(0).Rows(intCounter)("AutoCr") = DsAcct.Tables(0).Rows(intCounter + 1)("AutoCr")
                            DsAcct.Tables(0).Rows(intCounter)("GrdRecStatus") = "I"
                            DsAcct.Tables(0).Rows(intCounter)("GrdRecStatus") = "I"
                        End If
                    Next

                    ' The transaction starts only here; strTxnFlg "Y" lets the Catch block roll it
                    ' back.
                    objTxn.FuncBeginTransaction(strUniqueID, IsolationLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    FirstInstAuto = DsAcct.Tables(0).Rows(0)("Purpose")

                    ' When the first row is Auto, its account is resolved from IDH and the group's
                    ' existing entries are deleted, which is why the insert call, not the update
                    ' call, is chosen below for Auto.
                    If FirstInstAuto = "Auto" Then
                        strRefTxninfo = objBnkSys.FnSAM_sGetAcctFrmIDH(strUniqueID, strOprBrID, intInsGrp, strBusnDt, DsAcct.Tables(0).Rows(0)("InsGrpSlNo"))
                        '--GetAcctFrmIDH
                        If strRefTxninfo(0) = "-1" Then
                            dsIDHDet = objTdll.FnXMLToDS(strRefTxninfo(1), "")
                            DsAcct.Tables(0).Rows(0)("TxnProduct") = dsIDHDet.Tables(0).Rows(0)("TxnPrdID")
                            DsAcct.Tables(0).Rows(0)("TxnACNo") = dsIDHDet.Tables(0).Rows(0)("TxnAcctNo")
                        End If
                        ' StrVal now holds the delete result, and the unauthorized-record handling
                        ' below reads it.
                        StrVal = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "DEP", "N")
                    End If
                    ' The rewritten rows go back into TBLCONTROL.BOXML and strXML is serialized
                    ' again, so ObjILP receives the modified rows rather than the original
                    ' request.
                    strBsnsXML = objTdll.FnDSToXML(DsAcct)
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    If strIDHFetch = "Y" Or (FirstInstAuto = "Auto") Then
                        StrAcctMsg = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)
                    Else
                        StrAcctMsg = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)
                    End If

                    ' "-1" from ObjILP means the entry was saved; element 1 carries the group id
                    ' and element 4 the messages.
                    If StrAcctMsg(0) = "-1" Then
                        StrErrMsg = StrAcctMsg(4)
                        intInsGrp = StrAcctMsg(1)
                        strRetVal(0) = "-1"
                        ' StrVal here is the FnBrValidation result or, for an Auto first row, the
                        ' delete result. When it is not "0", FnUpdateUnauthTxn runs, and a "0"
                        ' from that call turns the overall status into failure. If it is still not
                        ' "0", the header is inserted when strAppTag is "Y" and its result becomes
                        ' the status. The unauthorized record is then inserted only if strIDHFetch
                        ' is "Y" and that status is still "-1".
                        If StrVal(0) <> "0" Then
                            StrVal = objDal.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                            If StrVal(0) = "0" Then
                                strRetVal(0) = "0"
                            End If
                        End If
                        If StrVal(0) <> "0" Then
                            'UnAuth Depost Header and Posting 
                            If strAppTag = "Y" Then
                                strRetVal = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                            '' UnAuth Deposit Posing 
                            If strIDHFetch = "Y" And strRetVal(0) = "-1" Then
                                strRetVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                            End If
                        End If
                    ElseIf StrAcctMsg(0) = "0" And StrAcctMsg(1) = "0" Then
                        strRetVal(0) = "0"
                    ElseIf StrAcctMsg(0) = "0" Then
                        StrErrMsg = StrAcctMsg(1)
                        strDDCexists = "Y"
                        strRetVal(0) = StrAcctMsg(0)
                    End If
                Else
                    ' Each business-validation row is turned into a captioned message from ERRORNO
                    ' and CTRL, has VALUE appended, and is added as a VALIDATION message.
                    DsVald = objTdll.FnXMLToDS(StrVal(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        StrMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "Dep_tInstLdgrHdr", ScrXmlCaption)
                        StrMsg = StrMsg + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", StrMsg, "")
                    Next
                    StrMsgArr(0) = "0"
                    strRetVal(0) = "0"
                    StrMsgArr(1) = StrErrMsg
                    strDDCexists = "Y"
                End If
            End If
            ' "-1" commits and appends P001. A plain failure rolls back and appends E001. Failures
            ' that already carry messages only roll back.
            If strRetVal(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
            ElseIf strRetVal(0) = "0" And strDDCexists = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                ' Before XML is returned on a failure path, an InsGrpID of 0 is reset to 1.
                If (dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0) Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If (dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0) Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If

            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strRetVal
        Catch
            ' Rolls back only if a transaction was begun, then rethrows the original exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            ' Closes the connection on every exit, including the early returns above.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Approves a pending ledger transaction and returns the status array typed as Object, since no
    ''' return type is declared. The transaction opens before any check, so every path ends in a
    ''' commit or a rollback.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Const StrFnName As String = "FnApproveTransDet"
        Dim DsDepInfo As New DataSet
        Dim DsDepInstLdgr As New DataSet
        Try

            Dim Flg As Boolean = True
            Dim strRtnVal() As String = New String(2) {}
            Dim StrVal() As String = New String(4) {}
            Dim intCount As Integer
            DsVald = New DataSet
            strMsgID = ""
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            objTxn.FuncBeginTransaction(strUniqueID, IsolationLevel.ReadCommitted)
            strTxnFlg = "Y"

            ' Parent details must return "-1". Otherwise their message becomes StrErrMsg and
            ' status "0" forces a rollback.
            strRtnVal = FnGetParentDetls()
            If strRtnVal(0) = "-1" Then
                strRtnVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
                If strRtnVal(0) = "-1" Then
                    ' FnApproveTXN returning "1" lets the ledger approval proceed; the other codes
                    ' are mapped to messages below.
                    strRtnVal = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl)
                    If strRtnVal(0) = "1" Then
                        DsDepInstLdgr = New DataSet
                        DsDepInstLdgr = objTdll.FnXMLToDS(strBsnsXML, "")
                        ' Fills AutoCr from the next row as in FnUpdateTransDet, but leaves
                        ' GrdRecStatus unchanged.
                        For intCount = 0 To DsDepInstLdgr.Tables(0).Rows.Count - 1
                            If DsDepInstLdgr.Tables(0).Rows(intCount)("Purpose") = "Auto" Then
                                DsDepInstLdgr.Tables(0).Rows(intCount)("AutoCr") = DsDepInstLdgr.Tables(0).Rows(intCount + 1)("AutoCr")
                            End If
                        Next
                        strBsnsXML = objTdll.FnDSToXML(DsDepInstLdgr)
                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        ' strRtnVal(0) is still "1" at this point, so this condition always holds.
                        If strRtnVal(0) <> "0" Then
                            ObjILP.ScrXmlCaption = ScrCaptnSchema
                            StrVal = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)
                            ' On "-1", the header is inserted for the returned group id, and when
                            ' that succeeds the unauthorized record is deleted.
                            If StrVal(0) = "-1" Then
                                intInsGrp = StrVal(1)
                                strRtnVal = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                If strRtnVal(0) = "-1" Then
                                    strRtnVal = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl)
                                End If
                            End If
                        End If

                        If StrVal(0) = "0" And StrVal(1) = "0" Then
                            strRtnVal(0) = "0"
                            strMsgID = ""
                        ElseIf StrVal(0) = "0" Then
                            StrErrMsg = StrVal(1)
                            strRtnVal(0) = StrVal(0)
                        End If

                        ' On success, a non-"0" StrVal(2) becomes strMsgs. The ABB menus get a
                        ' literal prefix, for example "125" on DM401_ABB gives "ABB. No :125", and
                        ' other menus use the P042 resource with that value. P003 is reported, and
                        ' DS130 with a parent menu also removes the parent's unauthorized record.
                        If strRtnVal(0) <> "0" Then
                            strMsgs = ""
                            If StrVal(2) <> "0" Then
                                If strMnuId = "DM401_ABB" Or strMnuId = "DM410_ABB" Then
                                    strMsgs = "ABB. No :" + StrVal(2).ToString
                                Else
                                    strMsgs = clsXMLMessage.FnAssgnMsgParam((StrVal(2).ToString), objTdll.FNReadResource("P042", strLang, "MSG"))
                                End If
                            End If
                            strMsgID = "P003"
                            strRtnVal(0) = "-1"
                            If strScrID = "DS130" And _ParentMnuId <> "" Then
                                Call FnDelParentFrmUnAuth()
                            End If
                        End If
                    Else

                        ' Only "2" is set to "-1" here, but "3", "4" and "5" are not "0" either,
                        ' so they are committed too. For example, "4" reports V040, commits, and
                        ' returns "-1".
                        If strRtnVal(0) = "2" Then
                            strMsgID = "P014"
                            strRtnVal(0) = "-1"
                        ElseIf strRtnVal(0) = "3" Then
                            strMsgID = "P007"
                        ElseIf strRtnVal(0) = "4" Then
                            strMsgID = "V040"
                        ElseIf strRtnVal(0) = "5" Then
                            strMsgID = "P008"
                        End If
                    End If
                End If
            Else
                StrErrMsg = strRtnVal(1)
                strRtnVal(0) = "0"
            End If

            ' Any status other than "0" is committed and reported as "-1". This includes the case
            ' where FnChkApprvTXN did not return "-1".
            If strRtnVal(0) <> "0" Then
                strRtnVal(0) = "-1"
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                strRtnVal(0) = "0"
                strTxnFlg = "N"
                If (dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0) Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            ' The main message is appended with type "Process", followed by the P042 detail only
            ' when strMsgs is non-empty.
            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            End If
            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strRtnVal
        Catch
            ' As in FnUpdateTransDet, rolls back only an open transaction and rethrows.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
End Class
End Namespace

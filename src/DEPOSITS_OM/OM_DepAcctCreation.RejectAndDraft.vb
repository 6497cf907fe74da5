' Rejects an unauthorised deposit account and saves it as a draft, each inside one database
' transaction, and also collects the messages from a check on child approvals. FnReject and
' FnSetDraft first load the incoming XML into dsOM. They then build the key "BrID|PrdID|AcctID"
' from the first row of DEP_tDepAcctMst. Both commit only when the data layer returns "-1" and
' roll back otherwise. Each returns a three-slot array in which slot 0 is the status and slot 1 is
' dsOM serialised back to XML with the appended messages.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports BL_DEPOSITS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation


    'Object Declaration


#Region "Deposit - Account Opening - Add Nominee Section"
    'region for Account Nominee
#Region "Deposit - Nominee - Public Method List"
    ''' <summary>
    ''' Takes the business date, branch, product and account from the first DEP_tDepAcctMst row of
    ''' dsOM and asks the data layer which child approvals are pending. Results come back to the
    ''' caller through the contents of strLclRet, whose elements are overwritten in place.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim ChildCount As Integer
            Dim DataCount As Integer
            Dim AcctID As String
            Dim BrId As String
            Dim Prdid As String
            Dim stbBusnsDt As String
            Dim dsChild As DataSet
            Dim strRetChildAppr(2) As String
            Dim strParamVal As String

            stbBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            BrId = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID"))
            Prdid = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID"))
            AcctID = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID"))
            strRetChildAppr = objDAL.FnDepChkBOChildApproval(strUnqID, BrId, Prdid, AcctID, stbBusnsDt)
            ' A failed incoming status makes its message the base that later errors are appended
            ' to.
            If strLclRet(0) = "0" Then
                StrErrMsg = strLclRet(1)
            End If
            dsChild = New DataSet
            ' An empty child table gives ChildCount = -1, so the loop does not run and strLclRet
            ' keeps its incoming values.
            If strRetChildAppr(0) = "0" Then
                dsChild = objTTDepr.FnXMLToDS(strRetChildAppr(1))
                ChildCount = dsChild.Tables(0).Rows.Count - 1
                For DataCount = 0 To ChildCount
                    ' Each child row forces the caller's status to "0" and rewrites slot 1 with
                    ' the message list built so far.
                    strLclRet(0) = strRetChildAppr(0)
                    strerrmsg1 = objTTDepr.FNReadResource(CStr(dsChild.Tables(0).Rows(DataCount)("ERRORNO")), strLang, "MSG")
                    ' The row's VALUE fills the parameters of the localised text for ERRORNO.
                    strParamVal = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(CStr(dsChild.Tables(0).Rows(DataCount)("VALUE")), strerrmsg1)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, CStr(dsChild.Tables(0).Rows(DataCount)("ERRORNO")), "ERROR", strParamVal)
                    strLclRet(1) = StrErrMsg
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' AllowOverride reaches the update as the text "True" or "False".
    ''' </summary>
    Public Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsLtLoanAcctDocs As New DataSet
            Dim dsLtLoanDocts As New DataSet
            Dim strDocXML As String
            Dim strReqXSDPath As String
            Dim dsStatAuth As DataSet
            Dim strRetReject As String()
            strRetReject = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' For example, BrID "B1", PrdID "P2" and AcctID "A3" give the screen key "B1|P2|A3".
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            ' User, menu and datetime together name the connection and transaction that every
            ' later objTxn call refers to.
            strUnqID = strUsrID + strMnuID + strDatetime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AllowDirtyRead)
            ' Marks that a transaction is open so the Catch block knows to roll it back.
            strTxnFlg = "Y"
            strRetReject = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, stroprbrid)
            ' The account master is updated only when the reject step returns a status other than
            ' "0". A "0" skips the update, fails the "-1" test below and ends in a rollback with
            ' Err006.
            If strRetReject(0) <> "0" Then
                dsLtLoanAcctDocs = New DataSet
                dsLtLoanDocts = New DataSet
                ' The update works on a copy, so dsOM, which is serialised into the result, keeps
                ' its NomAddr column.
                dsLtLoanAcctDocs = dsOM.Copy()
                ' Only a non-empty nominee grid is rewritten. The NomAddr column is dropped before
                ' the grid is stored back in attribute format.
                If dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") <> "" Then
                    strDocXML = dsLtLoanAcctDocs.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml")
                    dsStatAuth = objTTDepr.FnXMLToDS(strDocXML)
                    dsLtLoanDocts = dsStatAuth.Copy
                    If dsLtLoanDocts.Tables(0).Columns.Contains("NomAddr") Then
                        dsLtLoanDocts.Tables(0).Columns.Remove("NomAddr")
                    End If
                    dsLtLoanAcctDocs.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsLtLoanDocts)
                End If
                strRetReject = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsLtLoanAcctDocs, StrErrMsg), CStr(AllowOverride))
                StrErrMsg = strRetReject(1)
            End If
            ' "-1" means success here. Any other status rolls back both the reject and the update.
            If strRetReject(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                Call objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"))
                Call objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Call objTxn.FuncCloseConnection(strUnqID)
            ' The result is built from the unmodified dsOM, not from the copy that was sent to the
            ' update.
            strRetReject(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetReject
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
                Call objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            ' The Finally block closes the connection on every exit, including after the explicit
            ' closes above.
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves the whole of dsOM as XML, with the applicant's last name as the heading.
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strRefId As String
            Dim strLetHead As String
            Dim strXml As String
            Dim strtxs As String
            Dim strerrmsg1 As String
            Dim objDrafts As THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
            Dim strRetVal() As String
            strRetVal = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXml = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            strLetHead = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("ApplntLName")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID + strMnuID + strDatetime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.AllowDirtyRead)
            strTxnFlg = "Y"
            ' An empty HDU_PK_ID means no draft exists yet, so a new one is inserted under the
            ' screen key and operator branch. Otherwise the draft with that key is updated in
            ' place.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            objDrafts = Me.objDrafts
            If strKeyID = "" Then
                strRetVal = objDrafts.FnInsertDraft(strUnqID, strMnuID, _
                                            strScrMVal, stroprbrid, _
                                            strLetHead, strXml, _
                                            strUsrID, strDatetime)
            Else
                strRetVal = objDrafts.FnUpdateDraft(strUnqID, strKeyID, _
                                        strLetHead, strXml, _
                                        strUsrID, strDatetime)
            End If
            ' Clears only the local variable; the Me.objDrafts field keeps its object.
            objDrafts = Nothing
            ' "-1" commits and adds P005. Any other status rolls back and adds P026. Either way
            ' the returned XML carries dsOM with the message.
            If strRetVal(0) = "-1" Then
                Call objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                Call objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Call objTxn.FuncCloseConnection(strUnqID)
            Return strRetVal
        Catch ex As Exception
            ' Rolls back only once the transaction has begun.
            If strTxnFlg = "Y" Then
                Call objTxn.FuncRollbackTransaction(strUnqID)
                Call objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            Call objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region
#End Region

End Class
End Namespace

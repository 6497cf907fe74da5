' Loads, saves and fetches instalment-ledger deposit records that arrive as an XML message, and
' sends each request to insert, update, approve, reject, draft or fetch logic by its operation
' code. FnAsgnXMLToStrVar must run first: it parses the message and fills the class fields
' (operation, branch, user, business date, unique ID, header keys) that the database and fetch
' methods read. Database work is keyed by strUniqueID. strTxnFlg marks whether a transaction is
' open, so the Catch blocks roll back only then. Results travel as three-element string arrays:
' slot 0 holds "-1" for success or "0" for failure, and slot 1 carries the reply XML with its
' appended messages.
Imports System.DateTime

Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.DEPOSITS_DAL

Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports Microsoft.VisualBasic
Imports System.Xml

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr


   ''' <summary>
   ''' Parses the incoming message into DS and Coln and stamps TBLCONTROL.TxnSrc as "M". It writes
   ''' the re-serialized XML back through the ByRef strXML, so the caller continues with the stamped
   ''' message. It then copies the event values and the first header row into class fields that the
   ''' later methods depend on, so this call has to come first. Any failure, including a missing
   ''' table or an empty first row, is rethrown unchanged.
   ''' </summary>
   Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As System.Data.DataSet)
      Try
         DS = New System.Data.DataSet
         dsHdrDet = New System.Data.DataSet
         objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
         DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
         strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
         With objBnkSysGen
            strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
            strUserID = .FnRtnEntColValue(Coln, "evUsrId")
            strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
            strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
            strScrID = .FnRtnEntColValue(Coln, "evScrId")
            strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
            strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
            strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
            strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
         End With

         strTName = DS.Tables("DEP_tInstLdgrHdr").TableName
         ' strUniqueID keys the connection and transaction in objTxn for all later calls. For
         ' example, menu "DM410", user "U1" and log stamp "T1" give "DM410U1T1".
         strUniqueID = strMnuId & strUserID & strLogDt

         strBsnsXML = (DS.Tables("TBLCONTROL").Rows(0).Item("BOXML"))

         strScrKeyVal = "OprID" & "|" & "BrID" & "|" & "PrdID" & "|" & "AcctID" & "|" & "BusnDt"
         ' Values are joined in the order of strScrKeyVal. For example, OprID "1", BrID "001",
         ' PrdID "SB", AcctID "42" and business date "B" give "1|001|SB|42|B". FnSetDraft stores a
         ' new draft under this key.
         strScrMnVal = DS.Tables(strTName).Rows(0).Item("OprID") + "|" + _
                       DS.Tables(strTName).Rows(0).Item("BrID") + "|" + _
                       DS.Tables(strTName).Rows(0).Item("PrdID") + "|" + _
                       DS.Tables(strTName).Rows(0).Item("AcctID") + "|" + _
                       strBusnDt

         intInsGrp = DS.Tables(strTName).Rows(0).Item("InsGrpID")
         stroprID = DS.Tables(strTName).Rows(0).Item("OprID")


         strIDHFetch = (DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH"))
         ' strPKID is the key FnFetchForHDU uses to look up a draft or an unauthorised record.
         ' FnSetDraft treats an empty HDU_PK_ID as a draft that does not exist yet.
         strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

         ' strMnVal leaves out OprID and the business date and keeps only branch, product and
         ' account, e.g. "001|SB|42".
         strMnVal = DS.Tables(strTName).Rows(0).Item("BrID") + "|" + _
                    DS.Tables(strTName).Rows(0).Item("PrdID") + "|" + _
                    DS.Tables(strTName).Rows(0).Item("AcctID")

      Catch
         Throw
      End Try
   End Function
   ''' <summary>
   ''' Sends the confirmed message to the handler for strOperation: NC and GC insert, MC updates, A
   ''' approves and R rejects. Any other code returns the three-slot array with every slot Nothing.
   ''' </summary>
   Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
      Dim strAcctId As String
      Dim strBankName As String
      Dim strBranchName As String
      Dim dsCash As System.Data.DataSet
      Dim strIFSC As String
      Try
         Dim objSMan As StrManip
         Dim AcctListStr() As String
         Dim XMLStrl() As String
         Dim strMnuidLcl As String
         Dim ListStr() As String
         ReDim ListStr(2)
         ReDim XMLStrl(2)
         ReDim AcctListStr(2)
         objSMan = New StrManip
         dsCash = New DataSet
         XMLStrl(0) = "-1"
         strMnuidLcl = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
         ' Because XMLStrl(0) is set to "-1" just above, this test is true and the operation
         ' dispatch runs.
         If XMLStrl(0) <> "0" Then
            If strOperation = "NC" Or strOperation = "GC" Then
               ListStr = FnInsertTransDet(XMLStr, AllowOverride)
               ''Code added for IFSC
               If strMnuidLcl = "DM410" Then
                  If ListStr(0) = "-1" Then
                     strConn = objBConfg.GetCnStr
                     objTxn.FuncCreateConnection(strUniqueID, strConn)
                     objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsCash, StrErrMsg, XMLSchema)
                     strBranchName = dsCash.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BranchName")
                     strBankName = dsCash.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BankName")
                     strIFSC = dsCash.Tables("DEP_tInstLdgrHdr").Rows(0).Item("IFSC")
                     strAcctId = dsCash.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID")
                     AcctListStr = objDal.FunUpdIfsc(strUniqueID, strIFSC, strAcctId, strBankName, strBranchName)
                     ' A result other than "-1" from the IFSC update turns the insert's success
                     ' into "0". ListStr(1) keeps the reply XML from the insert.
                     If AcctListStr(0) <> "-1" Then ListStr(0) = "0"

                  End If
                  ''End of added code for IFSC
               End If
            ElseIf strOperation = "MC" Then
               ListStr = FnUpdateTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "A" Then
               ListStr = FnApproveTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "R" Then
               ListStr = FnReject(XMLStr, AllowOverride)
            End If
         Else
            ListStr(0) = "0"
            ListStr(1) = XMLStr
         End If
         Return ListStr
      Catch
         Throw
      End Try

   End Function
   ''' <summary>
   ''' Saves the current message as a draft inside one read-committed transaction. When
   ''' TBLCONTROLDEF.HDU_PK_ID is empty it creates a new draft keyed by strScrMnVal; otherwise it
   ''' updates the draft with that key. The whole dataset goes in as XML from FnDSToXML.
   ''' </summary>
   Private Function FnSetDraft(ByVal strXml As String) As String()
      Dim strResult() As String

      Dim objBTAL As THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft


      Try
         ReDim strResult(2)

         objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)


         strConn = objBConfg.GetCnStr

         objTxn.FuncCreateConnection(strUniqueID, strConn)
         objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.udtReadCommitted)
         ' strTxnFlg is "Y" only while this transaction is open, so the Catch rolls back only a
         ' transaction that was begun and not yet ended.
         strTxnFlg = "Y"
         objBTAL = objDraft
         If dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
            strResult = objBTAL.FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
         Else
            strResult = objBTAL.FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
         End If
         objBTAL = Nothing
         ' A "0" result means the draft call failed, so the work is rolled back and message P026
         ' is added. Any other result commits and adds P005.
         If strResult(0) = "0" Then
            objTxn.FuncRollbackTransaction(strUniqueID)
            strTxnFlg = "N"
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
         Else
            objTxn.FuncCommitTransaction(strUniqueID)
            strTxnFlg = "N"

            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
         End If
         ' Whatever the outcome, slot 1 is replaced with the message rebuilt from dsDep plus the
         ' accumulated messages.
         strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

         Return strResult

      Catch
         If strTxnFlg = "Y" Then
            objTxn.FuncRollbackTransaction(strUniqueID)
         End If
         Throw
      Finally
         ' The connection is closed on every path, including after a rethrown error.
         objTxn.FuncCloseConnection(strUniqueID)

      End Try


   End Function

   ''' <summary>
   ''' Rejects a pending transaction in three steps inside one transaction: first the approval
   ''' record, then Func_DEP_sInstLdgr_RJT for the instalment group, then Func_DEP_sINSInstLdgr_H.
   ''' Each step runs only if the previous one returned "-1".
   ''' </summary>
   Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
      Dim strResult() As String
      Try
         ReDim strResult(2)
         strConn = objBConfg.GetCnStr
         objTxn.FuncCreateConnection(strUniqueID, strConn)
         objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.udtReadCommitted)
         strTxnFlg = "Y"
         strResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl)
         If strResult(0) = "-1" Then
            strResult = objDal.Func_DEP_sInstLdgr_RJT(strUniqueID, _
                    strOprBrID, _
                    intInsGrp, _
                    strBusnDt, _
                    AllowOverride)
            If strResult(0) = "-1" Then
                strResult = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, _
                                                           intInsGrp, _
                                                           strBusnDt, _
                                                           strUniqueID)
            End If
         End If
         ' Only when all three steps return "-1" is the work committed with message P004. A
         ' failure at any step rolls back everything and adds Err006, and strResult then holds the
         ' failing step's array.
         If strResult(0) = "-1" Then
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
            objTxn.FuncCommitTransaction(strUniqueID)
            strTxnFlg = "N"
         Else
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
            objTxn.FuncRollbackTransaction(strUniqueID)
            strTxnFlg = "N"
         End If
         ' Slot 1 is always overwritten with the reply XML built from dsDep, so any text the
         ' failing step put there is dropped.
         strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
         Return strResult
      Catch

         If strTxnFlg = "Y" Then
            objTxn.FuncRollbackTransaction(strUniqueID)
         End If

         Throw
      Finally
          objTxn.FuncCloseConnection(strUniqueID)

      End Try

   End Function
   ''' <summary>
   ''' Re-parses the message into dsDep and picks the fetch by operation. V, M and H load the
   ''' existing ledger transaction; G and U load a draft or an unauthorised record by strPKID. For
   ''' any other code, strResult stays the three-slot array of Nothing.
   ''' </summary>
   Private Function FnSelect(ByVal strXML As String) As String()
      Dim strResult() As String


      Try
         ReDim strResult(2)

         objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
         Select Case strOperation

            Case "V", "M", "H"
               strResult = FnFetchForEdit()

            Case "G", "U"
               strResult = FnFetchForHDU(strXML)

         End Select
         ' Draft fetches (G) skip the record-status lookup. That lookup works from the approval
         ' XML of FnRtnXMLForApprvl and fills strApprove and strReject.
         If strOperation <> "G" Then
            objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
         End If
         Return strResult

      Catch
         Throw
      End Try
   End Function
   ''' <summary>
   ''' Rebuilds the screen data for a record held outside the ledger: U takes an unauthorised record
   ''' awaiting approval and G takes a saved draft, both found by strPKID. The fields found are
   ''' written into the first header row of a freshly parsed dsDep. The rebuilt message returns in
   ''' slot 1, with "-1" in slot 0 only when the record was loaded.
   ''' </summary>
   Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Dim strResult(), strResultXNL() As String
        Dim strResultTxnXML As String = "0"
        Dim dsCash As DataSet
        Dim strBusnDtlcl As String
        Dim intHdrCntlcl As Integer
        
      Try
         ReDim strResultXNL(2)
         ReDim strResult(2)
         ' dsApproval and dsDep are replaced with new DataSets, so anything left in them from
         ' earlier calls is discarded before the message is parsed again.
         dsApproval = New DataSet
         dsDep = New DataSet
         strConn = objBConfg.GetCnStr
         objTxn.FuncCreateConnection(strUniqueID, strConn)
         objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

         Select Case strOperation
            Case "U"
                strResult = objDal.Func_DEP_sSelUNAuthorisedRec(strUniqueID, strPKID)

                If strResult(0) = "-1" Then
                    dsApproval = objTdll.FnXMLToDS(strResult(1), "")
                    With dsApproval
                        If .Tables(0).Rows.Count <> 0 Then
                            ' The unauthorised record supplies the instalment group and operation
                            ' ID. The pending approval transaction fetched next supplies the
                            ' values used for the key lookups.
                            dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("InsGrpID")
                            dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OprID")
                        End If
                    End With

                    With objApprval
                        strResult = .FnGETUnAuthTXN(strUniqueID, strPKID)
                    End With
                    If strResult(0) = "-1" Then
                        dsApproval = New DataSet
                        dsApproval = objTdll.FnXMLToDS(strResult(1), "")
                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then
                                strOprBrID = strOprBrID
                                stroprID = .Tables(0).Rows(0).Item("OprtnID")
                                intInsGrp = .Tables(0).Rows(0).Item("InsGrpID")
                                ' strBusnDt is normalised to dd-MM-yyyy before the header-count
                                ' query and stays in that form in the shared field.
                                strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                                strResult = objDal.Func_DEP_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                ' An empty count leaves intHdrCntlcl at 0; otherwise the string is
                                ' converted implicitly.
                                If strResult(1) <> "" Then
                                    intHdrCntlcl = strResult(1)
                                End If

                                dsCash = New DataSet
                                ' The key lookup uses the business date stored on the pending
                                ' transaction, not the session's strBusnDt.
                                strBusnDtlcl = dsApproval.Tables(0).Rows(0).Item("BusnDt")

                                strResult = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDtlcl)
                                If strResult(0) = "-1" Then
                                    dsCash = objTdll.FnXMLToDS(strResult(1), "")
                                    dsDep.Tables(strTName).Rows(0).Item("BrID") = dsCash.Tables(0).Rows(0).Item("BrId")
                                    dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsCash.Tables(0).Rows(0).Item("PrdID")
                                    dsDep.Tables(strTName).Rows(0).Item("AcctID") = dsCash.Tables(0).Rows(0).Item("AcctID")
                                    dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = intHdrCntlcl
                                    ' FnGetTxnDetForEdit yields either transaction XML or one of
                                    ' the codes "0", "2" or "3". strResultTxnXML starts as "0", so
                                    ' a failed key lookup also ends with a "0" result.
                                    strResultTxnXML = FnGetTxnDetForEdit()
                                    ' CusID is filled only when this screen's TBLCONTROL table has
                                    ' that column. A customer lookup that returns no tables sets
                                    ' it to "".
                                    If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") = True Then
                                        strResultXNL = objDal.FnGetCusID(strUniqueID, dsDep.Tables(strTName).Rows(0).Item("BrID"), dsDep.Tables(strTName).Rows(0).Item("PrdID"), dsDep.Tables(strTName).Rows(0).Item("AcctID"))
                                        If strResultXNL(0) = "-1" Then
                                            dsCus = objTdll.FnXMLToDS(strResultXNL(1), "")
                                            If dsCus.Tables.Count > 0 Then dsDep.Tables("TBLCONTROL").Rows(0).Item("CusID") = dsCus.Tables(0).Rows(0).Item("CusID") Else dsDep.Tables("TBLCONTROL").Rows(0).Item("CusID") = ""
                                        End If
                                    End If
                                End If


                                ' Any value other than the three codes counts as loaded XML and
                                ' becomes BOXML with "-1"; a code gives "0".
                                If strResultTxnXML <> "0" AndAlso strResultTxnXML <> "2" AndAlso strResultTxnXML <> "3" Then
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strResultTxnXML
                                    strResult(0) = "-1"
                                Else
                                    strResult(0) = "0"
                                End If
                            End If
                        End With
                    End If
                End If

            Case "G"
                strResult = objDraft.FnGetDraft(strUniqueID, strPKID)
                If strResult(0) = "-1" AndAlso Not String.IsNullOrEmpty(strResult(1)) Then
                ' The draft comes back with its markup escaped, once as &lt;/&gt; and once more as
                ' &amp;lt;/&amp;gt;. Both forms are turned back into tags here so GetTagValue can
                ' parse the text as XML. Other escapes such as a lone &amp; are left as they are.
                strResult(1) = strResult(1).Replace("&lt;", "<")
                strResult(1) = strResult(1).Replace("&gt;", ">")
                strResult(1) = strResult(1).Replace("&amp;gt;", ">")
                strResult(1) = strResult(1).Replace("&amp;lt;", "<")
                ' GetTagValue returns the inner XML of the first element with the name, so any tag
                ' missing from the draft sets its field to "".
                dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(strResult(1), "BOXML")
                dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(strResult(1), "HdrCnt")
                dsDep.Tables(strTName).Rows(0).Item("OprID") = GetTagValue(strResult(1), "OprID")
                dsDep.Tables(strTName).Rows(0).Item("BrID") = GetTagValue(strResult(1), "BrID")
                dsDep.Tables(strTName).Rows(0).Item("DBrID") = GetTagValue(strResult(1), "DBrID")
                dsDep.Tables(strTName).Rows(0).Item("PrdID") = GetTagValue(strResult(1), "PrdID")
                dsDep.Tables(strTName).Rows(0).Item("AcctID") = GetTagValue(strResult(1), "AcctID")
                dsDep.Tables(strTName).Rows(0).Item("DAcctID") = GetTagValue(strResult(1), "DAcctID")
                dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = GetTagValue(strResult(1), "InsGrpID")
                ' CyID comes from the session, not the draft. HDU_PK_ID is set back to strPKID so
                ' that a later FnSetDraft updates this draft instead of inserting a new one.
                dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") = True Then
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("CusID") = GetTagValue(strResult(1), "CusID")
                End If
                Else
                    ' A failed draft call or an empty draft body gives "0".
                    strResult(0) = "0"
                End If
        End Select


         ' Any non-success result adds message V017. Oprtn is stamped with the operation in either
         ' case before the message is serialised.
         If strResult(0) <> "-1" Then
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")
         End If
         dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
         strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
         Return strResult


      Catch
         Throw
      End Try

   End Function
    ''' <summary>
    ''' Loads the saved ledger transaction for V, M or H and maps FnGetTxnDetForEdit's codes to
    ''' messages, each with "0" in slot 0: "2" gives V038, "0" gives V002 naming the instalment
    ''' group caption, and "3" gives P019. Any other return is taken as transaction XML and placed
    ''' in BOXML along with the header count and OprID.
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Dim strResultTxnXML As String
        Dim strResult() As String
        Dim intHdrCnt As Integer
        Dim strErrParam As String



        Try
            ReDim strResult(2)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)


            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                strResultTxnXML = FnGetTxnDetForEdit()
                If strResultTxnXML = "2" Then
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                ElseIf strResultTxnXML = "0" Then
                    strResult(0) = "0"
                    strErrParam = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strErrParam, "")
                ElseIf strResultTxnXML = "3" Then
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    With objDal
                        strResult = .Func_DEP_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)

                    If strResult(1) <> "" Then
                        intHdrCnt = strResult(1)
                    End If
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID") = stroprID
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = intHdrCnt

                    ' strBusnDt is reformatted only after the header-count query, so that query
                    ' gets the date as it arrived, while FnRtnXMLForApprvl below sends dd-MM-yyyy.
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strResultTxnXML

                    If strResultTxnXML = "0" Then
                        strResult(0) = "0"
                    ElseIf strResultTxnXML = "2" Then
                        strResult(0) = "-1"

                    Else
                        strResult(0) = "-1"

                    End If
                    End With
                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
            ' The record-status lookup runs for every outcome, including the error codes, and
            ' fills strApprove and strReject.
            objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult

        Catch
            Throw
        End Try
    End Function

   ''' <summary>
   ''' Builds a one-row approval header for the current transaction from the shared fields, in a
   ''' ten-column table named HeaderDetail, and returns it as XML. FnReject, FnSelect and
   ''' FnFetchForEdit pass this XML to the approval and record-status calls. The shared dsApproval
   ''' is replaced on each call.
   ''' </summary>
   Private Function FnRtnXMLForApprvl() As String
      Dim strResult() As String
      Dim ColColl As DataColumnCollection
      Dim RowRecs As DataRow
      Dim strRes As String
      Try
         dsApproval = New DataSet
         ReDim strResult(2)
         With dsApproval
            .DataSetName = "DETAIL"
            .Tables.Add("Table")
            ColColl = .Tables(0).Columns
            .Tables(0).TableName = "HeaderDetail"
         End With

         With ColColl
            .Add("ScrID", Type.GetType("System.String"))
            .Add("OprtnID", Type.GetType("System.String"))
            .Add("SetlmntID", Type.GetType("System.String"))
            .Add("BrID", Type.GetType("System.String"))
            .Add("UIMapID", Type.GetType("System.String"))
            ' InsGrpID is the only Int32 column, so intInsGrp must convert to an integer; the
            ' other columns take strings.
            .Add("InsGrpID", Type.GetType("System.Int32"))
            .Add("BusnDt", Type.GetType("System.String"))
            .Add("TxnSrc", Type.GetType("System.String"))
            .Add("CrtdDt", Type.GetType("System.String"))
            .Add("CrtdBy", Type.GetType("System.String"))
         End With

         RowRecs = dsApproval.Tables(0).NewRow
         dsApproval.Tables(0).Rows.Add(RowRecs)
         ' This replaces the DETAIL name set above, so the dataset carries the name NewDataSet
         ' when it is turned into XML.
         dsApproval.DataSetName = "NewDataSet"
         With dsApproval.Tables(0).Rows(0)
            .Item("ScrID") = strMnuId
            .Item("OprtnID") = stroprID
            .Item("SetlmntID") = ""
            .Item("BrID") = strOprBrID
            .Item("UIMapID") = ""
            .Item("InsGrpID") = intInsGrp
            .Item("BusnDt") = strBusnDt
            ' TxnSrc is the fixed text "DEPOSITS", unlike the "M" that FnAsgnXMLToStrVar writes
            ' into TBLCONTROL. SetlmntID and UIMapID are left empty.
            .Item("TxnSrc") = "DEPOSITS"
            .Item("CrtdDt") = strLogDt
            .Item("CrtdBy") = strUserID
         End With
         strRes = objTdll.FnDSToXML(dsApproval)
         Return strRes
      Catch
         Throw
      End Try
   End Function
   ''' <summary>
   ''' Parses Str as XML and returns the inner XML of the first element named TagName anywhere in
   ''' the document, or "" when there is none. For "&lt;r&gt;&lt;BrID&gt;001&lt;/BrID&gt;&lt;/r&gt;"
   ''' and "BrID" it returns "001". Markup inside the element comes back as text. Text that is not
   ''' well-formed XML makes LoadXml throw, and the error is rethrown.
   ''' </summary>
   Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
      Try
         Dim objXmlD As New XmlDocument
         ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
         ' text.
         objXmlD.XmlResolver = Nothing
         objXmlD.LoadXml(Str)
         Dim objXNL As XmlNodeList = objXmlD.GetElementsByTagName(TagName)
         If objXNL.Count > 0 Then
            GetTagValue = objXNL(0).InnerXml
         Else
            GetTagValue = ""
         End If
      Catch
         Throw
      End Try
   End Function
End Class
End Namespace

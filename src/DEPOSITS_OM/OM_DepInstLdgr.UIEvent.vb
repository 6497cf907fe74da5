' Partial class members handle the account-ID event of a deposit installment ledger screen and
' prepare a parent screen's record for validation. FnCallFrmUIEvent parses the incoming screen XML
' into the shared dsDep dataset. When the account control fires with a value, it opens a
' connection, checks branch rules and account status, then fills customer, description, DDC and
' deposit-amount fields and screen tasks before serializing dsDep back with any messages.
' FnGetParentDetls reads branch, product and account from the same dsDep header row, so dsDep must
' be loaded before it runs. Across the calls here, "-1" in the first element of a returned array
' is treated as success.
Imports System.Data
Imports System.Data.SqlClient
Imports THEMEPROCBS.BRValidation
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW

Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace DEPOSITS_OM

    Partial Public Class OM_DepInstLdgr

#Region "Function FnGetParentDetls : Get Parent Scrn Mnu Id and Branch,Product,AcctID Details"
        ''' <summary>
        ''' Returns a three-element array whose first element is "-1" on success. When the child
        ''' check gives "Y", it finds the parent menu from the product, fetches the parent's
        ''' unauthorized record by its "BrID|PrdID|AcctID" key, rewrites that record's control row
        ''' and returns the result of business validation on it. If the menu or record lookup fails,
        ''' that lookup's array is returned as it is. Otherwise it only sets the parent key fields
        ''' and reports "-1".
        ''' </summary>
        Private Function FnGetParentDetls() As String()
            Dim dtParentDetls As New DataTable
            Dim strXml As String
            Dim strParentDetls(), strOutput() As String

            ' Slot 0 carries the status code and slot 1 the payload; slot 2 is unused by this
            ' method.
            strOutput = New String(2) {}
            strParentDetls = New String(2) {}

            Try
                ' Only the second element of this result is read, and only "Y" selects the
                ' parent-record path.
                strParentDetls = objDalTxn.Fn_Lon_sChkChild(strUniqueID, strMnuId)

                If strParentDetls(1) = "Y" Then
                    StrPrntBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                    StrPrntPrdId = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
                    StrPrntAcctID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
                    ' Composite key, e.g. branch 101, product 20 and account 5 give "101|20|5". It
                    ' selects the parent record and is also written into that record's ScrMVal.
                    strPrntScrMVal = StrPrntBrID & "|" & StrPrntPrdId & "|" & StrPrntAcctID

                    strOutput = objDalTxn.Fn_SAM_sGetParentMnuID(strUniqueID, StrPrntPrdId)

                    If strOutput(0) = "-1" Then
                        strParentMnuId = strOutput(1)
                        ParentMnuId = strOutput(1)

                        strOutput = objApprval.FnFetchFrmUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)

                        If strOutput(0) = "-1" Then
                            Dim ds As DataSet
                            ds = New DataSet

                            ' The fetch result wraps the record: the first cell of its first table
                            ' holds the record's own XML, which is parsed a second time below.
                            ds = objTdll.FnXMLToDS(strOutput(1))
                            strXml = ds.Tables(0).Rows(0)(0)

                            ds = objTdll.FnXMLToDS(strXml)
                            ' The control row is pointed at the parent menu and key, and the
                            ' nominee grid XML is blanked before the dataset is serialized for
                            ' validation.
                            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = strParentMnuId
                            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strPrntScrMVal
                            ds.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = ""

                            strXml = ds.GetXml()
                            ' GetXml escapes XML held as text in columns, and some of it twice.
                            ' These replacements turn it back into markup so ParentXML carries
                            ' nested XML, e.g. "&lt;Row&gt;" and "&amp;lt;Row&amp;gt;" both become
                            ' "<Row>".
                            strXml = strXml.Replace("&amp;quot;", """")
                            strXml = strXml.Replace("&lt;", "<")
                            strXml = strXml.Replace("&gt;", ">")
                            strXml = strXml.Replace("&amp;gt;", ">")
                            ParentXML = strXml.Replace("&amp;lt;", "<")
                            ' The validation result replaces strOutput, so it becomes the
                            ' function's return value.
                            strOutput = objBRVld.FnBrValidation(strParentMnuId, ParentXML, strOperation, strUniqueID, strLang)
                        End If
                    End If
                Else
                    ' Non-child path: the same key fields are set, but no parent lookup or
                    ' validation runs, and success is reported directly.
                    StrPrntBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                    StrPrntPrdId = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
                    StrPrntAcctID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
                    strPrntScrMVal = StrPrntBrID & "|" & StrPrntPrdId & "|" & StrPrntAcctID
                    strOutput(0) = "-1"
                End If

                Return strOutput

            Catch ex As Exception
                ' Rethrows with the original stack; no state set above is rolled back.
                Throw
            End Try

        End Function
#End Region

        ''' <summary>
        ''' Returns an array whose first element is "-1" when processing completed and "0" when it
        ''' stopped with a validation message. The second element is the screen XML rebuilt from
        ''' dsDep together with StrErrMsg. Only the TXTAcctID event with a non-empty account does
        ''' any database work.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strStatus(), strResult(2), ReqDt() As String
                Dim dsAcct, dsDesc, dsTmpCus As DataSet
                Dim Outds As DataSet

                ' The arrays start with three empty slots, so elements 0 and 1 can be set before
                ' any call replaces them.
                strResult = {}
                ReDim strResult(2)
                strStatus = {}
                ReDim strStatus(2)
                ReqDt = {}
                ReDim ReqDt(2)
                dsAcct = New DataSet
                dsDesc = New DataSet
                dsTmpCus = New DataSet
                dsDep = New DataSet
                strResult(0) = "-1"

                ' dsDep is rebuilt from the incoming XML on each call. Row 0 of the header table
                ' must exist, because account, branch and product are read from it directly.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
                strAcctID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
                strBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                strPrdID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
                If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                    strConn = objBConfg.GetCnStr
                    ' The connection opened here is closed on every exit from this branch: the ABB
                    ' early return, the end of the branch and the catch block.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    If strMnuId = "DM401_ABB" Or strMnuId = "DM410_ABB" Then
                        ' ABB menus reject an account held at the operating branch. For example,
                        ' BrID 101 with OprBrID 101 returns "0" with message V002 and the screen
                        ' data unchanged.
                        If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID") Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", "Same Branch ID does not allow for ABB")
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strResult(0) = "0"
                            objTxn.FuncCloseConnection(strUniqueID)
                            Return strResult
                        End If
                    End If

                    strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"))
                    ' Closure-type operations use a separate status check that also takes the
                    ' business date; every other operation uses the general deposit status check.
                    If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                        strResult = objDALCom.Fn_SAM_sValdnAcctStatus_Clsr(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt"), strMnuId, strOprBrID)
                    Else
                        strResult = objDal.Fn_Dep_sValdAcctStat(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                    End If
                    If strResult(0) = "-1" Then
                        ' The customer ID is filled only when the control table has a CusID
                        ' column. An empty lookup result blanks it, and a failed lookup leaves the
                        ' incoming value in place.
                        If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") = True Then
                            Dim GetchkCus() As String
                            GetchkCus = objDal.FnGetCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                            If GetchkCus(0) = "-1" Then
                                dsCus = objTdll.FnXMLToDS(GetchkCus(1))
                                If dsCus.Tables.Count > 0 Then
                                    dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = dsCus.Tables(0).Rows(0)("CusID")
                                Else
                                    dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = ""
                                End If
                            End If
                        End If
                        ' Branch and account names fill the display fields, and the lien flag is
                        ' copied only for closure-type operations.
                        strStatus = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                        If strStatus(0) = "-1" Then
                            dsDesc = objTdll.FnXMLToDS(strStatus(1))
                            If dsDesc.Tables.Count > 0 Then
                                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DBrID") = dsDesc.Tables(0).Rows(0)("BrName")
                                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DAcctID") = dsDesc.Tables(0).Rows(0)("AccountName")
                                If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                    dsDep.Tables("TBLCONTROL").Rows(0)("HasLien") = dsDesc.Tables(0).Rows(0)("HasLien")
                                End If
                            End If
                        End If
                        If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                            Dim IsDDCReqds As String(), IsDDCReqObj As DataSet
                            IsDDCReqds = {}
                            ReDim IsDDCReqds(2)
                            IsDDCReqObj = New DataSet
                            IsDDCReqds = objDal.Fn_SAM_sSelIsDDCReq(strUniqueID, strPrdID)
                            ' A successful DDC lookup rebuilds TBLOMTASK as one empty row with
                            ' seven string columns before FnTaskGroup writes the TXTDDCID task.
                            ' Remove requires TBLOMTASK to be present in the incoming data,
                            ' otherwise it throws.
                            If IsDDCReqds(0) = "-1" Then
                                dsDep.Tables.Remove("TBLOMTASK")
                                dsDep.Tables.Add("TBLOMTASK")
                                Dim NewRow As DataRow = dsDep.Tables("TBLOMTASK").NewRow()
                                dsDep.Tables("TBLOMTASK").Rows.Add(NewRow)
                                Dim myCol As DataColumnCollection = dsDep.Tables("TBLOMTASK").Columns
                                With myCol
                                    .Add("CTLID", Type.GetType("System.String"))
                                    .Add("ENABLE", Type.GetType("System.String"))
                                    .Add("VISIBLE", Type.GetType("System.String"))
                                    .Add("READONLY", Type.GetType("System.String"))
                                    .Add("ROWHIDE", Type.GetType("System.String"))
                                    .Add("CLEARCTL", Type.GetType("System.String"))
                                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                                End With
                                IsDDCReqObj = objTdll.FnXMLToDS(IsDDCReqds(1))
                                If IsDDCReqObj.Tables(0).Rows(0)("IsDDCReq") = "Y" Then
                                    FnTaskGroup(dsDep, "TXTDDCID", "y", "y", "n", "n", "n", Nothing, True)
                                Else
                                    FnTaskGroup(dsDep, "TXTDDCID", "n", "n", "n", "y", "y", Nothing, True)
                                End If
                            End If
                        End If

                        ' For opening and receipt operations, the status check's second element
                        ' carries the deposit amount. An empty value hides the amount field and
                        ' any other value shows it; key fields are hidden in both cases, and the
                        ' value is copied into DepAmt either way.
                        If UCase(strOprtnType) = "OPENING" Or UCase(strOprtnType) = "RECEIPTS" Then
                            If strResult(1) = "" Then
                                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideDepAmt" & "|" & "HideKeyFlds")
                            Else
                                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ShowDepAmt" & "|" & "HideKeyFlds")
                            End If
                            dsDep.Tables("TBLCONTROL").Rows(0)("DepAmt") = strResult(1)
                        End If

                        ' FnFetchAppropDet returns "-1" or a message code. A code is turned into a
                        ' localized resource message, the result becomes "0", and the account
                        ' control is flagged and focused.
                        strResult(0) = FnFetchAppropDet()
                        If strResult(0) <> "-1" Then
                            FnTaskGroup(dsDep, "TXTAcctID", "", "", "", "", "Y", "TXTAcctID", True)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(0), "VALIDATION", objTdll.FNReadResource(strResult(0), strLang, "MSG"))
                            strResult(0) = "0"
                        Else
                            FnTaskGroup(dsDep, "TXTAcctID", "", "", "", "", "", "TXTAcctID", True)
                        End If
                    Else
                        ' When the status check fails, strResult(1) is an XML list of errors. Each
                        ' row's ERRORNO, CTRL and VALUE build one message; for example, a row with
                        ' value 500 appends the localized text followed by " 500".
                        strResult(0) = "0"
                        FnTaskGroup(dsDep, "TXTAcctID", "", "", "", "", "Y", "TXTAcctID")
                        DsVald = New DataSet
                        DsVald = objTdll.FnXMLToDS(strResult(1))
                        For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                            Dim strTempErrMsg As String
                            strTempErrMsg = ""
                            strTempErrMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "DEP_tInstLdgrHdr", ScrXmlCaption)
                            strTempErrMsg = strTempErrMsg & " " & DsVald.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strTempErrMsg)
                        Next
                    End If
                    objTxn.FuncCloseConnection(strUniqueID)
                Else
                    ' Other controls, or an empty account, only refocus TXTAcctID and do not touch
                    ' the database.
                    FnTaskGroup(dsDep, "TXTAcctID", "", "", "", "", "", "TXTAcctID")
                End If
                ' Every path that neither throws nor takes the ABB return ends here, so the
                ' returned XML includes all changes made to dsDep and StrErrMsg.
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                Return strResult
            Catch Ex As Exception
                ' This close is reached for any failure, including ones raised before the
                ' connection was opened, and the exception is then rethrown.
                objTxn.FuncCloseConnection(strUniqueID)
                Throw
            End Try
        End Function

    End Class
End Namespace

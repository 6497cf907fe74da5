' Saves a deposit instalment ledger transaction from screen XML inside one database transaction
' and, for the BCSH option, also builds a printable report URL. FnInsertTransDet loads the XML
' into the shared dsDep dataset. It then runs a DDC number check, an approval check, and business
' and branch-rule validations, inserts the ledger entry, and either records it directly or queues
' it as unauthorised. The code left in arrStrTemp(0) decides commit or rollback, and the header,
' control tables and messages are serialised back into the returned XML. Print runs only after a
' commit and reads dsDep, ColnEntVar and strUniqueID, which the insert has already set.
Imports THEMEPROCBS
Imports THEMEPROCBS.DAL_Reports
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr
#Region "Class Level Variable Declaration"
    'Declre string variable
#Region "Class Level Variables"


#End Region
#End Region

#Region "Class Object References"



#End Region


#Region "Function Insert"
    ''' <summary>
    ''' Returns a two-slot array. Element 0 is "-1" after a commit and another value otherwise.
    ''' Element 1 is the re-serialised screen XML carrying StrErrMsg on every return. The connection
    ''' keyed by strUniqueID is opened here and closed in Finally, including on the early returns.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim arrStrTemp(2), arrStrTemp1(2) As String
        Dim strMsg As String
        Dim ArrMsg, ArrMsg1(4), arrRes(2) As String
        Dim strTblNames, strFldVal, strCtrl, strPrdtName, strValue As String
        Dim i, ik As Integer
        Dim view1 As DataView
        Dim flg As Boolean = True
        Dim strErrorMsg As String
        Dim strVldXML As String

        Dim strDDCID As String

        ' Becomes "Y" when a validation or insert failure has written its own text into StrErrMsg.
        Dim errFlg As String = "N"

#Region "Declare DataSets and DataTables"
        Dim dsBusnXML As New DataSet
        Dim dsDDCNoChk As New DataSet
#End Region

        Try
            ' Cleared first so that the Catch block rolls back only a transaction that this call
            ' began further down.
            strTxnFlg = ""
            Dim ArrIntChk(2) As String
            Dim DsCont As New DataSet
            DsVald = New DataSet
            ' Parses the incoming XML into dsDep and ColnEntVar. Later steps read and write row 0
            ' of DEP_tInstLdgrHdr and row 0 of TBLCONTROL, so the XML must carry at least one row
            ' of each.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            ' Unless strIDHFetch is "Y", the header's group id starts at 0. The failure paths
            ' below turn a remaining 0 into 1, and the commit path overwrites it with the group id
            ' returned by the insert.
            If Not strIDHFetch = "Y" Then
                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
            End If
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            ' strXML is rebuilt from dsDep so that the validations and the insert receive the
            ' reset group id.
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            ' For operation NC with a DDCID column, a non-empty DDCID is checked through
            ' FunDDCNoChk. A "0" reply stops the save with message V002, labelled with the DDCID
            ' caption, and returns "0" before any transaction is begun.
            If strOperation = "NC" And dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then

                strDDCID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID")
                strBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID")


                If Not strDDCID = "" Then

                    ArrIntChk = objDal.FunDDCNoChk(strUniqueID, strBrID, strDDCID)

                    If ArrIntChk(0) = "0" Then

                        strCtrl = "DEP_tInstLdgrHdr"
                        strFldVal = "DDCID"


                        'Get the Labels from XML 
                        strValue = clsXMLMessage.FnReadCaption(ScrXmlCaption, strCtrl, strFldVal)

                        'Assign the Values which taken from Resource File
                        ArrMsg = objTdll.FNReadResource("V002", strLang, "MSG")

                        'Replace Particular Param
                        strValue = clsXMLMessage.FnAssgnMsgParam(strValue, ArrMsg)

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strValue, "")

                        ' A group id still at 0 is raised to 1 before the XML goes back; the same
                        ' step recurs on each failure path.
                        If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                        End If

                        arrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                        arrStrTemp(0) = "0"
                        Return arrStrTemp
                    End If

                End If

            End If


            ' All validation and insert work runs only when business XML is present. With an empty
            ' strBsnsXML, arrStrTemp(0) stays Nothing, so the final branch rolls back and just
            ' returns the re-serialised XML.
            If strBsnsXML <> "" Then
                'Calling Unauthorization function
                arrStrTemp = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())

                ' An FnChkApprvTXN reply of "0" sets strAppTag to "Y". That later selects the
                ' direct Func_DEP_sINSInstLdgr_H call and message P020, instead of an unauthorised
                ' queue entry and P006.
                If arrStrTemp(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

                ' A "-1" reply leads into the branch rules and a "0" reply leads to the validation
                ' message list below. Any other reply skips both the branch rules and the Auto-row
                ' adjustment, yet still proceeds to the insert.
                arrStrTemp1 = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                ' Branch rules run only after business validation returns "-1". Both single and
                ' double escaped brackets are decoded, so "&amp;lt;" becomes "<".
                If arrStrTemp1(0) = "-1" Then
                    strVldXML = strXML.Replace("&lt;", "<")
                    strVldXML = strVldXML.Replace("&gt;", ">")
                    strVldXML = strVldXML.Replace("&amp;gt;", ">")
                    strVldXML = strVldXML.Replace("&amp;lt;", "<")
                    ' Wrapping in MAINTAG gives the decoded fragment a single root element before
                    ' FnBrValidation receives it.
                    strVldXML = "<MAINTAG>" & strVldXML & "</MAINTAG>"
                    arrStrTemp1 = objBRVld.FnBrValidation(strMnuId, strVldXML, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, "", "")
                    ' A "0" from the branch rules rejects the save: its message text replaces
                    ' StrErrMsg and the call returns at once. No transaction has been begun yet,
                    ' and Finally closes the connection again.
                    If arrStrTemp1(0) = "0" Then
                        StrErrMsg = arrStrTemp1(1)
                        If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                        End If
                        arrStrTemp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUniqueID)
                        objTxn.FuncCloseConnection(strUniqueID)
                        Return arrStrTemp1
                    End If

                    DsCont = objTdll.FnXMLToDS(strBsnsXML, "")
                    ' Each row whose Purpose is Auto takes AutoCr from the row after it, so an
                    ' Auto row must be followed by another row. For PRECLOSURE, CLOSURE or
                    ' PRECLOSUREWD, the Auto row's HdrUnqID is also copied to that next row and to
                    ' TBLCONTROL.HdrCnt, GetGridRowsCnt grows by one, and the next row is marked
                    ' NI. Example: under CLOSURE, an Auto row with HdrUnqID 7 and GetGridRowsCnt 3
                    ' gives the next row HdrUnqID 7, HdrCnt 7 and a count of 4.
                    For i = 0 To DsCont.Tables(0).Rows.Count - 1
                        If DsCont.Tables(0).Rows(i).Item("Purpose") = "Auto" Then
                            DsCont.Tables(0).Rows(i).Item("AutoCr") = DsCont.Tables(0).Rows(i + 1).Item("AutoCr")
                            If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                IntHdrCnt = DsCont.Tables(0).Rows(i).Item("HdrUnqID")
                                DsCont.Tables(0).Rows(i + 1).Item("HdrUnqID") = IntHdrCnt
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                DsCont.Tables(0).Rows(i + 1).Item("GrdRecStatus") = "NI"
                            End If
                        End If
                    Next
                    ' The adjusted rows are written back into TBLCONTROL.BOXML and strXML, so the
                    ' insert sees them.
                    strBsnsXML = objTdll.FnDSToXML(DsCont)
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                End If

                If arrStrTemp1(0) <> "0" Then
                    ' The transaction is begun only here, at read-committed level, and strTxnFlg
                    ' records this so that Catch knows to roll back.
                    objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"



                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' The insert's reply is read as follows. Element 0 "-1" means success, with
                    ' the group id in element 1 and messages in element 4. Element 0 "0" with
                    ' element 1 "0" is a failure without text. Element 0 "0" with other text in
                    ' element 1 passes that text on as the error message.
                    ArrMsg1 = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)

                    If ArrMsg1(0) = "-1" Then
                        arrStrTemp(0) = ArrMsg1(0)
                        StrErrMsg = ArrMsg1(4)
                        intInsGrp = ArrMsg1(1)
                        ' arrStrTemp is replaced by the result of the history insert or of the
                        ' unauthorised-queue insert. For GC it is replaced again by the draft
                        ' deletion, so whichever call runs last decides the commit below.
                        If strAppTag = "Y" Then
                            arrStrTemp = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        Else

                            arrStrTemp = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())

                        End If

                        ' For GC, the draft keyed by strPKID is deleted once the record call did
                        ' not return "0"; a "0" from the deletion adds message P027.
                        If strOperation = "GC" And Not arrStrTemp(0) = "0" Then
                            objDraft.FnInitComp()
                            arrStrTemp = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If arrStrTemp(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If

                    ElseIf ArrMsg1(0) = "0" And ArrMsg1(1) = "0" Then
                        arrStrTemp(0) = "0"
                    Else
                        ' Other codes in ArrMsg1(0) leave arrStrTemp holding the FnChkApprvTXN
                        ' reply, and its element 0 then decides the final branch.
                        If ArrMsg1(0) = "0" Then
                            StrErrMsg = ArrMsg1(1)
                            errFlg = "Y"
                            arrStrTemp(0) = ArrMsg1(0)

                        End If
                    End If
                Else
                    ' On a business validation reply of "0", element 1 is a table of ERRORNO, CTRL
                    ' and VALUE rows. Each row becomes a captioned message followed by its VALUE,
                    ' appended under VALIDATION.
                    DsVald = objTdll.FnXMLToDS(arrStrTemp1(1), "")
                    '=================validation msg=========


                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        'Get the Labels from XML 
                        strMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "Dep_tInstLdgrHdr", ScrXmlCaption)

                        strMsg = strMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strMsg, "")

                    Next

                    arrStrTemp(0) = "0"
                    arrStrTemp(1) = StrErrMsg
                    errFlg = "Y"
                End If

            End If


            ' On the commit path, the header takes the insert's group id, and BCSH business XML
            ' sends the rows to Print for the URL. Every grid row status is also cleared, which
            ' removes any NI marks, and DeletedRec is emptied.
            If arrStrTemp(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)


                dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp

                DsCont = objTdll.FnXMLToDS(strBsnsXML, "")

                If DsCont.Tables(0).Rows(0).Item("Option") = "BCSH" Then
                    dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = Print(DsCont)
                End If

                For i = 0 To DsCont.Tables(0).Rows.Count - 1
                    DsCont.Tables(0).Rows(i).Item("GrdRecStatus") = ""
                Next

                strBsnsXML = objTdll.FnDSToXML(DsCont)
                dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML

                dsDep.Tables("TBLCONTROL").Rows(0).Item("DeletedRec") = ""
                ' P023 is filled with the group id and appended after P020 or P006.
                strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                If strAppTag = "Y" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
            ElseIf arrStrTemp(0) = "0" And errFlg = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If

            arrStrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return arrStrTemp
        Catch
            ' Rolls back only when strTxnFlg is "Y", meaning a transaction was begun and not yet
            ' committed or rolled back; the exception is then rethrown unchanged.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            ' Closes the connection on every exit, including the early returns inside Try.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Subrotine To Print"
    ''' <summary>
    ''' Builds the report URL for report code CHP_DEP from the business XML dataset. When the
    ''' parameter lookup does not reply "-1", the function ends without a Return and so gives
    ''' Nothing, which the caller writes into URL.
    ''' </summary>
    Private Function Print(ByVal dsBoxml As DataSet)
        Dim i As Integer
        Dim j As Integer
        Dim strUrl As String = ""
        Dim arrParamOrder() As String
        Dim arrParamField() As String
        Dim arrParamTblName() As String
        Dim ParamSec As String
        Dim ds As New DataSet
        Dim dsChalln As New DataSet
        Dim arrStr(2) As String
        StrRptCode = "CHP_DEP"
        strBOXml = objTdll.FnXMLInEltFrmt(dsBoxml)
        ' A reply other than "0" carries challan rows. They are renamed to NewDataSet and ITEMDET,
        ' the first row gets the header's InsGrpID, and that XML replaces strBOXml. On "0", the
        ' element-format business XML is used as is.
        arrStr = objDalTxn.Fn_Dep_sGrtRecForChalln(strUniqueID, stroprID, strBOXml)
        If Not arrStr(0) = "0" Then
            dsChalln = objTdll.FnXMLToDS(arrStr(1), "")
            dsChalln.DataSetName = "NewDataSet"
            dsChalln.Tables(0).TableName = "ITEMDET"
            If Not dsChalln.Tables(0).Columns.Contains("InsGrpId") Then
                dsChalln.Tables(0).Columns.Add(New DataColumn("InsGrpId"))
            End If
            dsChalln.Tables(0).Rows(0).Item("InsGrpId") = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID")
            strBOXml = objTdll.FnDSToXML(dsChalln)
        End If
        arrStr = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
        If arrStr(0) = "-1" Then
            ds = objTdll.FnXMLToDS(arrStr(1), "")
            ' The three arrays are sized to the parameter row count, so index j matches row j.
            ReDim arrParamOrder(ds.Tables(0).Rows.Count - 1)
            ReDim arrParamField(ds.Tables(0).Rows.Count - 1)
            ReDim arrParamTblName(ds.Tables(0).Rows.Count - 1)
            ' Each parameter becomes "Name=value" according to ParamSection. D reads a table and
            ' field of dsDep, H reads a field of ColnEntVar, X takes the whole strBOXml, and V
            ' takes the stored ParamValue; any other section leaves just the name. Example: name
            ' Amt, section V and value 100 give "Amt=100".
            For j = 0 To ds.Tables(0).Rows.Count - 1
                arrParamOrder(j) = ds.Tables(0).Rows(j).Item("ParameterName")
                arrParamTblName(j) = ds.Tables(0).Rows(j).Item("ParamTblName")
                arrParamField(j) = ds.Tables(0).Rows(j).Item("ParameterField")
                ParamSec = ds.Tables(0).Rows(j).Item("ParamSection")
                Select Case ParamSec
                    Case "D"
                        arrParamOrder(j) = arrParamOrder(j) & "=" & FnGetFldValues(dsDep, arrParamTblName(j), arrParamField(j))
                    Case "H"
                        arrParamOrder(j) = arrParamOrder(j) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, arrParamField(j))
                    Case "X"
                        arrParamOrder(j) = arrParamOrder(j) & "=" & strBOXml
                    Case "V"
                        arrParamOrder(j) = arrParamOrder(j) + "=" + ds.Tables(0).Rows(j).Item("ParamValue")
                End Select
            Next
            ' The ordered name=value strings go to ViewReport, and its result is returned as the
            ' URL.
            strUrl = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, arrParamOrder, Nothing, Nothing)
            arrStr(0) = "-1"
            Return strUrl
        Else
        End If
    End Function
#End Region

End Class
End Namespace

' Backs a maintenance screen for DDC entity records. Each public entry parses the incoming screen
' XML into the dsOM dataset and the ColnEntVar entity collection. It then reads the user, menu,
' date and operation values from that collection and opens a DAComCon connection keyed by the
' user, menu and date strings joined together. The operation tag then picks a path: set up a new
' record with a generated DDC number, view it from the main, draft, pending-approval or history
' store, save it as a draft, insert or modify it with an approval check, approve, reject or delete
' it. Private helpers read strOPRTN, strMnuID, strUsrID, strLang and strLogDt from fields that the
' entry points set first. Most results are a three-slot string array: slot 0 is "-1" for success
' or "0" for failure, and slot 1 is the response XML with appended messages.
Imports OM_DEPOSITS.DEPOSITS_OM
Imports THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_BL
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
Imports THEMEPROCBSFRW.FRW.TTDraft

Namespace DEPOSITS_OM
    ''' <summary>
    ''' Keeps one request's state in the private fields below. Each public entry re-parses its XML
    ''' into these shared fields, and the private helpers read them instead of taking them as
    ''' parameters, so a helper sees whatever the last entry point stored.
    ''' </summary>
    Public Class OM_DDCEnty

#Region "Private Declaration"
        ''' <summary>
        ''' Working copy of the screen data. The code expects the tables DEP_tDDCEntity, TBLCONTROL
        ''' and TBLCONTROLDEF, each read through row 0, and serializes the dataset back to XML with
        ''' FuncSetXMLString for every reply.
        ''' </summary>
        Private dsOM As DataSet
        ''' <summary>
        ''' Holds the parsed customer lookup result in FnCallFrmUIEvent, from which only DDCLName is
        ''' copied.
        ''' </summary>
        Private dsRes As DataSet
        ''' <summary>
        ''' Holds the customer's address rows while FnCallFrmUIEvent reshapes them into the
        ''' TBLCONTROL Address value.
        ''' </summary>
        Private dsAdds As DataSet
        ''' <summary>
        ''' Entity variable collection filled by FuncGetXMLString. Values are read with
        ''' FnRtnEntColValue using keys such as "evUsrId" or "evOprtnTag", changed with
        ''' FnChngEntColValues, and written back into every response XML.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private strLang As String
        Private StrMsgParam As String
        Private strCusID As String
        Private strDDCNo As String
        ''' <summary>
        ''' Starts as "N" and becomes "Y" once a connection is opened. Catch blocks close or roll
        ''' back the connection only when it reads "Y".
        ''' </summary>
        Private strTxnFlg As String = "N"
        ''' <summary>
        ''' Receives the TBLCONTROLDEF HDU_PK_ID value, which serves as the draft, pending-record or
        ''' history key. FnInsUpdDDCEnty later uses it to delete the draft behind a "GC" save.
        ''' </summary>
        Private strKeyID As String
        ''' <summary>
        ''' Record key built as BrID &amp; "|" &amp; DDCNo. For example, BrID "001" and DDCNo "25"
        ''' give "001|25". This key addresses the pending-approval and draft stores.
        ''' </summary>
        Private strScrMVal As String
        Private strConn As String
        ''' <summary>
        ''' Accumulated message XML. FuncAppendMessage adds entries to it, and every
        ''' FuncSetXMLString call embeds it in the reply.
        ''' </summary>
        Private StrErrMsg As String
        Private XMLSchema As String
        Private ScrCaptnSchema As String
        Private strScrID As String
        Private strUsrID As String
        Private strOPRTN As String
        Private strMnuID As String
        ''' <summary>
        ''' Operating branch read from "evBrID". It is passed to the pending-approval and draft
        ''' calls as the branch of the operation.
        ''' </summary>
        Private OprBrID As String
        Private strLogDt As String
        ''' <summary>
        ''' Connection and transaction key made of the user, menu and date strings. For example,
        ''' "USR1" &amp; "MN7" &amp; "T9" gives "USR1MN7T9". Every DAComCon call in one request must
        ''' pass the same value.
        ''' </summary>
        Private strUnqID As String
        ''' <summary>
        ''' When not empty, FnSetUnAuthorize also makes sure a pending record exists under this
        ''' menu, which it inserts with _ParentXML as its content.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' Branch read from "evBrId" by the fetch paths. FnChkRtnDS writes it into
        ''' TBLCONTROL.OpBrID, so a fetch path must set it before calling FnChkRtnDS.
        ''' </summary>
        Private stroprbrid As String

        ''' <summary>
        ''' Collaborators created once per instance and reused across calls. objTxn owns the
        ''' connections and transactions keyed by strUnqID, objUnAuth the pending-approval store,
        ''' objDrafts the draft store, and objseq the DDC number sequence.
        ''' </summary>
        Private objAdds As New DAL_Address
        Private objBSyGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Private objDALBSy As New DAL_THEMEPROCBS.clsTHEMEPROCBS
        Private objBL As New BL_DDCEnty
        Private objDAL As New DAL_DDCEnty
        Private objTxn As New DAComCon
        Private objXMLMsg As New clsXMLMessage
        Private objBConfg As New CBS_Config
        Private objseq As New DAComCon_SeqCreator
        Private objUnAuth As New TTUnAuthorized
        Private objTTDepr As New StrManip
        Private objDrafts As New DAL_Draft
#End Region

#Region "Properties"
        ''' <summary>
        ''' Schema string passed to every FuncGetXMLString call. It is also copied onto objBL or
        ''' objDAL before their validation or update calls.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value
            End Set
        End Property

        ''' <summary>
        ''' Caption schema that FnReadCaption uses to turn a table and column name into the field
        ''' label placed in validation messages.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return ScrCaptnSchema
            End Get
            Set(ByVal Value As String)
                ScrCaptnSchema = Value
            End Set
        End Property
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property
        ''' <summary>
        ''' Parent menu under which FnSetUnAuthorize may also insert a pending record. An empty
        ''' value skips that step.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property
        ''' <summary>
        ''' Content XML stored for the parent menu's pending record when FnSetUnAuthorize has to
        ''' create it.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property
#End Region

#Region "Public Function"
        ''' <summary>
        ''' Opens a connection without a transaction and branches on the operation tag. "N" runs key
        ''' validation and, when that passes, stamps a freshly generated DDC number into the reply.
        ''' The tags "V", "U", "M", "H" and "G" go through FnView. For any other tag, the returned
        ''' array keeps its Nothing slots.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                ' Three slots, indexes 0 to 2. Callers read slot 0 as status and slot 1 as XML,
                ' and some DAL replies also return an identifier in slot 2.
                Dim StrColn(2) As String
                'opens connection for fetching security level,configured field name
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' Here the key takes its date part from "evDateTime". FnSetToDB and FnDeleteFrmDB
                ' use "evLogDt" for the same part.
                strUnqID = strUsrID & strMnuID & strLogDt
                strConn = objBConfg.GetCnStr()
                ' After this call the connection exists, so the catch block may close it once
                ' strTxnFlg is "Y".
                objTxn.FuncCreateConnection(strUnqID, strConn)
                strTxnFlg = "Y"
                Select Case strOPRTN
                    Case "N"
                        'for call from new menu
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = ScrCaptnSchema
                        StrColn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        ' Only a passing validation ("-1") gets a number. The BL reply XML is
                        ' re-parsed first, so the generated DDCNo is written onto the dataset that
                        ' the BL returned rather than the request.
                        If StrColn(0) = "-1" Then
                            objXMLMsg.FuncGetXMLString(StrColn(1), ColnEntVar, dsOM, StrErrMsg, "")
                            ' The sequence is drawn per branch, using the BrID already on the row,
                            ' under the purpose "DDC". The number is only proposed here; FnSetID
                            ' reconciles it again at save time.
                            dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo") = FnGenID(strUnqID, "DDC", dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID"))
                            StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Case "V", "U", "M", "H", "G"
                        'View record based on the primary key taken either from draft or directly from tables for  menu new
                        'call to validate the key field data & send to View
                        StrColn = FnView(strUnqID, XMLStr)
                End Select
                ' Closes the connection on the normal path. The catch block closes it too when an
                ' exception interrupts the flow.
                objTxn.FuncCloseConnection(strUnqID)
                Return StrColn
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                Throw
            End Try
        End Function

        'Saves record to the database
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            ' Opens a serializable transaction that the chosen helper commits or rolls back
            ' itself. The Finally block closes the connection in every case.
            Dim StrColns(2) As String
            Try
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strUnqID = strUsrID & strMnuID & strLogDt
                strConn = objBConfg.GetCnStr()
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' One serializable transaction covers the number reconciliation, the insert or
                ' update, any draft deletion and the pending-record write, so they succeed or fail
                ' together.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                Select Case strOPRTN
                    ' Tags not listed in either branch leave StrColns with Nothing slots, and
                    ' nothing is written.
                    Case "NC", "MC", "A", "GC", "R"
                        'A=Approve,NC = New insert/save R=Reject,MC = modify save
                        StrColns = FnConfirm(strUnqID, XMLStr, AllowOverride) 'For confirmation & approve process
                    Case "NF", "GF"
                        'draft
                        StrColns = FnSetDraft(strUnqID, XMLStr)
                End Select
                objTxn.FuncCloseConnection(strUnqID)
                Return StrColns
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Validates the key fields, then runs the entity update with the raw request XML and
        ''' override forced to False, inside a serializable transaction. The reply's slot 0 is "-1"
        ''' only when both steps return "-1"; slot 1 carries whichever reply came last.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                Dim StrColn(2), StrColns(2) As String
                'opens connection for fetching security level,configured field name
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strConn = objBConfg.GetCnStr()
                strUnqID = strUsrID & strMnuID & strLogDt
                objTxn.FuncCreateConnection(strUnqID, strConn)
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrCaptnSchema
                ' A failing key validation skips the update entirely and rolls back the empty
                ' transaction.
                StrColn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                If StrColn(0) = "-1" Then
                    objDAL.ScrXmlSchema = XMLSchema
                    ' Deletion reuses the same update routine that modify, approve and reject
                    ' call. What it removes is decided by the request XML that it receives.
                    StrColn = objDAL.FnsDEPUpdDDCEnty(strUnqID, XMLStr, False)
                    If StrColn(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                        StrColns(0) = "-1"
                    Else
                        'Rollback transaction is failure occurs
                        objTxn.FuncRollbackTransaction(strUnqID)
                        StrColns(0) = "0"
                    End If
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    StrColns(0) = "0"
                End If

                ' Slot 1 is the BL or DAL reply XML as received. Unlike the other paths, it is not
                ' re-serialized from dsOM.
                StrColns(1) = StrColn(1)
                Return StrColns
            Catch ex As Exception
                ' Rolls back before rethrowing, so a failure part-way through the update leaves no
                ' partial change.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        'Calls the function from UI
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                Dim StrColn(2), StrColnsCus(2), StrColns(2) As String
                Dim StrRes, strres1, StrResMsg As String
                Dim StrDBrID As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The status is preset to "-1", so an unhandled control returns success with the
                ' unchanged dataset.
                StrColn(0) = "-1"
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strUnqID = strUsrID & strMnuID & strLogDt
                strConn = objBConfg.GetCnStr()
                objTxn.FuncCreateConnection(strUnqID, strConn)
                'Onchange event assigning the value from text box to class table.

                If Ctrl = "TXTCusID" And EventName = "TextChanged" Then
                    ' Only this branch sets the flag. No transaction is opened, because the
                    ' customer checks only read data.
                    strTxnFlg = "Y"
                    StrDBrID = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID")
                    strCusID = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("CusID")
                    strres1 = objDAL.FnChkCusID(strUnqID, dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("CusID"))
                    ' A reply of "0" from the branch-and-customer check ends the call with V002.
                    ' The field label from the caption schema is placed into the message text.
                    If strres1 = "0" Then
                        StrMsgParam = FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "CusID")
                        StrMsgParam = FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam, "")
                        StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        StrColn(0) = "0"
                        Return StrColn
                    End If
                    'checking for valid customer
                    StrColnsCus = objDAL.FnchkCustomer(strUnqID, StrDBrID, strCusID, "")
                    ' Here the failure value is "1", not "0". Any other reply lets the flow
                    ' continue to the name fetch.
                    If StrColnsCus(0) = "1" Then
                        StrMsgParam = FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "CusID")
                        StrRes = objTTDepr.FNReadResource("V023", strLang, "MSG")
                        StrResMsg = FnAssgnMsgParam(StrMsgParam, StrRes)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", StrResMsg, "")
                        StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        StrColn(0) = "0"
                        Return StrColn
                    End If
                    'DDCLName fetched from customer 
                    StrColn = objDAL.FnSelFrmCustmr(strUnqID, StrDBrID, strCusID)
                    If StrColn(0) = "-1" Then
                        dsRes = objTTDepr.FnXMLToDS(StrColn(1), "")
                        ' A database null becomes an empty string, so DDCLName is always a string
                        ' in the reply.
                        If dsRes.Tables(0).Rows(0).IsNull("DDCLName") Then
                            dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCLName") = ""
                        Else
                            dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCLName") = dsRes.Tables(0).Rows(0).Item("DDCLName")
                        End If
                        'Fetch  address Details
                        StrColnsCus = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")
                        If StrColnsCus(0) = "-1" Then
                            'Assign address details to address table 
                            dsAdds = New DataSet
                            dsAdds = objTTDepr.FnXMLToDS(StrColnsCus(1), "")
                            ' Renames the table to ITEMDET and the dataset to NewDataSet before
                            ' FnXMLInAttrFrmt turns them into the attribute-format string stored
                            ' in TBLCONTROL.Address.
                            dsAdds.Tables(0).TableName = "ITEMDET"
                            dsAdds.DataSetName = "NewDataSet"
                            ' Sets the "Add" flag to "Y" along with the address string, the same
                            ' flag that FnFetchDDCDetl sets when it loads an address.
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("Add") = "Y"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                        End If

                    Else
                        ' Unlike the two checks above, this failure does not return early. It
                        ' falls through, so the reply still carries the partly updated dataset
                        ' with V002 appended.
                        StrColn(0) = "0"
                        StrMsgParam = FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "CusID")
                        StrMsgParam = FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsgParam, "")
                    End If
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                ' Every path that does not return early serializes dsOM here, with any appended
                ' messages.
                StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return StrColn
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        'Initializes the page
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                Dim StrColn(2) As String
                ' A fresh dataset keeps tables from an earlier call on this instance out of the
                ' parsed result.
                dsOM = New DataSet

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrColn(0) = "-1"
                StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return StrColn
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Returns plain XML, not a status array. The menu and branch values become the named
        ''' parameters "p_MnuID" and "p_BrID" for the list query that the purpose names.
        ''' </summary>
        Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
            Try
                dsOM = New DataSet
                Dim ListVals, ListNames As Collection
                ListVals = New Collection
                ListNames = New Collection
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUnqID = strUsrID + strMnuID + strLogDt
                ' The two collections are matched by position. The first value pairs with
                ' "p_MnuID" and the second with "p_BrID", so both sides must be added in the same
                ' order.
                ListVals.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                ListVals.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                ListNames.Add("p_MnuID")
                ListNames.Add("p_BrID")
                ' Initializes objDALBSy before the list call. No connection is opened through
                ' objTxn on this path.
                objDALBSy.FuncInitComp()
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ListVals, ListNames)
                Return objTTDepr.FnDSToXML(dsOM)
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Private Function"
        'GenID gives Next value
        'call to TTSeqCreaor 
        Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Try
                Dim dsGenID As New DataSet
                Dim StrColns As New DataSet
                With objseq
                    dsGenID = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                    If dsGenID.Tables.Count > 0 Then
                        If dsGenID.Tables(0).Rows.Count > 0 Then
                            Return (dsGenID.Tables(0).Rows(0).Item("Value"))
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function

        'SetID sets the maximum value 
        'calld TTSeqCreator
        Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Try
                Dim dsGenID As New DataSet
                Dim StrColns As New DataSet
                With objseq
                    StrColns = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                    If StrColns.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        Return (StrColns.Tables(0).Rows(0).Item("Value"))
                    Else
                        Return (strCurVal)
                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Fetches key field validation
        'send to BL
        Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Try
                Dim StrColns(2) As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                Select Case strOPRTN
                    Case "V", "M" 'For view in modify menu
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = ScrCaptnSchema
                        StrColns = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        ' A failed validation returns the BL reply unchanged, so its messages
                        ' reach the screen.
                        If StrColns(0) = "-1" Then
                            StrColns = FnFetchDDCDetl(strUnqID, XMLStr, "false")
                        End If
                    Case "G", "U", "H" 'View in approve or reject or delete buttons
                        StrColns = FnFetchHDU(strUnqID, XMLStr)
                End Select
                Return StrColns
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Runs full record validation, then routes by tag. "NC", "MC" and "GC" go to insert or
        ''' update, "A" goes to approve, and "R" goes to reject. Only a BL status of exactly "0"
        ''' stops the flow; any other value proceeds. When validation fails, the BL reply is
        ''' returned without a commit or rollback here, and FnSetToDB closes the connection.
        ''' </summary>
        Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrColns(2) As String
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrCaptnSchema
                StrColns = objBL.FnRecordValdtion(strUnqID, XMLStr)
                'method  calls insert and update method & approve 
                If StrColns(0) <> "0" Then
                    If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                        StrColns = FnInsUpdDDCEnty(strUnqID, XMLStr, AllowOverride)
                    ElseIf strOPRTN = "A" Then
                        StrColns = FnApprove(strUnqID, XMLStr, AllowOverride)
                    ElseIf strOPRTN = "R" Then
                        StrColns = FnReject(strUnqID, XMLStr, AllowOverride)
                    End If
                End If

                Return StrColns

            Catch ex As Exception
                Throw
            End Try
        End Function

        'Inserts record to database
        'checks for unauthorize 
        'newcopy new content ,  lsystem authorize 
        Private Function FnInsUpdDDCEnty(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrColns(2), StrColn(2), StrColnsUnAuth(2) As String
                Dim strRtnDDCNo, StrDDCNo_Set As String
                Dim dsNewCnt, dsAuthCnt As New DataSet
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                'Set the ID as field value if purpose is new copy or draft new copy
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    StrDDCNo_Set = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                    StrDDCNo_Set = FnSetID(strUnqID, StrDDCNo_Set, "DDC", dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID"))

                    'if current Seqno different from existing assign current seqno and send a message aolso
                    If dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo") <> StrDDCNo_Set Then
                        dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo") = StrDDCNo_Set
                        'Message is passed if seqno changed
                        StrMsgParam = FnReadCaption(ScrCaptnSchema, "DEP_tDDCEntity", "DDCNo")
                        StrMsgParam = FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTTDepr.FNReadResource("P010", strLang, "MSG")) ' Record Id successfully changed, the new value is passed along with the message 
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam & " : " & StrDDCNo_Set, "")
                    End If
                End If
                ' Builds the BrID|DDCNo key after any renumbering, so the pending record and the
                ' reply use the final number.
                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The insert and update XML is built from a copy without the two control tables.
                ' This keeps them out of the entity write and keeps the audit columns added below
                ' off them.
                dsAuthCnt = dsOM.Copy()
                dsAuthCnt.Tables.Remove("TBLCONTROL")
                dsAuthCnt.Tables.Remove("TBLCONTROLDEF")
                dsNewCnt = dsOM.Copy()
                dsNewCnt.Tables.Remove("DEP_tDDCEntity")
                dsNewCnt.Tables.Remove("TBLCONTROLDEF")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' A FnChkApprv reply of "0" stamps the row as already approved by "Auto". Any
                    ' other reply stamps it as unapproved with SENDTOEDIT "Y". FnAssignToDS skips
                    ' empty values, so the "" entries leave those columns null.
                    StrColnsUnAuth = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If StrColnsUnAuth(0) = "0" Then
                        'call assign datset value function
                        FnAssignToDS(dsAuthCnt, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsAuthCnt, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsAuthCnt, "APPROVE", "Y")
                        FnAssignToDS(dsAuthCnt, "DELETED", "N")
                        FnAssignToDS(dsAuthCnt, "REJECT", "N")
                        FnAssignToDS(dsAuthCnt, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsAuthCnt, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsAuthCnt, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsAuthCnt, "APPROVE", "N")
                        FnAssignToDS(dsAuthCnt, "DELETED", "N")
                        FnAssignToDS(dsAuthCnt, "REJECT", "")
                        FnAssignToDS(dsAuthCnt, "SENDTOEDIT", "Y")
                    End If
                    ' The creator and creation time are stamped only for new records. The "MC"
                    ' branch stamps LSTMODBY and LSTMODDT instead.
                    FnAssignToDS(dsAuthCnt, "CRTDBY", strUsrID)
                    FnAssignToDS(dsAuthCnt, "CRTDDT", strLogDt)
                    ' The Boolean override flag is passed as its string form, "True" or "False",
                    ' to the insert routine.
                    StrColn = objDAL.FnsDEPInsDDCEnty(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAuthCnt, StrErrMsg), CStr(AllowOverride)) 'insertion

                    ' From here, slot 1 of the DAL reply is carried forward as the message XML for
                    ' the rest of this method.
                    StrErrMsg = StrColn(1)
                    strRtnDDCNo = StrColn(2)
                    ' A confirmed draft ("GC") is removed only when the insert succeeded. If the
                    ' deletion fails, status "0" flows down and rolls back the insert as well,
                    ' with Err007 appended.
                    If strOPRTN = "GC" And StrColn(0) = "-1" Then 'Block to delete Draft after confirm of the set draft record
                        StrColn = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If StrColn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strLang, "MSG"), "")
                        Else
                            ' On success, FnDeleteDraft's reply text is replaced by the message
                            ' XML accumulated so far.
                            StrColn(1) = StrErrMsg
                        End If
                    End If
                ElseIf strOPRTN = "MC" Then
                    FnAssignToDS(dsAuthCnt, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsAuthCnt, "LSTMODBY", strUsrID)
                    StrColn = objDAL.FnsDEPUpdDDCEnty(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAuthCnt, StrErrMsg), AllowOverride) 'update
                    StrErrMsg = StrColn(1)
                    strRtnDDCNo = StrColn(2)
                End If
                If StrColn(0) = "-1" Then
                    StrErrMsg = StrColn(1)
                End If

                ' After a successful write, a FnChkApprv reply of "-1" stores the whole dsOM,
                ' control tables included, as a pending copy through FnSetUnAuthorize. Any other
                ' reply is forced to "-1", so the commit still happens.
                If StrColn(0) = "-1" Then
                    StrColn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If StrColn(0) = "-1" Then
                        StrColn = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)
                        If StrColn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"), "")
                        End If
                    Else
                        StrColn(0) = "-1"
                    End If
                End If
                ' The single commit point for the insert or update, the draft deletion and the
                ' pending copy. Any "0" along the way undoes all of them.
                If StrColn(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    StrColns(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    StrColns(0) = "0"
                End If
                ' The reply is built from dsOM, not from the audit-stamped copy. It shows any new
                ' DDCNo without the audit columns.
                StrColns(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return StrColns
            Catch ex As Exception
                ' An exception rolls back and closes before rethrowing. The Finally block then
                ' closes again.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''Fetch detail for modify by check from unauthorized existence 
        ''if expection retrun fail codition in unauth
        ''if record in  unauth  not fetch from detail
        ''If the record  is unauthorized then datset is forms for  the values to be displayed
        'For editing the UnAuthorized Record
        ' to form   dataset merging the original dataset with the unauth record 
        Private Function FnFetchDDCDetl(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                Dim StrchkValArr(2), StrColn(2), StrColnsOld(2) As String
                Dim dsDetl, dsTmp As New DataSet
                Dim dtDDCEntity As DataTable = New DataTable("DEP_tDDCEntity")
                Dim dtTBLCONTROL As DataTable = New DataTable("TBLCONTROL")
                Dim dtTBLCONTROLDEF As DataTable = New DataTable("TBLCONTROLDEF")
                Dim strDDCNoVal, strBrIDVal, strCusIDVal As String
                Dim drTBLCONTROLnew As System.Data.DataRow

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                ' Copies of the request tables. Only the TBLCONTROLDEF copy survives into the
                ' rebuilt dataset; the other two are replaced from the database.
                dtDDCEntity = dsOM.Tables("DEP_tDDCEntity").Copy
                dtTBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
                dtTBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
                ' Must be set before FnChkRtnDS runs, because that method writes this value into
                ' TBLCONTROL.OpBrID.
                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

                strBrIDVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID")
                strDDCNoVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                strCusIDVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("CusID")
                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|" + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                If strOPRTN = "M" Then 'Condition if oprtn is M
                    strScrMVal = strBrIDVal & "|" & strDDCNoVal
                    'Fetching values from the unauthorized table
                    StrColn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                    If StrColn(0) = "-1" Then  'FnFetchUnAuth
                        StrColn = FnChkRtnDS(objTTDepr.FnXMLToDS(StrColn(1), ""), XMLstr, "")
                    End If
                End If
                ' The main table is read for every tag except "M", and for "M" only when the
                ' pending lookup returned "0". A pending lookup reply such as "6" skips this block
                ' and reaches the P009 branch below.
                If (strOPRTN = "M" And (StrColn(0) = "0")) Or Not (strOPRTN = "M") Then   'condition if any expection occur when fetching from unauth & oprtn is M
                    ' Looks the record up by tag, DDC number and branch. The zero key is used by
                    ' FnFetchHDU for history reads.
                    StrColn = objDAL.FnsDEPSelDDCEnty(strUnqID, strOPRTN, strDDCNoVal, strBrIDVal, 0) 'fetch from dataentity 
                    If StrColn(0) = "-1" Then
                        dsDetl = objTTDepr.FnXMLToDS(StrColn(1), "")
                        dtDDCEntity = New DataTable
                        dtDDCEntity = dsDetl.Tables(0).Copy()
                        ' The fetched row gains an empty string column DBrID, as FnChkRtnDSfrmStr
                        ' also adds.
                        dtDDCEntity.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtDDCEntity.Rows(0).Item("DBrID") = ""
                        dtDDCEntity.TableName = "DEP_tDDCEntity"
                        strCusIDVal = dtDDCEntity.Rows(0).Item("CusID")
                        ' The address is fetched for the customer stored on the record, not the
                        ' one in the request. The dataset is rebuilt only when this fetch
                        ' succeeds.
                        StrColn = objAdds.FuncFetchAddDetail(strUnqID, strCusIDVal, "CUS", "")
                        If StrColn(0) = "-1" Then
                            dsDetl = New DataSet
                            dsDetl = objTTDepr.FnXMLToDS(StrColn(1), "")
                            'end value assigning
                            dtTBLCONTROL = New DataTable
                            ' The new TBLCONTROL has only the Address and Add columns, so request
                            ' values such as OpBrID are not carried over.
                            dtTBLCONTROL.Columns.Add("Address", Type.GetType("System.String"))
                            dtTBLCONTROL.Columns.Add("Add", Type.GetType("System.String"))
                            drTBLCONTROLnew = dtTBLCONTROL.NewRow()
                            dtTBLCONTROL.Rows.Add(drTBLCONTROLnew)
                            dtTBLCONTROL.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsDetl)
                            dtTBLCONTROL.TableName = "TBLCONTROL"
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtDDCEntity)
                            dsOM.Tables.Add(dtTBLCONTROL)
                            dsOM.Tables.Add(dtTBLCONTROLDEF)
                            dsOM.DataSetName = "DETAIL"

                            dsOM.Tables("TBLCONTROL").Rows(0).Item("Add") = "Y"
                            ' Fills the record-status entries of ColnEntVar for this key and
                            ' branch before the reply is serialized, so they travel with the XML.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                            StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        ' For "M" and "V", copies SendToEdit, LstModBy and LstModDt from the
                        ' record's status row into the entity variables evRecModifiedStatus,
                        ' evModifiedBy and evModifiedDate.
                        If strOPRTN = "M" Or strOPRTN = "V" Then
                            StrColnsOld = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo"))
                            If StrColnsOld(0) = "-1" Then
                                dsTmp = objTTDepr.FnXMLToDS(StrColnsOld(1), "")
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                        End If
                    End If
                    ' If the address fetch failed, dsOM is still the request dataset at this
                    ' point, and the reply carries that dataset.
                    StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                If (StrColn(0) = "-1") Then
                    StrchkValArr(0) = "-1"
                    'If record fetched from dataentity
                    StrchkValArr(1) = StrColn(1)
                ElseIf (StrColn(0) = "6") Then
                    StrchkValArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    StrchkValArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" Then
                    StrchkValArr(0) = "-1"
                    StrchkValArr(1) = StrColn(1)
                Else
                    StrchkValArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    StrchkValArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

                Return StrchkValArr
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Approve Record
        'Approves the record
        Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim StrmsgID As String
            Try
                Dim StrColns(2), StrColn(2) As String
                Dim StrAuth As String
                Dim i As Integer
                Dim dsAuthCnt, dsAuthXMLs As New DataSet
                Dim dsNewCnt As New DataSet
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                StrAuth = dsOM.Tables("TBLCONTROL").Rows(0).Item("Address")
                With objUnAuth
                    ' Reply codes from FnApprove: "1" returns the pending record to apply. "2" to
                    ' "5" only pick a message (P014, P007, P010, P008) and are turned into "-1",
                    ' so the transaction commits with nothing written by this method.
                    StrColns = .FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)
                    If StrColns(0) = "1" Then
                        ' The reply's first table has one row. Column 0 holds the stored screen
                        ' XML, and each later column holds a value to add onto the entity being
                        ' updated.
                        dsAuthXMLs = objTTDepr.FnXMLToDS(StrColns(1), "")
                        dsAuthCnt = objTTDepr.FnXMLToDS(dsAuthXMLs.Tables(0).Rows(0).Item(0), "")
                        ' The response shows the approved content rather than the request. The
                        ' update uses a copy without the control tables.
                        dsOM = dsAuthCnt.Copy
                        dsNewCnt = dsAuthCnt.Copy
                        dsNewCnt.Tables.Remove("TBLCONTROL")
                        dsNewCnt.Tables.Remove("TBLCONTROLDEF")
                        ' Starts at 1 to skip the XML column. Each remaining column name and value
                        ' becomes a new column on the entity table through FnAssignToDS.
                        For i = 1 To dsAuthXMLs.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsNewCnt, dsAuthXMLs.Tables(0).Columns(i).ToString(), dsAuthXMLs.Tables(0).Rows(0).Item(i))
                        Next
                        StrColns = objDAL.FnsDEPUpdDDCEnty(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsNewCnt, StrErrMsg), AllowOverride) 'call approve dataentity
                        StrErrMsg = StrColns(1)
                        If StrColns(0) = "-1" Then
                            ' The pending entry is removed only after the main update succeeds.
                            ' Otherwise Err014 rolls back both steps together.
                            StrColns = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                            If StrColns(0) = "-1" Then
                                StrmsgID = "P003" 'Go for approve an actual record
                            Else
                                StrmsgID = "Err014"
                            End If
                        Else
                            StrmsgID = "Err014"
                        End If
                    ElseIf StrColns(0) = "2" Then 'Validating the Maker Id
                        StrmsgID = "P014"
                        StrColns(0) = "-1"
                    ElseIf StrColns(0) = "3" Then
                        StrmsgID = "P007"
                        StrColns(0) = "-1"
                    ElseIf StrColns(0) = "4" Then
                        StrmsgID = "P010"
                        StrColns(0) = "-1"
                    ElseIf StrColns(0) = "5" Then
                        StrmsgID = "P008"
                        StrColns(0) = "-1"
                    Else
                        StrmsgID = "Err014"
                    End If
                End With
                ' Whatever the path, exactly one message is appended, chosen above.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrmsgID, "PROCESS", objTTDepr.FNReadResource(StrmsgID, strLang, "MSG"), "")
                ' A successful apply and the informational codes "2" to "5" commit. Anything else
                ' rolls back.
                If StrColns(0) = "-1" Then
                    StrColn(0) = "-1"
                    objTxn.FuncCommitTransaction(strUnqID)
                Else
                    StrColn(0) = "0"
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return StrColn
            Catch ex As Exception
                Throw
            End Try
        End Function

        'Reject Record
        'Rejects the record
        Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim dsAuthCnt As DataSet
            Try
                Dim StrColns(2) As String
                dsAuthCnt = New DataSet
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                StrColns = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)
                If Not StrColns(0) = "0" Then
                    StrColns = objDAL.FnsDEPUpdDDCEnty(strUnqID, Xmlstr, AllowOverride)
                    StrErrMsg = StrColns(1)
                End If
                If StrColns(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUnqID)
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                StrColns(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return StrColns
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Saves the whole screen dataset, control tables included, as a draft. An empty HDU_PK_ID
        ''' inserts a new draft keyed by menu, BrID|DDCNo and branch; otherwise the draft with that
        ''' key is updated. The commit or rollback happens here, followed by message P005 or Err004.
        ''' </summary>
        Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()
            Try
                ' This local shadows the field of the same name, so the draft key read here does
                ' not change the field used by other methods.
                Dim strKeyID As String
                Dim StrColns(2) As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                ' Serialized before the key is read, so the draft content is exactly the parsed
                ' request.
                Dim strScrVal As String = objTTDepr.FnDSToXML(dsOM)
                'Draft Menu based on this Screen ID
                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                'New draft insert has no key id and the draft is inserted directly 
                With objDrafts
                    If strKeyID = "" Then
                        StrColns = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, OprBrID, "", strScrVal, strUsrID, strLogDt)
                    Else
                        StrColns = .FnUpdateDraft(strUnqID, strKeyID, "", strScrVal, strUsrID, strLogDt)
                    End If
                End With
                If StrColns(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strLang, "MSG"), "")
                End If
                StrColns(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return StrColns

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Stores or refreshes the pending-approval copy for this menu and strScrMVal. For "MC", an
        ''' existing entry under this menu (a lookup not returning "0") is updated in place;
        ''' otherwise a new entry is inserted. When _ParentMnuId is set and the parent menu has no
        ''' entry, one holding _ParentXML is inserted first. A failed parent insert blocks the child
        ''' insert, and a failed insert sets slot 0 to "0"; the update path returns its reply as
        ''' received.
        ''' </summary>
        Private Function FnSetUnAuthorize(ByVal Xmlstr As String, _
                                          ByVal UnqID As String, _
                                          ByVal Oprtn As String, _
                                          ByVal OprBrID As String, _
                                          Optional ByVal ModDt As String = "", _
                                          Optional ByVal ModBy As String = "") As String()
            Try
                Dim StrColns(2), StrColnsNdChk(2) As String
                With objUnAuth
                    ' Initializes the pending-store component before any lookup in this call.
                    .FuncInitComp()
                    If Oprtn = "MC" Then
                        ' Looks the entry up under this screen's own menu. A "0" reply means there
                        ' is none, so an insert is needed.
                        StrColnsNdChk = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                        If StrColnsNdChk(0) = "0" Then 'Error condn
                            If _ParentMnuId <> "" Then
                                StrColnsNdChk = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                                If StrColnsNdChk(0) = "0" Then 'Error condn
                                    StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
                                    If StrColnsNdChk(0) = "-1" Then
                                        StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                        If Not StrColnsNdChk(0) = "-1" Then
                                            StrColnsNdChk(0) = "0"
                                        End If
                                    Else
                                        StrColnsNdChk(0) = "0"
                                    End If
                                Else
                                    StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                    If Not StrColnsNdChk(0) = "-1" Then
                                        StrColnsNdChk(0) = "0"
                                    End If
                                End If
                            Else
                                StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                If Not StrColnsNdChk(0) = "-1" Then
                                    StrColnsNdChk(0) = "0"
                                End If
                            End If
                        Else
                            ' An existing entry is overwritten with the new XML and stamped with
                            ' ModBy and ModDt, which the caller passes as the user and log date.
                            StrColnsNdChk = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
                        End If
                    Else
                        ' New records always insert under this menu. The only lookup made is the
                        ' parent-menu one.
                        If _ParentMnuId <> "" Then
                            StrColnsNdChk = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrColnsNdChk(0) = "0" Then 'Error condn
                                StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
                                If StrColnsNdChk(0) = "-1" Then
                                    StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                    If Not StrColnsNdChk(0) = "-1" Then
                                        StrColnsNdChk(0) = "0"
                                    End If
                                Else
                                    StrColnsNdChk(0) = "0"
                                End If
                            Else
                                StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                                If Not StrColnsNdChk(0) = "-1" Then
                                    StrColnsNdChk(0) = "0"
                                End If
                            End If
                        Else
                            StrColnsNdChk = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
                            If Not StrColnsNdChk(0) = "-1" Then
                                StrColnsNdChk(0) = "0"
                            End If
                        End If
                    End If
                End With
                Return StrColnsNdChk
            Catch ex As Exception
                Throw
            End Try
        End Function
        'Fetches History detail
        'call from dataentity 
        Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
            Try
                Dim StrchkValArr(2) As String
                Dim StrColn(2) As String
                Dim dsDetl As New DataSet
                Dim dtDDCEntity As DataTable = New DataTable("DEP_tDDCEntity")
                Dim dtTBLCONTROL As DataTable = New DataTable("TBLCONTROL")
                Dim dtTBLCONTROLDEF As DataTable = New DataTable("TBLCONTROLDEF")
                Dim strBrID, strDDCNo As String
                Dim drTBLCONTROLnew As System.Data.DataRow

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strBrID = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID")
                strDDCNo = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                ' The BrID|DDCNo key and the branch field are set here because FnChkRtnDS and
                ' FnReturnRecStatusEnt read them.
                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|" + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

                If strKeyID <> "" Then
                    'If Opmode is G, Fetches from DRF based on keyid else fetches from unauth
                    If strOPRTN = "G" Then
                        StrColn = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If StrColn(0) = "-1" Then
                            StrColn = FnChkRtnDS(objTTDepr.FnXMLToDS(StrColn(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "U" Then
                        StrColn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If StrColn(0) = "-1" Then
                            StrColn = FnChkRtnDS(objTTDepr.FnXMLToDS(StrColn(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "H" Then
                        dtDDCEntity = dsOM.Tables("DEP_tDDCEntity").Copy
                        dtTBLCONTROL = dsOM.Tables("TBLCONTROL").Copy
                        dtTBLCONTROLDEF = dsOM.Tables("TBLCONTROLDEF").Copy()
                        ' History lookup by numeric key alone, with empty DDC number and branch.
                        StrColn = objDAL.FnsDEPSelDDCEnty(strUnqID, strOPRTN, "", "", CInt(strKeyID))
                        If StrColn(0) = "-1" Then
                            dsDetl = objTTDepr.FnXMLToDS(StrColn(1), "")
                            dtDDCEntity = dsDetl.Tables(0).Copy()
                            dtDDCEntity.Columns.Add("DBrID", Type.GetType("System.String"))
                            dtDDCEntity.Rows(0).Item("DBrID") = ""
                            dtDDCEntity.TableName = "DEP_tDDCEntity"
                            ' History mode reads the address through FuncFetchAddDetail_H, the current
                            ' one when it never changed. The rebuilt TBLCONTROL has no Add column,
                            ' unlike in FnFetchDDCDetl.
                            StrColn = objAdds.FuncFetchAddDetail_H(strUnqID, dtDDCEntity.Rows(0).Item("CusID"), "CUS", "")
                            ' Falls back to the current address only when the history address call
                            ' returns "0".
                            If StrColn(0) = "0" Then StrColn = objAdds.FuncFetchAddDetail(strUnqID, dtDDCEntity.Rows(0).Item("CusID"), "CUS", "")
                            If StrColn(0) = "-1" Then
                                'Fetch address Details
                                dsDetl = New DataSet
                                dsDetl = objTTDepr.FnXMLToDS(StrColn(1), "")
                                dtTBLCONTROL = New DataTable
                                dtTBLCONTROL.Columns.Add("Address", Type.GetType("System.String"))
                                drTBLCONTROLnew = dtTBLCONTROL.NewRow
                                dtTBLCONTROL.Rows.Add(drTBLCONTROLnew)
                                dtTBLCONTROL.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsDetl)
                                dtTBLCONTROL.TableName = "TBLCONTROL"
                                ' The rebuilt DETAIL dataset keeps the request's TBLCONTROLDEF, so
                                ' the same HDU_PK_ID goes back to the screen.
                                dsOM = New DataSet
                                dsOM.Tables.Add(dtDDCEntity)
                                dsOM.Tables.Add(dtTBLCONTROL)
                                dsOM.Tables.Add(dtTBLCONTROLDEF)
                                dsOM.DataSetName = "DETAIL"
                                'Added to support the Check Approve and Reject Button
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                                StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    End If
                Else
                    ' With no key, the request XML is returned, and the check below still appends
                    ' V017.
                    StrColn(0) = "0"
                    StrColn(1) = XMLstr
                End If

                If StrColn(0) <> "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

                Return StrColn
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''if dataset  genearate value else  err message 
        'check if oprtn is M or not other wise validation err msg is passed
        Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            Dim dsTmp, dsOldCnt As DataSet
            Try
                dsOldCnt = New DataSet
                dsTmp = New DataSet
                Dim strKeyID As String
                Dim StrColnsRead(2), StrColn(2) As String

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The key and strScrMVal come from the request, read before dsOM is replaced by
                ' the stored content.
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMVal = dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") + "|" + dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")

                Dim strXMLRead As String
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        strXMLRead = DS.Tables(0).Rows(0).Item(0)
                        DS = New DataSet
                        DS = objTTDepr.FnXMLToDS(strXMLRead, "")
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                dsOM = New DataSet
                                dsOM = DS.Copy
                                ' The stored content may carry an older or empty key, so the
                                ' request's key overwrites it.
                                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                                'Assign true value to the output array
                                StrColn(0) = "-1"
                                ' The caller's stroprbrid must already be set; this call and the
                                ' OpBrID line below both read it.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = stroprbrid

                                ' Status columns for the stored record's BrID and DDCNo are copied
                                ' into the same three entity variables that FnFetchDDCDetl fills.
                                StrColnsRead = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo"))
                                If StrColnsRead(0) = "-1" Then
                                    dsTmp = objTTDepr.FnXMLToDS(StrColnsRead(1), "")
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp.Tables(0).Rows(0).Item("LstModDt"))

                                End If
                                StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                StrColn(0) = "0" 'Set failure condition 
                                StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If 'Dataset Table Rowlength check ends here
                        Else
                            'Assign false value to the output array
                            StrColn(0) = "0"
                            StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
                Return StrColn
            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Function FnChkRtnDSfrmStr(ByVal StrRtn() As String, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            Try
                Dim StrColn(2) As String
                Dim rltn As Integer
                Dim strKeyID As String
                Dim dt As DataTable = New DataTable
                Dim dsNew As New DataSet
                Dim drTBLCONTROLnew As System.Data.DataRow
                Dim dsOldCnt, dsNewCnt As New DataSet

                If StrRtn(0) = -1 Then
                    If Oprtn = "M" Then
                        dsNew = objTTDepr.FnXMLToDS(StrRtn(1), "")
                        strKeyID = dsNew.Tables(0).Rows(0).Item(0)
                        ' The marker table is dropped, leaving Table1 as the old content and
                        ' Table2 as the new content.
                        dsNew.Tables.Remove("Table")
                        If strKeyID = "from original table" Then
                            dsOldCnt = dsNew.Copy
                            dsOldCnt.Tables.Remove("Table2")
                            dsNewCnt = dsNew.Copy
                            dsNewCnt.Tables.Remove("Table1")
                        ElseIf strKeyID = "from unauthorize table" Then
                            StrColn = FnChkRtnDS(dsNew, XMLstr, "")
                            Return StrColn
                        End If
                    Else
                        ' Without a marker, "Table" is kept as the old content and "Table1" as the
                        ' new content.
                        dsNew = objTTDepr.FnXMLToDS(StrRtn(1), "")
                        dsOldCnt = dsNew.Copy
                        dsOldCnt.Tables.Remove("Table1")
                        dsNewCnt = dsNew.Copy
                        dsNewCnt.Tables.Remove("Table")
                    End If
                    dsNewCnt.DataSetName = "NewDataSet"
                    dsNewCnt.Tables(0).TableName = "ITEMDET"
                    ' Marks every new row with STATUS "U". The column is added only on the first
                    ' pass, because adding it again would throw.
                    For rltn = 0 To dsNewCnt.Tables(0).Rows.Count - 1
                        If Not dsNewCnt.Tables(0).Columns.Contains("STATUS") Then
                            dsNewCnt.Tables(0).Columns.Add("STATUS", Type.GetType("System.String"))
                        End If
                        dsNewCnt.Tables(0).Rows(rltn).Item("STATUS") = "U"
                    Next
                    dt.Columns.Add("Address", Type.GetType("System.String"))
                    drTBLCONTROLnew = dt.NewRow()
                    dt.Rows.Add(drTBLCONTROLnew)
                    dt.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsNewCnt)
                    dt.TableName = "TBLCONTROL"
                    dsNewCnt = New DataSet
                    dsNewCnt.Tables.Add(dt)
                    dsNew = New DataSet
                    dt = New DataTable
                    dt = dsOldCnt.Tables(0).Copy
                    dsNew.Tables.Add(dt)
                    dsNew.Tables(0).TableName = "DEP_tDDCEntity"
                    dt = New DataTable
                    dt = dsNewCnt.Tables(0).Copy
                    dsNew.Tables.Add(dt)
                    dsNew.DataSetName = "DETAIL"

                    ' Re-parses the request only to reuse its TBLCONTROLDEF in the rebuilt
                    ' dataset.
                    objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                    dt = New DataTable
                    dt = dsOM.Tables("TBLCONTROLDEF").Copy
                    If dsNew.Tables.Count > 0 Then
                        dsOM = New DataSet
                        dsOM = dsNew.Copy
                        dsOM.Tables.Add(dt)
                        'Assign true value to the output array
                        StrColn(0) = "-1"
                        ' Adds DBrID as an empty string, as the fetch paths do.
                        dsOM.Tables("DEP_tDDCEntity").Columns.Add("DBrID", Type.GetType("System.String"))
                        dsOM.Tables("DEP_tDDCEntity").Rows(0).Item("DBrID") = ""
                        StrColn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
                Return StrColn
            Catch ex As Exception
                Throw
            End Try
        End Function
        'For assigning the values to the Dataset
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim i As Integer
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Parses an address XML, stamps it the way FnInsUpdDDCEnty stamps the entity, without the
        ''' DELETED column, and tags it with PURPOSE, ID and SUBID. It then adds a copy of its first
        ''' table to the caller's dsAdds, which must not already hold a table with that name. The
        ''' dsAdds parameter shadows the field of the same name.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal strUnqID As String, _
                                          ByRef dsAdds As DataSet, _
                                          ByVal Purp As String, _
                                          ByVal KeyFldID As String, _
                                          ByVal SubID As String, _
                                          ByVal strAddsXml As String, _
                                          ByVal AccessdDt As String, _
                                          ByVal AccessdBy As String, _
                                          ByVal Oprtn As String)
            Dim dsAdd As DataSet
            Try
                dsAdd = New DataSet
                'Checks for the Unauthorized ment
                Dim StrColn(2) As String
                Dim dt As New DataTable
                dsAdd = objTTDepr.FnXMLToDS(strAddsXml, "")
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' As in FnInsUpdDDCEnty, a FnChkApprv reply of "0" stamps auto-approval, and
                    ' any other reply stamps the rows as pending with SENDTOEDIT "Y".
                    StrColn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If StrColn(0) = "0" Then
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                        FnAssignToDS(dsAdd, "APPROVE", "Y")
                        FnAssignToDS(dsAdd, "REJECT", "N")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsAdd, "APPROVE", "N")
                        FnAssignToDS(dsAdd, "REJECT", "")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "Y")
                    End If
                    FnAssignToDS(dsAdd, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsAdd, "CRTDDT", AccessdDt)
                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy)
                    FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt)
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp)
                FnAssignToDS(dsAdd, "ID", KeyFldID)
                FnAssignToDS(dsAdd, "SUBID", SubID)
                ' The copy keeps the parsed table's name and is what goes into the caller's
                ' dataset. The working dataset dsAdd is not added.
                dt = dsAdd.Tables(0).Copy
                dsAdds.Tables.Add(dt)
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

    End Class
End Namespace

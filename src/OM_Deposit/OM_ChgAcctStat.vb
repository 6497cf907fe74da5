' Shows and saves changes to a deposit account's freeze flag and freeze date, where the account is
' keyed by branch, product and account ID. Each public entry point parses the incoming screen XML,
' and most first call FnAssgnEvToStr. That call fills the shared string fields (operation tag,
' menu ID, unique ID, connection string, account key) and the datasets that the later steps read.
' Calls that touch the database open a connection keyed by strUnqID, branch on strOPRTN and return
' a String array with a status in element 0 and rebuilt screen XML in element 1. Edits can wait as
' pending records in the objuna store. Approval moves them into the account table through objdal,
' and rejection and delete also run through that store.
#Region "NameSpace"
Imports System.Xml
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DEPOSITS_BL
Imports THEMEPROCBS
Imports THEMEPROCBSFRW
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess
#End Region

Namespace OM_Deposit

''' <summary>
''' Almost every field is overwritten by each request, so an instance holds the state of the last
''' call it served, and methods rely on fields set earlier in the same call.
''' </summary>
Public Class OM_ChgAcctStat
    ''' <summary>
    ''' Both arrays have upper bound 2, so three elements. StrLclRet takes the results of many
    ''' helper calls and is returned directly, so an element not reassigned keeps whatever the
    ''' previous helper put there.
    ''' </summary>
    Private StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' strOPRTN is the operation tag from evOprtnTag that every Select Case branches on. strMnuID
    ''' identifies the menu whose pending records and approvals are read or written.
    ''' </summary>
    Private strXML, strScrID, strUsrID, strOPRTN, strMnuID As String
    ''' <summary>
    ''' strScrMVal is the account key joined as branch|product|account, and it identifies the
    ''' pending record of this account.
    ''' </summary>
    Private strKeyID, StringXml, strKyFlds, strScrMVal, strTblName As String
    ''' <summary>
    ''' strUnqID is user ID, screen ID and date-time joined together, and it keys the connection and
    ''' transaction in objDATxn. strPkid holds HDU_PK_ID from the TBLCONTROLDEF table.
    ''' </summary>
    Private strConn, strUnqID, strPkid As String
    Private intretval As Integer
    ''' <summary>
    ''' strbusndate is the business date written into FreezedDt when the freeze flag changes.
    ''' strscreenxml is the parsed screen dataset serialized back to XML, and the save, fetch and
    ''' delete branches re-read it.
    ''' </summary>
    Private strDtTime, strbusndate, stropbrid, strdispfld, strscreenxml, struserrole As String
    Private BlnRes As Boolean = False
    Private dsOM As DataSet
    Private colParam As Collection
    Private ColnEntVar As Collection()
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element and is only appended to or replaced, never reset, so
    ''' messages from one call can carry into the next call on the same instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private dss As DataSet
    ''' <summary>
    ''' dsobj holds the parsed screen tables and is returned by most branches. ds is filled by
    ''' FnCallFrmUIEvent and the "R" branch, and the "V" and "H" miss paths serialize it as it
    ''' stands.
    ''' </summary>
    Private dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds As New DataSet
    Private dsHis, dssel As New DataSet
    Private strLang As String
    ''' <summary>
    ''' True from each BeginTransaction until its commit or rollback. The Finally blocks roll back
    ''' whenever it is still true, which covers exceptions and paths that end without an explicit
    ''' commit or rollback.
    ''' </summary>
    Private TxnFlag As Boolean
    ''' <summary>
    ''' The account key read from the first screen table. The "U" branch overwrites it from the
    ''' pending record.
    ''' </summary>
    Private Strbrid, strprdid, stracctid As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' In the "MC" branch, this XML is queued as a pending record under _ParentMnuId before the
    ''' screen's own record, when the parent menu has none pending.
    ''' </summary>
    Private _ParentXML As String
    ''' <summary>
    ''' Helper objects, each created once per instance and used by every call.
    ''' </summary>
    Private objTheDll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Private objDraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdal As New THEMEPROCBS.DEPOSITS_DAL.DAL_ChgAcctStat
    Private objBSGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objbl As New THEMEPROCBS.DEPOSITS_BL.BL_ChgAcctStat
    Private objadd As New THEMEPROCBS.DAL_Address
    Private objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objbr As New THEMEPROCBS.BRValidation.ClsBRValidation

    ''' <summary>
    ''' Passed to FuncGetXMLString so screen XML is parsed against this schema, and copied to objbl
    ''' before each record validation.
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

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Screen XML of the parent menu, stored as the parent's pending record when ParentMnuId is not
    ''' empty.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Loads data for the screen by operation tag "M", "U", "V" or "H". Every branch ends with Exit
    ''' Function, and for any other tag the function returns Nothing. No transaction is opened, and
    ''' the Finally block closes the connection even on early exits.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strout(2) As String
            Dim dsReutRes, dsEvObj As DataSet
            dsReutRes = New DataSet
            dsEvObj = New DataSet
            ' The first table's first row holds the event values, including evJobRole, which is
            ' passed to the validations below.
            Call objXMLMsg.FuncGetXMLString(XMLStr, dsEvObj, dsReutRes, StrErrMsg)
            struserrole = dsEvObj.Tables(0).Rows(0)("evJobRole")
            ' Must run before the connection opens, because it sets strUnqID and strConn, and it
            ' also sets strOPRTN, which the Select reads.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            Call objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                ' Validates the screen, then checks for a pending record of this account. A
                ' pending record is shown if it exists. Otherwise the stored account row is
                ' loaded.
                Case "M"
                    Dim dsnameval As DataSet
                    Dim dsReutrnVal As DataSet
                    dsnameval = New DataSet
                    dsReutrnVal = New DataSet
                    ' Working copy of the screen tables built from strscreenxml, so dsobj keeps
                    ' the original parse.
                    dsnameval = objTheDll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnameval, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Only status "-1" passes. Any other status is returned as "0" with the
                    ' validation messages over the screen XML.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnameval, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                    ' Status "6" adds message P009. Any other non-"0" status means a pending
                    ' record was returned. "0" means none, so the Else path reads the account
                    ' table.
                    strout = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                    If strout(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", "en-US", "MSG"), "")
                        strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnameval, StrErrMsg)
                    ElseIf Not strout(0) = "0" Then
                        ' The pending data is nested: the first cell of the returned table holds
                        ' the screen XML, so it is unwrapped twice.
                        dsReutrnVal = objTheDll.FnXMLToDS(strout(1), "")
                        dsnameval = objTheDll.FnXMLToDS(CStr(dsReutrnVal.Tables(0).Rows(0).Item(0)), "")
                        If dsnameval.Tables(0).Rows.Count > 0 Then
                            ' The "Y"/"N" arguments differ from the table-read path at 162, which
                            ' passes "Y", "N".
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                            Dim dtRetVal As New DataSet
                            ' Copies SendToEdit, LstModBy and LstModDt into the event entries
                            ' evRecModifiedStatus, evModifiedBy and evModifiedDate, but only when
                            ' the status equals the value tested on the next line.
                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dtRetVal = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtRetVal.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtRetVal.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtRetVal.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            ' Adds branch and product description columns before the pending data
                            ' is returned.
                            dsnameval = FnAssignDescrFlds(dsnameval)
                            strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnameval, StrErrMsg)
                            FnFetchFrmDB = strout
                            Exit Function
                        End If
                    Else
                        Dim j As DataTable
                        Dim strmsg1 As String()
                        Dim dsAcct As DataSet
                        ' FnGetData reports a found row with status "1".
                        strmsg1 = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                        dsAcct = New DataSet
                        j = New DataTable
                        dsAcct = objTheDll.FnXMLToDS(strmsg1(1), "")
                        If strmsg1(0) = "1" Then
                            ' The fetched table is renamed and swapped in for dsobj's account
                            ' table, so TBLCONTROL and TBLCONTROLDEF stay in place. The Copy is
                            ' needed because a DataTable that already belongs to one DataSet
                            ' cannot be added to another.
                            dsAcct.Tables(0).TableName = "DEP_tDepAcctMst"
                            j = dsAcct.Tables(0).Copy()
                            dsobj.Tables.Remove("DEP_tDepAcctMst")
                            dsobj.Tables.Add(j)
                            ' Saves the stored Freezed and FreezedDt as PrevStatus and PrevDate.
                            ' FnCallFrmUIEvent later restores that date when the checkbox returns
                            ' to its stored value.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("PrevStatus") = dsAcct.Tables("DEP_tDepAcctMst").Rows(0).Item("Freezed")
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("PrevDate") = dsAcct.Tables("DEP_tDepAcctMst").Rows(0).Item("FreezedDt")
                            Call objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                            Dim dtRetVal2 As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "1" Then
                                dtRetVal2 = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtRetVal2.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtRetVal2.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtRetVal2.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            dsobj = FnAssignDescrFlds(dsobj)
                            strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            ' "-1" tells the caller the fetch succeeded.
                            strout(0) = "-1"
                            FnFetchFrmDB = strout
                            Exit Function

                        Else
                            ' No account row was found: status "0" with message V017 appended.
                            strout(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                            strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnameval, StrErrMsg)
                            FnFetchFrmDB = strout
                            Exit Function

                        End If
                    End If
                    ' Reached after status "6", or when the unwrapped pending dataset had no rows.
                    ' In the latter case, the message becomes element 1 of the last validation
                    ' result.
                    If Not strout(0) = "6" Then
                        StrErrMsg = StrLclRet(1)
                    End If
                    strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnameval, StrErrMsg)
                    FnFetchFrmDB = strout
                    Exit Function

                ' Loads the pending record directly by HDU_PK_ID, with no validation, and returns
                ' the pending data rather than the screen data.
                Case "U"
                    '---Fetch the primary key from dsobj---'
                    Dim strRes As String()
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' The returned XML's first table carries the pending screen XML in its first
                    ' cell, which is unwrapped at the next step.
                    strRes = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(strRes(1), "")

                    Dim dsout1 As DataSet
                    Dim strscreenxml1 As String
                    dsout1 = New DataSet
                    dsout1 = objTheDll.FnXMLToDS(CStr(dsobj.Tables(0).Rows(0).Item(0)), "")
                    Call objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")

                    ' The key fields are replaced with the pending record's values, so the status
                    ' lookup below reads that account rather than the one on the screen.
                    Strbrid = dsout1.Tables(0).Rows(0).Item("BrID")
                    stracctid = dsout1.Tables(0).Rows(0).Item("AcctID")
                    strprdid = dsout1.Tables(0).Rows(0).Item("PrdID")
                    Dim dtRetVal3 As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "1" Then
                        dtRetVal3 = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtRetVal3.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtRetVal3.Tables(0).Rows(0).Item("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtRetVal3.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    strscreenxml1 = objXMLMsg.FuncSetXMLString(ColnEntVar, dsout1, StrErrMsg)
                    strout(0) = "-1"
                    strout(1) = strscreenxml1
                    FnFetchFrmDB = strout
                    Exit Function
                ' Same validate-then-read pattern as the table path of "M", except that a miss
                ' appends P019 and serializes the ds field.
                Case "V"
                    Dim dsobjout As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If

                    Dim Init() As String
                    Init = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                    If Init(0) = "1" Then
                        dsobjout = objTheDll.FnXMLToDS(Init(1), "")
                        ' Renamed so that FnAssignDescrFlds and the screen find the row under
                        ' DEP_tDepAcctMst.
                        dsobjout.Tables(0).TableName = "DEP_tDepAcctMst"
                        Call objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim dtRetVal4 As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            dtRetVal4 = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtRetVal4.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtRetVal4.Tables(0).Rows(0).Item("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtRetVal4.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        dsobjout = FnAssignDescrFlds(dsobjout)
                        strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjout, StrErrMsg)
                        strout(0) = "-1"
                        FnFetchFrmDB = strout
                        Exit Function
                    Else
                        ' No row found: status "0" with P019, built over ds, which holds whatever
                        ' an earlier call on this instance stored there.
                        strout(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        FnFetchFrmDB = strout
                        Exit Function
                    End If
                ' Returns the history rows for HDU_PK_ID, with a copy of TBLCONTROLDEF added so
                ' the screen gets its control row back. No description columns are added here.
                Case "H"
                    Dim dsobjhis As New DataSet
                    Dim dtobjData As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If Not StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim Init1() As String
                    ' FnGetHist reports success with status "-1".
                    Init1 = objdal.FnGetHist(strUnqID, strPkid)
                    If Init1(0) = "-1" Then
                        dsobjhis = objTheDll.FnXMLToDS(Init1(1), "")
                        ' A copy is needed because the table still belongs to dsobj.
                        dtobjData = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsobjhis.Tables.Add(dtobjData)
                        Call objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim dtRetVal5 As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            dtRetVal5 = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dtRetVal5.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dtRetVal5.Tables(0).Rows(0).Item("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dtRetVal5.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjhis, StrErrMsg)
                        strout(0) = "-1"
                        FnFetchFrmDB = strout
                        Exit Function
                    Else
                        strout(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")
                        strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        FnFetchFrmDB = strout
                        Exit Function
                    End If
            End Select
        Catch ex As Exception
            ' Rethrows with the original stack trace. The Finally block still closes the
            ' connection.
            Throw
        Finally
            ' Runs on every exit path, including each Exit Function.
            Call objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves ("MC"), approves ("A") or rejects ("R") a change, each inside a read-committed
    ''' transaction. The Finally block rolls back whenever TxnFlag is still true and then closes the
    ''' connection. For any other tag, nothing is assigned and the function returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            Dim dsReutRes As DataSet
            Dim dsConfig As DataSet
            Dim strnewXml As String
            ' Sets strOPRTN, strUnqID and strConn, which the next line and the Select depend on.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            Call objDATxn.FuncCreateConnection(strUnqID, strConn)
            dsReutRes = New DataSet
            dsConfig = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLStr, dsConfig, dsReutRes, StrErrMsg)
            struserrole = dsConfig.Tables(0).Rows(0).Item("evJobRole")

            Select Case strOPRTN
                ' Saves the screen. Without an approval requirement it writes straight to the
                ' account table. Otherwise it writes and then queues a pending record, or it
                ' replaces a pending record that already exists. ivalid_flag starts at "-1" and
                ' drops to "0" at the first failed step.
                Case "MC"
                    Dim strScreenValue As String
                    Dim ivalid_flag As String
                    Dim strUnAuth As String() : Dim strRes As String() : Dim rno As Integer = 0
                    Dim dsnew As DataSet
                    Dim strrecstat As String = "Y" : ivalid_flag = "-1"
                    dsnew = New DataSet
                    ' TxnFlag is set on the same line, so an exception anywhere below leads the
                    ' Finally block to roll back.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dataReadCommitted) : TxnFlag = True
                    dsnew = objTheDll.FnXMLToDS(strscreenxml, "")
                    strnewXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' On failure, the branch at 402 returns the messages with neither commit nor
                    ' rollback. TxnFlag is still true, so the Finally block rolls back.
                    strUnAuth = objbl.FnRecValdtn(strUnqID, strnewXml, struserrole)
                    If strUnAuth(0) = "-1" Then
                        strConn = objsys.GetCnStr
                        ' Status "0" from FnChkApprv leads to an immediate write. Any other status
                        ' sends the change through the pending-record path.
                        strUnAuth = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' The value written is the working copy parsed from strscreenxml.
                        strScreenValue = objTheDll.FnDSToXML(dsnew)
                        If strUnAuth(0) = "0" Then
                            StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, strScreenValue, strDtTime, strUsrID, strrecstat, rno, strOPRTN, strLang)
                            If Not StrLclRet(0) = "-1" Then
                                ivalid_flag = "0"
                            End If
                        Else
                            strRes = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            ' "0" means this account has no pending record yet.
                            If strRes(0) = "0" Then
                                StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, strScreenValue, strDtTime, strUsrID, strrecstat, rno, strOPRTN, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    ivalid_flag = "0"
                                End If
                                ' Pending records are inserted only after the account update
                                ' succeeded.
                                If StrLclRet(0) = "-1" Then
                                    ' With a parent menu, the parent's pending record is checked
                                    ' first. If it has none, the parent XML is queued, and then
                                    ' this screen's record follows if that insert succeeds. If a
                                    ' parent record already exists, only this screen's record is
                                    ' inserted.
                                    If Not (_ParentMnuId = "") Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid)
                                        If (StrLclRet(0) = "0") Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                                If Not StrLclRet(0) = "-1" Then
                                                    ivalid_flag = "0"
                                                End If
                                            Else
                                                ivalid_flag = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If Not StrLclRet(0) = "-1" Then
                                                ivalid_flag = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If Not StrLclRet(0) = "-1" Then
                                            ivalid_flag = "0"
                                        End If
                                    End If
                                End If
                            Else
                                ' A pending record already exists, so the business-rule validation
                                ' runs before it is replaced.
                                StrLclRet = objbr.FnBrValidation(strMnuID, strscreenxml, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
                                ' Compares against the number -1, so VB converts element 0 to a
                                ' number, and a non-numeric status throws InvalidCastException.
                                If StrLclRet(0) = -1 Then
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                    If Not StrLclRet(0) = "-1" Then
                                        ivalid_flag = "0"
                                    End If
                                Else
                                    If Not StrLclRet(0) = "-1" Then
                                        ivalid_flag = "0"
                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        ivalid_flag = "0"
                                    End If
                                End If
                            End If
                        End If
                        ' Commit only if no step lowered the flag. A failure rolls back and
                        ' returns the failing helper's messages.
                        If ivalid_flag = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID) : TxnFlag = False
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID) : TxnFlag = False
                            StrErrMsg = StrLclRet(1)
                        End If
                    Else
                        StrErrMsg = strUnAuth(1)
                        ivalid_flag = "0"
                    End If
                    ' Element 0 carries the flag, so the caller sees "-1" on success and "0"
                    ' otherwise.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = ivalid_flag
                    FnSetToDB = StrLclRet
                ' Approves the pending change. FnApprove statuses "2" to "5" map to messages P014,
                ' P007, V040 and P008 and force a rollback. For example, "3" gives P007, delFlg
                ' becomes true, the transaction rolls back and element 0 becomes "0".
                Case "A"
                    Dim dsFinal, dsnew, dsOLD As DataSet
                    Dim strrecstat As String : Dim rno, i As Integer
                    Dim strMsgnum As String
                    Dim strFinalResult, strFinalResult1 As String()
                    dsFinal = New DataSet : dsnew = New DataSet
                    dsOLD = New DataSet
                    strrecstat = "N"
                    rno = 1
                    ' Preset to "-1" so the delete check at 449 passes when FnApprove did not
                    ' return "1". delFlg blocks the commit in that case.
                    strFinalResult = New String(2) {}
                    Dim delFlg As Boolean = False
                    StrLclRet(0) = "-1"
                    strFinalResult(0) = "-1"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dataReadCommitted) : TxnFlag = True
                    strFinalResult1 = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strFinalResult1(0) = "1" Then
                        dsFinal = objTheDll.FnXMLToDS(strFinalResult1(1), "")
                        ' The pending screen XML sits in the first cell of the approval result.
                        dsnew = objTheDll.FnXMLToDS(CStr(dsFinal.Tables(0).Rows(0).Item(0)), "")
                        dsOLD = dsnew.Copy()
                        ' Starts at column 1 because column 0 holds the nested XML. Each remaining
                        ' approval value is written onto every row of the first table.
                        For i = 1 To dsFinal.Tables(0).Columns.Count - 1
                            Call FnAssignToDS(dsOLD, dsFinal.Tables(0).Columns(i).ToString, CStr(dsFinal.Tables(0).Rows(0).Item(i)))
                        Next
                        strXML = objTheDll.FnDSToXML(dsOLD)
                        ' Written with record status "N" and level 1, and then the pending record
                        ' is deleted. Both must return "-1" for a commit.
                        StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strrecstat, rno, strOPRTN, strLang)
                        strFinalResult = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" Then
                            strMsgnum = "P003"
                        End If
                    ElseIf strFinalResult1(0) = "2" Then
                        strMsgnum = "P014"
                    ElseIf strFinalResult1(0) = "3" Then
                        strMsgnum = "P007"
                    ElseIf strFinalResult1(0) = "4" Then
                        strMsgnum = "V040"
                    ElseIf strFinalResult1(0) = "5" Then
                        strMsgnum = "P008"
                    End If
                    If strMsgnum = "P014" Or strMsgnum = "P007" Or strMsgnum = "V040" Or strMsgnum = "P008" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgnum, "PROCESS", objTheDll.FNReadResource(strMsgnum, "en-US", "MSG"), "")
                        delFlg = True
                    End If
                    ' For example, an update result of "-1", a delete result of "-1" and no delFlg
                    ' lead to a commit with P003.
                    If StrLclRet(0) = "-1" And strFinalResult(0) = "-1" And Not delFlg Then
                        objDATxn.FuncCommitTransaction(strUnqID) : TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgnum, "PROCESS", objTheDll.FNReadResource(strMsgnum, "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID) : TxnFlag = False
                        StrLclRet(0) = "0"
                        ' Keeps the appended message when the helper gave no text.
                        If Not StrLclRet(1) = "" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet

                ' Rejects the pending change and writes the screen with record status "R" and
                ' level 0. The update runs even if FnReject failed, and in that case the reject
                ' result replaces the update result.
                Case "R"
                    Dim strrecstat As String
                    strrecstat = "R" : Dim intLvlNo As Integer
                    intLvlNo = 0
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dataReadCommitted) : TxnFlag = True
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    ' Kept apart because StrLclRet is reassigned on the next call.
                    Dim strRejRet As String() = StrLclRet

                    ds = objTheDll.FnXMLToDS(strscreenxml, "")
                    strXML = objTheDll.FnDSToXML(ds)
                    StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strrecstat, intLvlNo, strOPRTN, strLang)
                    If Not strRejRet(0) = "-1" Then
                        StrErrMsg = strRejRet(1)
                        StrLclRet = strRejRet
                    End If
                    ' Only a "-1" result commits. Any other result ends with TxnFlag still true,
                    ' so the Finally block rolls back.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID) : TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID) : TxnFlag = False
                        End If
                    End If

                    ' Rebuilt here so that the failure path also returns the screen XML with its
                    ' messages.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                Call objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            Call objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles screen events, and only the CHKFreezed control changes data. No connection is
    ''' opened, and the Object result is the StrRet array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False) As Object

        Try
            ' Parses into the ds field. The call on the next line then sets strbusndate, which is
            ' used below.
            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)

            ' Both arms reduce to one rule: if the new Freezed value equals PrevStatus, FreezedDt
            ' gets PrevDate back, and otherwise it gets the business date. For example, PrevStatus
            ' "N" with the box ticked to "Y" gives the business date, and unticking it back to "N"
            ' restores PrevDate.
            If ctrlname = "CHKFreezed" Then
                ' A blank PrevStatus counts as "N", which is how a new account with no stored
                ' status compares.
                If ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "" Then
                    ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "N"
                End If
                If ds.Tables("DEP_tDepAcctMst").Rows(0)("Freezed") = "Y" Then
                    If ds.Tables("DEP_tDepAcctMst").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then
                        ' Writes through Tables(0), which the code treats as the account table.
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0)("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If

                ElseIf ds.Tables("DEP_tDepAcctMst").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then

                    ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0)("PrevDate")
                Else
                    ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                End If
            End If
            ' Always reports success, and the updated ds is returned as screen XML.
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes an account for tag "D": pending records first, then the account row, in one
    ''' transaction. For any other tag, no database change is made and the screen XML is returned
    ''' with status "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try  'To handle exceptions which would occur
            ' Preset to success, and lowered to "0" only on rollback.
            StrRet(0) = "-1"
            'To make sure CI string gets broken and remains as an event collection
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            Call objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim strProcessTable As String
            Dim p_delstrGCid As Object
            Dim P_delstrPID As Object
            Dim P_delstrBRId As Object
            Dim dsDelobj As New DataSet
            ' The key is taken from strscreenxml, which is set by the call above.
            dsDelobj = objTheDll.FnXMLToDS(strscreenxml, "")
            ' VB names are case-insensitive, so this assigns the variable declared as
            ' P_delstrBRId.
            p_delstrBRId = dsDelobj.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
            P_delstrPID = dsDelobj.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            p_delstrGCid = dsDelobj.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            strXML = objTheDll.FnDSToXML(dsDelobj)

            strProcessTable = strOPRTN
            Select Case strProcessTable
                Case "D"
                    Call objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.dataReadCommitted) : TxnFlag = True
                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                    ' If removing pending records fails, the account delete is skipped and the
                    ' transaction rolls back.
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnDelchgAccStat(strUnqID, strMnuID, strXML, strOPRTN, p_delstrBRId, P_delstrPID, p_delstrGCid, strLang)
                        If StrLclRet(0) = "-1" Then
                            ' This message text is read in strLang, while the other messages in
                            ' this class use en-US.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        Else
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        Call objDATxn.FuncCommitTransaction(strUnqID) : TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID) : TxnFlag = False
                        StrRet(0) = "0"
                    End If

            End Select

            ' The returned XML carries the messages over dsobj.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch
            Throw
        Finally
            ' Covers exceptions thrown between begin and commit.
            If TxnFlag Then
                Call objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            Call objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Adds DBrID, DPrdID and DAcctID columns to the account table's first row and fills the first
    ''' two from FnGetDesc, using the key fields of the current call. On a status other than "-1",
    ''' the dataset is returned unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet) As DataSet

        Dim dtsDescr As DataSet
        Dim strRes As String()
        Try
            dtsDescr = New DataSet
            strRes = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, stracctid)
            If strRes(0) = "-1" Then
                dtsDescr = objTheDll.FnXMLToDS(strRes(1), "")
                ' Only DBrID is checked, so the three columns are added together the first time.
                ' DAcctID is created but left empty.
                If Not ds.Tables("DEP_tDepAcctMst").Columns.Contains("DBrID") Then
                    ds.Tables("DEP_tDepAcctMst").Columns.Add("DBrID")
                    ds.Tables("DEP_tDepAcctMst").Columns.Add("DPrdID")
                    ds.Tables("DEP_tDepAcctMst").Columns.Add("DAcctID")
                End If
                ds.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = dtsDescr.Tables(0).Rows(0).Item("BrName")
                ds.Tables("DEP_tDepAcctMst").Rows(0).Item("DPrdID") = dtsDescr.Tables(0).Rows(0).Item("Prddesc")
            End If
            Return ds
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a blank screen without database access. It sets the task name and copies the
    ''' operator branch from evBrId into OprBrID and the account's BrID. FnAssgnEvToStr is not
    ''' called, so the fields of the previous call stay as they were.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim dsDataSet As DataSet
        Try
            dsDataSet = New DataSet
            Dim strresult As String()
            strresult = New String(2) {}
            ' Names the dataset DETAIL before the parse fills its tables.
            dsDataSet.DataSetName = "DETAIL"
            Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDataSet, StrErrMsg, _ScrXmlSchema)

            objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "DisFrezdDt")
            dsDataSet.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDataSet.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strresult(0) = "-1"
            strresult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDataSet, StrErrMsg)
            Return strresult
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Fetches list items for strPurpose through objsys with empty value collections, and returns
    ''' them as XML. No connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsFetch, dsEvent As New DataSet
        Dim colValue, colConValue As New Collection
        Try
            Call objXMLMsg.FuncGetXMLString(strxml, dsEvent, dsFetch, StrErrMsg)
            strScrID = dsEvent.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvent.Tables(0).Rows(0).Item("evUsrId")
            strDtTime = dsEvent.Tables(0).Rows(0).Item("evDateTime")
            ' Spaces are kept here, while FnAssgnEvToStr strips them, so the same event gives
            ' different keys when its date-time contains spaces.
            strUnqID = strUsrID & strScrID & strDtTime
            dsFetch = objsys.FnRtnListItem(strUnqID, strPurpose, colValue, colConValue)
            Return objTheDll.FnDSToXML(dsFetch)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' This function will break the CI into collection and datasets according to their events
    ''' </summary>
    ''' <param name="strXML">
    '''         strXML : CI field
    ''' </param>
    ''' <param name="Coln">
    '''         Coln : Collection of events
    ''' </param>
    ''' <param name="DS">
    '''         DS : Dataset of events
    ''' </param>
    ''' <remarks>
    ''' Event comprises of 
    ''' 1. Screen Name
    ''' 2. Screen field XML Value
    ''' 3. Screen field value
    ''' 4. Screen field data type
    ''' </remarks>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
        ' Parses the message twice: first with the screen schema into Coln and DS, then again into
        ' dsTmp for the event row. Then it copies the event values and the account key into the
        ' fields. It needs BrID, AcctID and PrdID in DS's first table, ApplntLName in
        ' DEP_tDepAcctMst and HDU_PK_ID in TBLCONTROLDEF. If any of these is missing, the call
        ' throws.
        Try
            ' DS is ByRef, so the caller's dataset, usually dsobj, is replaced with a fresh one.
            DS = New DataSet
            Dim dsTmp As New DataSet
            'Call the fucntion to Break the CI into DS and Collection 
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            'Extract the Configurable items and assign to corresponding variables
            objXMLMsg.FuncGetXMLString(strXML, dsTmp, DS, StrErrMsg)

            strScrID = dsTmp.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsTmp.Tables(0).Rows(0).Item("evUsrId")
            strOPRTN = dsTmp.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTmp.Tables(0).Rows(0).Item("evMnuId")

            strLang = dsTmp.Tables(0).Rows(0).Item("evUsrBrwLang")
            strDtTime = dsTmp.Tables(0).Rows(0).Item("evDateTime")


            strTblName = DS.Tables(0).TableName
            ' For example, user "U1", screen "S2" and date-time "A B" give "U1S2A B", which
            ' becomes "U1S2AB" after the next line.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            ' Every later FuncCreateConnection in this call uses this string.
            strConn = objBConfg.GetCnStr
            Strbrid = DS.Tables(0).Rows(0).Item("BrID")
            stracctid = DS.Tables(0).Rows(0).Item("AcctID")
            strprdid = DS.Tables(0).Rows(0).Item("PrdID")
            strbusndate = dsTmp.Tables(0).Rows(0).Item("evBusnsDt")
            stropbrid = dsTmp.Tables(0).Rows(0).Item("evBrId")
            strdispfld = DS.Tables("DEP_tDepAcctMst").Rows(0).Item("ApplntLName")
            ' For example, BrID "001", PrdID "SB" and AcctID "12345" give "001|SB|12345", which is
            ' the key used for the pending records.
            strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' A serialized snapshot. Later changes to DS are not reflected in it.
            strscreenxml = objTheDll.FnDSToXML(DS)
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns nothing. Its effect is on DSet, whose first table gets the column if it is missing
    ''' and then the value on every row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        'Adds a particular field to the dataset(Specifically designed to add a Field with default values and also to add unnoticed custom fields)
        'DSet         :This is the Dataset which has one Datatable which needs to be modified
        'ItmName      :The name of the field which is to be added
        'ItmVal       :Default Value of the field

        Dim blnValid As Boolean = False 'Variable to check whether the field already exists in the dataset or not
        Dim intCnt As Integer
        Try
            ' A linear search by exact, case-sensitive name.
            For intCnt = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intCnt).ColumnName = ItmName Then
                    blnValid = True
                    Exit For
                End If
            Next

            ' A new column is typed as String, so values added this way are stored as text.
            If Not blnValid Then
                'To add a custom column and name it according to the incoming parameter
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            ' Every row gets the same value. For example, a two-row table gets ItmVal in both
            ' rows. An empty ItmName writes nothing.
            For intCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmName = "" Then
                    DSet.Tables(0).Rows(intCnt).Item(ItmName) = ItmVal.ToString()
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace

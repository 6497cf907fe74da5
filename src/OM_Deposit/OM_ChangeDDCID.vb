Imports System.Xml
Imports THEMEPROCBS
Imports THEMEPROCBSFRW
Imports TTDataAccess.FRW.TTDataAccess

Namespace OM_Deposit
    Public Class OM_ChangeDDCID

#Region " Variables "

        ''' <summary>
        ''' Passed to every FuncGetXMLString call and handed to objBL and objDAL as their
        ''' ScrXmlSchema, so a parse in one method sets the schema that later calls in this instance
        ''' use.
        ''' </summary>
        Private XMLSchema As String
        ''' <summary>
        ''' Context values (user, menu, branch, dates, record status) taken from the screen XML.
        ''' They are read with FnRtnEntColValue, changed with FnChngEntColValues and written back
        ''' into each reply by FuncSetXMLString.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private strLang As String
        ''' <summary>
        ''' FnDeleteFrmDB sets this to "Y" and FnFetchHDU's catch tests for "Y". FnApprove and
        ''' FnReject assign the Booleans True and False to it, which are stored as the text "True"
        ''' and "False", and their catch and finally blocks compare against "True".
        ''' </summary>
        Private strTxnFlg As String = "N"
        ''' <summary>
        ''' Takes HDU_PK_ID in FnUpdMstDDCID and is used there to delete the draft once a GC confirm
        ''' succeeds.
        ''' </summary>
        Private strKeyID As String
        ''' <summary>
        ''' Key of the pending entry. FnAssgnEvToStr builds it as BrID|PrdID|AcctID (for example
        ''' "001|P1|A9"), and FnSetDraft overwrites it with BrID|DDCID.
        ''' </summary>
        Private strScrMVal As String 'scruturemval
        Private strConn As String
        Private StrErrMsg As String
        Private strScrID As String
        Private strUsrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private strLogDt As String
        ''' <summary>
        ''' Connection key used by every objTxn call. FnAssgnEvToStr builds it from user id, menu id
        ''' and evDateTime with the spaces removed: user "U1", menu "M5" and time text "a b" give
        ''' "U1M5ab".
        ''' </summary>
        Private strUnqID As String
        Private strTblName As String
        Private strkyflds As String
        ''' <summary>
        ''' HDU_PK_ID from TBLCONTROLDEF. It identifies the draft, pending or history entry that
        ''' FnFetchHDU loads, and it is written back into reloaded data so that later saves target
        ''' the same entry.
        ''' </summary>
        Private strpkid As String
        ''' <summary>
        ''' First cell of the first table's first row. It is passed as the display-fields argument
        ''' when pending entries are inserted, updated or rejected.
        ''' </summary>
        Private strdispflds As String
        Private strdrft() As String
        Private dsdrft As New DataSet
        Private strhis() As String 'unused variable
        ''' <summary>
        ''' Operating branch taken from evBrId. It scopes pending-entry lookups and fills HdnOprBrID
        ''' in reloaded data.
        ''' </summary>
        Private stroprbrid As String
        Private dsobj As New DataSet
        Private ds As New DataSet
        Private dshis As New DataSet
        Private strDatetime As String
        Private strunqdt As String
        ''' <summary>
        ''' Shared three-slot result array. FnFetchDetls decides its outcome from whichever call
        ''' wrote here last, and FnApprove and FnReject return it directly.
        ''' </summary>
        Private StrLclRet(2) As String
        Private strretval As String
        ''' <summary>
        ''' Edit flag ("Y" or "N") passed to FnUpdDDCID. FnUpdMstDDCID sets it per branch, and
        ''' FnSetToDB hands its current value to FnConfirm.
        ''' </summary>
        Private sedit As String
        Private LogDt As String
        Private dt As New DataTable
        ''' <summary>
        ''' True while FnUpdMstDDCID has a transaction open. Its finally block rolls back whenever
        ''' this is still True.
        ''' </summary>
        Private TxnFlag As Boolean = False
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' FnUpdMstDDCID checks this: when it is non-empty, a new pending entry is also filed under
        ''' the parent menu.
        ''' </summary>
        Private _ParentMnuId As String
        Private objAdds As New DAL_Address
        Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Private objBL As New DEPOSITS_BL.BL_ChangeDDCID
        Private objDAL As New DEPOSITS_DAL.DAL_ChangeDDCID
        Dim objIRC As New clsIRC_IntRoutine
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Private objbr As New BRValidation.ClsBRValidation
        Private objDrafts As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        Private objparam As New THEMEPROCBS.clsintparam
        'Report
        Private objViewReport As New THEMEPROCBS.OM_Reports.Report
        Private objReports As New THEMEPROCBS.DAL_Reports.DAL_ViewReport
#End Region
#Region " Properties "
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

        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the same field as ScrXmlSchema, so setting the caption replaces the
        ''' schema.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal value As String)
                XMLSchema = value
            End Set
        End Property

        Public Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value

            End Set
        End Property

#End Region

#Region "FncGets"
        ''' <summary>
        ''' Loads data for display. Every tag first passes through FnAssgnEvToStr, so the class
        ''' fields reflect this request before the Select runs.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                Dim temp(2) As String
                '********************************                                                          
                '1.Extract Information From XML.User id, action tag, approot name, schema name,
                '2.Extract From database Procedure name,Data Access Layer dll name, Business access
                ' layer dll ,Message reference File
                '********************************
                Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                '********************************
                '3.Create Database Connection
                '********************************
                Call objTxn.FuncCreateConnection(strUnqID, strConn)
                '********************************
                '3.Check Entitlements if user can add,modify,delete a record
                '********************************
                Select Case strOPRTN
                    ' These tags go to FnView, which sends V and M through key validation and U and
                    ' H to the pending/history fetch; G opens the draft below.
                    Case "V", "U", "M", "H"
                        temp = FnView(strUnqID, XMLStr)
                    Case "G"
                        ' A draft row's first cell holds the XML of the whole screen data set
                        ' saved by FnSetDraft, so it is parsed twice: once to get the row, once to
                        ' get the saved data set.
                        strpkid = CType(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)
                        strdrft = objDrafts.FnGetDraft(strUnqID, strpkid)
                        ds = objTTDepr.FnXMLToDS(strdrft(1), "")
                        If ds.Tables.Count > 0 Then
                            If ds.Tables(0).Rows.Count > 0 Then
                                dsdrft = objTTDepr.FnXMLToDS(CType(ds.Tables(0).Rows(0).Item(0), String), "")
                                ' Puts the draft key back into the reloaded data. FnSetDraft
                                ' updates this draft instead of inserting a new one whenever
                                ' HDU_PK_ID is non-empty.
                                dsdrft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strpkid
                                temp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrft, StrErrMsg)
                                temp(0) = "-1"
                            End If
                        End If

                    ' These tags, and any unknown tag, return the array with both slots left as
                    ' Nothing.
                    Case "R", "C", "A", "MC"

                    Case Else
                End Select
                '********************************
                '7.Return Schema File and the DataSet
                '********************************
                Return temp


                '********************************
                'Add a catch block to catch any unknown exceptions
                '********************************
            Catch Ex As Exception
                Throw
            Finally
                ' Runs on success and on exception, so the connection opened above is always
                ' closed once FnAssgnEvToStr and the connection call have run.
                Call objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Saves data. The confirm family goes to FnConfirm and the draft tags go to FnSetDraft,
        ''' over a connection opened here and closed in Finally.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

            Dim temp(2) As String

            Try

                Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

                Call objTxn.FuncCreateConnection(strUnqID, strConn)

                '********************************
                '1.Check user action requested through UI
                '********************************
                Select Case strOPRTN
                    ' These are the same five tags that FnConfirm tests before calling
                    ' FnUpdMstDDCID.
                    Case "NC", "MC", "A", "GC", "R"
                        '********************************
                        '2.User Requested Confirm
                        '********************************
                        temp = FnConfirm(strUnqID, XMLStr, strLogDt, strUsrID, sedit)
                    Case "NF", "GF"
                        '********************************
                        '3.Save Data As Draft
                        '********************************
                        temp = FnSetDraft(strUnqID, XMLStr) '1 TBL&APPROOT
                    ' Unlisted tags return an array whose slots are all Nothing.
                    Case Else
                End Select

                Return temp

            Catch Ex As Exception
                Throw
            Finally
                Call objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Calls Developer Call event Function
        ''' </summary>
        ''' <param name="XMLStr">Current Focus XML is Requested</param>
        ''' Value Depends on request of Call event                      
        ''' <remarks>Function Needs to be customised according to requriment</remarks>
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
            ' Returns the screen XML of the request as it came.
            Try
                ' No connection is opened on this path. The request is parsed and sent back with
                ' the status "-1".
                Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                Return StrLclRet
            Catch Ex As Exception
                '********************************
                'Close the Database connection
                '********************************
                Call objTxn.FuncCloseConnection(strUnqID)
                Throw
            Finally
                Call objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Prepares a blank screen by stamping the login branch and business date into the first
        ''' rows of the data tables.
        ''' </summary>
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try
                Dim temp(2) As String
                dsobj = New DataSet
                '********************************
                '1.Extract data from XMLStr and move to ColnEntVar() and dsobj
                ds = New DataSet
                '********************************
                Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                ' The menu id comes from the context. strUsrID and strDatetime in the key below
                ' are whatever an earlier parse in this instance left in those fields.
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strUnqID = strUsrID & strMnuID & strDatetime

                strConn = objBConfg.GetCnStr
                '********************************
                '1.START TRANSACTION
                '********************************

                Call objTxn.FuncCreateConnection(strUnqID, strConn)
                '********************************
                '2.Fetch Important Params To be used By user
                '********************************
                Dim rtn() As String = objDAL.FnGetPrdID(strUnqID, strMnuID)
                '********************************
                '3.Set the Values in Dataset and ColnEvrVar
                '********************************
                dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' HdnOprBrID and the ledger BrID both get evBrId. Both tables must already hold a
                ' row 0, or this assignment throws.
                dsobj.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                temp(0) = "-1"
                temp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                '********************************
                '12.Return schema file and Dataset to User Interface
                '********************************
                Return temp
            Catch Ex As Exception
                Throw
            Finally
                '********************************
                '4.Close the Database connection
                '********************************
                Call objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Runs key validation and then FnUpdDDCID with its last argument False inside one
        ''' transaction. It commits only when both return "-1" and rolls back otherwise.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
            Dim strCaption As String
            Dim strEdit As String
            Dim strDelXml As String
            Try
                Dim Rtn(2) As String
                Dim temp(2) As String
                '********************************
                '1.Extract Information From XML.User id, action tag, menu id, log date, language
                '********************************
                Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                '********************************
                '3.Create Database Connection
                '********************************
                strConn = objBConfg.GetCnStr
                ' This key is built from evLogDt as it stands, while FnAssgnEvToStr builds it from
                ' evDateTime with the spaces removed.
                strUnqID = strUsrID & strMnuID & strLogDt
                Call objTxn.FuncCreateConnection(strUnqID, strConn)
                '********************************
                '4.STart Transactions
                '********************************
                Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommit)
                ' Tells the catch block that a transaction is open and must be rolled back.
                strTxnFlg = "Y"
                '******************************************
                '5.User Defined Validation Other Than Entitlements
                '******************************************
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = strCaption
                ' A status other than "-1" skips the update and rolls back. Rtn(1) then carries
                ' the validation reply to the caller.
                Rtn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                If Rtn(0) = "-1" Then
                    '******************************************
                    '7.Perform Delete on Main Data
                    '******************************************
                    objDAL.ScrXmlSchema = XMLSchema
                    Rtn = objDAL.FnUpdDDCID(strUnqID, XMLStr, strLogDt, strUsrID, strEdit, False)
                    If Rtn(0) = "-1" Then
                        '******************************************
                        '9.Commit transactions
                        '******************************************
                        objTxn.FuncCommitTransaction(strUnqID)
                        temp(0) = "-1"
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                        temp(0) = "0"
                    End If
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    temp(0) = "0"
                End If
                '********************************
                '10.Send output to Bus layer
                '********************************
                temp(1) = Rtn(1)
                Return temp
            Catch Ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Writes one row of control-behaviour flags into TBLOMTASK. It reuses the last row unless
        ''' IsNewDataRow is set, in which case it appends a row.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                               Optional ByVal yRnEnable As Char = Nothing, _
                               Optional ByVal yRnVisible As Char = Nothing, _
                               Optional ByVal yRnReadOnly As Char = Nothing, _
                               Optional ByVal yRnRowHide As Char = Nothing, _
                               Optional ByVal yRnClearCtl As Char = Nothing, _
                               Optional ByVal FocusToCtlID As String = Nothing, _
                               Optional ByVal IsNewDataRow As Boolean = False)

            Try
                Dim CurRow As Integer
                ' With 2 rows, CurRow is 1. With IsNewDataRow it becomes 2, and since Count 2 <= 2
                ' a row is added at index 2. On an empty table without IsNewDataRow, CurRow stays
                ' -1 and the Rows access below throws.
                CurRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    CurRow = CurRow + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= CurRow Then
                        Dim dr As DataRow
                        dr = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If

                End If
                dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("CTLID") = CtlID
                ' An omitted Char is ChrW(0), so each omitted flag is written as an empty string
                ' rather than left unchanged.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("CLEARCTL") = ""
                End If
                ' In Visual Basic an empty string equals Nothing, so both an omitted and an empty
                ' FocusToCtlID write "".
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(CurRow).Item("FOCUSTOCTRL") = ""
                End If
            Catch Ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' This Function Will Fetch Detials For View
        ''' </summary>
        ''' <param name="XMLStr"></param>
        ''' <returns></returns>
        ''' <remarks>01/>This Function Will Verify Key Values
        ''' 02/>If State is Master It'll Call FnFetchDetails
        ''' 03/>If State Is Draft, UN-Auth, Hist it'll call FnFetchHDU</remarks>
        Public Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            ' Reparses XMLStr, which refreshes ColnEntVar and dsobj before the branch below.
            Try
                Dim temp(2) As String

                Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                Select Case strOPRTN
                    Case "V", "M"
                        '******************************************
                        '2.Enhance the Control Value Only When Needed With User Entered Values
                        '******************************************
                        objBL.ScrXmlSchema = XMLSchema
                        ' The caption is set to the schema text here, the same value passed as
                        ' ScrXmlSchema.
                        objBL.ScrXmlCaption = XMLSchema
                        temp = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If temp(0) = "-1" Then
                            '********************************
                            '3.Fetch Details Of User Selected Key
                            '********************************
                            temp = FnFetchDetls(strUnqID, XMLStr)
                        End If
                    ' FnFetchFrmDB handles G itself, so from there only U and H arrive here.
                    Case "G", "U", "H"
                        '********************************
                        'Fetch the Previous/Next Stage Information
                        '********************************
                        objBL.ScrXmlSchema = XMLSchema
                        temp = FnFetchHDU(strUnqID, XMLStr)
                    ' A and R return the array with both slots left as Nothing.
                    Case "A"
                    Case "R"
                End Select
                Return temp
            Catch Ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' For M, it shows either a pending copy of the record or the stored DDCID over the user's
        ''' keys. For V, it replaces the ledger table with the stored row. Both then load the record
        ''' status into the context.
        ''' </summary>
        Public Function FnFetchDetls(ByVal strunqid As String, ByVal xmlstr As String) As String()
            Try
                Dim temp_tstamp(2) As String
                Dim row As DataRow
                Dim ds_ret As New DataSet
                Dim ds_temp As New DataSet
                Dim dt As New DataTable("DEP_tInstLdgrHdr")
                Dim ds_tstamp(2) As String
                '********************************
                '1.Storage Class
                '********************************
                With objDAL

                    ' Reparses the request so dsobj holds the keys the user entered.
                    Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                    Dim strEvBrID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                    dt = dsobj.Tables("DEP_tInstLdgrHdr").Copy
                    stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                    Dim PrdID, AcctID, BrID, InsGrpID, BusnDt As String
                    ' These five key columns are passed to every DAL lookup below and must be
                    ' present in row 0.
                    BrID = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID")
                    PrdID = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID")
                    AcctID = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID")
                    InsGrpID = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID")
                    BusnDt = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt")

                    If strOPRTN = "M" Then
                        ' Checks whether a pending entry already exists for this key (strScrMVal)
                        ' in the operating branch.
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, strEvBrID)

                        If StrLclRet(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                        ElseIf StrLclRet(0) <> "0" Then
                            ' For example, if the lookup returned a code such as "1", the screen
                            ' is replaced by the pending copy and P010 is appended. The final
                            ' status is then "0", since the code is neither "-1" nor "6".
                            Dim dsrtn As DataSet
                            dsrtn = objTTDepr.FnXMLToDS(StrLclRet(1), True)
                            dsobj = objTTDepr.FnXMLToDS(dsrtn.Tables(0).Rows(0).Item(0), True)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                        Else
                            ' No pending entry exists, so the current DDCID is read from the main
                            ' data.
                            StrLclRet = objDAL.FnFetchDDCDetls(strunqid, BrID, PrdID, AcctID, BusnDt, InsGrpID)
                            If StrLclRet(0) = "-1" Then
                                '********************************
                                '4.Change XML and DS (Dataset value)
                                '********************************
                                ds_temp = objTTDepr.FnXMLToDS(StrLclRet(1), True)
                                ' Only DDCID is copied, so the other fields keep what the user
                                ' entered.
                                dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID") = ds_temp.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID")

                            End If
                        End If
                    ElseIf strOPRTN = "V" Then
                        ' View loads the stored ledger header for these keys.
                        StrLclRet = objDAL.FnViewDDCDetls(strunqid, BrID, PrdID, AcctID, BusnDt, InsGrpID)
                        If StrLclRet(0) = "-1" Then
                            Dim ldgrview As DataTable
                            ds_temp = objTTDepr.FnXMLToDS(StrLclRet(1), True)
                            ldgrview = ds_temp.Tables("DEP_tInstLdgrHdr").Copy()
                            ldgrview.TableName = "DEP_tInstLdgrHdr"

                            ' The old table is removed first because a DataSet cannot hold two
                            ' tables with the same name.
                            dsobj.Tables.Remove("DEP_tInstLdgrHdr")
                            dsobj.Tables.Add(ldgrview)

                        Else
                            ' P019 is appended when the view lookup does not return "-1".
                            ' StrLclRet keeps that code, so the reply is "0".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                        End If
                    End If
                    If strOPRTN = "M" Or strOPRTN = "V" Then
                        ' Runs for M and V whatever the lookup above returned. Its result does not
                        ' change StrLclRet, so it never alters the status.
                        ds_tstamp = objDAL.FnFetchRecStatus(strunqid, BrID, PrdID, AcctID, BusnDt, InsGrpID)
                        If ds_tstamp(0) = "-1" Then
                            Dim ds_tstamp1 As New DataSet
                            ds_tstamp1 = objTTDepr.FnXMLToDS(ds_tstamp(1), True)
                            ' SendToEdit, LstModBy and LstModDt from the status row become the
                            ' context values evRecModifiedStatus, evModifiedBy and evModifiedDate.
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds_tstamp1.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds_tstamp1.Tables(0).Rows(0).Item("LstModBy"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds_tstamp1.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                    End If
                    ' The outcome follows the last call that set StrLclRet. "6" returns "0" with
                    ' P009, and any code other than "-1" or "6" returns "0" with the messages so far.
                    If StrLclRet(0) = "-1" Then
                        temp_tstamp(0) = "-1"
                        temp_tstamp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    ElseIf StrLclRet(0) = "6" Then
                        temp_tstamp(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                        temp_tstamp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Else
                        temp_tstamp(0) = "0"
                        temp_tstamp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If
                End With
                Return temp_tstamp
            Catch Ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' This Function Will Be Called to fetch Details During Draft,Unauth,History
        ''' </summary>
        ''' <param name="strunqid"></param>
        ''' <param name="xmlstr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FnFetchHDU(ByVal strunqid As String, ByVal xmlstr As String) As String()
            ' This local array hides the strdrft field, so the draft fetched here is not kept on
            ' the instance.
            Dim strdrft(2) As String
            Dim ds_tstamp As New DataSet
            Try
                ' Reparses the request. strpkid, used below as the entry key, comes from the
                ' earlier FnAssgnEvToStr call.
                Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                ' For G, a successful draft fetch returns the XML of the request as parsed here,
                ' not the draft content. H shows the account's collector as a history entry kept it.
                If strOPRTN = "G" Then
                    strdrft = objDrafts.FnGetDraft(strunqid, strpkid)
                    If strdrft(0) = "-1" Then
                        strdrft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If
                ElseIf strOPRTN = "U" Then
                    ' The pending entry wraps the saved screen XML. FnChkRtnDS unwraps it and
                    ' builds the reply.
                    strdrft = objuna.FnGETUnAuth(strunqid, strpkid)
                    If strdrft(0) = "-1" Then
                        strdrft = FnChkRtnDS(strunqid, objTTDepr.FnXMLToDS(strdrft(1), True), xmlstr)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' Loads the history row identified by strpkid.
                    strdrft = objDAL.FnSelDDCDetls_H(strunqid, strpkid)
                    If strdrft(0) = "-1" Then
                        ' The history table replaces the ledger table in dsobj, so the reply shows
                        ' the stored values.
                        dsobj.Tables.Remove("DEP_tInstLdgrHdr")
                        dsobj.Tables.Add(objTTDepr.FnXMLToDS(strdrft(1), "").Tables(0).Copy())
                        ' Fills the record-status context entries for the history view.
                        objDALBSy.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                    Else
                        ' V017 is appended when no history row is returned. The reply then still
                        ' carries the user's data.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    strdrft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                End If
                ' For G and U this holds the DAL status. For H it holds the status from the
                ' history fetch. Any other tag returns Nothing in both slots.
                Return strdrft
            Catch ex As Exception
                ' Closes the connection only when strTxnFlg is "Y" and then rethrows.
                If (strTxnFlg = "Y") Then
                    objTxn.FuncCloseConnection(strunqid)
                End If
                Throw ex
            Finally
            End Try

        End Function
        ''' <summary>
        ''' Stores the current screen as a draft, inserting a new one or updating the existing one,
        ''' and commits or rolls back on the open connection.
        ''' </summary>
        Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()

            '********************************
            'The Draft Mechanism Works as follows
            '1>User Request a record Put
            '2>The data is saved as an XML String in a varchar(4000) field in DrftMain(TSTMV)
            '3>The user next request a record Update or Delete
            '4>In case of Delete First the Draft Row is deleted then the record if exists in DrftMain(TSTMV) is deleted from TblAcctLdgr
            '********************************
            Dim temp(2) As String
            Dim ScrmValue As String
            Try

                Call objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                Dim brid As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                'set main xml to draft xml
                Dim DrftXml As String
                ' The whole data set, including TBLCONTROLDEF, is serialised here. FnFetchFrmDB's
                ' G case later parses this snapshot back.
                DrftXml = objTTDepr.FnDSToXML(dsobj)
                Dim DraftKeyFlds As String

                ' The draft is keyed as BrID|DDCID, for example "001|D7". This replaces the
                ' BrID|PrdID|AcctID value set by FnAssgnEvToStr.
                strScrMVal = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") + "|"
                strScrMVal = strScrMVal + dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID")


                ' An empty HDU_PK_ID means no draft exists yet, so one is inserted. A key restored
                ' by FnFetchFrmDB's G case makes this an update of that draft.
                DraftKeyFlds = CType(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)

                With objDrafts
                    If DraftKeyFlds = "" Then
                        temp = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, brid, "", DrftXml, strUsrID, strLogDt)
                    Else
                        temp = .FnUpdateDraft(strUnqID, DraftKeyFlds, "", DrftXml, strUsrID, strLogDt)
                    End If
                End With
                If temp(0) = "-1" Then
                    'commit
                    objTxn.FuncCommitTransaction(strUnqID)
                    ' P005 is appended on success and Err004 on failure. Both are returned in the
                    ' rebuilt XML.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                Else
                    'rollback
                    objTxn.FuncRollbackTransaction(strUnqID)

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strLang, "MSG"), "")

                End If
                temp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                Return temp
            Catch ex As Exception
                Throw ex
            End Try

        End Function
        ''' <summary>
        ''' Unwraps a pending entry whose first table's first cell holds saved screen XML. It loads
        ''' that data into dsobj and fills the record status.
        ''' </summary>
        Public Function FnChkRtnDS(ByVal strUnqID As String, ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            Try
                Dim Rtns(2) As String
                Dim DS_t, dset_tstamp As New DataSet

                Dim row As Integer
                Dim RtnRecStatus(2) As String
                ' Reparses XMLstr first. dsobj is then replaced by the saved copy, while
                ' ColnEntVar keeps this request's context.
                Call objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                ' If the outer DS has no table or no row, Rtns is returned with both slots
                ' Nothing.
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        Dim DSXMLString As String = CType(DS.Tables(0).Rows(0).Item(0), String)

                        DS = New DataSet
                        DS = objTTDepr.FnXMLToDS(DSXMLString, True)
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                dsobj = New DataSet
                                dsobj = DS.Copy
                                ' Restores the key of the entry being viewed, so later actions
                                ' refer to it.
                                dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strpkid
                                Rtns(0) = "-1"

                                '********************************
                                '3.Return Record Status
                                '********************************
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")

                                ' The hidden operating branch is set to the caller's branch, not
                                ' the one saved in the pending copy.
                                dsobj.Tables("TBLCONTROL").Rows(0)("HdnOprBrID") = stroprbrid

                                ' The status lookup uses the keys from the saved copy, not the
                                ' keys the user typed.
                                RtnRecStatus = objDAL.FnFetchRecStatus(strUnqID, dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID"))
                                If RtnRecStatus(0) = "-1" Then
                                    dset_tstamp = objTTDepr.FnXMLToDS(RtnRecStatus(1), True)
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dset_tstamp.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dset_tstamp.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dset_tstamp.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                Rtns(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            Else
                                ' The saved XML parsed to no rows, so "0" is returned with the
                                ' request's own context.
                                Rtns(0) = "0"
                                Rtns(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            End If
                        Else
                            Rtns(0) = "0"
                            Rtns(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        End If
                    End If
                End If

                Return Rtns
            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function
#End Region

#Region "Functions "

        ''' <summary>
        ''' This Function Will Used To Fetch Data During Authorisation State
        ''' </summary>
        ''' <param name="StrUnqID"></param>
        ''' <param name="xmlstr"></param>
        ''' <param name="strLogDt"></param>
        ''' <param name="strUsrID"></param>
        ''' <param name="strEDIT"></param>
        ''' <param name="AllowOverride"></param>
        ''' <returns></returns>
        ''' <remarks>2.Fetch Details from XML or Decide Best Method to Insert,Update,Delete Data into Main Table
        ''' 3.Select Insert,Update,Delete Block Depending On User Action Tag
        ''' 4.Return Record Status
        ''' 5.Return Back Schema and Dataset to UI</remarks>
        Public Function FnConfirm(ByVal StrUnqID As String, ByVal xmlstr As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strEDIT As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim strCaption As String
            Try
                Dim temp(2) As String
                ' strCaption is never assigned in this method, so the caption passed on is
                ' Nothing.
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = strCaption
                ' Record-level validation runs before any write. Its reply is returned unchanged
                ' when it answers "0".
                temp = objBL.FnRecordValdtion(StrUnqID, xmlstr)

                ' Only "0" from record validation stops processing; any other code goes on.
                If temp(0) <> "0" Then
                    ' For calls from FnSetToDB, whose Case lists the same five tags, this test
                    ' always passes.
                    If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Or strOPRTN = "GC" Then
                        temp = FnUpdMstDDCID(StrUnqID, xmlstr, AllowOverride)
                    End If
                End If
                '********************************

                '7.Return Schema File and the DataSet Back to User Interface
                '********************************
                Return temp
            Catch Ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' This Function Will Be Used To Update Data in mainTable During Authorise State
        ''' </summary>
        ''' <param name="strunqid"></param>
        ''' <param name="xmlstr"></param>
        ''' <param name="allowoverride"></param>
        ''' <returns></returns>
        ''' <remarks>01/>Fetch Details from XML or Decide Best Method to Insert,Update,Delete
        '''          Data into Main Table
        ''' 02/>Select Insert,Update,Delete Block Depending On User Action Tag
        ''' 03/>Return Record Status
        ''' 04/>Return Back Schema and Dataset to UI</remarks>
        Public Function FnUpdMstDDCID(ByVal strunqid, ByVal xmlstr, Optional ByVal allowoverride = False) As String()
            ' The parameters are untyped, so they arrive as Object. The key, the menu and the
            ' branch come from the class fields.
            Try
                Dim strLcEdit, strLcModeType, strDeftmasbrid, sAuth, strErrCode As String
                Dim objAdd, Rtn() As String
                Dim UnAuthstr As String
                Dim strsuccesscode As String = "P001"
                Dim dset_ds As New DataSet

                Dim retval(0) As String
                Dim temp(2) As String
                Dim temp1(1) As String
                Dim ExeStatus As String
                ' Reparses xmlstr so dsobj is fresh before the audit columns are added.
                Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
                Dim brid As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                ' The date-time from the context becomes the audit date for every stamp and DAL
                ' call below.
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strKeyID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Maker actions. If FnChkApprv answers "0", the main table is updated at once with
                ' AUTO stamps. Otherwise the change is written to the main table and also filed or
                ' refreshed as a pending entry.
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    sedit = "Y"
                    ' The approval check runs before the transaction begins.
                    temp = objuna.FnChkApprv(strunqid, strMnuID)
                    Call objTxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommit)
                    TxnFlag = True
                    If temp(0) = "0" Then
                        'If the UnAuh data is Changed in Between 
                        sedit = "N"
                        strLcEdit = "Y"
                        strLcModeType = 1
                        ' FnAssignToDS adds the audit columns to the first table if they are
                        ' missing and fills every row with them.
                        FnAssignToDS(dsobj, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsobj, "LSTAPPRVDBY", "AUTO")
                        FnAssignToDS(dsobj, "LSTMODBY", "AUTO")
                        FnAssignToDS(dsobj, "LSTMODDT", strLogDt)
                        ' The data is serialised again so the added columns reach FnUpdDDCID.
                        xmlstr = objTTDepr.FnDSToXML(dsobj)
                        temp1 = objDAL.FnUpdDDCID(strunqid, xmlstr, strLogDt, strUsrID, sedit)
                    Else
                        ' "0" means no pending entry exists for this key and branch, so one is
                        ' inserted. Otherwise the existing one is updated.
                        Rtn = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid)
                        If Rtn(0) = "0" Then
                            sedit = "Y"
                            strLcModeType = 0
                            strLcEdit = "N"
                            FnAssignToDS(dsobj, "LSTAPPRVDDT", strLogDt)
                            FnAssignToDS(dsobj, "LSTAPPRVDBY", strUsrID)
                            FnAssignToDS(dsobj, "LSTMODBY", strUsrID)
                            FnAssignToDS(dsobj, "LSTMODDT", strLogDt)
                            xmlstr = objTTDepr.FnDSToXML(dsobj)
                            temp1 = objDAL.FnUpdDDCID(strunqid, xmlstr, strLogDt, strUsrID, sedit)
                            If temp1(0) = -1 Then
                                'Checking whether the operation is Deletion or not
                                If _ParentMnuId <> "" Then
                                    temp1 = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stroprbrid)
                                    If temp1(0) = "0" Then
                                        temp1 = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, xmlstr)
                                        If temp1(0) = "-1" Then
                                            temp1 = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, xmlstr)
                                            If temp1(0) <> "-1" Then
                                                ' temp1 keeps the failing status, and that status
                                                ' decides the rollback below.
                                                strretval = "0"
                                            End If
                                        Else
                                            strretval = "0"
                                        End If
                                    Else
                                        temp1 = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, xmlstr)
                                        If temp1(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    End If
                                Else
                                    temp1 = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, xmlstr)

                                    If temp1(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            End If
                        Else
                            ' A pending entry already exists, so after the main update its stored
                            ' XML is replaced with this one.
                            FnAssignToDS(dsobj, "LSTAPPRVDDT", strLogDt)
                            FnAssignToDS(dsobj, "LSTAPPRVDBY", strUsrID)
                            FnAssignToDS(dsobj, "LSTMODBY", strUsrID)
                            FnAssignToDS(dsobj, "LSTMODDT", strLogDt)

                            xmlstr = objTTDepr.FnDSToXML(dsobj)
                            temp1 = objDAL.FnUpdDDCID(strunqid, xmlstr, strLogDt, strUsrID, sedit)
                            If temp1(0) = "-1" Then
                                temp1 = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, xmlstr, strUsrID, strLogDt)
                            End If
                        End If


                    End If
                    ' After a successful GC confirm, the draft it came from is deleted inside the
                    ' same transaction.
                    If temp1(0) = "-1" And strOPRTN = "GC" Then temp1 = objDrafts.FnDeleteDraft(strunqid, strKeyID)
                    If temp1(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTTDepr.FNReadResource("P001", strLang, "MSG"), "")
                        temp1(1) = StrErrMsg
                    End If
                    ' Commits only when every step in the chain returned "-1", so the main update,
                    ' the pending write and the draft delete succeed or fail together.
                    If temp1(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objTxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    temp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    ' This branch returns here, so the shared success and failure block at the end
                    ' is reached only by R.
                    Return temp1
                ElseIf strOPRTN = "A" Then
                    'call function to approve record (fetch details from draft to main
                    'if record approved succesfully,change status to 0 and appruserid,appr date,modifiedby,modifedate
                    sedit = "N"
                    Call objTxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommit)
                    TxnFlag = True
                    ' "1" means approval succeeded and Rtn(1) wraps the pending XML. The codes "2"
                    ' to "5" only select a message.
                    Rtn = objuna.FnApprove(strunqid, strMnuID, strScrMVal, brid, strUsrID, strLogDt)
                    If Rtn(0) = "1" Then
                        ' The first cell of the first row holds the saved screen XML, which
                        ' becomes the data written to the main table.
                        ds = objTTDepr.FnXMLToDS(Rtn(1))
                        dsobj = objTTDepr.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), True)
                        objDAL.ScrXmlSchema = XMLSchema
                        xmlstr = objTTDepr.FnDSToXML(dsobj)
                        temp1 = objDAL.FnUpdDDCID(strunqid, xmlstr, strLogDt, strUsrID, sedit)

                        ' The pending entry is deleted only after the main update succeeds. The
                        ' commit below needs both the main update and the delete to succeed.
                        If temp1(0) = "-1" Then
                            temp1 = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid)
                        End If
                        If temp1(0) = "-1" Then
                            ExeStatus = "P003"
                        Else
                            ExeStatus = "E001"
                        End If
                    ElseIf Rtn(0) = "2" Then
                        ' These codes choose the message only. temp1 is untouched, so the check
                        ' below leads to a rollback.
                        ExeStatus = "P014"
                    ElseIf Rtn(0) = "3" Then
                        ExeStatus = "P007"
                    ElseIf Rtn(0) = "4" Then
                        ExeStatus = "V040"
                    ElseIf Rtn(0) = "5" Then
                        ExeStatus = "P008"
                    End If
                    ' If approval did not return "1", temp1 still holds Nothing, so this condition
                    ' fails and the transaction is rolled back with status "0".
                    If temp1(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objTxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        temp1(0) = "0"
                    End If
                    ' The message chosen above is appended whether the transaction was committed
                    ' or rolled back.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ExeStatus, "PROCESS", objTTDepr.FNReadResource(ExeStatus, strLang, "MSG"), "")
                    temp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return temp1
                ElseIf strOPRTN = "R" Then
                    ' Reject. The pending entry is rejected first, and the main table is updated
                    ' only if that returned "-1".
                    strLcEdit = "R"
                    strLcModeType = 0
                    strConn = objBConfg.GetCnStr
                    Call objTxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommit)
                    TxnFlag = True
                    Rtn = objuna.FnReject(strunqid, strMnuID, strScrMVal, strdispflds)
                    If Rtn(0) = "-1" Then
                        objDAL.ScrXmlSchema = XMLSchema
                        xmlstr = objTTDepr.FnDSToXML(dsobj)
                        ' sedit is whatever an earlier call in this instance left in the field.
                        temp1 = objDAL.FnUpdDDCID(strunqid, xmlstr, strLogDt, strUsrID, sedit)
                    End If

                End If
                ' P004 is the reject success message. A failure appends E001, rolls back and
                ' answers "0".
                If temp1(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                    temp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    objTxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTTDepr.FNReadResource("E001", strLang, "MSG"), "")
                    temp1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    objTxn.FuncRollbackTransaction(strunqid)
                    TxnFlag = False
                    temp1(0) = "0"
                End If

                ' Only R reaches this return. The other branches returned earlier, but the finally
                ' block below still runs for them.
                Return temp1

            Catch ex As Exception
                Throw ex
            Finally
                ' The transaction is rolled back whenever TxnFlag is still True, for example after
                ' an exception. The connection is closed on every path.
                If (TxnFlag = True) Then objTxn.FuncRollbackTransaction(strunqid)
                objTxn.FuncCloseConnection(strunqid)
            End Try

        End Function
        ''' <summary>
        ''' Approves a pending change. It writes the saved data to the main table, deletes the
        ''' pending entry, and commits only if both succeeded.
        ''' </summary>
        Public Function FnApprove(ByVal StrUnqID As String, ByVal StrscrXML As String, ByVal strLogDt As String, ByVal strUsrID As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Dim strLcEdit, strLcEdit1 As String

            Dim temp1() As String
            Dim ExeStatus As String

            Dim ds As New DataSet
            Dim dset_ds As New DataSet
            Dim GetChngAuthstr As String
            Dim retstr As String

            Try
                strLcEdit = "N"
                '********************************
                '1.Check For Approve During Change Authorization
                '********************************
                strLcEdit1 = "Y"
                '********************************
                '2.Start Database Transaction
                '********************************
                Call objTxn.FuncBeginTransaction(StrUnqID, DAComCon.UdtTransactionLevel.ReadCommit)
                ' Assigning True stores the text "True", which the catch and finally blocks
                ' compare against.
                strTxnFlg = True
                temp1 = objuna.FnApprove(StrUnqID, strMnuID, strScrMVal, GetChngAuthstr, strUsrID, strLogDt)
                If (temp1(0) = "1") Then

                    ' temp1(1) is parsed into dsobj, and its first cell, which holds the saved
                    ' screen XML, is parsed into dset_ds.
                    dsobj = objTTDepr.FnXMLToDS(temp1(1), "")

                    dset_ds = objTTDepr.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    objDAL.ScrXmlSchema = XMLSchema
                    retstr = objTTDepr.FnDSToXML(dset_ds)
                    objDAL.ScrXmlSchema = XMLSchema
                    ' The update receives the saved data combined with the current context. This
                    ' replaces the FnDSToXML result assigned just above.
                    retstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dset_ds, StrErrMsg)
                    ' The edit flag "N" is passed to the main update.
                    StrLclRet = objDAL.FnUpdDDCID(StrUnqID, retstr, strLogDt, strUsrID, strLcEdit)
                    Dim retvaldel() As String
                    'Start Delete Code

                    retvaldel = objuna.FnDeleteUnAuth(StrUnqID, strMnuID, strScrMVal, stroprbrid)
                    If (retvaldel(0) = "-1") Then
                        ExeStatus = "P003"
                    Else
                        ExeStatus = "E001"
                    End If

                    ' As the A branch of FnUpdMstDDCID, this commits only when both the main
                    ' update and the deletion of the pending entry returned "-1".
                    If (StrLclRet(0) = "-1" And retvaldel(0) = "-1") Then
                        objTxn.FuncCommitTransaction(StrUnqID)
                        strTxnFlg = False
                    Else
                        objTxn.FuncRollbackTransaction(StrUnqID)
                        strTxnFlg = False
                        StrLclRet(0) = "0"
                    End If

                Else
                    If (temp1(0) = "2") Then
                        ExeStatus = "P014"
                    ElseIf (temp1(0) = "3") Then
                        ExeStatus = "P007"
                    ElseIf (temp1(0) = "4") Then
                        ExeStatus = "V040"
                    ElseIf (temp1(0) = "5") Then
                        ExeStatus = "P008"
                    End If
                    ' Failed approval returns "0", with the message chosen by the code.
                    StrLclRet(0) = "0"

                End If

                ' For codes outside "1" to "5", ExeStatus is never assigned before it is used
                ' here.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ExeStatus, "PROCESS", objTTDepr.FNReadResource(ExeStatus, strLang, "MSG"), "")
                ' Rebuilds the reply from dset_ds, which holds the approved data on success and is
                ' an empty DataSet otherwise.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dset_ds, StrErrMsg)
                Return StrLclRet

            Catch ex As Exception
                If (strTxnFlg = "True") Then
                    objTxn.FuncRollbackTransaction(StrUnqID)
                    strTxnFlg = False
                End If
                Throw
            Finally
                ' Once the commit or rollback has set the flag to False, this finally block does
                ' nothing.
                If (strTxnFlg = "True") Then
                    objTxn.FuncRollbackTransaction(StrUnqID)
                    strTxnFlg = False
                End If
            End Try


        End Function
        ''' <summary>
        ''' Rejects a pending change, then updates the main table from the current dsobj. It commits
        ''' only if both steps returned "-1".
        ''' </summary>
        Public Function FnReject(ByVal StrUnqID As String, ByVal StrscrXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strEDIT As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim strLcEdit, strLcModeType, strLcClient, strDBMN, strScrXML2 As String
            ' Starts as "-1" and becomes "0" as soon as either step fails.
            Dim retval As String = "-1"
            Try
                strLcEdit = "N"
                strLcModeType = "R"
                strConn = objBConfg.GetCnStr
                '********************************
                '1.START TRANSACTION
                '********************************
                Call objTxn.FuncBeginTransaction(StrUnqID, DAComCon.UdtTransactionLevel.ReadCommit)
                strTxnFlg = True

                ' The pending store rejects the entry for strScrMVal. Any answer other than "-1"
                ' skips the main update.
                StrLclRet = objuna.FnReject(StrUnqID, strMnuID, strScrMVal, strLcClient)

                If StrLclRet(0) <> "-1" Then
                    retval = "0"
                Else
                    '********************************
                    '5.Update Main Table and Other Tables as needed

                    objDAL.ScrXmlSchema = XMLSchema

                    ' The main update uses dsobj combined with the current context, which is the
                    ' data loaded earlier in this instance.
                    strScrXML2 = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objDAL.FnUpdDDCID(StrUnqID, strScrXML2, strLogDt, strUsrID, strEDIT)

                    If StrLclRet(0) <> "-1" Then retval = "0"
                End If

                ' When the reject itself failed, StrLclRet(0) keeps that call's own code instead
                ' of being set to "0".
                If retval = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    objTxn.FuncCommitTransaction(StrUnqID)
                    strTxnFlg = False
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTTDepr.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    objTxn.FuncRollbackTransaction(StrUnqID)
                    strTxnFlg = False
                End If
                ' StrLclRet(1) ends up as the XML from this last FuncSetXMLString call, which
                ' includes the P004 or E001 message.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                Return StrLclRet
            Catch ex As Exception
                ' Rolls back only when the transaction was begun and not yet closed, in which case
                ' the flag holds "True".
                If (strTxnFlg = "True") Then
                    objTxn.FuncRollbackTransaction(StrUnqID)
                    strTxnFlg = False
                End If
                Throw
            Finally

            End Try
        End Function

#End Region

#Region "Sub Functions "
        ''' <summary>
        ''' Adds the column to the first table only, unless it is already there (as in a pending
        ''' record loaded again), and writes ItmVal into every row. An empty ItmVal leaves the
        ''' column as it is, DBNull in every row of a new column.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim i As Integer
            Try
                ' New columns are created as strings, so the audit stamps are stored as text.
                If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
                    End If
                Next
            Catch Ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Parses the request and fills the class fields that the helpers rely on: ids, operation
        ''' tag, dates, connection key, entry keys and language.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            '********************************
            '1.Extract Base Information From XML
            '********************************
            Try
                ' DS is ByRef, so the caller's dsobj is replaced by the freshly parsed data set.
                DS = New DataSet
                Dim DSMain As New DataSet
                Dim DSCntrl As New DataSet
                '********************************
                Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, XMLSchema)
                'DO BSI RELATED OPERATION
                Call objXMLMsg.FuncGetXMLString(strXML, DSMain, DSCntrl, StrErrMsg)
                ' The second parse overload returns the context as a table, and each id is read
                ' from its first row.
                strUsrID = DSMain.Tables(0).Rows(0).Item("evUsrId")
                strScrID = DSMain.Tables(0).Rows(0).Item("evScrId")
                strOPRTN = DSMain.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = DSMain.Tables(0).Rows(0).Item("evMnuId")
                ' evDateTime feeds the log date, the date-time field and the unique-key date all
                ' at once.
                strLogDt = DSMain.Tables(0).Rows(0).Item("evDateTime")
                strDatetime = DSMain.Tables(0).Rows(0).Item("evDateTime")
                strunqdt = DSMain.Tables(0).Rows(0).Item("evDateTime")
                ' Removing the spaces keeps them out of the connection key.
                strunqdt = Replace(strunqdt, " ", "")
                strUnqID = strUsrID & strMnuID & strunqdt
                ' The first table is taken to be the ledger table. It must have BrID, PrdID and
                ' AcctID columns or this throws.
                strTblName = DS.Tables(0).TableName
                strkyflds = DS.Tables(0).Columns("BrID").ColumnName & "|" & DS.Tables(0).Columns("PrdID").ColumnName & "|" & DS.Tables(0).Columns("AcctID").ColumnName
                ' For example, BrID "001", PrdID "P1" and AcctID "A9" give "001|P1|A9". This key
                ' finds pending entries until FnSetDraft overwrites it.
                strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") & "|" & DS.Tables(strTblName).Rows(0).Item("PrdID") & "|" & DS.Tables(strTblName).Rows(0).Item("AcctID")
                strXML = objTTDepr.FnDSToXML(DS)
                '********************************
                'CREATE A CONNECTTION TO USER DATABASE
                '********************************
                'STORE CONNECTION STRING IN A VARIABLE
                '********************************
                strConn = objBConfg.GetCnStr

                '********************************
                'CREATE A UNIQUE CONNECTION STRING TO BE STORED IN HASH AND TO BE AS THE IDENTIFIER
                '********************************
                strUnqID = strUsrID & strMnuID & strunqdt
                '********************************
                'EXTRACT DETAILS FROM ACTIONROOT
                '********************************
                'STORE THE VALUES IN CLASS VARIABLES
                '********************************

                strpkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                '********Language Added
                strLang = DSMain.Tables(0).Rows(0).Item("evUsrBrwLang")
                ' The operating branch is the login branch from evBrId. It later scopes the
                ' pending lookups.
                stroprbrid = DSMain.Tables(0).Rows(0).Item("evBrId")
                ' The first cell of the first row is kept as the display fields for pending-entry
                ' calls.
                strdispflds = DS.Tables(0).Rows(0).Item(0)
            Catch ex As Exception
                Throw
            End Try


        End Function

#End Region

    End Class
End Namespace

Imports THEMEPROCBS.BL_Deposits.BL_PDC_IssueScreen
Imports BL_DEPOSITS
Imports TTDataAccess.FRW
Imports System.Data.SqlClient
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW
Imports System.Math
Imports THEMEPROCBS.BRValidation
Imports THEMEPROCBS.DAL_Deposits

Namespace OM_Deposits
''' <summary>
''' Handles the post-dated cheque issue screen. Each public entry point takes a screen XML message
''' and unpacks it through FnAssgnEvToStr into instance fields. It then calls the data layer on a
''' connection keyed by strunqid and answers with a string array: slot 0 holds a status and slot 1
''' the reply XML. Inputs, datasets and replies all live in fields, so one instance carries state
''' from one call to the next, and concurrent calls on one instance would share them.
''' </summary>
Public Class OM_PDC_IssueScreen
    ''' <summary>
    ''' Message accumulator. Each FuncAppendMessage call takes this string and returns it with one
    ''' more entry. Nothing in this class resets it, so messages added during one call stay in the
    ''' replies of later calls on the same instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Serialized copy of the incoming screen dataset, set by FnAssgnEvToStr. The M and V fetches
    ''' and every FnSetToDB mode rebuild their working dataset from it. The NC/GC path rewrites it
    ''' once the receipt number is settled, so the stored snapshot carries the final number.
    ''' </summary>
    Private strscreenxml As String
    Private strconn As String
    ''' <summary>
    ''' Connection and transaction key, built in FnAssgnEvToStr. Every objDATxn, objdal, objuna and
    ''' sequence call uses it, so FnAssgnEvToStr must run before FuncCreateConnection.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Operation tag read in FnFetchFrmDB from evOprtnTag and used by that method's Select.
    ''' FnSetToDB and FnDeleteFrmDB branch on strmode instead, which FnAssgnEvToStr fills from the
    ''' same event field.
    ''' </summary>
    Private strOPRTN As String
    ''' <summary>
    ''' Declared with upper bound 2, so it holds three slots, of which only slot 0 (status) and slot
    ''' 1 (reply XML) are filled. As a field it keeps its contents between calls. In the replies
    ''' built here, "-1" goes with the success paths, while "0" or "1" go with validation or
    ''' processing messages.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    Private StrLclRet(2) As String
    Private StrLclBR(2) As String
    Private strmode As String
    Private strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Record key for FndeleteAst and for the unauthorized-record calls in FnFetchFrmDB.
    ''' FnAssgnEvToStr sets it to BrID|PrdID|AcctID, and FnFetchFrmDB then overwrites it with
    ''' AcctID|PDCReceiptRefNo.
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String
    Private strdispfld As String = ""
    Private dsrev As New DataSet
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String
    Private strxml2 As String
    Private ret As String
    Private StrFetchRet(2) As String
    Private StrDelRet(2) As String
    Private strNxtVal As Integer
    Private BrID As String
    Private PrdID As String
    Private AcctID As String

    Private strlogtime As String
    ''' <summary>
    ''' Event-variable collection array filled by FuncGetXMLString. FnRtnEntColValue reads single
    ''' values such as evUsrId from it, and it is passed to FuncSetXMLString with every reply.
    ''' </summary>
    Private colnEntVar() As Collection

    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet

    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private dt As New Data.DataTable

    ''' <summary>
    ''' Set True after the NC/GC update path begins its write and after the delete transaction
    ''' begins. It goes back to False once committed or rolled back. The Finally blocks roll back
    ''' whenever it is still True, so an exception in between undoes the writes.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strReceiptRefNo As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String

    Private objdal As New THEMEPROCBS.DAL_Deposits.DAL_PDC_IssueScreen
    Private objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private ObjTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager keyed by strunqid; the entry points that use it close the
    ''' connection in their Finally blocks.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Private objbl As New THEMEPROCBS.BL_Deposits.BL_PDC_IssueScreen
    ''' <summary>
    ''' Sequence source behind FuncGenCode and FuncGenCodeChk, used here for the PDCIssue receipt
    ''' number.
    ''' </summary>
    Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private strLang As String
    Private objbr As New THEMEPROCBS.BRValidation.ClsBRValidation
    Private Amount As String
    Private BankName As String
    Private MemLName As String
    Private TotalPDCChequeAmount As String
    Private FromChequeNo As String
    Private ToChequeNo As String
    Private TotalChequeAmount As String
    Private CheqDt As Date
    Private FromChk As Int16
    Private ToChk As Int16
    Private strScreen As String
    Private strCrtdDt As String
    Private StrOprBrID As String
    ''' <summary>
    ''' Key AcctID|PDCReceiptRefNo built in FnSetToDB for the unauthorized-record calls and kept
    ''' apart from strScrMVal. It is rebuilt after FuncGenCodeChk so that it names the final receipt
    ''' number.
    ''' </summary>
    Private strScrMnVal As String
    ''' <summary>
    ''' Loads the screen according to the operation tag. N prepares a new issue with a generated
    ''' receipt number, M and V load an existing record, H reads history, U reads a pending
    ''' unauthorized snapshot and G reads a saved draft. Key fields come from the first SAM_tPDC
    ''' row, each case builds its own reply, and Finally closes the connection on every path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Try
            Dim dsfnl As New DataSet
            Dim dsPDC As New DataSet()

            ' Parsing with the screen schema fills colnEntVar first, so the operation tag can be
            ' read on the next line. FnAssgnEvToStr then parses the same XML again into dsobj and
            ' sets strunqid and strconn, which the connection call needs.
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsPDC, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")

            ' These reads expect SAM_tPDC to exist with at least one row. A missing table or row,
            ' or a DBNull cell failing the String conversion, raises an exception that the Catch
            ' rethrows.
            StrOprBrID = dsobj.Tables("SAM_tPDC").Rows(0).Item("BrID")
            strPrdID = dsobj.Tables("SAM_tPDC").Rows(0).Item("PrdID")
            strAcctID = dsobj.Tables("SAM_tPDC").Rows(0).Item("AcctID")
            strReceiptRefNo = dsobj.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo")
            ' Replaces the BrID|PrdID|AcctID key set by FnAssgnEvToStr. The unauthorized lookups
            ' and FnReturnRecStatusEnt calls below use this AcctID|PDCReceiptRefNo form, so this
            ' line must stay after FnAssgnEvToStr.
            strScrMVal = strAcctID & "|" & strReceiptRefNo

            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strOPRTN
                Case "N"
                    ' strxml is serialized before the receipt number is generated. The XML handed
                    ' to FnGetPDCAmt and FnInsertPDC1 therefore carries the incoming
                    ' PDCReceiptRefNo, while the generated number reaches the caller only through
                    ' dsPDC in the reply.
                    strxml = objtheysdll.FnDSToXML(dsPDC)
                    ' Draws the next PDCIssue sequence value for the branch held in strBrID.
                    ' FuncGenCode yields Nothing when the sequence XML has no row.
                    dsPDC.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo") = FuncGenCode(strunqid, "PDCIssue", strBrID)
                    Dim strPDCAmt(2) As String
                    Dim dsPDCAmt As New DataSet
                    BrID = dsPDC.Tables("SAM_tPDC").Rows(0).Item("BrID")

                    ' Account check on operating branch, product and account. A "0" result stops
                    ' the new entry with message V601, read in en-US rather than the user's
                    ' language, and reply status "0".
                    StrLclRet = objdal.Fn_checkValidacct(strunqid, StrOprBrID, strPrdID, strAcctID)
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V601", "PROCESS", objthedll.FNReadResource("V601", "en-US", "MSG"), "")
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                        Return StrRet
                    End If

                    ' The amount lookup receives the same pre-number XML, and its result is parsed
                    ' only when its status is "-1".
                    strPDCAmt = objdal.FnGetPDCAmt(strunqid, BrID, strxml)
                    If strPDCAmt(0) = "-1" Then dsPDCAmt = objthedll.FnXMLToDS(strPDCAmt(1), "")

                    ' Both branches run the same insert and grid build. FnInsertPDC1 runs in mode
                    ' N; when it and FngetPdc both report "-1", the first table of the XML
                    ' returned by the insert becomes the Details_GrdXml grid in TBLCONTROL. The
                    ' flag is compared with "Y", and any other value, including an empty one,
                    ' takes the Else branch.
                    If dsPDC.Tables("TBLCONTROL").Rows(0).Item("Multi_Bank") = "Y" Then
                        BrID = dsPDC.Tables("SAM_tPDC").Rows(0).Item("BrID")
                        StrLclRet = objdal.FnInsertPDC1(strunqid, BrID, strxml, strOPRTN)
                        If StrLclRet(0) = "-1" Then
                            StrFetchRet = objdal.FngetPdc(strunqid, BrID)
                            If StrFetchRet(0) = "-1" Then
                                ' Grid packing. The rows are copied into a fresh dataset, and Copy
                                ' is needed because a DataTable owned by one DataSet cannot be
                                ' added to another. The table is renamed ITEMDET, the set is named
                                ' NewDataSet, and FnXMLInAttrFrmt turns it into one string. The
                                ' one-row dtMultiGrd only carries that string into TBLCONTROL.
                                Dim dsMulti As New DataSet
                                dsMulti = objthedll.FnXMLToDS(StrLclRet(1), "")
                                Dim dtMultiGrd As New DataTable
                                dtMultiGrd = New DataTable
                                dtMultiGrd.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                                Dim drMultiGrd As DataRow = dtMultiGrd.NewRow
                                dtMultiGrd.Rows.Add(drMultiGrd)
                                Dim dtMultiItm As New DataTable
                                Dim dsMultiItm As New DataSet
                                dtMultiItm = dsMulti.Tables(0).Copy
                                dsMultiItm.Tables.Add(dtMultiItm)
                                dsMultiItm.Tables(0).TableName = "ITEMDET"
                                dsMultiItm.DataSetName = "NewDataSet"
                                dtMultiGrd.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsMultiItm)
                                dsPDC.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = dtMultiGrd.Rows(0).Item("Details_GrdXml")
                            End If
                        End If
                    Else
                        BrID = dsPDC.Tables("SAM_tPDC").Rows(0).Item("BrID")
                        StrLclRet = objdal.FnInsertPDC1(strunqid, BrID, strxml, strOPRTN)
                        If StrLclRet(0) = "-1" Then
                            StrFetchRet = objdal.FngetPdc(strunqid, BrID)
                            If StrFetchRet(0) = "-1" Then
                                Dim dsSingle As New DataSet
                                dsSingle = objthedll.FnXMLToDS(StrLclRet(1), "")
                                Dim dtSingleGrd As New DataTable
                                dtSingleGrd = New DataTable
                                dtSingleGrd.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                                Dim drSingleGrd As DataRow = dtSingleGrd.NewRow
                                dtSingleGrd.Rows.Add(drSingleGrd)
                                Dim dtSingleItm As New DataTable
                                Dim dsSingleItm As New DataSet
                                dtSingleItm = dsSingle.Tables(0).Copy
                                dsSingleItm.Tables.Add(dtSingleItm)
                                dsSingleItm.Tables(0).TableName = "ITEMDET"
                                dsSingleItm.DataSetName = "NewDataSet"
                                dtSingleGrd.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsSingleItm)
                                dsPDC.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = dtSingleGrd.Rows(0).Item("Details_GrdXml")
                            End If
                        End If
                    End If

                    ' StrLclRet still holds the FnInsertPDC1 result here. "0" becomes reply status
                    ' "1" with V017, and every other value becomes "-1" with the updated dsPDC.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                        Return StrLclRet
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                    Return StrLclRet

                ' Modify load. dsPDC is rebuilt from the screen snapshot, and FnChckVald and
                ' FnPDCchk_ForModify must both pass. Then either a pending unauthorized copy is
                ' returned, or the bank and detail grids are read fresh into dsobj.
                Case "M"
                    dsPDC = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objdal.FnChckVald(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    ' A "0" status ends the request with V017 and reply status "0". The explicit
                    ' close here is repeated by the Finally block.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCloseConnection(strunqid)
                        Return StrLclRet
                    End If

                    Dim strModChk As String
                    ' Any result other than "-1" is refused with V038 (en-US text) and status "0"
                    ' in the Else at the end of this block.
                    strModChk = objdal.FnPDCchk_ForModify(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If strModChk = "-1" Then
                        ' Looks for a pending unauthorized entry under the AcctID|PDCReceiptRefNo
                        ' key. Status "6" adds P009 and, with no Return, drops out of the Select
                        ' to the shared reply, which rebuilds slot 1 from dsobj and keeps "6" as
                        ' the status. Other non-"0" statuses return the stored snapshot, and "0"
                        ' leads to reading the live record.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then
                            dsun = objthedll.FnXMLToDS(StrRet(1), "")
                            ' The first cell of the unauthorized result is itself a serialized
                            ' screen dataset, so it is parsed a second time. If that dataset has
                            ' no rows, control also falls to the shared reply after the Select.
                            dsPDC = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                            If dsPDC.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                                Return StrRet
                            End If
                        Else
                            Dim strModData() As String
                            strModData = objdal.Fnmoddata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                            If strModData(0) = "-1" Then
                                Dim dsMod As New DataSet
                                dsMod = objthedll.FnXMLToDS(strModData(1), "")
                                ' The name given in this declaration is lost when the next line
                                ' assigns a new table, so the table appended to dsobj is not named
                                ' TBLCONTROL. The grid string that matters is written straight
                                ' into dsobj's existing TBLCONTROL row.
                                Dim dtModBnk As New DataTable("TBLCONTROL")
                                dtModBnk = New DataTable
                                dtModBnk.Columns.Add("BankDetails_GrdXml", Type.GetType("System.String"))
                                Dim drModBnk As DataRow = dtModBnk.NewRow
                                dtModBnk.Rows.Add(drModBnk)
                                Dim dtModItm As New DataTable
                                Dim dsModItm As New DataSet
                                dtModItm = dsMod.Tables(0).Copy
                                dsModItm.Tables.Add(dtModItm)
                                dsModItm.Tables(0).TableName = "ITEMDET"
                                dsModItm.DataSetName = "NewDataSet"
                                dtModBnk.Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsModItm)
                                ' Requires dsobj's TBLCONTROL row to already have a
                                ' BankDetails_GrdXml column; a missing column raises an exception.
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsModItm)
                                dsobj.Tables.Add(dtModBnk)
                            Else
                                StrRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If

                            ' The second read fills the detail grid. Either read failing returns
                            ' V017 with status "1". Success on both returns dsobj with status
                            ' "-1"; the integer -1 stored in a String slot reads back as "-1".
                            strModData = objdal.Fnmodvwdata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                            If strModData(0) = "-1" Then
                                Dim dsModVw As New DataSet
                                dsModVw = objthedll.FnXMLToDS(strModData(1), "")
                                Dim dtModDtl As New DataTable("TBLCONTROL")
                                dtModDtl = New DataTable
                                dtModDtl.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                                Dim drModDtl As DataRow = dtModDtl.NewRow
                                dtModDtl.Rows.Add(drModDtl)
                                Dim dtModVwItm As New DataTable
                                Dim dsModVwItm As New DataSet
                                dtModVwItm = dsModVw.Tables(0).Copy
                                dsModVwItm.Tables.Add(dtModVwItm)
                                dsModVwItm.Tables(0).TableName = "ITEMDET"
                                dsModVwItm.DataSetName = "NewDataSet"
                                dtModDtl.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsModVwItm)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsModVwItm)
                                dsobj.Tables.Add(dtModDtl)
                            Else
                                StrRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If

                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = -1
                            Return StrRet
                        End If
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATION", objthedll.FNReadResource("V038", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If

                ' History view, with HDU_PK_ID from TBLCONTROLDEF choosing the record. Any
                ' FnGetHist status other than "1" is treated as found: the rows are renamed
                ' SAM_tPDC and a copy of TBLCONTROLDEF is added, so the screen keeps its control
                ' values. Status "1" gives P019 with status "1".
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strHist() As String = objdal.FnGetHist(strunqid, strPKID)
                    If strHist(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(strHist(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    End If
                    StrRet(0) = "1"
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrRet

                ' Unauthorized view. The stored entry for HDU_PK_ID must exist: row 0 of the
                ' parsed result is read without testing the returned status, and an empty result
                ' raises an exception that the Catch rethrows. The first cell is parsed again as
                ' the screen dataset and returned with status "-1".
                Case "U"
                    Dim dsUnAuth As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strUnAuth() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsUnAuth = objthedll.FnXMLToDS(strUnAuth(1), "")
                    dsun = objthedll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    Dim strUnAuthXml As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strUnAuthXml
                    Return StrRet

                ' View load with the same gate as M, using FnPDCchk_ForView, but with no
                ' unauthorized lookup. Fnfetchdata fills the bank grid and Fnfetchvwdata the
                ' detail grid, and each failure returns V017 with status "1". A refused check
                ' returns P019 (en-US) with status "0".
                Case "V"
                    Dim dtView As New DataTable
                    dsPDC = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objdal.FnChckVald(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCloseConnection(strunqid)
                        Return StrLclRet
                    End If

                    Dim strViewChk As String
                    strViewChk = objdal.FnPDCchk_ForView(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If strViewChk = "-1" Then
                        Dim strViewData() As String
                        strViewData = objdal.Fnfetchdata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                        If strViewData(0) = "-1" Then
                            Dim dsVw As New DataSet
                            dsVw = objthedll.FnXMLToDS(strViewData(1), "")
                            Dim dtVwBnk As New DataTable("TBLCONTROL")
                            dtVwBnk = New DataTable
                            dtVwBnk.Columns.Add("BankDetails_GrdXml", Type.GetType("System.String"))
                            Dim drVwBnk As DataRow = dtVwBnk.NewRow
                            dtVwBnk.Rows.Add(drVwBnk)
                            Dim dtVwItm As New DataTable
                            Dim dsVwItm As New DataSet
                            dtVwItm = dsVw.Tables(0).Copy
                            dsVwItm.Tables.Add(dtVwItm)
                            dsVwItm.Tables(0).TableName = "ITEMDET"
                            dsVwItm.DataSetName = "NewDataSet"
                            dtVwBnk.Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsVwItm)
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsVwItm)
                            dsobj.Tables.Add(dtVwBnk)
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If

                        strViewData = objdal.Fnfetchvwdata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                        If strViewData(0) = "-1" Then
                            Dim dsVwDtl As New DataSet
                            dsVwDtl = objthedll.FnXMLToDS(strViewData(1), "")
                            Dim dtVwDtl As New DataTable("TBLCONTROL")
                            dtVwDtl = New DataTable
                            dtVwDtl.Columns.Add("Details_GrdXml", Type.GetType("System.String"))
                            Dim drVwDtl As DataRow = dtVwDtl.NewRow
                            dtVwDtl.Rows.Add(drVwDtl)
                            Dim dtVwDtlItm As New DataTable
                            Dim dsVwDtlItm As New DataSet
                            dtVwDtlItm = dsVwDtl.Tables(0).Copy
                            dsVwDtlItm.Tables.Add(dtVwDtlItm)
                            dsVwDtlItm.Tables(0).TableName = "ITEMDET"
                            dsVwDtlItm.DataSetName = "NewDataSet"
                            dtVwDtl.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsVwDtlItm)
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsVwDtlItm)
                            dsobj.Tables.Add(dtVwDtl)
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsPDC, StrErrMsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

                ' Draft load. The saved draft for HDU_PK_ID holds a serialized screen dataset in
                ' its first cell, which is parsed and returned. HDU_PK_ID is copied back into the
                ' draft's TBLCONTROLDEF so the reply keeps the current key. DynTlBrChange is set
                ' on dsobj, not on the dataset returned.
                Case "G"
                    Dim dsDraftScr As New DataSet
                    dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D|Y # P|Y"
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strDraftRet() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strDraftRet(1), "")
                    dsDraftScr = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsDraftScr.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftScr, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet
            End Select

            ' Reached when the tag matches no case or when an M branch leaves the Select without
            ' returning. Slot 0 keeps whatever was last stored in the StrRet field, and evTaskName
            ' is changed to ChkLstBoxLoad after the reply XML is built.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTaskName", "ChkLstBoxLoad")
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Saves by mode. NC and GC create a record, either approved at once or queued for
    ''' authorization; MC updates it together with its unauthorized copy; A approves a pending entry
    ''' and R rejects it. Each mode rebuilds its dataset from strscreenxml and opens its own
    ''' ReadCommitted transaction. Unlisted modes return the screen data with status "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsPDC As New DataSet()
            Dim strChkFlag As String = "N"
            Dim strAuth As String = "Y"
            Dim dsAuth As New DataSet
            Dim strUnAuthRet(2) As String
            Dim strApprvRet(2) As String
            Dim strChkVal As String = "-1"
            Dim intReceiptRefNo As Integer
            Dim StrScrXML As String
            Dim strMsgCode As String
            Dim strApprove() As String
            Dim strDelUnAuth() As String

            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")

            StrOprBrID = dsobj.Tables("SAM_tPDC").Rows(0).Item("BrID")
            strPrdID = dsobj.Tables("SAM_tPDC").Rows(0).Item("PrdID")
            strAcctID = dsobj.Tables("SAM_tPDC").Rows(0).Item("AcctID")
            ' Stored in an Integer, so PDCReceiptRefNo must convert to a whole number; a blank or
            ' non-numeric value raises an exception before any transaction starts.
            intReceiptRefNo = dsobj.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo")
            strScrMnVal = strAcctID & "|" & intReceiptRefNo

            Select Case strmode
                Case "NC", "GC"
                    ' FnChkApprv decides the path. "0" stamps Approve=Y, while anything else
                    ' stamps sendtoedit=Y and later files an unauthorized copy. Both paths stamp
                    ' the same audit columns from the event date-time and user. Each FnAssignToDS
                    ' call adds a new column to the first table, so these names must not already
                    ' exist there.
                    StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                    If StrRet(0) = "0" Then
                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        FnAssignToDS(ds, "Approve", "Y")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "sendtoedit", "N")
                        FnAssignToDS(ds, "CrtdDt", strDtTime)
                        FnAssignToDS(ds, "CrtdBy", strUsrID)
                        FnAssignToDS(ds, "LstModDt", strDtTime)
                        FnAssignToDS(ds, "LstModBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdBy", strUsrID)
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        strxml = objthedll.FnDSToXML(ds)
                    Else
                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        FnAssignToDS(ds, "Approve", "N")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "sendtoedit", "Y")
                        FnAssignToDS(ds, "CrtdDt", strDtTime)
                        FnAssignToDS(ds, "CrtdBy", strUsrID)
                        FnAssignToDS(ds, "LstModDt", strDtTime)
                        FnAssignToDS(ds, "LstModBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdBy", strUsrID)
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        strxml = objthedll.FnDSToXML(ds)
                    End If

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Settles the receipt number. FuncGenCodeChk passes the on-screen number to
                    ' SetNextValue and keeps it unless the sequence reports a change. The result
                    ' goes into both ds and dsobj, and strscreenxml and strScrMnVal are rebuilt so
                    ' the unauthorized copy and its key carry the final number.
                    intReceiptRefNo = ds.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo")
                    intReceiptRefNo = FuncGenCodeChk(strunqid, intReceiptRefNo, "PDCIssue", strBrID)
                    ds.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo") = intReceiptRefNo
                    dsobj.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo") = intReceiptRefNo
                    strscreenxml = objthedll.FnDSToXML(dsobj)
                    strScrMnVal = strAcctID & "|" & intReceiptRefNo
                    ' Serialized again because the receipt number may have changed since the first
                    ' serialization; FnUpdate must receive the final number.
                    strxml = objtheysdll.FnDSToXML(ds)
                    TxnFlag = True
                    StrLclRet = objdal.FnUpdate(strunqid, strxml)
                    ' A "0" status from FnUpdate rolls back and returns V007. Its two parameters
                    ' are the ChequeDt caption and the fixed six-months text, and slot 0 stays
                    ' "0".
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' StrRet still holds the FnChkApprv result, so only the queued path files the
                    ' snapshot. It does so inside the same transaction, and the commit covers both
                    ' writes.
                    If StrRet(0) <> "0" Then objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMnVal, StrOprBrID, "", strUsrID, strDtTime, strscreenxml)
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                    ' Slot 0 carries the FnUpdate status, which on this path is not "0".
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrLclRet

                ' Modify save. FnupdatePDC writes the record, and only if it returns "-1" does
                ' FnUpdateUnAuth replace the unauthorized copy under strScrMnVal. Both must report
                ' "-1" for the commit and the P001 reply; otherwise E001 comes back with status
                ' "0".
                Case "MC"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml = objthedll.FnDSToXML(ds)
                    strBrID = ds.Tables("SAM_tPDC").Rows(0).Item("BrID")
                    StrLclRet = objdal.FnupdatePDC(strunqid, strBrID, strxml, strmode)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMnVal, StrOprBrID, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrRet
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrRet(0) = "0"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet

                ' Approval. FnApprove returns a numeric status. On "1", FnInsertPDC1 runs in mode
                ' A and FnDeleteUnAuth removes the pending entry, and both must return "-1" for
                ' the commit; otherwise everything rolls back and slot 0 is forced to "0".
                Case "A"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strBrID = ds.Tables("SAM_tPDC").Rows(0).Item("BrID")
                    FnAssignToDS(ds, "Approve", "Y")
                    FnAssignToDS(ds, "Reject", "N")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CrtdBy", strUsrID)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strxml = objthedll.FnDSToXML(ds)

                    strApprove = objuna.FnApprove(strunqid, strMnuID, strScrMnVal, strBrID, strUsrID, strDtTime)
                    If strApprove(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        StrScrXML = objthedll.FnDSToXML(ds)
                        StrLclRet = objdal.FnInsertPDC1(strunqid, strBrID, strxml, strmode)
                        strDelUnAuth = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMnVal, stropbrid)
                        If StrLclRet(0) = "-1" And strDelUnAuth(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "0"
                        End If
                        If StrLclRet(0) = "-1" Then
                            strMsgCode = "P003"
                        Else
                            strMsgCode = "E014"
                        End If
                    ElseIf strApprove(0) = "2" Then
                        strMsgCode = "P003"
                    ElseIf strApprove(0) = "3" Then
                        strMsgCode = "P009"
                    ElseIf strApprove(0) = "4" Then
                        strMsgCode = "P010"
                    ElseIf strApprove(0) = "5" Then
                        strMsgCode = "P007"
                    End If

                    ' Only status "1" with a committed write returns P003 with "-1". Every other
                    ' outcome, including statuses 2 to 5, ends in the E001 reply with status "0".
                    If strApprove(0) = "1" And StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objthedll.FNReadResource(strMsgCode, strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrLclRet

                ' Rejection. The record is written in mode R with Reject=Y and committed first.
                ' FnReject then runs after the commit, outside that transaction, and the reply
                ' built here overwrites both slots of its result.
                Case "R"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strBrID = ds.Tables("SAM_tPDC").Rows(0).Item("BrID")
                    FnAssignToDS(ds, "Approve", "N")
                    FnAssignToDS(ds, "Reject", "Y")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CrtdBy", strUsrID)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objdal.FnInsertPDC1(strunqid, strBrID, strxml, strmode)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrRet = objuna.FnReject(strunqid, strMnuID, strScrMnVal, StrOprBrID)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrRet
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrRet(0) = "0"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet
            End Select

            ' Reached for unlisted modes; slot 0 is the "-1" set before the Select.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only while TxnFlag is still True, which is the case when an exception
            ' interrupts the NC/GC path after its update began.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record when the mode is D. A ReadCommitted transaction is opened and FndeleteAst
    ''' receives the screen ID and the BrID|PrdID|AcctID key from FnAssgnEvToStr. A "-1" result
    ''' commits and adds P004. Declared without a return type, so the three-slot array comes back as
    ''' Object.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' This local array shadows the StrRet field, leaving the field untouched.
            Dim StrRet(2) As String
            Dim blnTrans As Boolean = False
            Dim strAssetCode As String
            Dim strDmstr1 As String
            Dim strDelXml As String

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)

            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strDelXml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strDmstr1 = "Y"
                ' The last argument is CStr(False), which is the text "False".
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strDmstr1, CStr(blnTrans))
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                End If
            End If

            ' When the mode is not D, slot 0 holds whatever StrLclRet carried from an earlier call
            ' on this instance. When FndeleteAst fails, slot 0 holds that failure status, and the
            ' still-True TxnFlag makes Finally roll back.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
 #Region " Private Functions "


    ''' <summary>
    ''' Adds a String column to the first table and sets it on the first row. Columns.Add throws
    ''' DuplicateNameException for an existing name, so each name can be assigned once per dataset,
    ''' and the table needs at least one row. The function returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Schema string passed to FuncGetXMLString when parsing and handed on to objbl and objdal; if
    ''' never set, Nothing is passed.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal sScrXmlSchema As String)
            _ScrXmlSchema = sScrXmlSchema
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal PScrID As String)
            _ParentScrId = PScrID
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal PMnuId As String)
            _ParentMnuId = PMnuId
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal PXML As String)
            _ParentXML = PXML
        End Set
    End Property

    ''' <summary>
    ''' Unpacks one screen message into the instance fields the rest of the class reads. The XML is
    ''' parsed twice: once with the screen schema into colnEntVar and the data dataset, and once
    ''' into dsEvt, whose first table holds the event values. DS is ByRef and replaced with a new
    ''' DataSet, so the caller's variable points to the parsed data afterwards.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsEvt As New DataSet

            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsEvt, DS, StrErrMsg)

            ' Each event value comes from row 0 of the first event table; a missing column raises
            ' an exception, and so does a DBNull cell failing the String conversion.
            strScrID = dsEvt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvt.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsEvt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEvt.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsEvt.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsEvt.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsEvt.Tables(0).Rows(0).Item("evUsrBrwLang")

            strTblName = DS.Tables(0).TableName
            ' Example: user "U7", screen "S12" and date-time "D" give "U7S12D", and every
            ' connection and transaction call of this request uses that key.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' strTblName is the first table's name, so the first table must be the one carrying
            ' BrID, PrdID and AcctID.
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")

            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")

            ' Snapshot of the parsed dataset. M, V and all FnSetToDB modes rebuild their working
            ' data from this string rather than from DS.
            strscreenxml = objthedll.FnDSToXML(DS)

            ' Requires a TBLCONTROLDEF table with an HDU_PK_ID column, even for calls that never
            ' use the key.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = dsEvt.Tables(0).Rows(0).Item("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks the sequence generator for the next value of strPurpose at the branch and returns the
    ''' Value cell of the first row of the returned XML. With no table or no row, the function ends
    ''' without a Return and yields Nothing. The strunqid parameter shadows the field of the same
    ''' name.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsSeqNos As New DataSet
            Dim dsprocode As New DataSet
            Dim strSeqNos As String
            With objSeqGen
                dsSeqNos = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If dsSeqNos.Tables.Count > 0 Then
                    If dsSeqNos.Tables(0).Rows.Count > 0 Then
                        strSeqNos = dsSeqNos.Tables(0).Rows(0).Item("Value")
                        Return strSeqNos
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns list items for strPurpose as XML. FnAssgnEvToStr sets strunqid, the helper's
    ''' components are initialized, and the dataset from its FnRtnListItem is serialized. The parsed
    ''' request lands in dsobj, while ds is replaced by the lookup result.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try
            ds = New DataSet
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)

            ''***** Initializing Class Components.
            ObjTHEMEPROCBS.FuncInitComp()

            ''***** Fetching Data from Backend.
            ds = ObjTHEMEPROCBS.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(ds)


        Catch ex As Exception
            Throw

        End Try
    End Function


    ''' <summary>
    ''' Hands the current value to SetNextValue and reads Changed and Value from the first row of
    ''' the result. Example: current 105 with Changed "1" and Value 106 returns "106", while Changed
    ''' "0" returns "105". An empty result has no row 0 and raises an exception. The Integer the
    ''' caller passes is converted to String here.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsSeqNos As New DataSet
            Dim dsChanged As New DataSet
            Dim strSeqNos As String
            With objSeqGen
                dsChanged = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsChanged.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeqNos = dsChanged.Tables(0).Rows(0).Item("Value")
                Else
                    strSeqNos = strCurVal
                End If
                Return strSeqNos
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    
    ''' <summary>
    ''' Builds the blank form for a new issue without touching the database. Defaults come from the
    ''' event values: branch, product and receipt date (the business date), plus cheque status
    ''' PENDING and MICR type PDC. Status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim DSCtTxn As New DataSet
            Dim dtbusnsdt As String
            Dim strPageRet(2) As String


            DSCtTxn.DataSetName = "DETAIL"
            Call objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DSCtTxn, StrErrMsg, _ScrXmlSchema)

            dtbusnsdt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ' The table is addressed as Sam_tPDC and sam_tpdc. DataSet table lookup ignores case
            ' when only one table matches, so both reach SAM_tPDC. That table and SAM_tMICRTEST
            ' each need a first row.
            DSCtTxn.Tables("Sam_tPDC").Rows(0).Item("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DSCtTxn.Tables("sam_tpdc").Rows(0).Item("PrdID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evPrdID")
            DSCtTxn.Tables("sam_tpdc").Rows(0).Item("PDCReceiptDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            DSCtTxn.Tables("sam_tpdc").Rows(0).Item("ChequeStatus") = "PENDING"
            DSCtTxn.Tables("SAM_tMICRTEST").Rows(0).Item("MICR_TYPE") = "PDC"

            strPageRet(0) = "-1"
            strPageRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DSCtTxn, StrErrMsg)

            Return strPageRet

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles a UI event on the MICR number. The MICR details are looked up, and for TextChanged
    ''' on TXTMICRNO the drawee bank name and branch are copied onto the first SAM_tPDC row. Returns
    ''' the dataset with status "-1", and the connection is closed in Finally. Declared without a
    ''' return type, so the array comes back as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strmcrno As String
            Dim pdcdtls() As String
            Dim pdetails As String

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' FnAssgnEvToStr replaces ds through its ByRef parameter, so the dataset parsed on the
            ' previous line is discarded and ds holds the second parse.
            FnAssgnEvToStr(xmlstr, colnEntVar, ds)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Dim micrchk As New THEMEPROCBS.DAL_Loans.DAL_PDCScreen
            Dim dsmicrdatas As New DataSet
            Dim dstblctrl As New DataTable
            Dim dspdc As New DataSet
            Dim dspdcdtls As New DataSet

            strmcrno = ds.Tables("SAM_tMICRTEST").Rows(0).Item("MICRNO")

            objDATxn.FuncCreateConnection(strunqid, strconn)
            strxml = objtheysdll.FnDSToXML(ds)
            ' The MICR lookup goes through DAL_PDCScreen from the loans layer, using the branch
            ' from the main table row.
            pdcdtls = micrchk.FnGetMICRDetails(strunqid, strmcrno, strBrID)

            dstblctrl = ds.Tables("TBLCONTROL").Copy
            dspdc.Tables.Add(dstblctrl)
            pdetails = dspdc.Tables(0).Rows(0).Item("BankDetails_GrdXml")
            If pdetails <> "" Then
                dspdcdtls = objtheysdll.FnXMLToDS(pdetails, "")
            End If

            ' A blank MICR box falls back to the first row of the bank grid and looks up again.
            ' This needs BankDetails_GrdXml to be non-empty with at least one row; otherwise
            ' dspdcdtls has no table and the row read raises an exception.
            If strmcrno = "" Then
                strmcrno = dspdcdtls.Tables(0).Rows(0).Item("MICRNO")
                pdcdtls = micrchk.FnGetMICRDetails(strunqid, strmcrno, strBrID)
            End If

            ' Every event runs the lookup, but only the TextChanged branch reads row 0 of the
            ' result's table named Table; other events return ds unchanged.
            dsmicrdatas = objtheysdll.FnXMLToDS(pdcdtls(1), "")

            If ctrlname = "TXTMICRNO" And Eventname = "TextChanged" Then
                ds.Tables("SAM_tPDC").Rows(0).Item("BankName") = dsmicrdatas.Tables("Table").Rows(0).Item("DraweeBankName")
                ds.Tables("SAM_tPDC").Rows(0).Item("DraweeBranch") = dsmicrdatas.Tables("Table").Rows(0).Item("BranchName")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Caption XML handed to objbl and read by FnReadCaption when the V007 message in FnSetToDB
    ''' names the cheque date field.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal sScrXmlCaption As String)
            _ScrXmlCaption = sScrXmlCaption
        End Set
    End Property
End Class
End Namespace

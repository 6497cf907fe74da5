' Loads a saved instrument ledger entry back into an editable grid, and separately folds computed
' charges into appropriation rows. FnGetTxnDetForEdit first refreshes the header from the
' operation's product, then checks record status, then selects the transactions. It builds one
' dsResult row per instrument group and leaves its outcome in class-level fields (strApprove,
' strReject, strJVNo and the DEP_tInstLdgrHdr header row). Fn_SAM_sFrameChrgs fetches the charges
' for the first row of a view and hands each one to FnAppendAdjChrgs. That method adds the charge
' amount to matching rows of the caller's appropriation DataSet and returns that same DataSet. The
' DataSet is then serialized into TBLCONTROL's ActualApp column.
Imports System.Globalization

Imports THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBSFRW.FRW

Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region " Global Variables "
#End Region

#Region " Functions For Edit Section "

    ''' <summary>
    ''' Returns the grid XML built from dsResult, or a status code. It returns "0" when no record
    ''' status is found or when the select answers with a Msg column. When the select returns no
    ''' tables, it returns "2" for operation M and "3" for V. Each path also sets strApprove and
    ''' strReject.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String

        ' Running total for one group, excluding ABB_CHARGES lines; it is reset after each group
        ' is written.
        Dim TxnTtlAmt As Double
        ' intCnt is the index of the dsResult row being filled. intTrnCnt (0) and intPrdGrpCnt (1)
        ' are the indexes of the transaction table and the group table in the select result.
        Dim intCnt, intTrnCnt, intPrdGrpCnt, intHdrUnqID As Integer
        Dim intRepGrpPrvSrNo As Integer
        Dim sttResult(2) As String
        Dim strTxnIDHFetch As String
        Dim dRowH As DataRow
        Dim dvTxns As DataView
        Dim m, n As Integer

        Try
            ' HdrUnqID numbering of result rows starts at 1.
            intHdrUnqID = 1
            intTrnCnt = 0

            intPrdGrpCnt = 1
            ' Fresh DataSets on every call, so rows from an earlier load are not carried into this
            ' one.
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet

            ' Only M, U and V refresh product and appropriation settings from the operation. "-1"
            ' marks data in strResult(1). Otherwise dsDum stays the empty DataSet created above,
            ' so the Else branch blanks PrdID and AppropReq. A returned table with no rows changes
            ' nothing.
            If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, CStr(dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID")), strMnuId)
                If strResult(0) = "-1" Then dsDum = objTdll.FnXMLToDS(strResult(1), "")
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                        ' This uses the strOprBrID value held before it is re-read from TBLCONTROL
                        ' below.
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                    End If
                Else
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                End If
            End If

            ' strJVNo is cleared before it is passed to the select. It is later set to the TxnJVNo
            ' of each group in turn.
            With dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)
                stroprID = CStr(.Item("OprID"))
                intInsGrp = CInt(.Item("InsGrpID"))
                strJVNo = ""
            End With

            strOprBrID = CStr(dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID"))
            strIDHFetch = CStr(dsDep.Tables("TBLCONTROL").Rows(0)("CHKForIDH"))

            strBusnDt = CStr(dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt"))

            ' Maps the operation to the transaction fetch flag: H gives "Y", V gives "V", and
            ' anything else gives "N". This flag is separate from strIDHFetch, which comes from
            ' CHKForIDH.
            If strOperation = "H" Then
                strTxnIDHFetch = "Y"
            Else
                If strOperation = "V" Then
                    strTxnIDHFetch = "V"
                Else
                    strTxnIDHFetch = "N"
                End If
            End If

            sttResult = objDal.Func_DEP_sFetchRecdStat(Me.strUniqueID, strOprBrID, _
                                                                   intInsGrp, strBusnDt, strIDHFetch)

            ' A non-"0" status is accepted only if its XML holds a row. The row's edit status,
            ' modifier and modified date go to the entity variables and the status is normalized
            ' to "-1". With no table or no row it becomes "0", which skips the load and returns
            ' "0".
            If sttResult(0) <> "0" Then
                dsDum = objTdll.FnXMLToDS(sttResult(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", _
                                                        CStr(dsDum.Tables(0).Rows(0).Item("SendToEdit")))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsDum.Tables(0).Rows(0).Item("LstModBy")))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsDum.Tables(0).Rows(0).Item("LstModDt")))
                        sttResult(0) = "-1"
                    Else
                        sttResult(0) = "0"
                    End If
                Else
                    sttResult(0) = "0"
                End If
            End If
            If sttResult(0) <> "0" Then
                ' Called before any row is added to dsResult.Tables(0).
                Call FnInitResultDS()
                sttResult = objDal.Func_DEP_sInstLdgr_SEL(Me.strUniqueID, strMnuId, strOprBrID, _
                                        stroprID, strBusnDt, CStr(intInsGrp), strTxnIDHFetch, strJVNo, strIDHFetch)

                dsDum = objTdll.FnXMLToDS(sttResult(1), "")

                If dsDum.Tables.Count <> 0 Then
                    ' A Msg column means the select returned a message instead of data, so approve
                    ' and reject are both turned off.
                    If Not dsDum.Tables(0).Columns.Contains("Msg") Then

                        ' Fixed at 1, so the outer loop runs exactly once.
                        intRepGrpPrvSrNo = 1
                        For m = 0 To intRepGrpPrvSrNo - 1
                            For n = 0 To dsDum.Tables(intPrdGrpCnt).Rows.Count - 1

                                ' The filter is set on the table's DefaultView, and every read
                                ' below goes through DefaultView. For example, a group row with
                                ' insgrpSlno 2 gives the filter "InsGrpSlNo ='2'". Item(0) is the
                                ' first transaction line of that group.
                                dvTxns = New DataView(dsDum.Tables(intTrnCnt))
                                dvTxns.Table.DefaultView.RowFilter = _
                                    "InsGrpSlNo ='" & dsDum.Tables(intPrdGrpCnt).Rows(n).Item("insgrpSlno") & "'"
                                dvTxns.RowStateFilter = DataViewRowState.ModifiedCurrent

                                ' The row is added before it is filled. The With block addresses
                                ' Rows(intCnt), which is this new row as long as the table held
                                ' intCnt rows beforehand.
                                dRowH = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(dRowH)

                                With dsResult.Tables(0).Rows(intCnt)
                                    ' Header fields are overwritten from each group's first line,
                                    ' so with several groups the last group's values remain.
                                    strJVNo = CStr(dvTxns.Table.DefaultView.Item(0).Item("TxnJVNo"))
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") = dvTxns.Table.DefaultView.Item(0).Item("AcctID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = dvTxns.Table.DefaultView.Item(0).Item("BrID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") = dvTxns.Table.DefaultView.Item(0).Item("PrdID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID") = dvTxns.Table.DefaultView.Item(0).Item("CyID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DAcctID") = dvTxns.Table.DefaultView.Item(0).Item("AcctName")
                                    ' Only menu DM410 copies the bank details into the header.
                                    If strMnuId = "DM410" Then
                                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("IFSC") = dvTxns.Table.DefaultView.Item(0).Item("IFSC")
                                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BankName") = dvTxns.Table.DefaultView.Item(0).Item("BankName")
                                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BranchName") = dvTxns.Table.DefaultView.Item(0).Item("BranchName")
                                    End If
                                    .Item("HeadName") = dvTxns.Table.DefaultView.Item(0).Item("SetlmntName")
                                    .Item("BrID") = dvTxns.Table.DefaultView.Item(0).Item("BrID")
                                    .Item("PrdID") = dvTxns.Table.DefaultView.Item(0).Item("PrdID")
                                    .Item("AcctID") = dvTxns.Table.DefaultView.Item(0).Item("AcctID")
                                    .Item("TxnBranch") = dvTxns.Table.DefaultView.Item(0).Item("TxnBrID")
                                    .Item("TxnProduct") = dvTxns.Table.DefaultView.Item(0).Item("TxnPrdID")
                                    .Item("TxnACNo") = dvTxns.Table.DefaultView.Item(0).Item("TxnAcctNo")
                                    .Item("TxnJVNo") = dvTxns.Table.DefaultView.Item(0).Item("TxnJVNo")
                                    .Item("TxnChqNo") = dvTxns.Table.DefaultView.Item(0).Item("InstrNo")
                                    .Item("CBOChequeType") = dvTxns.Table.DefaultView.Item(0).Item("Chequetype")
                                    .Item("TXTMICRNO") = dvTxns.Table.DefaultView.Item(0).Item("MICRno")
                                    .Item("TxnDraweeBnk") = dvTxns.Table.DefaultView.Item(0).Item("DrawnBnk")
                                    .Item("TxnDraweeBrn") = dvTxns.Table.DefaultView.Item(0).Item("DrawnBr")
                                    .Item("TxnInFavour") = dvTxns.Table.DefaultView.Item(0).Item("InFavourof")
                                    .Item("GLType") = dvTxns.Table.DefaultView.Item(0).Item("GLHeadIdCD")
                                    .Item("GLHead") = dvTxns.Table.DefaultView.Item(0).Item("GLHead")
                                    ' DBNull is not Nothing, so a DBNull date takes the first
                                    ' branch. Convert.ToString then stores an empty string;
                                    ' otherwise the date is formatted with the culture cul.
                                    If Not IsNothing(dvTxns.Table.DefaultView.Item(0).Item("InstrDt")) Then
                                        .Item("TxnChqDt") = Convert.ToString(dvTxns.Table.DefaultView.Item(0).Item("InstrDt"), cul)
                                    Else
                                        .Item("TxnChqDt") = dvTxns.Table.DefaultView.Item(0).Item("InstrDt")
                                    End If
                                    If Not IsNothing(dvTxns.Table.DefaultView.Item(0).Item("ValueDt")) Then
                                        .Item("ValueDt") = Convert.ToString(dvTxns.Table.DefaultView.Item(0).Item("ValueDt"), cul)
                                    Else
                                        .Item("ValueDt") = dvTxns.Table.DefaultView.Item(0).Item("ValueDt")
                                    End If
                                    If Not IsNothing(dvTxns.Table.DefaultView.Item(0).Item("AvailDt")) Then
                                        .Item("AvailDt") = Convert.ToString(dvTxns.Table.DefaultView.Item(0).Item("AvailDt"), cul)
                                    Else
                                        .Item("AvailDt") = dvTxns.Table.DefaultView.Item(0).Item("AvailDt")
                                    End If
                                    .Item("Narration") = dvTxns.Table.DefaultView.Item(0).Item("Narration")
                                    .Item("Option") = dvTxns.Table.DefaultView.Item(0).Item("SetGLHeadID")
                                    .Item("PKID") = dvTxns.Table.DefaultView.Item(0).Item("PK_ID")
                                    .Item("IDHID") = dvTxns.Table.DefaultView.Item(0).Item("IDHID")
                                    .Item("AutoCr") = dvTxns.Table.DefaultView.Item(0).Item("AutoCr")
                                    .Item("GLHeadGrp") = dvTxns.Table.DefaultView.Item(0).Item("GLHeadGrp")
                                    .Item("VchType") = dvTxns.Table.DefaultView.Item(0).Item("VchType")
                                    .Item("InsGrpSlNo") = dvTxns.Table.DefaultView.Item(0).Item("InsGrpSlNo")
                                    .Item("AOprtnID") = dvTxns.Table.DefaultView.Item(0).Item("AOprtnID")
                                    .Item("DTXTAOprtnID") = dvTxns.Table.DefaultView.Item(0).Item("DTXTAOprtnID")
                                    .Item("DLTXTTrnProduct") = dvTxns.Table.DefaultView.Item(0).Item("DLTXTTrnProduct")
                                    .Item("DLTXTTrnACNo") = dvTxns.Table.DefaultView.Item(0).Item("DLTXTTrnACNo")
                                    .Item("DLTXTTrnBranchName") = dvTxns.Table.DefaultView.Item(0).Item("DLTXTTrnBranchName")
                                    .Item("BRSID") = dvTxns.Table.DefaultView.Item(0).Item("BRDID")
                                    .Item("IsIDH") = dvTxns.Table.DefaultView.Item(0).Item("IsIDH")
                                    .Item("GrdRecStatus") = dvTxns.Table.DefaultView.Item(0).Item("GrdRecStatus")
                                    .Item("TokenNo") = dvTxns.Table.DefaultView.Item(0).Item("TokenNo")
                                    .Item("Purpose") = dvTxns.Table.DefaultView.Item(0).Item("Purpose")
                                    .Item("ChargeID") = dvTxns.Table.DefaultView.Item(0).Item("ChargeID")
                                    .Item("OprID") = dvTxns.Table.DefaultView.Item(0).Item("OprID")
                                    .Item("InsGrpID") = intInsGrp
                                    ' DDCID is copied only when the header carries that column;
                                    ' otherwise the column is removed from the result before
                                    ' serializing.
                                    If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                                        .Item("DDCID") = dvTxns.Table.DefaultView.Item(0).Item("DDCID")
                                    End If
                                    ' Consecutive result rows that share a TxnID share a HdrUnqID.
                                    ' The comparison uses the previous row, because this row's
                                    ' TxnID is set only afterwards. For example, TxnIDs A, A, B
                                    ' give 1, 1, 2.
                                    If intCnt = 0 Then
                                        .Item("HdrUnqID") = intHdrUnqID
                                    Else
                                        If dvTxns.Table.DefaultView.Item(0).Item("TxnID") = dsResult.Tables(0).Rows(intCnt - 1).Item("TxnID") Then
                                            .Item("HdrUnqID") = dsResult.Tables(0).Rows(intCnt - 1).Item("HdrUnqID")
                                        Else
                                            intHdrUnqID += 1
                                            .Item("HdrUnqID") = intHdrUnqID
                                        End If
                                    End If
                                    .Item("TxnID") = dvTxns.Table.DefaultView.Item(0).Item("TxnID")

                                    .Item("FASTxnID") = dvTxns.Table.DefaultView.Item(0).Item("FASTxnID")
                                    .Item("CyID") = dvTxns.Table.DefaultView.Item(0).Item("CyID")
                                    .Item("TmpVch") = dvTxns.Table.DefaultView.Item(0).Item("TmpVch")
                                    .Item("AcctName") = dvTxns.Table.DefaultView.Item(0).Item("AcctName")
                                    ' Each line of the group writes its amount into the result
                                    ' column named by its GLHeadName, so dsResult must have a
                                    ' column for every head. For example, PRINCIPAL 1000 and
                                    ' ABB_CHARGES 25 give TxnAmount 1000 and an ABB_CHARGES column
                                    ' of 25.
                                    For inti = 0 To dvTxns.Table.DefaultView.Count - 1
                                        If dvTxns.Table.DefaultView.Item(inti).Item("GLHeadName") <> "ABB_CHARGES" Then
                                            ' add only if the head is not charges
                                            TxnTtlAmt += CDbl(dvTxns.Table.DefaultView.Item(inti).Item("TxnAmt"))
                                        End If
                                        .Item("TxnAmount") = TxnTtlAmt
                                        .Item(dvTxns.Table.DefaultView.Item(inti).Item("GLHeadName")) = dvTxns.Table.DefaultView.Item(inti).Item("TxnAmt")
                                    Next
                                End With
                                ' Cleared so the next group's total starts from zero.
                                TxnTtlAmt = 0
                                intCnt += 1
                                ' Approve and reject come from each group in turn, so the last
                                ' group's flags remain unless the operation is H.
                                strApprove = dvTxns.Table.DefaultView.Item(0).Item("Approve")
                                strReject = dvTxns.Table.DefaultView.Item(0).Item("Reject")

                                ' Fetching of Appropriation data
                                Call FnFetchAppropDetEdit(dvTxns)
                            Next
                        Next
                        ' Operation H always ends with approve and reject off.
                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If
                        If Not dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                            dsResult.Tables(0).Columns.Remove("DDCID")
                        End If
                        ' The whole result table is serialized in attribute format for the grid.
                        FnGetTxnDetForEdit = objTdll.FnXMLInAttrFrmt(dsResult)
                    Else
                        FnGetTxnDetForEdit = "0"
                        strApprove = "N"
                        strReject = "N"
                    End If
                Else
                    ' Both M and V enable approve when no tables come back. Any other operation
                    ' leaves the return value and flags unset on this path.
                    If strOperation = "M" Then
                        FnGetTxnDetForEdit = "2"
                        strApprove = "Y"
                        strReject = "N"
                    ElseIf strOperation = "V" Then
                        FnGetTxnDetForEdit = "3"
                        strApprove = "Y"
                        strReject = "N"
                    End If
                End If
            Else
                FnGetTxnDetForEdit = "0"
                strApprove = "N"
                strReject = "N"
            End If

        Catch Exp As Exception
            ' Rethrows with the original stack trace.
            Throw

        End Try
    End Function

#End Region

#Region "Obsolete"

    ''' <summary>
    ''' Charge parameters (SetGLHeadID, BrID, PrdID, AcctID) are read from the first row of Dview's
    ''' table DefaultView. DsAppr is passed ByRef and then on to FnAppendAdjChrgs, which edits its
    ''' rows in place.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
        Dim DsChrg, DsChrgAppr As DataSet
        Dim IntCnt As Integer
        Dim StrXML As String
        Try
            DsChrg = New DataSet
            DsChrgAppr = New DataSet

            StrXML = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, Me.strMnuId, Me.stroprID, Dview.Table.DefaultView.Item(0).Item("SetGLHeadID"), Dview.Table.DefaultView.Item(0).Item("BrID"), Dview.Table.DefaultView.Item(0).Item("PrdID"), Dview.Table.DefaultView.Item(0).Item("AcctID"), strBusnDt)
            ' An empty XML string leaves DsChrg without tables, so no charge is applied.
            If StrXML <> "" Then
                DsChrg = objTdll.FnXMLToDS(StrXML, "")
            End If

            If DsChrg.Tables.Count > 0 Then
                If DsChrg.Tables(0).Rows.Count > 0 Then
                    ' ActualApp is rewritten after each charge. Every call returns the same
                    ' appropriation DataSet, so the last write holds all charges applied so far.
                    For IntCnt = 0 To DsChrg.Tables(0).Rows.Count - 1
                        DsChrgAppr = FnAppendAdjChrgs(StrUnqID, DsChrg, IntCnt, Dview.Table.DefaultView.Item(0).Item("PrdID"), DsAppr)
                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = objTdll.FnDSToXML(DsChrgAppr)
                    Next
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Computes one charge row through FnChrgRoutine from its PrdChrgID, amount and
    ''' Yrs/Mnths/Days/CalcDays period, and only the first output row is used. That row's ChrgAmt is
    ''' added to each pending row whose OptnTypeID matches.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef DsAppr As DataSet) As DataSet
        Dim DsChrgOpt, DsPendAmt, DsTmpDemOffred As DataSet
        Dim IntCnt As Integer
        Dim strRow As String
        Dim DView As DataView
        Try

            DsChrgOpt = New DataSet
            DsPendAmt = New DataSet
            DsTmpDemOffred = New DataSet

            DsChrgOpt = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, CStr(DsChrg.Tables(0).Rows(intChrg)("PrdChrgID")), _
                                                 CDbl(DsChrg.Tables(0).Rows(intChrg)("Amt")), CInt(DsChrg.Tables(0).Rows(intChrg)("Yrs")), _
                                                 CInt(DsChrg.Tables(0).Rows(intChrg)("Mnths")), CInt(DsChrg.Tables(0).Rows(intChrg)("Days")), _
                                                 CInt(DsChrg.Tables(0).Rows(intChrg)("CalcDays")))


            ' DsPendAmt refers to the caller's DataSet, so the changes below are visible to the
            ' caller, and the returned object is that same DataSet.
            DsPendAmt = DsAppr

            For IntCnt = 0 To DsPendAmt.Tables(0).Rows.Count - 1
                DView = New DataView(DsPendAmt.Tables(0))
                ' The filter looks for a row with the same account, branch and product whose
                ' OverDueAmt already equals the charge and whose option type matches. The row is
                ' updated only when the filter finds no such row.
                strRow = "AcctID='" & DsPendAmt.Tables(0).Rows(IntCnt).Item("AcctID") & "' and BrID='" & DsPendAmt.Tables(0).Rows(IntCnt).Item("BrID") & "' And PrdID='" & DsPendAmt.Tables(0).Rows(IntCnt).Item("PrdID") & "' AND OverDueAmt='" & CDbl(DsChrgOpt.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & DsChrgOpt.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                DView.Table.DefaultView.RowFilter = strRow
                If DView.Table.DefaultView.Count = 0 Then
                    ' For example, a charge of 50 on a row with OverDueAmt 200 and PendAmt 200
                    ' gives 250 for each of the four amounts, and OptnAmt becomes 0. Rows of other
                    ' option types are left unchanged.
                    If DsChrgOpt.Tables(0).Rows(0)("OptnTypeID") = DsPendAmt.Tables(0).Rows(IntCnt).Item("OptnTypeID") Then
                        DsPendAmt.Tables(0).Rows(IntCnt).Item("OptnAmt") = 0
                        DsPendAmt.Tables(0).Rows(IntCnt).Item("OverDueAmt") = CDbl(DsPendAmt.Tables(0).Rows(IntCnt).Item("OverDueAmt")) + CDbl(DsChrgOpt.Tables(0).Rows(0)("ChrgAmt"))
                        DsPendAmt.Tables(0).Rows(IntCnt).Item("PendAmt") = CDbl(DsPendAmt.Tables(0).Rows(IntCnt).Item("PendAmt")) + CDbl(DsChrgOpt.Tables(0).Rows(0)("ChrgAmt"))
                        DsPendAmt.Tables(0).Rows(IntCnt).Item("CurrDueAmt") = CDbl(DsPendAmt.Tables(0).Rows(IntCnt).Item("CurrDueAmt")) + CDbl(DsChrgOpt.Tables(0).Rows(0)("ChrgAmt"))
                        DsPendAmt.Tables(0).Rows(IntCnt).Item("CurrPendingAmt") = CDbl(DsPendAmt.Tables(0).Rows(IntCnt).Item("CurrPendingAmt")) + CDbl(DsChrgOpt.Tables(0).Rows(0)("ChrgAmt"))
                    End If
                End If
            Next
            ' Returns the caller's DataSet with the charge folded in.
            Return DsPendAmt
        Catch Exp As Exception
            Throw
        End Try

    End Function
#End Region

End Class
End Namespace

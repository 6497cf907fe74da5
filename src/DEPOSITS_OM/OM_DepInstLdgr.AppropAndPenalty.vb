' Builds the appropriation details for the instalment-ledger account held in the shared dsDep
' DataSet and, for some operation types, folds in generated business-object and penalty data.
' FnFetchAppropDet reads the PendingApp, ActualApp and BOXML columns of the single TBLCONTROL row
' and prunes BOXML. It then either merges amounts from ObjApprptn.FnGetODAmt into an existing
' ActualApp XML or builds ActualApp from them when none exists. Closure-type operations append
' FnBOforXsIntRev and FnBOforRDPenalty output to BOXML, while receipts pass the penalty XML from
' objDal.FnDEP_sGetPenalAmt to Fn_DEP_sCalcPenalty, which overwrites amount columns in place.
' Results go back mainly through TBLCONTROL and variables not declared in the method, with "-1"
' returned on the normal paths.
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DALAppropriation
Imports THEMEPROCBSFRW.FRW

Namespace DEPOSITS_OM

    Partial Public Class OM_DepInstLdgr

        ''' <summary>
        ''' Returns "-1" on the normal paths, including when ActualApp already holds a row for this
        ''' account. It returns Nothing when the fetched set is empty. A single-column result has
        ''' its first value passed back unchanged. It expects one row each in TBLCONTROL and
        ''' DEP_tInstLdgrHdr and reads strUniqueID, stroprID, strBusnDt and strMnuId, which are set
        ''' elsewhere.
        ''' </summary>
        Private Function FnFetchAppropDet() As String
            Try
                Dim dsAppropTrans As DataSet, dsAppropCifs As DataSet, StrApprp As String
                Dim DsApprop As DataSet, dsActFetch As DataSet, dvApprop As DataView
                Dim j As Integer, strArr(2) As String, n As Integer, ReplaceXML As String
                Dim tempAppXML As String
                Dim strAccts(2) As String
                dsAppropTrans = New DataSet()
                DsApprop = New DataSet()
                dsActFetch = New DataSet()
                dsAppropCifs = New DataSet()
                ' strArr(0) holds "-1" for the rest of the method, which lets the fetch branches
                ' below that test it against "0" run.
                strArr(0) = "-1"
                ' The operation type read here later chooses between closure-type handling,
                ' receipts handling and plain storage of the appropriation XML.
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                'pendingapp will be mapping
                StrApprp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
                ' ActualApp carries appropriation XML already built for this session; an empty
                ' value sends control to the fresh-build branch at the end instead of the merge
                ' branch.
                tempAppXML = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")
                strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0)("BOXML")
                If strBsnsXML <> "" Then
                    ' BOXML is parsed so its first table can be pruned of Auto rows for other
                    ' accounts in the header's branch before it is written back.
                    dsAppropCifs = objTdll.FnXMLToDS(strBsnsXML, "")
                    If dsAppropCifs.Tables.Count > 0 Then
                        ' intj is the last row index and shrinks as rows are removed, but the For
                        ' bound is fixed when the loop starts and does not follow those removals.
                        intj = dsAppropCifs.Tables(0).Rows.Count - 1
                        For j = 0 To intj
                            ' Stops the loop once j passes the shrunken last index, which the
                            ' fixed For bound would otherwise let it reach. Example: Auto rows for
                            ' accounts 5, 5, 7 in the header's branch, with header account 9. At
                            ' j=0 the first 5 is kept because the next row is also 5. At j=1 the
                            ' second 5 is removed (next is 7), j steps back to 0 and intj to 1. At
                            ' j=1 the 7 is removed as the last row. At j=2, j exceeds intj=1 and
                            ' the loop exits, leaving one row for account 5.
                            If j > intj Then Exit For
                            If dsAppropCifs.Tables(0).Rows(j)("BrID") = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And _
                               dsAppropCifs.Tables(0).Rows(j)("AcctID") <> dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") And _
                               dsAppropCifs.Tables(0).Rows(j)("Purpose") = "Auto" And j < intj Then
                                ' Within a run of consecutive rows for the same account, only the
                                ' row followed by a different account is removed. Stepping j back
                                ' makes the loop re-examine the row that slid into the removed
                                ' slot.
                                If dsAppropCifs.Tables(0).Rows(j)("AcctID") <> dsAppropCifs.Tables(0).Rows(j + 1)("AcctID") Then
                                    dsAppropCifs.Tables(0).Rows.Remove(dsAppropCifs.Tables(0).Rows(j))
                                    j = j - 1
                                    intj = intj - 1
                                End If
                            ElseIf dsAppropCifs.Tables(0).Rows(j)("BrID") = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And _
                               dsAppropCifs.Tables(0).Rows(j)("AcctID") <> dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") And _
                               dsAppropCifs.Tables(0).Rows(j)("Purpose") = "Auto" And j = intj Then
                                ' The last row has no successor to compare, so a matching last row
                                ' is removed outright. intj need not shrink because the next pass
                                ' fails the check above and exits.
                                dsAppropCifs.Tables(0).Rows.Remove(dsAppropCifs.Tables(0).Rows(j))
                            End If
                        Next

                        ' An emptied table leaves BOXML blank rather than serialising an empty
                        ' set.
                        If dsAppropCifs.Tables(0).Rows.Count = 0 Then
                            strBsnsXML = ""
                        Else
                            strBsnsXML = objTdll.FnXMLInAttrFrmt(dsAppropCifs)
                        End If
                    Else
                        strBsnsXML = ""
                    End If
                End If

                ' Written back whether or not BOXML was pruned, so TBLCONTROL holds the pruned
                ' value before the appropriation steps run.
                dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                If tempAppXML <> "" Then
                    dsActFetch = objTdll.FnXMLToDS(tempAppXML, "")
                    dvApprop = New DataView(dsActFetch.Tables(0))
                    ' The filter is set on the table's DefaultView and the count is read from it.
                    ' This asks whether ActualApp already has a row for this account, product and
                    ' branch; if it does, the method returns "-1" and leaves ActualApp as it is.
                    dvApprop.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") & "' and PrdID='" & dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") & "' and BrID='" & dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") & "'"
                    If dvApprop.Table.DefaultView.Count = 0 And strArr(0) <> "0" Then
                        ' No row for this account yet, so its amounts are fetched for the business
                        ' date (passed as both range ends) and the operation type, then appended
                        ' to the existing ActualApp.
                        dsAppropTrans = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                        ' An empty result returns Nothing before anything is written back, so
                        ' PendingApp and ActualApp keep their earlier values.
                        If dsAppropTrans.Tables.Count = 0 OrElse dsAppropTrans.Tables(0).Rows.Count = 0 Then Return Nothing
                        ' A single-column result is passed back as it stands instead of being
                        ' merged.
                        If dsAppropTrans.Tables(0).Columns.Count = 1 Then Return dsAppropTrans.Tables(0).Rows(0).Item(0)
                        If tempAppXML = "" Then
                            tempAppXML = tempAppXML & objTdll.FnXMLInAttrFrmt(dsAppropTrans)
                        Else
                            ' Merges as text. The new set loses its opening Apprptn tag, and the
                            ' existing closing tag is replaced by the new set, whose own closing
                            ' tag then ends the document. Both sets' rows thus sit under one
                            ' Apprptn root, which relies on both strings using exactly these root
                            ' tags.
                            ReplaceXML = objTdll.FnXMLInAttrFrmt(dsAppropTrans).Replace("<Apprptn>", "")
                            tempAppXML = tempAppXML.Replace("</Apprptn>", ReplaceXML)
                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = StrApprp
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = tempAppXML
                        End If
                        ' Closure-type operations can add two generated sets to BOXML: the one
                        ' from FnBOforXsIntRev first, then the one from FnBOforRDPenalty when
                        ' FnDEP_sGetPenalAmt flags a penalty.
                        If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                            ' HdrCnt is captured before the business-object calls and written back
                            ' after each merge, so TBLCONTROL ends with the value read here.
                            IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt")
                            strBOXml = FnBOforXsIntRev(strUniqueID, dsDep, tempAppXML)
                            If strBOXml <> "" Then
                                strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0)("BOXML")
                                dsDep.Tables("TBLCONTROL").Rows(0)("NewClk") = "Y"
                                dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntHdrCnt
                                If strBsnsXML <> "" Then
                                    strBsnsXML = TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                End If
                                ' Existing and new sets are unwrapped from their NewDataSet roots
                                ' and concatenated under one new root, so rows accumulate instead
                                ' of one set replacing the other. GetGridRowsCnt counts each such
                                ' merge.
                                strBsnsXML = "<NewDataSet>" & strBsnsXML & TTXMLMessage.clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") & "</NewDataSet>"
                                dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") += 1
                            End If
                            ' Element 0 of the returned array is the applicability flag, and
                            ' element 1 is the penalty XML handed on to the penalty routines.
                            strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                            If strPenAmt(0) = "-1" Then 'penalty amount applicable

                                strBOXml = FnBOforRDPenalty(strUniqueID, dsDep, strPenAmt(1), tempAppXML)
                                If strBOXml <> "" Then
                                    strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0)("BOXML")
                                    If strBsnsXML <> "" Then
                                        strBsnsXML = TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                    End If
                                    strBsnsXML = "<NewDataSet>" & strBsnsXML & TTXMLMessage.clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") & "</NewDataSet>"

                                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                    dsDep.Tables("TBLCONTROL").Rows(0)("NewClk") = "Y"
                                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntHdrCnt
                                    dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") += 1
                                End If
                            End If
                        ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                            ' Penalty amounts for receipts are applied only when
                            ' Fn_DEP_sChkRDOprtn answers "Y" for this operation; either way the
                            ' merged XML is stored and "-1" returned.
                            If objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then

                                strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                If strPenAmt(0) = "-1" Then 'penalty amount applicable
                                    ' The penalty amounts are written into the merged appropriation
                                    ' set in place. The XML is then rebuilt with FnDSToXML, not with
                                    ' FnXMLInAttrFrmt.
                                    dsActFetch = objTdll.FnXMLToDS(tempAppXML, "")
                                    Fn_DEP_sCalcPenalty(strUniqueID, dsDep, strPenAmt(1), dsActFetch)
                                    tempAppXML = objTdll.FnDSToXML(dsActFetch)

                                End If
                            End If
                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = StrApprp
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = tempAppXML
                            Return "-1"
                        End If
                        ' Operation types other than closure-type and receipts store the merged
                        ' XML without further processing.
                        dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = StrApprp
                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = tempAppXML
                        Return "-1"
                    Else
                        ' ActualApp already covers this account, so nothing is fetched or changed.
                        Return "-1"
                    End If
                Else
                    ' ActualApp is empty, so the appropriation is built from the fetched amounts
                    ' alone rather than merged.
                    If strArr(0) <> "0" Then
                        dsAppropTrans = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, strOprtnType), "")

                        ' Linked accounts are fetched on every pass here but used only for menu
                        ' DM160, where element 1 is parsed and the Msg field of its first row is
                        ' stored on the header.
                        strAccts = objDalTxn.FnDEP_sLinkedAccts(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"))
                        If strMnuId = "DM160" Then
                            DsApprop = objTdll.FnXMLToDS(strAccts(1), "")
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("LnkdAccts") = DsApprop.Tables(0).Rows(0)("Msg")
                        End If

                        If dsAppropTrans.Tables.Count <> 0 Then
                            If dsAppropTrans.Tables(0).Rows.Count <> 0 Then
                                If dsAppropTrans.Tables(0).Columns.Count <> 1 Then
                                    ' For menus DM401 and DM410, the first row whose second column
                                    ' reads "ABB Charges" is deleted. AcceptChanges removes it
                                    ' from the table before serialisation, and Exit For keeps the
                                    ' fixed loop bound from running past the shortened table.
                                    If strMnuId = "DM401" Or strMnuId = "DM410" Then
                                        For n = 0 To dsAppropTrans.Tables(0).Rows.Count - 1
                                            If dsAppropTrans.Tables(0).Rows(n).Item(1) = "ABB Charges" Then
                                                dsAppropTrans.Tables(0).Rows(n).Delete()
                                                dsAppropTrans.AcceptChanges()
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' Unlike the merge path, ActualApp is replaced outright by the
                                    ' fetched set.
                                    tempAppXML = objTdll.FnXMLInAttrFrmt(dsAppropTrans)
                                    dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = StrApprp
                                    dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = tempAppXML

                                    ' Same closure and receipts handling as the merge path, except
                                    ' that receipt penalty amounts are written straight into the
                                    ' fetched DataSet, which is then reserialised with FnDSToXML.
                                    If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                        IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt")
                                        strBOXml = FnBOforXsIntRev(strUniqueID, dsDep, tempAppXML)
                                        If strBOXml <> "" Then
                                            strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0)("BOXML")
                                            If strBsnsXML <> "" Then
                                                strBsnsXML = TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                            End If
                                            strBsnsXML = "<NewDataSet>" & strBsnsXML & TTXMLMessage.clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") & "</NewDataSet>"
                                            dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                            dsDep.Tables("TBLCONTROL").Rows(0)("NewClk") = "Y"
                                            dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntHdrCnt
                                            dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") += 1
                                        End If
                                        strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                        If strPenAmt(0) = "-1" Then 'penalty amount applicable

                                            strBOXml = FnBOforRDPenalty(strUniqueID, dsDep, strPenAmt(1), tempAppXML)
                                            If strBOXml <> "" Then
                                                strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0)("BOXML")
                                                If strBsnsXML <> "" Then
                                                    strBsnsXML = TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                                End If
                                                strBsnsXML = "<NewDataSet>" & strBsnsXML & TTXMLMessage.clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") & "</NewDataSet>"
                                                dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                                dsDep.Tables("TBLCONTROL").Rows(0)("NewClk") = "Y"
                                                dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntHdrCnt
                                                dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") += 1
                                            End If
                                        End If
                                    ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                                        If objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then

                                            strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                            If strPenAmt(0) = "-1" Then 'penalty amount applicable
                                                Fn_DEP_sCalcPenalty(strUniqueID, dsDep, strPenAmt(1), dsAppropTrans)
                                                tempAppXML = objTdll.FnDSToXML(dsAppropTrans)

                                            End If
                                        End If
                                        dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = StrApprp
                                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = tempAppXML
                                        Return "-1"
                                    End If
                                    dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = StrApprp
                                    dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = tempAppXML
                                    Return "-1"
                                Else
                                    ' A single-column result clears both appropriation columns
                                    ' before its first value is returned. An empty or tableless
                                    ' result instead falls out of the Try, and the function
                                    ' returns Nothing.
                                    dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                                    dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                                    Return dsAppropTrans.Tables(0).Rows(0).Item(0)
                                End If
                            End If
                        End If
                    End If
                End If

            Catch Ex As Exception
                ' Rethrows with the original stack trace. Nothing is rolled back, so TBLCONTROL
                ' columns already written stay changed.
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Copies six amount columns from the first row of the penalty XML onto each row of
        ''' DsApprop's first table that has OptnTypeID "8" and a branch, product and account
        ''' matching both that penalty row and the ledger header. Other penalty rows are ignored.
        ''' Changes land in the caller's DataSet in place, and the return value is never set, so it
        ''' is Nothing.
        ''' </summary>
        Private Function Fn_DEP_sCalcPenalty(ByVal StrUnqID As String, ByRef DsDep As DataSet, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String

            Dim dsAppropCifs As DataSet, dsAppropTrans As DataSet
            Dim j As Integer
            Try


                dsAppropCifs = New DataSet
                dsAppropTrans = New DataSet
                dsAppropCifs = objTdll.FnXMLToDS(strPnlAmtXml, "")
                For j = 0 To DsApprop.Tables(0).Rows.Count - 1

                    ' And evaluates every comparison rather than stopping at the first false one,
                    ' so each referenced column must be present in both tables for every row.
                    If DsApprop.Tables(0).Rows(j).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(j).Item("OptnTypeID") = dsAppropCifs.Tables(0).Rows(0)("OptnTypeID") And DsApprop.Tables(0).Rows(j).Item("BrID") = dsAppropCifs.Tables(0).Rows(0)("BrID") And DsApprop.Tables(0).Rows(j).Item("PrdID") = dsAppropCifs.Tables(0).Rows(0)("PrdID") And DsApprop.Tables(0).Rows(j).Item("AcctID") = dsAppropCifs.Tables(0).Rows(0)("AcctID") And DsApprop.Tables(0).Rows(j).Item("BrID") = DsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And DsApprop.Tables(0).Rows(j).Item("PrdID") = DsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") And DsApprop.Tables(0).Rows(j).Item("AcctID") = DsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") Then

                        ' CDbl turns the XML text into numbers and throws on non-numeric text,
                        ' which the Catch passes on to the caller.
                        DsApprop.Tables(0).Rows(j).Item("OverDueAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("OverDueAmt"))
                        DsApprop.Tables(0).Rows(j).Item("PendAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("PendAmt"))
                        DsApprop.Tables(0).Rows(j).Item("CurrDueAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("CurrDueAmt"))
                        DsApprop.Tables(0).Rows(j).Item("CurrPendingAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("CurrPendingAmt"))
                        DsApprop.Tables(0).Rows(j).Item("PrevDueAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("PrevDueAmt"))
                        DsApprop.Tables(0).Rows(j).Item("PrevPendingAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("PrevPendingAmt"))

                    End If

                Next
            Catch Ex As Exception
                Throw
            End Try

        End Function

        'Calculates the penalty amount while fetching the appropriation
        Private Function Fn_DEP_sCalcPenalty_Fetch(ByVal StrUnqID As String, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String

            ' Matches rows as Fn_DEP_sCalcPenalty does but without the ledger-header checks, so it
            ' needs no dsDep. Only the first penalty row's option type, branch, product and
            ' account decide which rows take its amounts.
            Dim dsAppropCifs As DataSet, dsAppropTrans As DataSet
            Dim j As Integer
            Try


                dsAppropCifs = New DataSet
                dsAppropTrans = New DataSet
                dsAppropCifs = objTdll.FnXMLToDS(strPnlAmtXml, "")
                For j = 0 To DsApprop.Tables(0).Rows.Count - 1

                    If DsApprop.Tables(0).Rows(j).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(j).Item("OptnTypeID") = dsAppropCifs.Tables(0).Rows(0)("OptnTypeID") And DsApprop.Tables(0).Rows(j).Item("BrID") = dsAppropCifs.Tables(0).Rows(0)("BrID") And DsApprop.Tables(0).Rows(j).Item("PrdID") = dsAppropCifs.Tables(0).Rows(0)("PrdID") And DsApprop.Tables(0).Rows(j).Item("AcctID") = dsAppropCifs.Tables(0).Rows(0)("AcctID") Then

                        ' Values overwrite the matching rows in place, so the caller sees them
                        ' through DsApprop without any return value.
                        DsApprop.Tables(0).Rows(j).Item("OverDueAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("OverDueAmt"))
                        DsApprop.Tables(0).Rows(j).Item("PendAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("PendAmt"))
                        DsApprop.Tables(0).Rows(j).Item("CurrDueAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("CurrDueAmt"))
                        DsApprop.Tables(0).Rows(j).Item("CurrPendingAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("CurrPendingAmt"))
                        DsApprop.Tables(0).Rows(j).Item("PrevDueAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("PrevDueAmt"))
                        DsApprop.Tables(0).Rows(j).Item("PrevPendingAmt") = CDbl(dsAppropCifs.Tables(0).Rows(0)("PrevPendingAmt"))

                    End If

                Next
            Catch Ex As Exception
                Throw
            End Try

        End Function


    End Class


End Namespace

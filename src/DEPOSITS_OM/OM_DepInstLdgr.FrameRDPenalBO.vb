' Builds one penalty-collection posting row for a recurring deposit account and applies the
' penalty to that account's pending-amount rows. FnFrameRDPenalBO appends a row to DsPenal and
' copies the account keys from the DEP_tInstLdgrHdr header. It fills the posting fields from an
' XML result returned by objDal, then walks DsApp to work out the penalty and adjust the balances
' in place. The method relies on shared class state: DsOprDet, objDal, objTdll, dsDep, strOprBrID,
' stroprID, strMnuId, strBusnDt and strIDHFetch, and it writes the header counter IntHdrCnt.
Namespace DEPOSITS_OM
    Partial Public Class OM_DepInstLdgr
        ''' <summary>
        ''' DsPnlAmt row 0 supplies the penalty option type and the overdue amount owed. DsApp is
        ''' changed in place, and DsPenal gains exactly one new row per call.
        ''' </summary>
        Private Function FnFrameRDPenalBO(ByVal StrUnqID As String, ByRef DsPenal As System.Data.DataSet, ByVal DsOM As System.Data.DataSet, ByVal DsPnlAmt As System.Data.DataSet, ByRef DsApp As System.Data.DataSet)
            Dim i As Integer
            Dim PenalAmt As Double
            Dim NoDueAmt As Double
            Dim CondDrA As Integer
            Dim MaxCntr As Integer
            Dim intPR As Integer
            Dim drPR As DataRow
            Dim dsPR As DataSet
            Dim strPC() As String
            Dim dvAppSearch As DataView
            Dim dvSearch As DataView
            Dim curView As String

            Try
                intPR = 0
                Dim strXMLDoc As String
                dsPR = New DataSet
                Dim StrArrPR(2) As String
                PenalAmt = 0
                ''STANDING INSTR PENAL
                drPR = DsPenal.Tables(0).NewRow

                ' The row is added before any field is filled, so it stays in DsPenal even if a
                ' later step throws or the lookup does not return "-1".
                DsPenal.Tables(0).Rows.Add(drPR)
                With DsPenal.Tables(0).Rows(DsPenal.Tables(0).Rows.Count - 1)
                    ' Each operation's GLHeadName names a column in the penalty row, and every
                    ' such column starts at 0 so that only the penalty head gets an amount later.
                    For i = 0 To DsOprDet.Tables(0).Rows.Count - 1
                        .Item(DsOprDet.Tables(0).Rows(i).Item("GLHeadName")) = CDbl(0)

                    Next i
                    .Item("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID")
                    .Item("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID")
                    .Item("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID")
                    .Item("TxnBranch") = strOprBrID

                    ' The lookup uses the penalty option type, the product and the fixed key
                    ' "Penalty_Colln", and returns a string array.
                    StrArrPR = objDal.Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsPnlAmt.Tables(0).Rows(0).Item("OptnTypeID"), DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID"), "Penalty_Colln")

                    ' Only when element 0 is "-1" is element 1 parsed as XML and used to fill the
                    ' posting fields; otherwise the row keeps just the zeroed heads, the account
                    ' keys and TxnBranch.
                    If StrArrPR(0) = "-1" Then
                        dsPR = objTdll.FnXMLToDS(StrArrPR(1), "")
                        .Item("AOprtnID") = dsPR.Tables(0).Rows(0).Item("AOprtnID")
                        .Item("TxnProduct") = dsPR.Tables(0).Rows(0).Item("TxnProduct")
                        .Item("TxnACNo") = dsPR.Tables(0).Rows(0).Item("TxnACNo")
                        .Item("Option") = dsPR.Tables(0).Rows(0).Item("SetlmntID")
                        .Item("HeadName") = dsPR.Tables(0).Rows(0).Item("HeadName")
                        .Item("GLHeadGrp") = dsPR.Tables(0).Rows(0).Item("GLHeadGrp")
                        .Item("VchType") = dsPR.Tables(0).Rows(0).Item("VchType")
                        .Item("GLType") = dsPR.Tables(0).Rows(0).Item("GLType")
                        .Item("GLHead") = dsPR.Tables(0).Rows(0).Item("GLHead")
                        .Item("AutoCr") = dsPR.Tables(0).Rows(0).Item("AutoCr")
                        .Item("IDHID") = dsPR.Tables(0).Rows(0).Item("IDHID")
                        .Item("OprID") = stroprID ''OperationId of the requesting Transaction
                        .Item("DTXTAOprtnID") = dsPR.Tables(0).Rows(0).Item("OprtnName")
                        .Item("DLTXTTrnProduct") = ""
                        .Item("DLTXTTrnACNo") = ""
                        .Item("DLTXTTrnBranchName") = ""
                        ' Only rows for this branch, product and account are used. Type "2" rows
                        ' set the penalty, and type "8" rows cap their overdue amount using the
                        ' value left by a type "2" row.
                        For i = 0 To DsApp.Tables(0).Rows.Count - 1
                            If DsApp.Tables(0).Rows(i).Item("OptnTypeID") = "2" And DsApp.Tables(0).Rows(i).Item("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") And DsApp.Tables(0).Rows(i).Item("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables(0).Rows(i).Item("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") Then
                                ' The penalty is the smaller of the amount owed and the row's
                                ' overdue amount. For example, owed 150 against a row overdue of
                                ' 100 gives a PenalAmt of 100. If several type "2" rows match, the
                                ' last one sets PenalAmt.
                                If CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt")) > DsApp.Tables(0).Rows(i).Item("OverDueAmt") Then
                                    PenalAmt = DsApp.Tables(0).Rows(i).Item("OverDueAmt")
                                Else
                                    PenalAmt = DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt")
                                End If
                                DsApp.Tables(0).Rows(i).Item("OptnAmt") = (Math.Round(CDbl(DsApp.Tables(0).Rows(i).Item("OptnAmt")) + PenalAmt, 2))
                                DsApp.Tables(0).Rows(i).Item("PendAmt") = (Math.Round(CDbl(DsApp.Tables(0).Rows(i).Item("PendAmt")) - PenalAmt, 2))
                                ' The penalty is drawn from PrevPendingAmt first, and only the
                                ' excess reduces CurrPendingAmt, floored at 0. With PenalAmt 100,
                                ' Prev 30 and Curr 200, the excess is 70, so Curr becomes 130 and
                                ' Prev becomes 0.
                                If CDbl(DsApp.Tables(0).Rows(i).Item("CurrPendingAmt")) > Math.Max(PenalAmt - CDbl(DsApp.Tables(0).Rows(i).Item("PrevPendingAmt")), 0) Then
                                    DsApp.Tables(0).Rows(i).Item("CurrPendingAmt") = Math.Round(CDbl(DsApp.Tables(0).Rows(i).Item("CurrPendingAmt")) - Math.Max(PenalAmt - CDbl(DsApp.Tables(0).Rows(i).Item("PrevPendingAmt")), 0), 2)
                                Else
                                    DsApp.Tables(0).Rows(i).Item("CurrPendingAmt") = 0
                                End If
                                If CDbl(DsApp.Tables(0).Rows(i).Item("PrevPendingAmt")) > PenalAmt Then
                                    DsApp.Tables(0).Rows(i).Item("PrevPendingAmt") = Math.Round(CDbl(DsApp.Tables(0).Rows(i).Item("PrevPendingAmt")) - PenalAmt, 2)
                                Else
                                    DsApp.Tables(0).Rows(i).Item("PrevPendingAmt") = 0
                                End If

                                NoDueAmt = DsApp.Tables(0).Rows(i).Item("OverDueAmt")
                                ''Added 7/10/2009 for Cumulative Penalty
                            ElseIf DsApp.Tables(0).Rows(i).Item("OptnTypeID") = "8" And DsApp.Tables(0).Rows(i).Item("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") And _
                               DsApp.Tables(0).Rows(i).Item("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables(0).Rows(i).Item("AcctID") = _
                               DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") Then
                                ' NoDueAmt holds only what a type "2" row earlier in this loop
                                ' set. If none came first, it is still 0, and the row's OverDueAmt
                                ' becomes 0 whenever the amount owed is positive.
                                If NoDueAmt < CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt")) Then
                                    DsApp.Tables(0).Rows(i).Item("OverDueAmt") = NoDueAmt
                                Else
                                    DsApp.Tables(0).Rows(i).Item("OverDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                                End If
                                ''End of 7/10/2009
                            End If
                        Next i
                        ' The penalty amount goes only into the GL head columns of operations
                        ' whose option type is "2", which were zeroed above.
                        For i = 0 To DsOprDet.Tables(0).Rows.Count - 1
                            If DsOprDet.Tables(0).Rows(i).Item("OptnTypeID") = "2" Then
                                .Item(DsOprDet.Tables(0).Rows(i).Item("GLHeadName")) = Math.Round(PenalAmt, 2)
                            End If

                        Next i
                        .Item("TxnAmount") = Math.Round(PenalAmt, 2)
                        .Item("CyID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0).Item("CyID")
                        ' The cheque, instrument and reference fields are set to a single space or
                        ' an empty string, because the automatic posting has no instrument.
                        .Item("TxnChqNo") = " "
                        .Item("TxnChqDt") = " "
                        .Item("TXTMICRNO") = " "
                        .Item("CBOChequeType") = " "
                        .Item("TxnDraweeBnk") = " "
                        .Item("TxnDraweeBrn") = " "
                        .Item("TxnInFavour") = " "
                        .Item("PKID") = " "
                        .Item("IsIDH") = strIDHFetch
                        .Item("GrdRecStatus") = "NI"
                        .Item("TokenNo") = 0
                        .Item("TmpVch") = " "
                        .Item("TxnJVNo") = ""
                        .Item("ValueDt") = strBusnDt
                        .Item("AvailDt") = strBusnDt
                        .Item("Purpose") = "Auto"
                        .Item("ChargeID") = ""
                        .Item("BRSID") = ""
                        .Item("AcctName") = " "
                        .Item("Narration") = "Oprtn. ID " & stroprID & " "
                        ' The header id, IntHdrCnt and InsGrpSlNo all take the grid row count from
                        ' TBLCONTROL plus one. For example, a count of 4 gives 5 for each.
                        .Item("HdrUnqID") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                        IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                        .Item("InsGrpSlNo") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                    End If
                End With
            Catch ex As Exception
                ' The exception is rethrown unchanged, so the caller sees the original error. Any
                ' edits already made to DsPenal and DsApp stay in place.
                Throw
            End Try
        End Function
    End Class
End Namespace

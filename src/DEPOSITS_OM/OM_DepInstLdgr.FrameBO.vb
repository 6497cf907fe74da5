' Builds one reversal transaction row in DsXsInt from the negative due amounts that DsApp's
' ApprRec table holds for the account named in the first DEP_tInstLdgrHdr row of DsOM. The first
' qualifying ApprRec entry creates the row and fills its amount and main GL head. It then asks
' objDal.Fn_SAM_sGetXsIntRev for the operation details, which come back as XML and are turned into
' a DataSet by objTdll.FnXMLToDS. Later qualifying entries add their amounts onto that same last
' row instead of creating new ones. The method reads class state such as DsOprDet, dsDep,
' strOprBrID, strBusnDt, stroprID and strIDHFetch, and it changes IntHdrCnt. It writes back into
' DsApp by zeroing the due amounts of the first reversed entry and by leaving a row filter on the
' ApprRec default view.
Imports DAL_DEPOSITS.DAL_DEPOSITS
Imports BL_DEPOSITS.BL_DEPOSITS.FXBGBL_DEPOSITS

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr


    ''' <summary>
    ''' No return type or Return statement is given, so callers get Nothing; the results are the row
    ''' appended to DsXsInt and the changes made to DsApp. StrUnqID is only passed through to the
    ''' lookup, and DsOM is read but never changed.
    ''' </summary>
    Private Function FnFrameBO(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, ByVal DsOM As DataSet)




        Dim DsSrcOprDet As DataSet
        Dim dvApprRec As DataView

        Dim StrArrGLHead() As String
        Dim StrArrACNo() As String
        Dim StrArrAOb() As String
        Dim StrXMLTXN As String
        Dim RowNewOprtn As DataRow
        Dim RowCurOprtn As DataRow
        Dim StrBO As String
        Dim strFilter As String


        Try
            Dim intLoop As Integer
            Dim intLoop1 As Integer
            Dim FltTot As Double
            Dim intLoop2 As Integer
            Dim intLoop3 As Integer
            Dim intLoop8 As Integer

            Dim intSIRev As Integer

            ' intSIRev starts at 0 and becomes 2 once the reversal row exists; that switch decides
            ' whether a qualifying entry creates the row or adds to it.
            intSIRev = 0


            DsSrcOprDet = New DataSet
            ReDim StrArrGLHead(2)
            dvApprRec = New DataView(DsApp.Tables("ApprRec"))
            ' The filter is set on the table's shared DefaultView, not on dvApprRec, and the loops
            ' read that DefaultView, so DsApp keeps the filter after the call. Values are compared
            ' as quoted strings taken from the first header row only.
            dvApprRec.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") & "' and PrdID='" & DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") & "' and BrID='" & DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") & "'"
            ' Each filtered view row is paired with every ApprRec row of the same branch, product,
            ' account and OptnTypeID, so if two rows share an OptnTypeID, each view amount is
            ' applied twice.
            For intLoop8 = 0 To dvApprRec.Table.DefaultView.Count - 1
                For intLoop1 = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                    If DsApp.Tables("ApprRec").Rows(intLoop1)("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And DsApp.Tables("ApprRec").Rows(intLoop1)("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") And DsApp.Tables("ApprRec").Rows(intLoop1)("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") And DsApp.Tables("ApprRec").Rows(intLoop1)("OptnTypeID") = dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") Then
                        ' An entry qualifies when its OptnTypeID is not 1 and OverDueAmt is
                        ' negative, or when it is type 2 with a negative OSAmt. For example, type
                        ' 3 with OverDueAmt -125.456 qualifies, while type 3 with OverDueAmt 0 and
                        ' OSAmt -20 does not.
                        If intSIRev = 0 And dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") <> 1 And (dvApprRec.Table.DefaultView(intLoop8)("OverDueAmt") < 0 Or (dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(intLoop8)("OSAmt") < 0)) Then
                            intSIRev = 2

                            ' The row is added before the lookup below, so it stays in DsXsInt
                            ' even when that lookup does not return "-1". In that case it carries
                            ' only the amount, account, branch and head columns.
                            RowNewOprtn = DsXsInt.Tables(0).NewRow
                            DsXsInt.Tables(0).Rows.Add(RowNewOprtn)
                            RowCurOprtn = DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)


                            ' Every GL head column listed in the class-level DsOprDet is set to
                            ' 0.0 first, so heads not set later hold zero.
                            For intLoop2 = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                RowCurOprtn(DsOprDet.Tables(0).Rows(intLoop2)("GLHeadName")) = 0.0
                            Next

                            RowCurOprtn("BrID") = DsApp.Tables("ApprRec").Rows(intLoop1)("BrID")
                            RowCurOprtn("PrdID") = DsApp.Tables("ApprRec").Rows(intLoop1)("PrdID")
                            RowCurOprtn("AcctID") = DsApp.Tables("ApprRec").Rows(intLoop1)("AcctID")

                            ' For type 2 with a negative OSAmt, OSAmt wins over OverDueAmt: OSAmt
                            ' -20 with OverDueAmt -5 gives a TxnAmount of 20. Otherwise the
                            ' rounded OverDueAmt is negated, so -125.456 becomes 125.46.
                            If dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(intLoop8)("OSAmt") < 0 Then
                                RowCurOprtn("TxnAmount") = Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OSAmt")), 2) * -1
                            Else
                                RowCurOprtn("TxnAmount") = Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OverDueAmt")), 2) * -1
                            End If

                            RowCurOprtn("TxnBranch") = strOprBrID

                            ' Only the first ApprRec row of this account marked MainHead = Y gets
                            ' the amount in its GLHeadName column. Exit For stops the search
                            ' there, and with no such row the head columns stay at zero.
                            For intLoop3 = 0 To DsApp.Tables("ApprRec").Rows.Count - 1

                                If DsApp.Tables("ApprRec").Rows(intLoop1)("BrID") = DsApp.Tables("ApprRec").Rows(intLoop3)("BrID") And DsApp.Tables("ApprRec").Rows(intLoop1)("PrdID") = DsApp.Tables("ApprRec").Rows(intLoop3)("PrdID") And DsApp.Tables("ApprRec").Rows(intLoop1)("AcctID") = DsApp.Tables("ApprRec").Rows(intLoop3)("AcctID") And DsApp.Tables("ApprRec").Rows(intLoop3)("MainHead") = "Y" Then
                                    If dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(intLoop8)("OSAmt") < 0 Then
                                        RowCurOprtn(DsApp.Tables("ApprRec").Rows(intLoop3)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OSAmt")), 2) * -1
                                    Else
                                        RowCurOprtn(DsApp.Tables("ApprRec").Rows(intLoop3)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OverDueAmt")), 2) * -1
                                    End If
                                    Exit For
                                End If
                            Next

                            ' The lookup is keyed on the matched entry's OptnTypeID and PrdID with
                            ' the literal "Reversal". Only when its first element is "-1" is the
                            ' second element parsed as XML, and only the first row of the parsed
                            ' table is used.
                            StrArrGLHead = objDal.Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(intLoop1)("OptnTypeID"), DsApp.Tables("ApprRec").Rows(intLoop1)("PrdID"), "Reversal")
                            If StrArrGLHead(0) = "-1" Then
                                DsSrcOprDet = objTdll.FnXMLToDS(StrArrGLHead(1), "")
                                RowCurOprtn("AOprtnID") = DsSrcOprDet.Tables(0).Rows(0)("AOprtnID")
                                RowCurOprtn("TxnProduct") = DsSrcOprDet.Tables(0).Rows(0)("TxnProduct")
                                RowCurOprtn("TxnACNo") = DsSrcOprDet.Tables(0).Rows(0)("TxnACNo")
                                RowCurOprtn("Option") = DsSrcOprDet.Tables(0).Rows(0)("SetlmntID")
                                RowCurOprtn("HeadName") = DsSrcOprDet.Tables(0).Rows(0)("HeadName")
                                RowCurOprtn("GLHeadGrp") = DsSrcOprDet.Tables(0).Rows(0)("GLHeadGrp")
                                RowCurOprtn("VchType") = DsSrcOprDet.Tables(0).Rows(0)("VchType")
                                RowCurOprtn("GLType") = DsSrcOprDet.Tables(0).Rows(0)("GLType")
                                RowCurOprtn("GLHead") = DsSrcOprDet.Tables(0).Rows(0)("GLHead")
                                RowCurOprtn("AutoCr") = DsSrcOprDet.Tables(0).Rows(0)("AutoCr")
                                RowCurOprtn("IDHID") = DsSrcOprDet.Tables(0).Rows(0)("IDHID")
                                RowCurOprtn("OprID") = stroprID
                                RowCurOprtn("CyID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID")
                                ' Cheque and drawee fields get a single space, while TxnJVNo,
                                ' ChargeID, BRSID and the DLTXT fields below get an empty string.
                                RowCurOprtn("TxnChqNo") = " "
                                RowCurOprtn("TxnChqDt") = " "
                                RowCurOprtn("TxnChqSlNo") = " "
                                RowCurOprtn("TXTMICRNO") = " "
                                RowCurOprtn("CBOChequeType") = " "
                                RowCurOprtn("TxnDraweeBnk") = " "
                                RowCurOprtn("TxnDraweeBrn") = " "
                                RowCurOprtn("TxnInFavour") = " "
                                RowCurOprtn("PKID") = " "
                                RowCurOprtn("IsIDH") = strIDHFetch
                                RowCurOprtn("GrdRecStatus") = "NI"
                                RowCurOprtn("TokenNo") = 0
                                RowCurOprtn("TmpVch") = " "
                                RowCurOprtn("TxnJVNo") = ""
                                RowCurOprtn("ValueDt") = strBusnDt
                                RowCurOprtn("AvailDt") = strBusnDt
                                RowCurOprtn("Purpose") = "Auto"
                                RowCurOprtn("ChargeID") = ""
                                RowCurOprtn("BRSID") = ""
                                RowCurOprtn("AcctName") = " "
                                RowCurOprtn("Narration") = "Oprtn. ID " & stroprID & " "
                                ' IntHdrCnt only moves when it is already above 1: a count of 1
                                ' stays 1, while 2 becomes 3, and the class field keeps that new
                                ' value.
                                If IntHdrCnt > 1 Then
                                    IntHdrCnt = IntHdrCnt + 1

                                End If
                                RowCurOprtn("HdrUnqID") = IntHdrCnt


                                ' InsGrpSlNo is one past the GetGridRowsCnt value in dsDep's
                                ' TBLCONTROL table, so a count of 4 gives 5.
                                RowCurOprtn("InsGrpSlNo") = dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                                RowCurOprtn("DTXTAOprtnID") = DsSrcOprDet.Tables(0).Rows(0)("OprtnName")

                                RowCurOprtn("DLTXTTrnProduct") = ""
                                RowCurOprtn("DLTXTTrnACNo") = ""
                                RowCurOprtn("DLTXTTrnBranchName") = ""


                                ' Only the first matched ApprRec entry is cleared here, and only
                                ' when the lookup returned "-1"; entries merged in the ElseIf
                                ' branch keep their amounts. OsAmt is clamped to 0 only if
                                ' negative.
                                DsApp.Tables("ApprRec").Rows(intLoop1)("OverDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(intLoop1)("PendAmt") = 0
                                DsApp.Tables("ApprRec").Rows(intLoop1)("CurrDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(intLoop1)("CurrPendingAmt") = 0
                                DsApp.Tables("ApprRec").Rows(intLoop1)("PrevDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(intLoop1)("PrevPendingAmt") = 0
                                If DsApp.Tables("ApprRec").Rows(intLoop1)("OsAmt") < 0 Then DsApp.Tables("ApprRec").Rows(intLoop1)("OsAmt") = 0

                            End If
                            ' Clearing the reference does not remove the row; the ElseIf branch
                            ' finds it again as the last row of DsXsInt.
                            RowCurOprtn = Nothing
                        ElseIf intSIRev <> 0 And dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") <> 1 And (dvApprRec.Table.DefaultView(intLoop8)("OverDueAmt") < 0 Or (dvApprRec.Table.DefaultView(intLoop8)("OSAmt") < 0 And dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") = 2)) Then
                            ' This relies on the reversal row still being the last row of
                            ' DsXsInt's first table, as appended above.
                            RowCurOprtn = DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                            If dvApprRec.Table.DefaultView(intLoop8)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(intLoop8)("OSAmt") < 0 Then
                                ' The negative amount is negated before it is added, so a first
                                ' amount of 125.46 plus an OSAmt of -20.00 gives 145.46. The head
                                ' column is set to the negated value.
                                RowCurOprtn("TxnAmount") = RowCurOprtn("TxnAmount") + Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OSAmt")), 2) * -1
                                RowCurOprtn(DsApp.Tables("ApprRec").Rows(intLoop1)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OSAmt")), 2) * -1
                            Else
                                RowCurOprtn("TxnAmount") = RowCurOprtn("TxnAmount") + Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OverDueAmt")), 2) * -1
                                ' TxnAmount accumulates across entries, but the head column is
                                ' overwritten. Two merged entries with the same GLHeadName
                                ' therefore leave only the later amount in that column.
                                RowCurOprtn(DsApp.Tables("ApprRec").Rows(intLoop1)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(intLoop8)("OverDueAmt")), 2) * -1

                            End If

                            RowCurOprtn = Nothing
                        End If
                    End If
                Next
            Next
            intSIRev = 0
        Catch ex As Exception
            ' Throw with no argument rethrows the caught exception with its original stack trace,
            ' so the Try adds no handling of its own.
            Throw
        End Try
    End Function


End Class
End Namespace

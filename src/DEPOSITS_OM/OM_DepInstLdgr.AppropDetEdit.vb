' Builds the appropriation details for an instalment ledger entry in two page methods that share
' page-level state. FnFetchAppropDetEdit reads the stored PendingApp and ActualApp XML from the
' TBLCONTROL row of dsDep and fetches overdue amounts for the first account in the passed view. It
' applies that view's transaction amounts against the previous and current pending amounts, then
' writes the result back into TBLCONTROL, either appending it to the stored XML or replacing it.
' FnInitResultDS builds the empty ITEMDET grid table in dsResult, with one column per GL head name
' placed among fixed columns.
Imports System.Data.SqlClient
Imports BL_DEPOSITS
Imports DAL_DEPOSITS
Imports System
Imports System.Data
Imports System.Windows
Imports DAL_LOANS
Imports System.Math
Imports System.Web.HttpRequest
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DEPOSITS_BL
Imports THEMEPROCBS.DALAppropriation
Imports THEMEPROCBS
Imports Microsoft.VisualBasic

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Works only from the first row of DView's DefaultView for the account, product and branch
    ''' keys, but matches amounts against every row of that view. It returns a value only in the
    ''' single-column cases and the "-1" case below; every other path ends without a Return and
    ''' yields Nothing.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String

        Try

            Dim dsOdAmt As New DataSet
            Dim dsActApp As New DataSet
            Dim dvActApp As DataView
            Dim i, j As Integer
            Dim dbl As Double
            Dim dblChrgAmt As Double

            ' strOprtnType is a page field read later to choose the receipts penalty step and the
            ' closure charge copy, so it must be set before either runs.
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' An empty ActualApp means no appropriation is stored yet, and the Else branch below
            ' builds one from scratch; otherwise the new account's rows are merged into the
            ' existing XML.
            If strActualApp <> "" Then
                dsActApp = objTdll.FnXMLToDS(strActualApp, "")
                dvActApp = New DataView(dsActApp.Tables(0))

                ' The filter is set on the parsed table's DefaultView, not on dvActApp itself, so
                ' the Count test below must read Table.DefaultView to see the filtered rows.
                dvActApp.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView.Item(0).Item("AcctID") & "' and PrdID='" & DView.Table.DefaultView.Item(0).Item("PrdID") & "' and BrID='" & DView.Table.DefaultView.Item(0).Item("BrID") & "'"
                ' Only an account, product and branch combination not yet present in the stored
                ' XML is fetched and appended; when it is already present nothing is changed and
                ' the function returns Nothing.
                If dvActApp.Table.DefaultView.Count = 0 Then 'Don't Repeat FnGetODAmt

                    ' For strOperation "V" or "H" the amounts come from the view fetch, keyed by
                    ' product, business date, instalment group and operator branch; any other
                    ' operation asks FnGetODAmt for this account, the header OprID, the value date
                    ' and the operation type.
                    If strOperation = "V" Or strOperation = "H" Then
                        dsOdAmt = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView.Item(0).Item("PrdID"), strBusnDt, intInsGrp, strOprBrID), "")
                    Else
                        dsOdAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("AcctID"), DView.Table.DefaultView.Item(0).Item("PrdID"), DView.Table.DefaultView.Item(0).Item("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView.Item(0).Item("ValueDt"), strOprtnType), "")
                    End If

                    ' A result with a single column is not row data, so the ABB Charges pruning is
                    ' only tried on multi-column results with at least one row.
                    If Not (dsOdAmt.Tables.Count = 0) Then

                        If dsOdAmt.Tables(0).Rows.Count <> 0 Then
                            If dsOdAmt.Tables(0).Columns.Count <> 1 Then
                                ''ABB Charges is no use in frontend processing`
                                If strMnuId = "DM401" Or strMnuId = "DM410" Then
                                    For i = 0 To dsOdAmt.Tables(0).Rows.Count - 1
                                        ' Column 1 is compared by position, and only the first
                                        ' matching row is removed. AcceptChanges takes the deleted
                                        ' row out of the table, and Exit For stops the loop before
                                        ' the shrunken row count is read again.
                                        If dsOdAmt.Tables(0).Rows(i).Item(1) = "ABB Charges" Then
                                            dsOdAmt.Tables(0).Rows(i).Delete()
                                            dsOdAmt.AcceptChanges()
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        End If

                    End If
                    ' As in FnFetchAppropDet, a fetch with no table or no rows ends here and a
                    ' single-column result returns its value; the stored appropriation stays as it is.
                    If dsOdAmt.Tables.Count = 0 OrElse dsOdAmt.Tables(0).Rows.Count = 0 Then Return Nothing
                    If dsOdAmt.Tables(0).Columns.Count = 1 Then Return dsOdAmt.Tables(0).Rows(0).Item(0)
                    ' The loop bound comes from ApprRec while the test reads table 0, so both
                    ' refer to the same rows only when ApprRec is the first table. A negative
                    ' OverDueAmt is zeroed along with its PendAmt.
                    For j = 0 To dsOdAmt.Tables("ApprRec").Rows.Count - 1
                        If dsOdAmt.Tables(0).Rows(j).Item("OverDueAmt") < 0 Then
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("OverDueAmt") = 0
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("PendAmt") = 0
                        End If
                    Next
                    ' Charges are framed after the negative amounts are zeroed and before the
                    ' penalty and payment steps, so whatever this call leaves in dsOdAmt is
                    ' matched against DView below.
                    Fn_SAM_sFrameChrgs(strUniqueID, DView, dsOdAmt)
                    ' The penalty step runs only for a RECEIPTS operation whose operation check
                    ' returns "Y", and only when element 0 of the penalty result is "-1"; element
                    ' 1 is then passed on.
                    If UCase(strOprtnType) = "RECEIPTS" Then
                        ''Applied only for Recurring receipts
                        If objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                            strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("BrID"), DView.Table.DefaultView.Item(0).Item("PrdID"), DView.Table.DefaultView.Item(0).Item("AcctID"), strBusnDt)
                            If strPenAmt(0) = "-1" Then
                                Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), dsOdAmt)
                            End If
                        End If
                    End If
                    ' Every ApprRec row is compared with every DView row. When several DView rows
                    ' share the same keys, each applies its TxnAmt in turn and OptnAmt keeps the
                    ' last one.
                    For j = 0 To dsOdAmt.Tables("ApprRec").Rows.Count - 1
                        For i = 0 To DView.Table.DefaultView.Count - 1

                            If dsOdAmt.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView.Item(i).Item("BrID") And _
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView.Item(i).Item("PrdID") And _
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView.Item(i).Item("AcctID") And _
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnTypeID") = DView.Table.DefaultView.Item(i).Item("OptnTypeID") Then

                                dbl = Round(CDbl(DView.Table.DefaultView.Item(i).Item("TxnAmt")), 2)
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnAmt") = Round(CDbl(DView.Table.DefaultView.Item(i).Item("TxnAmt")), 2)
                                ' The rounded payment is first set against PrevPendingAmt. With
                                ' TxnAmt 150.456, the payment rounds to 150.46, and a
                                ' PrevPendingAmt of 200 drops to 49.54 with nothing taken from
                                ' CurrPendingAmt. If the payment is larger, PrevPendingAmt is
                                ' zeroed and the remainder is then compared with
                                ' CurrPendingAmt.
                                If dbl <= dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") Then
                                    dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt")), 2) - dbl
                                    dbl = 0
                                Else
                                    dbl = Round(dbl - Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt")), 2), 2)
                                    dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = 0
                                End If

                                ' Any amount left over after PrevPendingAmt is taken from
                                ' CurrPendingAmt. An excess is not kept: TxnAmt 300 against
                                ' PrevPendingAmt 200 and CurrPendingAmt 80 leaves 100,
                                ' CurrPendingAmt becomes 0 and the remaining 20 is not recorded.
                                If dbl <= dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") Then
                                    dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt")), 2) - dbl
                                    dbl = 0
                                Else
                                    dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = 0
                                End If
                            End If

                            ' dblChrgAmt is declared once per call and starts at 0, so its value
                            ' carries across both loops. The option type 8 row receives the type 2
                            ' amount only when the type 2 row comes earlier in ApprRec; otherwise
                            ' it receives 0 or a value set earlier.
                            If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                If dsOdAmt.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView.Item(i).Item("BrID") And _
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView.Item(i).Item("PrdID") And _
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView.Item(i).Item("AcctID") And _
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnTypeID") = DView.Table.DefaultView.Item(i).Item("OptnTypeID") And _
                                DView.Table.DefaultView.Item(i).Item("OptnTypeID") = "2" Then

                                    ' OptnAmt has just been set from the matching TxnAmt above, so
                                    ' this captures the rounded type 2 payment.
                                    dblChrgAmt = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnAmt")), 2)

                                End If

                                If dsOdAmt.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView.Item(i).Item("BrID") And _
                               dsOdAmt.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView.Item(i).Item("PrdID") And _
                               dsOdAmt.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView.Item(i).Item("AcctID") And _
                               dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnTypeID") = "8" Then

                                    ' The type 8 row needs only the same branch, product and
                                    ' account as the current DView row, not a matching option
                                    ' type.
                                    dsOdAmt.Tables("ApprRec").Rows(j).Item("OverDueAmt") = dblChrgAmt
                                End If
                            End If
                        Next

                        ' PendAmt is recomputed for every ApprRec row, matched or not, as the
                        ' rounded sum of both pending amounts. This overwrites the zero set
                        ' earlier for negative overdue rows.
                        dsOdAmt.Tables("ApprRec").Rows(j).Item("PendAmt") = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt")), 2) + Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt")), 2)
                    Next
                    If strActualApp = "" Then

                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsOdAmt)
                    Else
                        'Approp[tion details are changed
                        Dim strXMLstr, strXMLstr1 As String

                        ' The new rows are serialised in attribute form with their own Apprptn
                        ' root element.
                        strXMLstr = objTdll.FnXMLInAttrFrmt(dsOdAmt)

                        ' Removing the new opening tag and replacing the stored closing tag with
                        ' what is left puts the new records inside the existing root. The new
                        ' fragment still ends with its own closing tag, so the result has a single
                        ' root again.
                        strXMLstr1 = strXMLstr.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strXMLstr1)

                        ' PendingApp is written back exactly as it was read; only ActualApp grows.
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    End If
                End If

            Else
                'Don't Repeat FnGetODAmt

                If strOperation = "V" Or strOperation = "H" Then
                    ' The same fetch choice as in the merge branch, this time with nothing stored
                    ' yet for any account.
                    dsOdAmt = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView.Item(0).Item("PrdID"), strBusnDt, intInsGrp, strOprBrID), "")
                Else
                    dsOdAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("AcctID"), DView.Table.DefaultView.Item(0).Item("PrdID"), DView.Table.DefaultView.Item(0).Item("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView.Item(0).Item("ValueDt"), strOprtnType), "")
                End If


                ' Unlike the merge branch, this branch does no ABB Charges pruning and has no
                ' early return. A result with no table or a single column skips straight to the
                ' storing step below.
                If dsOdAmt.Tables.Count <> 0 AndAlso dsOdAmt.Tables(0).Columns.Count <> 1 Then
                For j = 0 To dsOdAmt.Tables("ApprRec").Rows.Count - 1
                    ' Table 0 is read and ApprRec is written, which is the same table only when
                    ' ApprRec comes first; negative overdue rows get OverDueAmt and PendAmt
                    ' zeroed.
                    If dsOdAmt.Tables(0).Rows(j).Item("OverDueAmt") < 0 Then
                        dsOdAmt.Tables("ApprRec").Rows(j).Item("OverDueAmt") = 0
                        dsOdAmt.Tables("ApprRec").Rows(j).Item("PendAmt") = 0
                    End If
                Next
                ' Charges and the receipts penalty run in the same order as in the merge branch,
                ' before payments are applied.
                Fn_SAM_sFrameChrgs(strUniqueID, DView, dsOdAmt)
                If UCase(strOprtnType) = "RECEIPTS" Then
                    If objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                        strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("BrID"), DView.Table.DefaultView.Item(0).Item("PrdID"), DView.Table.DefaultView.Item(0).Item("AcctID"), strBusnDt)
                        If strPenAmt(0) = "-1" Then
                            Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), dsOdAmt)
                        End If
                    End If
                End If

                ' The same payment matching as above: each matching TxnAmt is rounded to two
                ' places and taken from PrevPendingAmt first, then from CurrPendingAmt.
                For j = 0 To dsOdAmt.Tables("ApprRec").Rows.Count - 1
                    For i = 0 To DView.Table.DefaultView.Count - 1

                        If dsOdAmt.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView.Item(i).Item("BrID") And _
                        dsOdAmt.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView.Item(i).Item("PrdID") And _
                        dsOdAmt.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView.Item(i).Item("AcctID") And _
                        dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnTypeID") = DView.Table.DefaultView.Item(i).Item("OptnTypeID") Then

                            dbl = Round(CDbl(DView.Table.DefaultView.Item(i).Item("TxnAmt")), 2)
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnAmt") = Round(CDbl(DView.Table.DefaultView.Item(i).Item("TxnAmt")), 2)
                            If dbl <= dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") Then
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt")), 2) - dbl
                                dbl = 0
                            Else
                                dbl = Round(dbl - Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt")), 2), 2)
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = 0
                            End If

                            ' With TxnAmt 120, PrevPendingAmt 50 and CurrPendingAmt 100, the first
                            ' step leaves 70 and PrevPendingAmt 0, and CurrPendingAmt drops to 30.
                            If dbl <= dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") Then
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt")), 2) - dbl
                                dbl = 0
                            Else
                                dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = 0
                            End If
                        End If

                        If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                            If dsOdAmt.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView.Item(i).Item("BrID") And _
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView.Item(i).Item("PrdID") And _
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView.Item(i).Item("AcctID") And _
                            dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnTypeID") = DView.Table.DefaultView.Item(i).Item("OptnTypeID") And _
                            DView.Table.DefaultView.Item(i).Item("OptnTypeID") = "2" Then

                                ' In this branch the type 2 amount is captured only for rows
                                ' flagged AutoCr "Y" or with Purpose "Auto"; otherwise dblChrgAmt
                                ' keeps its previous value, starting from 0.
                                If DView.Table.DefaultView.Item(i).Item("AutoCr") = "Y" Or DView.Table.DefaultView.Item(i).Item("Purpose") = "Auto" Then
                                    dblChrgAmt = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnAmt")), 2)
                                End If

                            End If

                            ' The same cross-row copy as in the merge branch, so the type 2 row
                            ' must come before the type 8 row in ApprRec for its amount to arrive.
                            If dsOdAmt.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView.Item(i).Item("BrID") And _
                           dsOdAmt.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView.Item(i).Item("PrdID") And _
                           dsOdAmt.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView.Item(i).Item("AcctID") And _
                           dsOdAmt.Tables("ApprRec").Rows(j).Item("OptnTypeID") = "8" Then

                                dsOdAmt.Tables("ApprRec").Rows(j).Item("OverDueAmt") = dblChrgAmt
                            End If
                        End If
                    Next

                    ' The row's PendAmt is set after all DView rows have been applied, as the
                    ' rounded CurrPendingAmt plus the rounded PrevPendingAmt.
                    dsOdAmt.Tables("ApprRec").Rows(j).Item("PendAmt") = Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("CurrPendingAmt")), 2) + Round(CDbl(dsOdAmt.Tables("ApprRec").Rows(j).Item("PrevPendingAmt")), 2)
                Next
                End If
                ' Storing happens only when the fetch gave at least one table with rows; otherwise
                ' TBLCONTROL stays unchanged and the function returns Nothing.
                If dsOdAmt.Tables.Count <> 0 Then
                    If dsOdAmt.Tables(0).Rows.Count <> 0 Then
                        If dsOdAmt.Tables(0).Columns.Count <> 1 Then

                            ' Here the serialised result replaces ActualApp completely, because
                            ' nothing was stored before.
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsOdAmt)
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            ' After a multi-column result is stored, the caller gets the literal
                            ' "-1" rather than the data itself.
                            Return "-1"
                        Else
                            ' A single-column result clears both stored strings before its first
                            ' cell is returned, so no stale appropriation stays in TBLCONTROL.
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""

                            Return dsOdAmt.Tables(0).Rows(0).Item(0)
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the page field dsResult from scratch on every call and also replaces the page field
    ''' dsHdrDet. It has no declared type and no Return, so callers get Nothing.
    ''' </summary>
    Private Function FnInitResultDS()
        Dim DCCIDH As DataColumnCollection
        Dim intCnt As Integer
        Dim strOprnsArr(2) As String
        Try
            ' A new DataSet drops any grid rows held before; the ITEMDET table is then reached as
            ' table 0.
            dsResult = New DataSet

            dsResult.Tables.Add("ITEMDET")
            DCCIDH = dsResult.Tables(0).Columns
            ' Element 1 of the returned array is XML listing the GL heads for this operation; it
            ' is parsed into dsHdrDet.
            strOprnsArr = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID)
            dsHdrDet = New DataSet

            dsHdrDet = objTdll.FnXMLToDS(strOprnsArr(1), "")
            With DCCIDH
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))
                ' One string column is added for each GL head name, between TxnAmount and
                ' TxnBranch. A repeated name, or one equal to a fixed column added later, makes
                ' Add throw DuplicateNameException.
                For intCnt = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(intCnt).Item("GLHeadName"), Type.GetType("System.String"))
                Next
                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnChqSlNo", Type.GetType("System.String"))
                .Add("TXTMICRNO", Type.GetType("System.String"))
                .Add("CBOChequeType", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.String"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                ' InsGrpSlNo, TokenNo and InsGrpID are the only Int32 columns; every other column,
                ' amounts included, is typed as String.
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("BRSID", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("Purpose", Type.GetType("System.String"))
                .Add("ChargeID", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("TmpVch", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("DDCID", Type.GetType("System.String"))
                .Add("AcctName", Type.GetType("System.String"))
            End With
        Catch
            ' A failure while reading the GL heads or adding columns is rethrown, and dsResult is
            ' left with whatever columns were added before the failure.
            Throw
        End Try
    End Function
End Class
End Namespace

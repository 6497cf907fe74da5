' Rebuilds the deposit account screen's dataset for the maker/authoriser flow and adds string
' columns to datasets. FnChkRtnDS parses the incoming screen XML into the class-level dsOM and
' ColnEntVar, then replaces dsOM with a stored dataset carried as XML in the first cell of DS. It
' reapplies request values and data-layer lookups to that copy and serializes it back. Much of the
' state is shared through class-level fields (dsOM, ColnEntVar, strOPRTN, strgroupID, stroprbrid
' and others), so the steps must run in the order shown. The three helper functions add a string
' column to a table and fill it for all rows or for a single row.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.SqlClient

#End Region


Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

#Region " Global Variable Declaration "
#End Region


#Region "MAKER AUTHORISER CHANGES"
    ''' <summary>
    ''' Returns a string array whose element 0 is the result code ("-1" when a stored dataset was
    ''' found and processed, "0" when the stored dataset is empty) and whose element 1 is the
    ''' serialized dsOM. Element 2 is never set.
    ''' </summary>
    Public Function FnChkRtnDS(ByVal strUnqID As String, ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DS1 As New DataSet
            Dim RtnWithDtls(2) As String
            Dim objds As New DataSet
            Dim IsMaturityReq(2) As String
            Dim objdds As New DataSet
            Dim brid As String
            Dim XMLstr2 As String
            Dim Prdid As String
            Dim acctid As String
            Dim Acctbrid As String
            Dim str_src_br_bsid As String

            ' Fills dsOM and ColnEntVar from the request XML. The key fields are read before dsOM
            ' is replaced, so brid, Prdid and Acctbrid keep the request's values for the whole
            ' method.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            brid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            Prdid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            acctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            Dim ArrDS1(2) As String
            Dim objds1 As New DataSet
            Dim objds_AcctBr As New DataSet
            Acctbrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctBrID")

            ' For example, brid "01", Prdid "SB" and acctid "1001" give "01|SB|1001", which is
            ' later passed to FnReturnRecStatusEnt.
            strScrMVal = brid & "|" & Prdid & "|" & acctid
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' This overwrites the evLogDt value read on the line above, so strDatetime ends up
            ' holding evDateTime.
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ''Added for branch synchronization on 07-May-2013
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            Dim strHduPkID As String
            ' The request's HDU_PK_ID is saved here because dsOM is about to be replaced by the
            ' stored copy. It is written back into that copy twice further down.
            strHduPkID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            'To check for the Maturity Required or not for the Productcode, based on that we are going to enable MrtyDt
            dsgroup = New DataSet
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            ' strgroupID is assigned only when the call returns "-1". Otherwise it keeps whatever
            ' value the class field already had, and every group check below uses that value.
            If strgroup(0) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
            End If
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' The stored record arrives as XML in the first column of the first row. It is
                    ' parsed into a fresh DS before dsOM is overwritten.
                    XMLstr2 = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(XMLstr2, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            ' dsOM becomes a copy, so the edits below do not touch DS.
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHduPkID
                            ' For operation "G", the stored business date and deposit date are
                            ' both replaced with the current evBusnsDt.
                            If strOPRTN = "G" Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            End If
                            ' Only acctid is re-read from the stored data, so later lookups
                            ' combine the request's brid and Prdid with the stored acctid.
                            acctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                            FntaskgroupPB(dsOM)
                            ' The check is keyed on the class field strprid, not on the local
                            ' Prdid read above.
                            IsMaturityReq = objDAL.FnChkMaturityReq(strUnqID, strprid)
                            ' Result codes "-1" and 0 are handled the same way. MatReq is set only
                            ' for group "RD"; for any other group it keeps the stored value.
                            If IsMaturityReq(0) = "-1" And strgroupID = "RD" Then
                                DS1 = objTTDepr.FnXMLToDS(IsMaturityReq(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("MatReq") = DS1.Tables(0).Rows(0)("IsMaturityReq")
                            ElseIf IsMaturityReq(0) = 0 And strgroupID = "RD" Then
                                DS1 = objTTDepr.FnXMLToDS(IsMaturityReq(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("MatReq") = DS1.Tables(0).Rows(0)("IsMaturityReq")
                            End If
                            'To set the 'Hide' property in DdlSettlemt dropdown
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                ' "SB" sets HdnSettlemt to "N" and "NOSB" sets it to "Y". Any
                                ' other group leaves the stored value unchanged.
                                If strgroupID = "SB" Then
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnSettlemt") = "N"
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnSettlemt") = "Y"
                                End If
                            End If
                            'To check for the DDC Number, based on that Settlement bind in the dropdown
                            IsMaturityReq = objDAL.FnGetDDCNo(strUnqID, strprid)
                            ' The IsMaturityReq array is reused for the DDC lookup. As with the
                            ' maturity check, codes "-1" and 0 both copy IsDDCReq, but here this
                            ' happens for every group.
                            If IsMaturityReq(0) = "-1" Then
                                objdds = objTTDepr.FnXMLToDS(IsMaturityReq(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("IsDDCNo") = objdds.Tables(0).Rows(0)("IsDDCReq")
                            ElseIf IsMaturityReq(0) = 0 Then
                                objdds = objTTDepr.FnXMLToDS(IsMaturityReq(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("IsDDCNo") = objdds.Tables(0).Rows(0)("IsDDCReq")
                            End If

                            If strOPRTN = "G" Then
                                ' Applies only for operation "G" and these five account types. Row
                                ' 0 of DEP_tApplntNomneeDetl must exist.
                                If UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "SLF" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "JNTLY" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "EOS" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "FORS" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "ATOU" Then
                                    ' The two sets of guardian-control calls differ only in the
                                    ' fourth flag: "n" when the nominee is a minor and "y"
                                    ' otherwise.
                                    If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("IsMinor") = "Y" Then
                                        Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y", "y", "n", "n", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", "y", "n", "n", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "n", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TXTRelnID", "y", "y", "n", "n", "n", Nothing, True)
                                    Else
                                        Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y", "y", "n", "y", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "y", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", Nothing, True)
                                        Call FnTaskGroup(dsOM, "TXTRelnID", "y", "y", "n", "y", "n", Nothing, True)
                                    End If
                                End If
                            End If
                            ' Runs for every operation. Each branch writes evTaskName into the
                            ' entity collection before its FnTaskGroup calls. An AccType outside
                            ' the listed values leaves both the task name and the controls
                            ' untouched.
                            If UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "SLF" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "JNTLY" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "EOS" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "FORS" Or UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "ATOU" Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                                Call FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                            ElseIf UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "MINACCT" Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Minor Account")
                                Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "CHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "CHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                            ElseIf UCase((dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType"))) = "OTH" Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                                Call FnTaskGroup(dsOM, "LTXTGuardnReln", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LTXTRelnID", "n", "n", "n", "y", "n", Nothing, True)

                                Call FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)

                                Call FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                Call FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                            End If

                            ' Called after the controls are configured, with the screen key built
                            ' from the request's brid and Prdid and the original acctid.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")

                            ' HDU_PK_ID is written again after the task-group and record-status
                            ' calls, so the returned XML carries the request's key. OprtnBranch
                            ' takes the current stroprbrid.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHduPkID
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                            'Added on 13/06/2013
                            If Not strOPRTN = "G" Then
                                ' The branch description is looked up only when the operation is
                                ' not "G". DBrID is overwritten only on a "-1" result.
                                ArrDS1 = objDAL.FnGetDescFld(strUnqID, brid, Prdid, acctid)
                                If ArrDS1(0) = "-1" Then
                                    objds1 = objTTDepr.FnXMLToDS(ArrDS1(1), "")
                                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = objds1.Tables(0).Rows(0)("BrName")
                                End If
                            End If

                            ' Acctbrid comes from the request XML, not from the stored copy.
                            ArrDS1 = objDAL.FnGetAcctbrDescFld(strUnqID, Acctbrid, str_src_br_bsid)
                            If ArrDS1(0) = "-1" Then
                                objds_AcctBr = objTTDepr.FnXMLToDS(ArrDS1(1), "")
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctBrID") = objds_AcctBr.Tables(0).Rows(0)("AcctBrID")
                            End If

                            '''To return the RecStatus and Maker details Added on 11/06/2013
                            IsMaturityReq = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID"))
                            ' The modified status, last modifier and last modified date go into
                            ' the entity collection, not into dsOM. They reach the caller through
                            ' FuncSetXMLString.
                            If IsMaturityReq(0) = "-1" Then
                                objdds = objTTDepr.FnXMLToDS(IsMaturityReq(1), "")
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", objdds.Tables(0).Rows(0)("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", objdds.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", objdds.Tables(0).Rows(0)("LstModDt"))
                            End If

                            ' The integer -1 is stored in a String array, so the caller receives
                            ' "-1".
                            RtnWithDtls(0) = -1
                            RtnWithDtls(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' The stored XML parsed, but its first table had no rows. dsOM still
                            ' holds the request data at this point.
                            RtnWithDtls(0) = 0
                            RtnWithDtls(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ' The stored XML produced no tables. dsOM is serialized as it was parsed
                        ' from the request.
                        RtnWithDtls(0) = 0
                        RtnWithDtls(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            ' If the incoming DS has no tables or its first table has no rows, both elements are
            ' still Nothing when the array is returned.
            Return RtnWithDtls

        Catch ex As Exception

            ' Rethrowing with a bare Throw keeps the original stack trace for the caller.
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row.
    ''' Because ADO.NET rejects duplicate column names, calling this twice with the same name
    ''' throws.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) '' Added for getting the new value onclick of radiobutton Maker auth changes 29/4/2011
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim DtIdx As Integer
            For DtIdx = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty ItmVal leaves the new column as DBNull in every row.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(DtIdx).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same as FnAssignToDS, but for a named table, and it writes the value even when it is empty.
    ''' </summary>
    Private Function FnAssignDS(ByRef DSet As DataSet, ByVal TableName As String, _
                                   ByVal ItemName As String, ByVal ItemVal As String)
        Try
            DSet.Tables(TableName).Columns.Add(ItemName, _
                              System.Type.GetType("System.String"))

            Dim DtIdx As Integer
            For DtIdx = 0 To DSet.Tables(TableName).Rows.Count - 1
                ' ItemVal.ToString is evaluated once per row. If the table has no rows, the column
                ' is added but nothing is written.
                DSet.Tables(TableName).Rows(DtIdx).Item(ItemName) = ItemVal.ToString
            Next
        Catch Excep As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column only when RowID is "0", so callers must handle row 0 before any other row.
    ''' For example, calls for "0", "1" and "2" add the column once and then fill each of those
    ''' rows.
    ''' </summary>
    Public Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As String) '' Added for getting the new value onclick of radiobutton Maker auth changes 29/4/2011
        Try
            ' RowID is a String compared with the integer 0 through VB conversion, so "0" matches.
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            ' RowID is converted to an integer row index. That row must already exist, and for a
            ' non-zero RowID the column must already have been added.
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace

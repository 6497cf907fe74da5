' Builds the address and approval rows for deposit account creation, records pending changes for
' authorization, draws sequence numbers and sets per-control flags for each account-type layout.
' FnAssignAddsToDS turns an XML address string into a table and stamps approval and audit columns
' according to the operation code. It then adds a copy of that table to the caller's dataset.
' FnSetUnAuthorize stores the XML in the unauthorized-change store, and writes a parent-menu entry
' first when _ParentMnuId is set. FnSetAutoNum reads a sequence value and confirms it in one call,
' while FnGenID and FnSetID do these two steps separately. The shared objects objTTDepr, objUnAuth
' and objSeqGen, and the fields strMnuID, strUnqID and strOPRTN, come from the rest of the partial
' class.
Imports OM_DEPOSITS.DEPOSITS_OM.Opn
Imports OM_DEPOSITS.DEPOSITS_OM.LNK

Imports System.Transactions
Imports BL_DEPOSITS

Imports OM_Reports.REP.RptOMDepAccts
Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

    ''' <summary>
    ''' Only "NC", "GC", "MC" and "A" produce a table; any other Oprtn leaves dsAdds unchanged. The
    ''' table added is a copy, so later edits to dsTemp do not reach dsAdds. Nothing is returned, so
    ''' the caller reads the result through dsAdds only.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String, Optional ByVal strExists As String = "")
        Try
            Dim dsTemp As New DataSet
            Dim dtADDs As New DataTable
            Dim strApprove(2) As String
            ' The first parsed table is renamed ITEMDET because the Columns.Contains checks below
            ' look it up by that name; if the XML yields no table, Tables(0) throws and the Catch
            ' rethrows.
            dsTemp = objTTDepr.FnXMLToDS(strAddsXml, "")
            dsTemp.Tables(0).TableName = "ITEMDET"
            Dim j, L As Integer
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' The approval check uses the class fields strUnqID and strMnuID, not the
                ' parameters. A first element of "0" selects the auto-approved branch, and any
                ' other value selects the pending branch.
                strApprove = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strApprove(0) = "0" Then
                    ' In the auto-approved branch the rows are marked as approved by "Auto" at the
                    ' access time, with APPROVE "Y" and SENDTOEDIT "N", so no later authorization
                    ' step is expected.
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTemp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsTemp, "CRTDDT", AccessdDt)
                    ' PURPOSE and ID are added only when the XML lacks them, so values carried in
                    ' the XML take precedence here; the pending branch below always assigns them.
                    If dsTemp.Tables("ITEMDET").Columns.Contains("PURPOSE") = False Then
                        FnAssignToDS(dsTemp, "PURPOSE", Purp)
                    End If
                    If dsTemp.Tables("ITEMDET").Columns.Contains("ID") = False Then
                        FnAssignToDS(dsTemp, "ID", KeyFldID)
                    End If
                    FnAssignToDS(dsTemp, "SUBID", SubID)
                    ' This test reads the class field strOPRTN, not the Oprtn parameter. When it
                    ' is "NC" and strExists is "N", every row gets STATUS "I". The XML must supply
                    ' a STATUS column, or the row assignment throws.
                    If strExists = "N" Then
                        If strOPRTN = "NC" Then
                            For j = 0 To dsTemp.Tables(0).Rows.Count - 1
                                dsTemp.Tables(0).Rows(j).Item("STATUS") = "I"
                            Next
                        End If
                    End If
                    dtADDs = dsTemp.Tables(0).Copy
                    dsAdds.Tables.Add(dtADDs)
                Else
                    ' In the pending branch the approver fields are blanked, APPROVE is "N" and
                    ' SENDTOEDIT is "Y", so the rows wait for authorization.
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTemp, "APPROVE", "N")
                    FnAssignToDS(dsTemp, "REJECT", "")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsTemp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsTemp, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsTemp, "PURPOSE", Purp)
                    FnAssignToDS(dsTemp, "ID", KeyFldID)
                    FnAssignToDS(dsTemp, "SUBID", SubID)
                    If strExists = "N" Then
                        If strOPRTN = "NC" Then
                            For L = 0 To dsTemp.Tables(0).Rows.Count - 1
                                dsTemp.Tables(0).Rows(L).Item("STATUS") = "I"
                            Next
                        End If
                    End If
                    dtADDs = dsTemp.Tables(0).Copy
                    dsAdds.Tables.Add(dtADDs)
                End If
            ElseIf Oprtn = "MC" Then
                ' For a modification, the modifier and time are stamped first. The FnAssignToDSApp
                ' calls then overwrite CRTDBY and CRTDDT with the modifier on every row whenever
                ' AccessdBy and AccessdDt are non-empty.
                FnAssignToDS(dsTemp, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsTemp, "LSTMODDT", AccessdDt)

                FnAssignToDSApp(dsTemp, "PURPOSE", Purp)
                FnAssignToDSApp(dsTemp, "ID", KeyFldID)
                FnAssignToDSApp(dsTemp, "SUBID", SubID)
                FnAssignToDSApp(dsTemp, "CRTDBY", AccessdBy)
                FnAssignToDSApp(dsTemp, "CRTDDT", AccessdDt)

                If Purp = "DepCus" Then
                    If dsTemp.Tables(0).Rows(j).Item("STATUS") = "I" Then
                        FnAssignToDSApp(dsTemp, "PURPOSE", Purp)
                        FnAssignToDSApp(dsTemp, "ID", KeyFldID)
                        FnAssignToDSApp(dsTemp, "SUBID", SubID)
                    End If
                Else
                    If strExists = "N" Then
                        For j = 0 To dsTemp.Tables(0).Rows.Count - 1
                            If dsTemp.Tables(0).Rows(j).Item("STATUS") = "I" Then
                            End If
                        Next
                    End If
                End If

                ' The table is copied into dsAdds for every Purp, whatever the STATUS checks above
                ' found.
                dtADDs = dsTemp.Tables(0).Copy
                dsAdds.Tables.Add(dtADDs)
            ElseIf Oprtn = "A" Then
                ' For "A", FnAssignToDSApp skips empty arguments. For example, KeyFldID "" keeps
                ' whatever ID the XML supplied, while "D01" overwrites ID on every row.
                FnAssignToDSApp(dsTemp, "PURPOSE", Purp)
                FnAssignToDSApp(dsTemp, "ID", KeyFldID)
                FnAssignToDSApp(dsTemp, "SUBID", SubID)
                dtADDs = dsTemp.Tables(0).Copy
                dsAdds.Tables.Add(dtADDs)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns DBNull into "" for type "String" and into 0 for Int16, Int32, Int64 or Double. It then
    ''' strips CR and LF characters and trims. For example, " ab" &amp; vbCrLf &amp; "cd " becomes
    ''' "abcd". The type name is trimmed and uppercased, so "int32 " matches.
    ''' </summary>
    Public Function FnChkDBNull(ByVal strValue, ByVal StrType)
        Try
            Dim strTypeTmp As String
            strTypeTmp = (UCase(Trim(StrType)))
            Select Case strTypeTmp
                Case UCase("String")
                    If (IsDBNull(strValue)) Then strValue = ""
                Case UCase("Int16"), UCase("Int32"), UCase("Int64"), UCase("Double")
                    If (IsDBNull(strValue)) Then strValue = 0
            End Select
            ' CRLF pairs are removed first, and lone CR and LF characters afterwards. The result
            ' is a String even for numeric types, so DBNull with "Double" returns "0".
            strValue = Replace(strValue, Chr(13) & Chr(10), "")
            strValue = Replace(strValue, Chr(13), "")
            strValue = Replace(strValue, Chr(10), "")
            Return Trim(strValue)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the array from objUnAuth with element 0 as status. After an insert, any result other
    ''' than "-1" is forced to "0", so callers can treat "-1" as failure and "0" as success.
    ''' </summary>
    Public Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "", Optional ByVal stroprbrid As String = "", Optional ByVal strdesc As String = "") As String()
        Try
            Dim strArrReturn(2) As String
            Dim strUnChk(2) As String
            With objUnAuth
                .FuncInitComp()
                ' For a modification, the code first fetches an existing entry under strMnuID. A
                ' fetch result of "0" leads to an insert, and any other result updates the
                ' existing entry with Xmlstr.
                If Oprtn = "MC" Then
                    strArrReturn = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid)
                    If strArrReturn(0) = "0" Then
                        ' When a parent menu is set and has no entry, _ParentXML is inserted under
                        ' the parent menu. Only if that parent insert returns "-1" is Xmlstr
                        ' inserted under strMnuID. Otherwise the result is set to "0" without
                        ' inserting the record for this menu.
                        If Not _ParentMnuId = "" Then
                            strArrReturn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                            If strArrReturn(0) = "0" Then
                                strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, _ParentXML)
                                If (strArrReturn(0) = "-1") Then
                                    strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                                    If Not strArrReturn(0) = "-1" Then strArrReturn(0) = "0"
                                Else
                                    strArrReturn(0) = "0"
                                End If
                            Else
                                strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                                If Not strArrReturn(0) = "-1" Then strArrReturn(0) = "0"
                            End If
                        Else
                            strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                            If Not strArrReturn(0) = "-1" Then strArrReturn(0) = "0"
                        End If
                    Else
                        ' The update result is returned unchanged, without the "-1"/"0"
                        ' normalization used after inserts.
                        strArrReturn = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Other operations follow the same insert logic as the modification path, with
                    ' or without a parent menu, but never update.
                    If Not _ParentMnuId = "" Then
                        strArrReturn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                        If strArrReturn(0) = "0" Then
                            strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, _ParentXML)
                            If (strArrReturn(0) = "-1") Then
                                strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                                If Not strArrReturn(0) = "-1" Then strArrReturn(0) = "0"
                            Else
                                strArrReturn(0) = "0"
                            End If
                        Else
                            strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                            If Not strArrReturn(0) = "-1" Then strArrReturn(0) = "0"
                        End If
                    Else
                        strArrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, strdesc, ModBy, ModDt, Xmlstr)
                        If Not strArrReturn(0) = "-1" Then strArrReturn(0) = "0"
                    End If
                End If
            End With
            Return strArrReturn

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value, then passes it to SetNextValue. If that reports Changed other
    ''' than "0", the Value it returns replaces the read one; for example, read "105", Changed "1",
    ''' Value "106" returns "106". When the first result has no table or no row, the function falls
    ''' through and returns Nothing.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim dsTemp As New DataSet
            Dim dsSeqChk As New DataSet
            Dim strIDTobeGen, strNewId As String
            With objSeqGen
                dsTemp = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        strIDTobeGen = dsTemp.Tables(0).Rows(0).Item("Value")
                        dsSeqChk = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strIDTobeGen, strPurpose, "", strBrID), "")
                        ' This assumes SetNextValue always yields a table with a row; if it does
                        ' not, the indexing throws.
                        If dsSeqChk.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strIDTobeGen = dsSeqChk.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strIDTobeGen
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only reads the next value and does not call SetNextValue, so the sequence is not advanced
    ''' here; FnSetID does that step. It returns Nothing when the result has no table or no row.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsTemp As New DataSet
            Dim dsSeqChk As New DataSet
            Dim strIDTobeGen As String
            With objSeqGen
                dsTemp = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        strIDTobeGen = dsTemp.Tables(0).Rows(0).Item("Value")
                        Return strIDTobeGen
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Confirms strCurVal with the sequence generator. For example, Changed "0" returns strCurVal
    ''' "105" unchanged, while Changed "1" with Value "106" returns "106".
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsTemp As New DataSet
            Dim dsSeqChk As New DataSet
            With objSeqGen
                dsSeqChk = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSeqChk.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    Return dsSeqChk.Tables(0).Rows(0).Item("Value")
                Else
                    Return strCurVal
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a String column when no column name equals strItmName, then writes the value to every
    ''' row. An empty value writes nothing, so a newly added column stays DBNull and an existing one
    ''' keeps its data. The dataset must have at least one table.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim IdxCol As Integer
        Dim colAvbl As Boolean = False
        Try
            For IdxCol = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(IdxCol).ColumnName = strItmName Then
                    colAvbl = True
                    Exit For
                End If
            Next
            If colAvbl = False Then
                DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            Dim Idx As Integer
            For Idx = 0 To DSet.Tables(0).Rows.Count - 1
                If Not strItmVal = "" Then DSet.Tables(0).Rows(Idx).Item(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes a fixed set of five flags for each named control to FnTaskGroup. The calls depend on
    ''' the data in only one place: the TTNNoofAllowPersn flags depend on the account type.
    ''' </summary>
    Public Function FnAccttypeSelf(ByRef DsOM As DataSet, Optional ByVal Enabled As String = "N")
        Try
            FnTaskGroup(DsOM, "LCHKIsMinor", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LCHKIfExists", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTAcctBrID", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTCusID", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LBLDOB_CUS_tCusMst", "y", "y", "y", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "IMGAppSign", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LBLPanNo", "y", "y", "y", "n", "n", Nothing, True)

            FnTaskGroup(DsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "LBLMemLName", "y", "y", "y", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardnReln", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "CHKIsMinor", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTRelnID", "y", "y", "n", "y", "n", Nothing, True)

            FnTaskGroup(DsOM, "TXTNomin_BrID", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "CHKIfExists", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTNominID", "n", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TTFTXTNominID", "n", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTNominReln", "y", "y", "n", "n", "n", Nothing, True)

            FnTaskGroup(DsOM, "ADDNomAddrs", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "btnAddToGRDNominDtls", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "DivGRDNominDtls", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTApplnLName", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "y", "y", "n", "n", "n", Nothing, True)


            ' Reads AccType from the first row of DEP_tDepAcctMst, so that table must exist and
            ' have a row. UCase makes "slf" match as well. For SLF the fourth flag is "y"; for any
            ' other type it is "n".
            If (UCase(DsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF") Then
                FnTaskGroup(DsOM, "TTNNoofAllowPersn", "y", "y", "n", "y", "n", Nothing, True)
            Else
                FnTaskGroup(DsOM, "TTNNoofAllowPersn", "y", "y", "n", "n", "n", Nothing, True)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unlike the self layout, the nominee controls get "n" for the first two flags and "y" for the
    ''' fourth. The minor-applicant controls get "n" for the fourth flag instead. No account-type
    ''' test is made here.
    ''' </summary>
    Public Function FnAccttypeMinorAcct(ByRef DsOM As DataSet, Optional ByVal Enabled As String = "N")
        Try
            FnTaskGroup(DsOM, "LBLPanNo", "y", "y", "y", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "CBOSplAcctType", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "IMGAppSign", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTNomin_BrID", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "CHKIsMinor", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardBr_ID", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTRelnID", "y", "y", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "CHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTNominID", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TTFTXTNominID", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTNominReln", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "ADDNomAddrs", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "btnAddToGRDNominDtls", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "DivGRDNominDtls", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "CBOTitle_DEP_tApplntNomneeDetl", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTInitial_DEP_tApplntNomneeDetl", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTApplnLName", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
            ' TTNNoofAllowPersn gets the same flags that FnAccttypeSelf gives an SLF account.
            FnTaskGroup(DsOM, "TTNNoofAllowPersn", "y", "y", "n", "y", "n", Nothing, True)
            ' LTXTGN_NomineeDetails is passed again with the same flags as above, so the second
            ' call repeats the first.
            FnTaskGroup(DsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
            FnTaskGroup(DsOM, "CHKAcctLvlAddr", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LTXTGN_MinorApplicantDetails", "y", "y", "n", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "LBLMemLName", "y", "y", "y", "n", "n", Nothing, True)
            FnTaskGroup(DsOM, "TXTGuardnReln", "y", "y", "n", "n", "n", Nothing, True)
        Catch
            Throw
        End Try
    End Function

    End Class
End Namespace

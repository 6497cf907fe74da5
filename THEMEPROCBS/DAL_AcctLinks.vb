Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Persons linked to a deposit account (joint holders, authorised signatories): rows of a link
    ''' table keyed by the account (BrID, PrdID, AcctID) and the person's id, with the audit columns,
    ''' and its history (the table's _H, one LnkID per applied change). Writes take the screen XML;
    ''' its grid (a TBLCONTROL column of ITEMDET rows, each with the stamps the screen gave it) is the
    ''' account's whole list. Reads answer "-1" (found) or "0".
    ''' </summary>
    Public MustInherit Class DAL_AcctLinks
        Protected ReadOnly objTxn As New DAComCon
        Protected ReadOnly objManip As New StrManip
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Protected Const KeyWhere As String = "BrID=@p0 AND PrdID=@p1 AND AcctID=@p2"
        Friend ReadOnly LinkTable, IDColumn, GridColumn As String

        Protected Sub New(ByVal strTable As String, ByVal strIDCol As String, ByVal strGridCol As String)
            LinkTable = strTable
            IDColumn = strIDCol
            GridColumn = strGridCol
        End Sub

        Public Property ScrXmlSchema As String

        ''' <summary>"-1" with (1) the account's BrName, PrdDesc and ApplntLName (its holder); "0" when the account is not stored.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(b.BrName,'') AS BrName, COALESCE(p.PrdDesc,'') AS PrdDesc, COALESCE(a.ApplntLName,'') AS ApplntLName FROM DEP_tDepAcctMst a " &
                "LEFT JOIN ADM_tBranchMst b ON b.BrID=a.BrID LEFT JOIN SAM_tProductMst p ON p.PrdID=a.PrdID WHERE a.BrID=@p0 AND a.PrdID=@p1 AND a.AcctID=@p2", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) SendToEdit ("Y" while a change waits), LstModBy and LstModDt of the account's links; "0" when it has none.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM " & LinkTable &
                " WHERE " & KeyWhere & " ORDER BY COALESCE(SendToEdit,'') DESC, COALESCE(LstModDt,'') DESC LIMIT 1", strBrID, strPrdID, strAcctID))
        End Function

        Friend Function FnHasLinks(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
            Return FnFetchRecStatus(strKey, strBrID, strPrdID, strAcctID)(0) = "-1"
        End Function

        ''' <summary>"-1" when none of the account's links is authorised, so they may go at once; else "0".</summary>
        Protected Function FnAppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(objTxn.FnExecScalar(strKey, "SELECT 1 FROM " & LinkTable & " WHERE " & KeyWhere & " AND Approve='Y'", strBrID, strPrdID, strAcctID) Is Nothing, "-1", "0")
        End Function

        ''' <summary>"-1" when the account's authorised links were all made or last changed on the machine's date; "0" with (1) V099 otherwise.</summary>
        Protected Function FnEditChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If objTxn.FnExecScalar(strKey, "SELECT 1 FROM " & LinkTable & " WHERE " & KeyWhere & " AND Approve='Y' AND date(COALESCE(LstModDt,CrtdDt,''))<>date('now','localtime')", strBrID, strPrdID, strAcctID) Is Nothing Then Return New String() {"-1", "", ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V099", "VALIDATION", objManip.FNReadResource("V099")), ""}
        End Function

        ''' <summary>Deletes the account's links (the persons and the history stay). "-1"; "0" with (1) V573 when it had none.</summary>
        Protected Function FnDelLinks(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            If objTxn.FnExecNonQuery(strKey, "DELETE FROM " & LinkTable & " WHERE " & KeyWhere, strBrID, strPrdID, strAcctID) > 0 Then Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V573", "VALIDATION", objManip.FNReadResource("V573", strLang, "MSG")), ""}
        End Function

        ''' <summary>
        ''' "-1" with (1) the account's links, one row each as strSelect gives them from the link table
        ''' "l" ({0} stands for the table suffix, "_H" in history; {1} for " AND p.LnkID=l.LnkID" there);
        ''' strHist "Y" gives the links the history entry strPKID belongs to. "0" when there are none.
        ''' </summary>
        Protected Function FnSelLinks(ByVal strKey As String, ByVal strHist As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPKID As String, ByVal strSelect As String) As String()
            Dim Args() As Object = {strBrID, strPrdID, strAcctID}
            Dim strWhere As String = " WHERE l.BrID=@p0 AND l.PrdID=@p1 AND l.AcctID=@p2"
            If strHist = "Y" Then
                Dim dt As DataTable = objTxn.FnExecQuery(strKey, "SELECT BrID, PrdID, AcctID, LnkID FROM " & LinkTable & "_H WHERE HDU_PK_ID=@p0", strPKID).Tables(0)
                If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
                Args = dt.Rows(0).ItemArray
                strWhere &= " AND l.LnkID=@p3"
            End If
            Dim strSql As String = String.Format(strSelect, If(strHist = "Y", "_H", ""), If(strHist = "Y", " AND p.LnkID=l.LnkID", ""))
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, strSql & strWhere & " ORDER BY l." & IDColumn, Args))
        End Function

        ''' <summary>
        ''' Writes the screen's links. strMode "I" inserts the grid rows; "A" applies them as the
        ''' account's authorised links (updated, added, those left out deleted), the authorised state
        ''' they replace kept in the history first; "P" marks a change as pending (SendToEdit "Y"); "R"
        ''' ends a rejected change (links never authorised go). "-1" with (1) the messages the XML carried.
        ''' </summary>
        Protected Function FnSaveLinks(ByVal strKey As String, ByVal strXML As String, ByVal strMode As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim mst As DataRow = ds.Tables(LinkTable).Rows(0)
            Dim Keys() As Object = {mst("BrID"), mst("PrdID"), mst("AcctID")}
            If strMode = "R" Then
                objTxn.FnExecNonQuery(strKey, "DELETE FROM " & LinkTable & " WHERE " & KeyWhere & " AND COALESCE(Approve,'N')<>'Y'; UPDATE " & LinkTable & " SET SendToEdit='N' WHERE " & KeyWhere, Keys)
            ElseIf strMode = "P" Then
                objTxn.FnExecNonQuery(strKey, "UPDATE " & LinkTable & " SET SendToEdit='Y', LstModBy=@p3, LstModDt=@p4 WHERE " & KeyWhere, Keys.Concat({objGen.FnRtnEntColValue(coln, "evUsrId"), objGen.FnRtnEntColValue(coln, "evDateTime")}).ToArray())
            Else
                Dim Rows() As DataRow = FnGridRows(ds).Where(Function(r) BL_ProductEntity.FnCell(r, IDColumn) <> "").ToArray()
                If strMode = "A" Then
                    If objTxn.FnExecScalar(strKey, "SELECT 1 FROM " & LinkTable & " WHERE " & KeyWhere & " AND Approve='Y'", Keys) IsNot Nothing Then
                        Dim strLnk As String = New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", "")
                        FnKeepHist(strKey, strLnk, Keys)
                        objTxn.FnCopyToHist(strKey, LinkTable, strLnk, KeyWhere & " AND Approve='Y'", Keys)
                    End If
                    Dim IDs As List(Of String) = Rows.Select(Function(r) BL_ProductEntity.FnCell(r, IDColumn)).ToList()
                    For Each dr As DataRow In objTxn.FnExecQuery(strKey, "SELECT " & IDColumn & " FROM " & LinkTable & " WHERE " & KeyWhere, Keys).Tables(0).Rows
                        If Not IDs.Contains(Convert.ToString(dr(0))) Then objTxn.FnExecNonQuery(strKey, "DELETE FROM " & LinkTable & " WHERE " & KeyWhere & " AND " & IDColumn & "=@p3", Keys.Concat({dr(0)}).ToArray())
                    Next
                End If
                Dim Pairs() As Object = {"BrID", Keys(0), "PrdID", Keys(1), "AcctID", Keys(2)}
                For Each dr As DataRow In Rows
                    FnSavePerson(strKey, ds, dr, strMode)
                    If strMode = "I" OrElse objTxn.FnUpdateRow(strKey, LinkTable, dr, {"BrID", "PrdID", "AcctID", IDColumn}, Pairs) = 0 Then objTxn.FnInsertRow(strKey, LinkTable, dr, Pairs)
                Next
            End If
            Return New String() {"-1", strErr, ""}
        End Function

        ''' <summary>Keeps in the history, under strLnk, what the screen holds besides the links (nothing here).</summary>
        Protected Overridable Sub FnKeepHist(ByVal strKey As String, ByVal strLnk As String, ByVal Keys() As Object)
        End Sub

        ''' <summary>Writes the person of a grid row where the screen keeps its own (nothing here).</summary>
        Protected Overridable Sub FnSavePerson(ByVal strKey As String, ByVal ds As DataSet, ByVal dr As DataRow, ByVal strMode As String)
        End Sub

        ''' <summary>The rows of the screen's grid (none when it is empty).</summary>
        Friend Function FnGridRows(ByVal ds As DataSet) As DataRow()
            Dim dsGrid As DataSet = objManip.FnXMLToDS(BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), GridColumn), "")
            Return If(dsGrid.Tables.Count = 0, New DataRow() {}, dsGrid.Tables(0).Select())
        End Function
    End Class
End Namespace

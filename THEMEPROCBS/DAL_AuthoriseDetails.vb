Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Persons authorised to operate deposit accounts (DEP_tAuthoriseDetl, AuthID from sequence AUTH)
    ''' and their links to accounts (DEP_tAcctAuthLnk), each with its history. The screen's grid
    ''' TBLCONTROL.GrdAuthDet_GrdXml holds ITEMDET rows AuthBrID, AuthID, Title, initial, ApplntLName,
    ''' IfExists ("N" a person new to the bank), GrdRecStatus. Their addresses are kept by DAL_Address
    ''' (PURPOSE AUTH, ID AuthID, SUBID 1).
    ''' </summary>
    Public Class DAL_AuthoriseDetails
        Inherits DAL_AcctLinks

        Public Sub New()
            MyBase.New("DEP_tAcctAuthLnk", "AuthID", "GrdAuthDet_GrdXml")
        End Sub

        ''' <summary>"-1" with (1) the account's signatories (grid rows), or with strHist "Y" those of the history entry strPKID as they were; "0" when none.</summary>
        Public Function FuncSelAuthDetLink(ByVal strKey As String, ByVal strMnuID As String, ByVal strHist As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPKID As String) As String()
            Return FnSelLinks(strKey, strHist, strBrID, strPrdID, strAcctID, strPKID, "SELECT COALESCE(p.AuthBrID,'') AS AuthBrID, l.AuthID, COALESCE(p.Title,'') AS Title, COALESCE(p.initial,'') AS initial, COALESCE(p.ApplntLName,'') AS ApplntLName, " &
                              "'Y' AS IfExists, '' AS GrdRecStatus FROM DEP_tAcctAuthLnk{0} l LEFT JOIN DEP_tAuthoriseDetl{0} p ON p.AuthID=l.AuthID{1}")
        End Function

        ''' <summary>Table "Table": Title, initial and ApplntLName of the person colKeys(1); no row when there is none.</summary>
        Public Function FuncSelAuthrecords(ByVal strKey As String, ByVal colKeys As Collection) As DataSet
            Return objTxn.FnExecQuery(strKey, "SELECT COALESCE(Title,'') AS Title, COALESCE(initial,'') AS initial, COALESCE(ApplntLName,'') AS ApplntLName FROM DEP_tAuthoriseDetl WHERE AuthID=@p0", colKeys(1))
        End Function

        ''' <summary>Takes the next number of the sequence strPurpose (one sequence whatever the branch).</summary>
        Public Function FnSetAutoNum(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Return New DAL_ProductEntity().FnSetID(strKey, "", strPurpose, "")
        End Function

        ''' <summary>A new AuthID: the next number of the same sequence FnSetAutoNum takes from.</summary>
        Public Function FuncGenGuarID(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrID As String) As String
            Return FnSetAutoNum(strKey, strPurpose, strBrID)
        End Function

        ''' <summary>Inserts the grid's links, and the persons new to the bank (IfExists "N"), with the stamps their rows carry. "-1" with (1) the messages the XML carried.</summary>
        Public Function FuncInsAuthDet(ByVal strKey As String, ByVal strXML As String, ByVal strApprove As String, ByVal AllowOverride As String) As String()
            Return FnSaveLinks(strKey, strXML, "I")
        End Function

        ''' <summary>strStatus "R" ends a rejected change; else strApply "Y" applies the grid (links and persons) as authorised, "N" marks a change pending.</summary>
        Public Function FuncUpdAuthtDet(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String, ByVal strStatus As String, ByVal strApply As String) As String()
            Return FnSaveLinks(strKey, strXML, If(strStatus = "R", "R", If(strApply = "Y", "A", "P")))
        End Function

        Public Function FnAuthAppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return FnAppChk(strKey, strBrID, strPrdID, strAcctID)
        End Function

        Public Function FnAutheditChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnEditChk(strKey, strBrID, strPrdID, strAcctID)
        End Function

        Public Function FnDelAuthdet(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            Return FnDelLinks(strKey, strBrID, strPrdID, strAcctID, strLang)
        End Function

        ''' <summary>The persons of the account's authorised links, kept with the links under strLnk.</summary>
        Protected Overrides Sub FnKeepHist(ByVal strKey As String, ByVal strLnk As String, ByVal Keys() As Object)
            objTxn.FnCopyToHist(strKey, "DEP_tAuthoriseDetl", strLnk, "AuthID IN (SELECT AuthID FROM DEP_tAcctAuthLnk WHERE " & KeyWhere & " AND Approve='Y')", Keys)
        End Sub

        ''' <summary>Inserting, a person new to the bank (IfExists "N") is stored; applying, every person of the grid is stored as its row gives it.</summary>
        Protected Overrides Sub FnSavePerson(ByVal strKey As String, ByVal ds As DataSet, ByVal dr As DataRow, ByVal strMode As String)
            Dim strBr As String = BL_ProductEntity.FnCell(dr, "AuthBrID")
            If strBr = "" AndAlso ds.Tables.Contains("DEP_tAuthoriseDetl") Then strBr = BL_ProductEntity.FnCell(ds.Tables("DEP_tAuthoriseDetl").Rows(0), "AuthBrID")
            If strMode = "I" AndAlso BL_ProductEntity.FnCell(dr, "IfExists") = "N" Then
                objTxn.FnInsertRow(strKey, "DEP_tAuthoriseDetl", dr, "AuthBrID", strBr)
            ElseIf strMode = "A" AndAlso objTxn.FnUpdateRow(strKey, "DEP_tAuthoriseDetl", dr, {"AuthID"}, "AuthBrID", strBr) = 0 Then
                objTxn.FnInsertRow(strKey, "DEP_tAuthoriseDetl", dr, "AuthBrID", strBr)
            End If
        End Sub
    End Class
End Namespace

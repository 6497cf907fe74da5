Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS
    ''' <summary>
    ''' What the daily deposit collection (DDC) layers share: the rule checks of their screens (run as
    ''' the account screen runs its own), the collectors they name and the replies of their data layers.
    ''' </summary>
    Friend NotInheritable Class DDCCommon
        ''' <summary>
        ''' Runs a screen's rules on its XML, each broken rule adding its message with the field's caption:
        ''' "-1" when none is broken, else "0"; (1) the whole screen XML with the messages.
        ''' </summary>
        Friend Shared Function FnCheck(ByVal strKey As String, ByVal strXML As String, ByVal strSchema As String, ByVal strCaption As String, ByVal Rules As Action(Of Collection(), DataSet, Action(Of String, String, String))) As String()
            Return New BL_FDAcctCreation With {.ScrXmlSchema = strSchema, .ScrXmlCaption = strCaption}.FnCheck(strKey, strXML, True, Rules)
        End Function

        ''' <summary>V001 for each of the columns left empty in the first row of the table; that row.</summary>
        Friend Shared Function FnRequired(ByVal ds As DataSet, ByVal strTable As String, ByVal Cols() As String, ByVal AddMsg As Action(Of String, String, String)) As DataRow
            Dim dr As DataRow = ds.Tables(strTable).Rows(0)
            For Each strCol As String In Cols.Where(Function(c) BL_ProductEntity.FnCell(dr, c) = "")
                AddMsg("V001", strTable, strCol)
            Next
            Return dr
        End Function

        ''' <summary>True when DDCNo is an authorised collector of the branch that is not deleted.</summary>
        Friend Shared Function FnIsCollector(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCNo As String) As Boolean
            Return CLng(New DAComCon().FnExecScalar(strKey, "SELECT COUNT(*) FROM DEP_tDDCEntity WHERE BrID=@p0 AND DDCNo=@p1 AND Approve='Y' AND COALESCE(Deleted,'N')<>'Y'", strBrID, strDDCNo)) > 0
        End Function

        ''' <summary>The reply of a data layer: the screen XML with the message of the code (none when it is "") added.</summary>
        Friend Shared Function FnReply(ByVal coln() As Collection, ByVal ds As DataSet, ByVal strErr As String, ByVal strCode As String) As String
            Dim objXml As New clsXMLMessage
            If strCode <> "" Then strErr = objXml.FuncAppendMessage(strErr, strCode, If(strCode.StartsWith("V"), "VALIDATION", "PROCESS"), New StrManip().FNReadResource(strCode, New clsTHEMEPROCBSGEN().FnRtnEntColValue(coln, "evUsrBrwLang"), "MSG"))
            Return objXml.FuncSetXMLString(coln, ds, strErr)
        End Function

        ''' <summary>Takes the next history link (sequence "HISLNK") and copies the rows a WHERE clause picks into the table's history under it.</summary>
        Friend Shared Sub FnToHist(ByVal strKey As String, ByVal strTable As String, ByVal strWhere As String, ByVal ParamArray Values() As Object)
            Call New DAComCon().FnCopyToHist(strKey, strTable, New DAL_ProductEntity().FnSetID(strKey, "", "HISLNK", ""), strWhere, Values)
        End Sub
    End Class
End Namespace

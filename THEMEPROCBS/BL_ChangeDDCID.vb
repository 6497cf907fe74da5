Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DEPOSITS_BL
    ''' <summary>
    ''' Rules of the change-of-collector screen. Each check returns "-1" when it passes and "0" when it
    ''' does not, with (1) the whole screen XML and its messages (one per rule broken).
    ''' </summary>
    Public Class BL_ChangeDDCID
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The account: branch, product and account number entered, and the account stored (V002).</summary>
        Public Function FnKeyFiledValdtion(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg) FnAcctRules(strKey, ds, AddMsg))
        End Function

        ''' <summary>The account as for the key, and the new collector (DDCID) entered and an authorised collector of the account's branch (V002).</summary>
        Public Function FnRecordValdtion(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg)
                                                                                       Dim dr As DataRow = FnAcctRules(strKey, ds, AddMsg)
                                                                                       Dim strDDCID As String = BL_ProductEntity.FnCell(DDCCommon.FnRequired(ds, "DEP_tInstLdgrHdr", {"DDCID"}, AddMsg), "DDCID")
                                                                                       If strDDCID <> "" AndAlso Not DDCCommon.FnIsCollector(strKey, BL_ProductEntity.FnCell(dr, "BrID"), strDDCID) Then AddMsg("V002", "DEP_tInstLdgrHdr", "DDCID")
                                                                                   End Sub)
        End Function

        Private Shared Function FnAcctRules(ByVal strKey As String, ByVal ds As DataSet, ByVal AddMsg As Action(Of String, String, String)) As DataRow
            Dim Cols() As String = {"BrID", "PrdID", "AcctID"}
            Dim dr As DataRow = DDCCommon.FnRequired(ds, "DEP_tInstLdgrHdr", Cols, AddMsg)
            Dim Keys() As String = Cols.Select(Function(c) BL_ProductEntity.FnCell(dr, c)).ToArray()
            If Not Keys.Contains("") AndAlso New DAL_ChangeDDCID().FnViewDDCDetls(strKey, Keys(0), Keys(1), Keys(2), "", "")(0) <> "-1" Then AddMsg("V002", "DEP_tInstLdgrHdr", "AcctID")
            Return dr
        End Function
    End Class
End Namespace

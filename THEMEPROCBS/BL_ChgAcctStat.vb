Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace THEMEPROCBS.DEPOSITS_BL
    ''' <summary>Rules of the account status screen; (1) the screen XML with the messages.</summary>
    Public Class BL_ChgAcctStat
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objMsg As New BL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The account's key entered (as for account opening) and the account stored and authorised. "-1" when it passes, else "0".</summary>
        Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String, ByVal strJobRole As String) As String()
            Dim Ret() As String = New BL_FDAcctCreation With {.ScrXmlSchema = ScrXmlSchema, .ScrXmlCaption = ScrXmlCaption}.FnKeyvaldtn(strKey, strXML)
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            If Ret(0) <> "-1" OrElse New DAL_SAMCommon().FnIsApprovedAcct(strKey, BL_ProductEntity.FnCell(mst, "BrID"), BL_ProductEntity.FnCell(mst, "PrdID"), BL_ProductEntity.FnCell(mst, "AcctID")) Then Return Ret
            objMsg.ScrXmlCaption = ScrXmlCaption
            objMsg.FnAddMsg(coln, strErr, 0, "V002", "DEP_tDepAcctMst", "AcctID")
            Return New String() {"0", objXml.FuncSetXMLString(coln, ds, strErr), ""}
        End Function
    End Class
End Namespace

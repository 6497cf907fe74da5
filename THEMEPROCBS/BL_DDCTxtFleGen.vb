Namespace THEMEPROCBS.BL_Deposits
    ''' <summary>Rules of the DDC download screen: "-1" when they pass, else "0"; (1) the screen XML and its messages.</summary>
    Public Class BL_DDCTxtFleGen
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The collector: branch and DDC number entered, and an authorised collector of the branch (V002).</summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg)
                                                                                       Dim dr As DataRow = DDCCommon.FnRequired(ds, "DEP_tDDCEntity", {"BrID", "DDCNo"}, AddMsg)
                                                                                       If BL_ProductEntity.FnCell(dr, "DDCNo") <> "" AndAlso Not DDCCommon.FnIsCollector(strKey, BL_ProductEntity.FnCell(dr, "BrID"), BL_ProductEntity.FnCell(dr, "DDCNo")) Then AddMsg("V002", "DEP_tDDCEntity", "DDCNo")
                                                                                   End Sub)
        End Function
    End Class
End Namespace

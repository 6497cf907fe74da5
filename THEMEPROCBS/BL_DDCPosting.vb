Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS.BL_Deposits
    ''' <summary>Rules of the DDC posting screen: "-1" when they pass, else "0"; (1) the screen XML and its messages.</summary>
    Public Class BL_DDCPosting
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The branch and business date (Dep_tDDCUpLoad) entered.</summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg) DDCCommon.FnRequired(ds, "Dep_tDDCUpLoad", {"BrID", "BusnsDt"}, AddMsg))
        End Function

        ''' <summary>The branch has an authorised upload of the business date (V017 when not).</summary>
        Public Function FnChkExists(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg)
                                                                                       Dim dr As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
                                                                                       If CLng(New DAComCon().FnExecScalar(strKey, "SELECT COUNT(*) FROM Dep_tDDCUpLoad WHERE BrID=@p0 AND BusnsDt=@p1 AND Approve='Y'", dr("BrID"), dr("BusnsDt"))) = 0 Then AddMsg("V017", "Dep_tDDCUpLoad", "BusnsDt")
                                                                                   End Sub)
        End Function
    End Class
End Namespace

Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DEPOSITS_BL
    ''' <summary>
    ''' Rules of the DDC collector screen. Each check returns "-1" when it passes and "0" when it does
    ''' not, with (1) the whole screen XML and its messages (one per rule broken).
    ''' </summary>
    Public Class BL_DDCEnty
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objDal As New DAL_DDCEnty

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The key: the branch entered, and the DDC number for every operation but a new collector (N).</summary>
        Public Function FnKeyFiledValdtion(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg) DDCCommon.FnRequired(ds, "DEP_tDDCEntity", If(objGen.FnRtnEntColValue(coln, "evOprtnTag") = "N", {"BrID"}, {"BrID", "DDCNo"}), AddMsg))
        End Function

        ''' <summary>
        ''' A collector to save: branch, number and customer entered, the customer a customer of the branch
        ''' (V023) and, for a new collector (NC, GC), not a collector of the branch already (V003).
        ''' </summary>
        Public Function FnRecordValdtion(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg)
                                                                                       Dim dr As DataRow = DDCCommon.FnRequired(ds, "DEP_tDDCEntity", {"BrID", "DDCNo", "CusID"}, AddMsg)
                                                                                       Dim strBrID As String = BL_ProductEntity.FnCell(dr, "BrID"), strCusID As String = BL_ProductEntity.FnCell(dr, "CusID")
                                                                                       If strCusID = "" Then Return
                                                                                       If objDal.FnchkCustomer(strKey, strBrID, strCusID, "")(0) = "1" Then
                                                                                           AddMsg("V023", "DEP_tDDCEntity", "CusID")
                                                                                       ElseIf {"NC", "GC"}.Contains(objGen.FnRtnEntColValue(coln, "evOprtnTag")) AndAlso objDal.FnChkCusID(strKey, strBrID, strCusID) = "0" Then
                                                                                           AddMsg("V003", "DEP_tDDCEntity", "CusID")
                                                                                       End If
                                                                                   End Sub)
        End Function
    End Class
End Namespace

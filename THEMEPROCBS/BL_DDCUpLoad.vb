Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_Deposits

Namespace THEMEPROCBS.BL_Deposits
    ''' <summary>Rules of the DDC upload screen: "-1" when they pass, else "0"; (1) the screen XML and its messages.</summary>
    Public Class BL_DDCUpLoad
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The upload's key: branch and collector entered, the collector an authorised one of the branch
        ''' (V002); beyond a new serial (N) the serial and business date entered; for a save (NC, GC, MC) the
        ''' file name entered, and for a new upload (NC, GC) its key not stored yet (V003).
        ''' </summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg)
                                                                                       Dim strMode As String = objGen.FnRtnEntColValue(coln, "evOprtnTag")
                                                                                       Dim Cols As New List(Of String) From {"BrID", "DDCID"}
                                                                                       If strMode <> "N" Then Cols.AddRange({"SLNo", "BusnsDt"})
                                                                                       If {"NC", "GC", "MC"}.Contains(strMode) Then Cols.Add("FileName")
                                                                                       Dim dr As DataRow = DDCCommon.FnRequired(ds, "Dep_tDDCUpLoad", Cols.ToArray(), AddMsg)
                                                                                       If BL_ProductEntity.FnCell(dr, "DDCID") <> "" AndAlso Not DDCCommon.FnIsCollector(strKey, BL_ProductEntity.FnCell(dr, "BrID"), BL_ProductEntity.FnCell(dr, "DDCID")) Then AddMsg("V002", "Dep_tDDCUpLoad", "DDCID")
                                                                                       If {"NC", "GC"}.Contains(strMode) AndAlso FnStored(strKey, dr) Then AddMsg("V003", "Dep_tDDCUpLoad", "SLNo")
                                                                                   End Sub)
        End Function

        ''' <summary>The upload is stored (V017 when not).</summary>
        Public Function FnChkExists(ByVal strKey As String, ByVal strXML As String) As String()
            Return DDCCommon.FnCheck(strKey, strXML, ScrXmlSchema, ScrXmlCaption, Sub(coln, ds, AddMsg)
                                                                                       If Not FnStored(strKey, ds.Tables("Dep_tDDCUpLoad").Rows(0)) Then AddMsg("V017", "Dep_tDDCUpLoad", "SLNo")
                                                                                   End Sub)
        End Function

        Private Shared Function FnStored(ByVal strKey As String, ByVal dr As DataRow) As Boolean
            Return New DAL_DDCUpLoad().FnFetchRecStatus(strKey, BL_ProductEntity.FnCell(dr, "BrID"), BL_ProductEntity.FnCell(dr, "DDCID"), BL_ProductEntity.FnCell(dr, "SLNo"), BL_ProductEntity.FnCell(dr, "BusnsDt"))(0) = "-1"
        End Function
    End Class
End Namespace

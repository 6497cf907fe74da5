Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace THEMEPROCBS.DAL_Deposits
    ''' <summary>The data of a collector's download file, for the collection device.</summary>
    Public Class DAL_DDCTxtFleGen
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage

        ''' <summary>
        ''' "-1" with (1) the file of the collector of the XML's DEP_tDDCEntity row (BrID, DDCNo): a DDCFile
        ''' holding a DDCAcct row per authorised account it collects for (BrID, DDCNo, PrdID, AcctID,
        ''' ApplntLName, InstallAmt, the cleared balance ClrBaln) with an empty CollAmt, which the device fills
        ''' with the day's collection before the file is taken back (OM_DDCUpload). "0" when the collector
        ''' is not an authorised one.
        ''' </summary>
        Public Function FuncIns_DDC(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr)
            Dim dr As DataRow = ds.Tables("DEP_tDDCEntity").Rows(0)
            If Not DDCCommon.FnIsCollector(strKey, dr("BrID"), dr("DDCNo")) Then Return New String() {"0", strErr, ""}
            Dim dsFile As DataSet = objTxn.FnFillTable(strKey, New DataSet("DDCFile"), "DDCAcct", "SELECT a.BrID, a.DDCNo, a.PrdID, a.AcctID, COALESCE(a.ApplntLName,'') AS ApplntLName, COALESCE(a.InstallAmt,0) AS InstallAmt, " &
                                                       "COALESCE(b.ClrBaln,0) AS ClrBaln, '' AS CollAmt FROM DEP_tDepAcctMst a LEFT JOIN DEP_tAcctBaln b ON b.BrID=a.BrID AND b.PrdID=a.PrdID AND b.AcctID=a.AcctID " &
                                                       "WHERE a.BrID=@p0 AND a.DDCNo=@p1 AND a.Approve='Y' ORDER BY a.PrdID, CAST(a.AcctID AS INTEGER), a.AcctID", dr("BrID"), dr("DDCNo"))
            Return New String() {"-1", New StrManip().FnDSToXML(dsFile), ""}
        End Function
    End Class
End Namespace

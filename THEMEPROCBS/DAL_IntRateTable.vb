Namespace THEMEPROCBS.DAL_DEPOSITS
    ''' <summary>
    ''' An interest-rate table: a header per key and effective date (slab types, IRID, IsRevActLvl)
    ''' and its slab rows, tied to it by IRID, each the rate IntRate of an amount band (AmtFrom,
    ''' AmtTo) and a duration band (DurFromMns/DurFromDays to DurToMns/DurToDays). The screens post
    ''' the slab rows as the grid TBLCONTROL.GrdIRDET_GrdXml (GrdRecStatus "D" marks a removed row).
    ''' DAL_IntRateDetl and DAL_FRWIntRateDetl differ only in their tables and key columns.
    ''' </summary>
    Public MustInherit Class DAL_IntRateTable
        Inherits DAL_RateTable
        Protected ReadOnly DetlTable As String
        Private Const HdrColumns As String = "IRID, DurSlabType, AmtSlabType, PerSlabType, IsRevActLvl"
        Private Const DetlColumns As String = "PK_ID AS PKID, IRID, AmtFrom, AmtTo, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate, 'U' AS GrdRecStatus"

        Protected Sub New(ByVal strHdrTable As String, ByVal strDetlTable As String, ByVal ParamArray Keys() As String)
            MyBase.New(strHdrTable, Keys)
            DetlTable = strDetlTable
        End Sub

        ''' <summary>"1" with (1) the header (Tables(0)) and its slab rows (Tables(1)); "0" when it is not stored.</summary>
        Protected Function FnFetchTbl(ByVal strKey As String, ByVal Keys() As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, MstTable, "SELECT " & HdrColumns & " FROM " & MstTable & " WHERE " & FnWhere(Keys.Length), Keys)
            objTxn.FnFillTable(strKey, ds, DetlTable, "SELECT " & DetlColumns & " FROM " & DetlTable & " WHERE " & FnOfHeader(Keys.Length) & " ORDER BY PK_ID", Keys)
            Return FnRet(ds, "1", "0")
        End Function

        ''' <summary>"1" with (1) the PK_ID of each slab row, in the order they were stored; "0" when there is none.</summary>
        Protected Function FnSlabIDs(ByVal strKey As String, ByVal Keys() As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT PK_ID FROM " & DetlTable & " WHERE " & FnOfHeader(Keys.Length) & " ORDER BY PK_ID", Keys), "1", "0")
        End Function

        ''' <summary>"-1" with (1) the header and slab rows as the history entry HDU_PK_ID kept them; "0" when there is no such entry.</summary>
        Public Function FnFetchIntDetl_H(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, MstTable, "SELECT " & HdrColumns & " FROM " & MstTable & "_H WHERE HDU_PK_ID=@p0", strPKID)
            objTxn.FnFillTable(strKey, ds, DetlTable, "SELECT " & DetlColumns & " FROM " & DetlTable & "_H WHERE (LnkID, IRID)=(SELECT LnkID, IRID FROM " & MstTable & "_H WHERE HDU_PK_ID=@p0) ORDER BY PK_ID", strPKID)
            Return FnRet(ds, "-1", "0")
        End Function

        ''' <summary>"-1" with (1) the PrdDesc of the product strPrdID; "0" when it is not stored.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strPrdID As String) As String()
            Return objPrd.FnGetDescFld(strKey, strPrdID)
        End Function

        ''' <summary>
        ''' Stores a new rate table (the header of the screen XML with the status columns the screen
        ''' set, and its slab rows). For a table already stored (a change waiting for a checker) only
        ''' its status changes: pending, by the header's CrtdBy at CrtdDt. "-1".
        ''' </summary>
        Public Function FnInsert(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strIsAudit As String, ByVal strMode As String, ByVal strLang As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim hdr As DataRow = ds.Tables(MstTable).Rows(0)
            If FnRecStat(strKey, FnKeys(hdr))(0) = "1" Then
                FnFlagChange(strKey, hdr("CrtdBy"), hdr("CrtdDt"), FnKeys(hdr))
            Else
                objTxn.FnInsertRow(strKey, MstTable, hdr)
                FnInsertSlabs(strKey, ds, hdr("IRID"))
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' strIsAudit "Y": the screen XML's table becomes the authorised one (header and slab rows),
        ''' the one it replaces kept in the history. Otherwise the pending change was rejected.
        ''' "-1"; "0" when the table is not stored.
        ''' </summary>
        Public Function FnUpdate(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strMode As String, ByVal strIsAudit As String, ByVal strLang As String, ByVal strRevActLvl As String) As String()
            Dim ds As DataSet = objManip.FnXMLToDS(strXML, "")
            Dim hdr As DataRow = ds.Tables(MstTable).Rows(0)
            Dim Keys() As String = FnKeys(hdr)
            Dim n As Integer
            If UCase(strIsAudit) = "Y" Then
                Dim strLnk As String = FnNewLnkID(strKey)
                objTxn.FnCopyToHist(strKey, DetlTable, strLnk, "IRID IN (SELECT IRID FROM " & MstTable & " WHERE " & FnWhere(Keys.Length) & " AND Approve='Y')", Keys)
                FnDeleteDetail(strKey, Keys)
                n = FnApplyChange(strKey, hdr, strLnk)
                FnInsertSlabs(strKey, ds, hdr("IRID"))
            Else
                n = FnRejectChange(strKey, Keys)
            End If
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        Protected Overrides Sub FnDeleteDetail(ByVal strKey As String, ByVal Keys() As String)
            objTxn.FnExecNonQuery(strKey, "DELETE FROM " & DetlTable & " WHERE " & FnOfHeader(Keys.Length), Keys)
        End Sub

        ''' <summary>The grid's slab rows, but those marked removed, stored under the header's IRID.</summary>
        Private Sub FnInsertSlabs(ByVal strKey As String, ByVal ds As DataSet, ByVal strIRID As String)
            Dim grid As DataSet = objManip.FnXMLToDS(Convert.ToString(ds.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml")), "")
            If grid.Tables.Count = 0 Then Return
            For Each dr As DataRow In grid.Tables(0).Rows
                If grid.Tables(0).Columns.Contains("GrdRecStatus") AndAlso dr("GrdRecStatus") = "D" Then Continue For
                objTxn.FnInsertRow(strKey, DetlTable, dr, "IRID", strIRID)
            Next
        End Sub

        Private Function FnOfHeader(ByVal intCount As Integer) As String
            Return "IRID IN (SELECT IRID FROM " & MstTable & " WHERE " & FnWhere(intCount) & ")"
        End Function
    End Class
End Namespace

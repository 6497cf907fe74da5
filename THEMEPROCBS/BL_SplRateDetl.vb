Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DAL_DEPOSITS

Namespace THEMEPROCBS.BL_DEPOSITS
    ''' <summary>Key check of a product's special rate (see BL_RateTable); the special rate must be one SAM_tSplRateMst names.</summary>
    Public Class BL_SplRateDetl
        Inherits BL_RateTable
        Private ReadOnly objDal As New DAL_SplRateDetl

        Public Sub New()
            ' Each of PrdID, SplRateID and EffDate must be entered, and PrdID must name a stored
            ' product.
            MyBase.New("SAM_tPrdSPLRates", "PrdID", "SplRateID", "EffDate")
        End Sub

        Protected Overrides Function FnStored(ByVal strKey As String, ByVal dr As DataRow) As Boolean
            ' FnFetchRecStat takes EffDate before SplRateID, which is not the key column order.
            Return objDal.FnFetchRecStat(strKey, FnCell(dr, "PrdID"), FnCell(dr, "EffDate"), FnCell(dr, "SplRateID"))(0) = "1"
        End Function

        Protected Overrides Sub FnMoreRules(ByVal strKey As String, ByVal dr As DataRow, ByVal AddMsg As Action(Of String, String))
            ' The base calls this after the key, date and product checks. A message added here
            ' makes the check answer "0" without the stored lookup.
            Dim ds As DataSet = New StrManip().FnXMLToDS(objDal.FnGetDescFld(strKey, FnCell(dr, "PrdID"), FnCell(dr, "SplRateID"))(1), "")
            ' An empty SplRateID already has V001 from the base, so V002 is added only for an
            ' entered ID with no row in table (1).
            If FnCell(dr, "SplRateID") <> "" AndAlso ds.Tables(1).Rows.Count = 0 Then AddMsg("V002", "SplRateID")
        End Sub
    End Class
End Namespace

Imports THEMEPROCBS.DAL_DEPOSITS

Namespace THEMEPROCBS.BL_DEPOSITS
    ''' <summary>Key check of a product's interest-rate table (see BL_RateTable).</summary>
    Public Class BL_IntRateDetail
        Inherits BL_RateTable
        Private ReadOnly objDal As New DAL_IntRateDetl

        Public Sub New()
            ' Each of the four key columns must be entered. When the row has a PrdID column, the
            ' base also checks that PrdID names a stored product.
            MyBase.New("SAM_tPrdIRHdr", "PrdID", "CyID", "IRType", "EffDate")
        End Sub

        Protected Overrides Function FnStored(ByVal strKey As String, ByVal dr As DataRow) As Boolean
            ' The key goes to FnFetchRecStat in the same order as the key columns. A first element
            ' of "1" means the record is stored.
            Return objDal.FnFetchRecStat(strKey, FnCell(dr, "PrdID"), FnCell(dr, "CyID"), FnCell(dr, "IRType"), FnCell(dr, "EffDate"))(0) = "1"
        End Function
    End Class
End Namespace

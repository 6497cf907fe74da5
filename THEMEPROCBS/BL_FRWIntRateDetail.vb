Imports THEMEPROCBS.DAL_DEPOSITS

Namespace THEMEPROCBS.BL_DEPOSITS
    ''' <summary>Key check of an interest-rate table kept per reference, borrower and claim (see BL_RateTable).</summary>
    Public Class BL_FRWIntRateDetail
        Inherits BL_RateTable
        Private ReadOnly objDal As New DAL_FRWIntRateDetl

        Public Sub New()
            ' Each of the six key columns must be entered (one V001 per empty column), and EffDate
            ' must read as yyyy-MM-dd.
            MyBase.New("Ref_tFRWPrdIRHdr", "RefID", "BorrwID", "ClaimNo", "CyID", "IRType", "EffDate")
        End Sub

        Protected Overrides Function FnStored(ByVal strKey As String, ByVal dr As DataRow) As Boolean
            ' The record counts as stored when FnFetchRecStat's first element is "1". The base
            ' asks this only after every rule has passed.
            Return objDal.FnFetchRecStat(strKey, FnCell(dr, "RefID"), FnCell(dr, "BorrwID"), FnCell(dr, "ClaimNo"), FnCell(dr, "CyID"), FnCell(dr, "IRType"), FnCell(dr, "EffDate"))(0) = "1"
        End Function
    End Class
End Namespace

Namespace THEMEPROCBS.DAL_DEPOSITS
    ''' <summary>A product's interest-rate tables (SAM_tPrdIRHdr, SAM_tPrdIRDetl) by product, currency, rate type and effective date.</summary>
    Public Class DAL_IntRateDetl
        Inherits DAL_IntRateTable

        ''' <summary>
        ''' Passes four key columns for product tables. The value arrays below list product,
        ''' currency, rate type and effective date in exactly this order.
        ''' </summary>
        Public Sub New()
            MyBase.New("SAM_tPrdIRHdr", "SAM_tPrdIRDetl", "PrdID", "CyID", "IRType", "EffDate")
        End Sub

        ''' <summary>
        ''' Does the same fetch as the claim-level class, keyed by product instead of by reference,
        ''' borrower and claim.
        ''' </summary>
        Public Function FnFetchIntDetl(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String()
            Return FnFetchTbl(strKey, {strPrdID, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' A "1" in element 0 means the product's table is already stored, so FnInsert would only
        ''' flag it as pending.
        ''' </summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String()
            Return FnRecStat(strKey, {strPrdID, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' Returns the slab PK_IDs for the product key, ordered by PK_ID.
        ''' </summary>
        Public Function FngetPrdIRDetlPKID(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String()
            Return FnSlabIDs(strKey, {strPrdID, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' Returns a single string, as does the pending-change check below.
        ''' </summary>
        Public Function FnPrdIRDetAppChk(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String
            Return FnNeverApproved(strKey, {strPrdID, strCyID, strIRType, strEffDate})
        End Function

        Public Function FnPrdIRseditChk(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String
            Return FnPendingChk(strKey, {strPrdID, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' strLang is passed to FnDelete before the product key array.
        ''' </summary>
        Public Function FnDelPrdIR(ByVal strKey As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String, ByVal strLang As String) As String()
            Return FnDelete(strKey, strLang, {strPrdID, strCyID, strIRType, strEffDate})
        End Function
    End Class
End Namespace

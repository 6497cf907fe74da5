Namespace THEMEPROCBS.DAL_DEPOSITS
    ''' <summary>Interest-rate tables kept per reference, borrower and claim (Ref_tFRWPrdIRHdr, Ref_tFRWPrdIRDetl), by currency, rate type and effective date.</summary>
    Public Class DAL_FRWIntRateDetl
        Inherits DAL_IntRateTable

        ''' <summary>
        ''' Passes the header table, the slab table, then the six key columns. Every method below
        ''' passes its key values in this same order, so a new key column has to be added here and
        ''' to each value array alike.
        ''' </summary>
        Public Sub New()
            MyBase.New("Ref_tFRWPrdIRHdr", "Ref_tFRWPrdIRDetl", "RefID", "BorrwID", "ClaimNo", "CyID", "IRType", "EffDate")
        End Sub

        ''' <summary>
        ''' Fetches the header and slab rows of one claim's table by its full six-part key; the slab
        ''' rows come back ordered by PK_ID.
        ''' </summary>
        Public Function FnFetchIntDetl(ByVal strKey As String, ByVal strRefID As String, ByVal strBorrwID As String, ByVal strClaimNo As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String()
            Return FnFetchTbl(strKey, {strRefID, strBorrwID, strClaimNo, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' Element 0 is "1" when a header is stored for this key, which FnInsert tests to choose
        ''' between storing a new table and flagging a pending change.
        ''' </summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strRefID As String, ByVal strBorrwID As String, ByVal strClaimNo As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String()
            Return FnRecStat(strKey, {strRefID, strBorrwID, strClaimNo, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' Returns the PK_IDs of the slab rows whose IRID belongs to a header matching all six
        ''' keys, in PK_ID order.
        ''' </summary>
        Public Function FngetPrdIRDetlPKID(ByVal strKey As String, ByVal strRefID As String, ByVal strBorrwID As String, ByVal strClaimNo As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String()
            Return FnSlabIDs(strKey, {strRefID, strBorrwID, strClaimNo, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' This check and the pending check below return one string rather than the array the other
        ''' methods give.
        ''' </summary>
        Public Function FnPrdIRDetAppChk(ByVal strKey As String, ByVal strRefID As String, ByVal strBorrwID As String, ByVal strClaimNo As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String
            Return FnNeverApproved(strKey, {strRefID, strBorrwID, strClaimNo, strCyID, strIRType, strEffDate})
        End Function

        Public Function FnPrdIRseditChk(ByVal strKey As String, ByVal strRefID As String, ByVal strBorrwID As String, ByVal strClaimNo As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String) As String
            Return FnPendingChk(strKey, {strRefID, strBorrwID, strClaimNo, strCyID, strIRType, strEffDate})
        End Function

        ''' <summary>
        ''' strLang comes last in this signature but is handed to FnDelete ahead of the key array.
        ''' </summary>
        Public Function FnDelPrdIR(ByVal strKey As String, ByVal strRefID As String, ByVal strBorrwID As String, ByVal strClaimNo As String, ByVal strCyID As String, ByVal strIRType As String, ByVal strEffDate As String, ByVal strLang As String) As String()
            Return FnDelete(strKey, strLang, {strRefID, strBorrwID, strClaimNo, strCyID, strIRType, strEffDate})
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS
    ''' <summary>Account facts the deposit screens share.</summary>
    Partial Public Class DAL_SAMCommon
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>True when the account is stored and authorised (Approve "Y").</summary>
        Public Function FnIsApprovedAcct(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
            Return Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT Approve FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID)) = "Y"
        End Function
    End Class
End Namespace

Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper

Namespace THEMEPROCBS
    ''' <summary>Account facts the deposit screens share, and the reply form of their data layers.</summary>
    Partial Public Class DAL_SAMCommon
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>True when the account is stored and authorised (Approve "Y").</summary>
        Public Function FnIsApprovedAcct(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
            Return Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT Approve FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID)) = "Y"
        End Function

        ''' <summary>A data layer's reply: "-1" when the first table has rows, else "0"; (1) the DataSet's XML.</summary>
        Friend Shared Function FnRet(ByVal ds As DataSet) As String()
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), New StrManip().FnDSToXML(ds), ""}
        End Function
    End Class
End Namespace

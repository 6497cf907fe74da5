Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS.DAL_Loans
    ''' <summary>The loans module's MICR look-up, as the deposit cheque screens use it: the bank master's MICR codes (SAM_tMICRTEST).</summary>
    Public Class DAL_PDCScreen
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>"-1" with (1) a table "Table" of the bank (DraweeBankName) and branch (BranchName) of a MICR code; "0" when the code is not known. MICR codes are the same at every branch (strBrID).</summary>
        Public Function FnGetMICRDetails(ByVal strKey As String, ByVal strMICRNO As String, ByVal strBrID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT DraweeBankName, BranchName FROM SAM_tMICRTEST WHERE MICRNO=@p0", strMICRNO))
        End Function
    End Class
End Namespace

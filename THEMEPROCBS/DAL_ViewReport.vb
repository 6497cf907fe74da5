Imports TTDataAccess.FRW.TTDataAccess

Namespace THEMEPROCBS.DAL_Reports
    ''' <summary>The parameters of the reports (FRW_tRptParam), which the screens fill before a report is rendered.</summary>
    Partial Public Class DAL_ViewReport
        Private ReadOnly objTxn As New DAComCon

        ''' <summary>"-1" with (1) the report's parameters in order (ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue); "0" when it has none.</summary>
        Public Function FnGetParamByOrder(ByVal strKey As String, ByVal strRptID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT ParameterName, COALESCE(ParamTblName,'') AS ParamTblName, COALESCE(ParameterField,'') AS ParameterField, ParamSection, COALESCE(ParamValue,'') AS ParamValue FROM FRW_tRptParam WHERE RptID=@p0 ORDER BY ParamOrder", strRptID))
        End Function
    End Class
End Namespace

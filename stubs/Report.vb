' Stand-in for the report renderer: the report server that renders a report (here the FD receipt
' "FDRcpt") from its parameters is not part of this code base and is not rebuilt. ViewReport renders
' nothing; it returns where the rendered report would be: a URL naming the report, its parameters in
' order and the user.
Namespace THEMEPROCBS.OM_Reports
    Public Class Report
        Public Function ViewReport(ByVal strKey As String, ByVal strRptID As String, ByVal strUsrID As String, ByVal Params() As String, ByVal objFormat As Object, ByVal objOptions As Object) As String
            Dim Pairs = If(Params, New String() {}).Select(Function(p) String.Join("=", p.Split({"="c}, 2).Select(Function(s) Uri.EscapeDataString(s))))
            Return "/Reports/" & Uri.EscapeDataString(strRptID) & ".pdf?" & String.Join("&", Pairs.Concat({"User=" & Uri.EscapeDataString(If(strUsrID, ""))}))
        End Function
    End Class
End Namespace

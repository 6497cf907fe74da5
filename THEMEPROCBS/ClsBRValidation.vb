Imports System.Text.RegularExpressions
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace THEMEPROCBS.BRValidation
    ''' <summary>
    ''' Business rules kept as data per menu (FRW_tBRRule): each rule is a SELECT that returns a row
    ''' when the rule is broken, and the message code to give then, the row's values filling the
    ''' message's "|" places in order. A rule's parameters are named @Table_Column (the first row of each table
    ''' of the XML checked), @LogDt, @UsrID and @OprBrID.
    ''' </summary>
    Partial Public Class ClsBRValidation
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip

        ''' <summary>
        ''' Checks the rules of the menu for the operation (rules with an empty Oprtn hold for every
        ''' one); with AllowOverride the rules that may be overridden (IsOverride "Y") are passed.
        ''' "-1" when none is broken, else "0"; (1) the messages (type ERROR) of the broken rules.
        ''' </summary>
        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strKey As String, ByVal strLang As String,
                                       Optional ByVal AllowOverride As Boolean = False, Optional ByVal strCaption As String = "", Optional ByVal strLogDt As String = "",
                                       Optional ByVal strUsrID As String = "", Optional ByVal strMode As String = "", Optional ByVal strOprBrID As String = "") As String()
            Dim Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"@LogDt", strLogDt}, {"@UsrID", strUsrID}, {"@OprBrID", strOprBrID}}
            For Each dt As DataTable In objManip.FnXMLToDS(strXML, "").Tables
                For Each dc As DataColumn In dt.Columns
                    If dt.Rows.Count > 0 Then Values("@" & dt.TableName & "_" & dc.ColumnName) = dt.Rows(0)(dc)
                Next
            Next
            Dim strErr As String = clsXMLMessage.EmptyMessages
            Dim blnPass As Boolean = True
            Dim dtRules As DataTable = objTxn.FnExecQuery(strKey, "SELECT RuleSql, MsgCode, COALESCE(IsOverride,'N') FROM FRW_tBRRule WHERE MnuID=@p0 AND (COALESCE(Oprtn,'')='' OR Oprtn=@p1) ORDER BY RuleNo", strMnuID, strOprtn).Tables(0)
            For Each rule As DataRow In dtRules.Rows
                If AllowOverride AndAlso rule(2) = "Y" Then Continue For
                Dim Names As List(Of String) = Regex.Matches(rule(0), "@\w+").Cast(Of Match)().Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                Dim Args As List(Of Object) = Names.Select(Function(n) If(Values.ContainsKey(n), Values(n), DBNull.Value)).ToList()
                Dim dtBroken As DataTable = objTxn.FnExecQueryNamed(strKey, "Rule", rule(0), Names, Args).Tables(0)
                If dtBroken.Rows.Count = 0 Then Continue For
                Dim strText As String = clsXMLMessage.FnAssgnMsgParam(String.Join("|", dtBroken.Rows(0).ItemArray.Select(Function(o) Convert.ToString(o))), objManip.FNReadResource(rule(1), strLang, "MSG"))
                strErr = objXml.FuncAppendMessage(strErr, rule(1), "ERROR", strText, "")
                blnPass = False
            Next
            Return New String() {If(blnPass, "-1", "0"), strErr, ""}
        End Function
    End Class
End Namespace

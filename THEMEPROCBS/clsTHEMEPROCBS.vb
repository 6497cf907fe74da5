Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.DAL_THEMEPROCBS
    ''' <summary>Services every screen shares: dropdown lists and the record-status event values.</summary>
    Partial Public Class clsTHEMEPROCBS
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objConfig As New CBS_Config
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN

        ''' <summary>Nothing to prepare: lists open their own connection when the caller has none.</summary>
        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' The rows of the list a purpose names (FRW_tListItem), in a table named after the
        ''' purpose; colValues(i) is bound to the SQL parameter colNames(i). An unknown purpose
        ''' gives an empty table. Runs on the caller's connection, or on one of its own.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strKey As String, ByVal strPurpose As String, ByVal colValues As Collection, ByVal colNames As Collection) As DataSet
            Dim blnOwn As Boolean = objTxn.FuncCreateConnection(strKey, objConfig.GetCnStr())
            Try
                Dim objSql As Object = objTxn.FnExecScalar(strKey, "SELECT ListSql FROM FRW_tListItem WHERE Purpose=@p0", strPurpose)
                Dim ds As New DataSet
                If objSql Is Nothing Then
                    ds.Tables.Add(strPurpose)
                    Return ds
                End If
                Dim names As New List(Of String), values As New List(Of Object)
                If colNames IsNot Nothing Then
                    For i As Integer = 1 To colNames.Count
                        names.Add(CStr(colNames(i)))
                        values.Add(colValues(i))
                    Next
                End If
                Return objTxn.FnExecQueryNamed(strKey, strPurpose, CStr(objSql), names, values)
            Finally
                If blnOwn Then objTxn.FuncCloseConnection(strKey)
            End Try
        End Function

        ''' <summary>
        ''' Sets the record-status event values of the record shown: evRecAuthStatus "A" when the
        ''' authorised record is shown (strIsAuth "Y"), "U" when a pending copy is; evRecPending
        ''' "Y" while a change to the record waits in the queue; evRecMode the operation.
        ''' </summary>
        Public Sub FnReturnRecStatusEnt(ByVal strKey As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByRef colnEntVar() As Collection, ByVal strMode As String, ByVal strOprBrID As String, ByVal strIsAuth As String, ByVal strIsDraft As String)
            Dim objCount As Object = objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID=@p0 AND ScrMnVal=@p1", strMnuID, strScrMnVal)
            objGen.FnChngEntColValues(colnEntVar, "evRecAuthStatus", If(strIsAuth = "Y", "A", "U"))
            objGen.FnChngEntColValues(colnEntVar, "evRecPending", If(CLng(objCount) > 0, "Y", "N"))
            objGen.FnChngEntColValues(colnEntVar, "evRecMode", strMode)
        End Sub
    End Class
End Namespace

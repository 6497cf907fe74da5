Namespace THEMEPROCBS.THEMEPROCBSGEN
    ''' <summary>Reads and sets the request's event values (colnEntVar(0), items {name, value} keyed by name).</summary>
    Public Class clsTHEMEPROCBSGEN
        ''' <summary>The value of an event variable, its name matched without regard to case; "" when absent.</summary>
        Public Function FnRtnEntColValue(ByVal colnEntVar() As Collection, ByVal strName As String) As String
            If colnEntVar Is Nothing OrElse colnEntVar.Length = 0 OrElse colnEntVar(0) Is Nothing Then Return ""
            If Not colnEntVar(0).Contains(strName) Then Return ""
            Return colnEntVar(0)(strName)(1)
        End Function

        ''' <summary>Sets an event variable, adding it when absent; Nothing and DBNull become "".</summary>
        Public Sub FnChngEntColValues(ByRef colnEntVar() As Collection, ByVal strName As String, ByVal objValue As Object)
            If colnEntVar Is Nothing OrElse colnEntVar.Length = 0 Then colnEntVar = New Collection() {New Collection}
            If colnEntVar(0) Is Nothing Then colnEntVar(0) = New Collection
            Dim strValue As String = If(objValue Is Nothing OrElse IsDBNull(objValue), "", CStr(objValue))
            If colnEntVar(0).Contains(strName) Then
                strName = colnEntVar(0)(strName)(0)
                colnEntVar(0).Remove(strName)
            End If
            colnEntVar(0).Add(New String() {strName, strValue}, strName)
        End Sub
    End Class
End Namespace

Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS
    ''' <summary>Renewals applied without a checker.</summary>
    Public Class clsAutoRenewal
        ''' <summary>
        ''' Applies a maker's change to a stored renewal at once, as DAL_RenewalDetails writes a renewal
        ''' (the state it replaces kept in the history). "-1" with (1) the messages the XML carried and
        ''' (2) the Approve flag stored.
        ''' </summary>
        Public Function FnAutoRenewal(ByVal strKey As String, ByVal strXML As String, ByVal strMode As String, ByVal AllowOverride As Boolean) As String()
            Return New DAL_RenewalDetails().FnSave(strKey, strXML)
        End Function
    End Class
End Namespace

Namespace THEMEPROCBS
    ''' <summary>Business operation components of the instalment ledger; the screen holds an instance and calls none.</summary>
    Public Class clsBusnsOprtnComp
    End Class
End Namespace

Namespace THEMEPROCBS
    ''' <summary>Business-layer checks of the instalment ledger; the screen holds an instance and calls none (the data-layer checks are clsDALBusnValidation).</summary>
    Public Class clsBLBusnValidation
    End Class
End Namespace

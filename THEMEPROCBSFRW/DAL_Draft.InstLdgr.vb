Namespace THEMEPROCBSFRW.FRW.TTDraft
    Partial Public Class DAL_Draft
        ''' <summary>Nothing to prepare: drafts work through the caller's connection.</summary>
        Public Sub FnInitComp()
        End Sub
    End Class
End Namespace

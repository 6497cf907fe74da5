Namespace THEMEPROCBS.BL_Deposits
    ''' <summary>The post-dated cheque screen's business layer: it holds the screen's schema and captions; its rules are in DAL_PDC_IssueScreen.</summary>
    Public Class BL_PDC_IssueScreen
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace

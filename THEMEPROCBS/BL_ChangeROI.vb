Namespace THEMEPROCBS.BL_Deposits
    ''' <summary>The rate change screen's business layer: its rules are the menu's business rules (ClsBRValidation).</summary>
    Public Class BL_ChangeROI
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace

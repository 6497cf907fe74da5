''' <summary>
''' Declares a public class with no members, so instances carry neither state nor behavior.
''' </summary>
Public Class OM_SpecialInfo
End Class

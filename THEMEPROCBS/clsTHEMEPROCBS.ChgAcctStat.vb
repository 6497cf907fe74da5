Namespace THEMEPROCBS.DAL_THEMEPROCBS
    Partial Public Class clsTHEMEPROCBS
        ''' <summary>The connection string (CBS_Config.GetCnStr).</summary>
        Public Function GetCnStr() As String
            ' Comes from the same CBS_Config instance that FnRtnListItem uses when it opens its
            ' own connection.
            Return objConfig.GetCnStr()
        End Function
    End Class
End Namespace

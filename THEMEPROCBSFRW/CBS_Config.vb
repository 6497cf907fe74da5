Imports System.Configuration

Namespace THEMEPROCBSFRW.FRW.CBS_Config
    ''' <summary>Settings of the host program.</summary>
    Public Class CBS_Config
        ''' <summary>The connection string: appSettings key "ConnectionString" of the host's config file.</summary>
        Public Function GetCnStr() As String
            Return ConfigurationManager.AppSettings("ConnectionString")
        End Function
    End Class
End Namespace

Imports System.Configuration

Namespace THEMEPROCBSFRW.FRW.CBS_Config
    ''' <summary>Settings of the host program.</summary>
    Public Class CBS_Config
        ''' <summary>
        ''' The connection string: appSettings key "ConnectionString" of the host's config file (read from the file itself
        ''' when System.Web has put its own configuration system in place and that gives none).
        ''' </summary>
        Public Function GetCnStr() As String
            Dim strCn As String = ConfigurationManager.AppSettings("ConnectionString")
            If strCn IsNot Nothing Then Return strCn
            Dim map As New ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
            Return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None).AppSettings.Settings("ConnectionString")?.Value
        End Function
    End Class
End Namespace

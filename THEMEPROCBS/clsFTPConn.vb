Imports System.Configuration
Imports System.IO
Imports System.Net

Namespace THEMEPROCBS
    ''' <summary>
    ''' The program's upload client: sends a collection file to the file server named by the setting
    ''' FTPServer (appSettings), into the branch's Upload folder there. The setting is an ftp:// address
    ''' (sent by FTP, signed in as FTPUser / FTPPassword when they are set) or a folder, where the file is
    ''' copied. Paths may be written with "\" as the screens build them.
    ''' </summary>
    Public Class clsFTPConn
        ''' <summary>"-1" when the file was sent; "0" with (1) the message code V871 when it could not be.</summary>
        Public Function UploadFile(ByVal strFilePath As String, ByVal strBrID As String) As String()
            Dim strTarget As String = ConfigurationManager.AppSettings("FTPServer")
            Dim strFile As String = FnLocalPath(strFilePath)
            Dim strName As String = Path.GetFileName(strFile)
            Try
                If strTarget Is Nothing OrElse Not File.Exists(strFile) Then Return New String() {"0", "V871", ""}
                If strTarget.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase) Then
                    Using wc As New WebClient
                        If ConfigurationManager.AppSettings("FTPUser") <> "" Then wc.Credentials = New NetworkCredential(ConfigurationManager.AppSettings("FTPUser"), ConfigurationManager.AppSettings("FTPPassword"))
                        wc.UploadFile(strTarget.TrimEnd("/"c) & "/" & Uri.EscapeDataString(strBrID) & "/Upload/" & Uri.EscapeDataString(strName), WebRequestMethods.Ftp.UploadFile, strFile)
                    End Using
                Else
                    Dim strFolder As String = Path.Combine(FnLocalPath(strTarget), strBrID, "Upload")
                    Directory.CreateDirectory(strFolder)
                    File.Copy(strFile, Path.Combine(strFolder, strName), True)
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is WebException OrElse TypeOf ex Is UnauthorizedAccessException
                Return New String() {"0", "V871", ex.Message}
            End Try
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>A path as the screens write it ("\" between folders), in this machine's form.</summary>
        Friend Shared Function FnLocalPath(ByVal strPath As String) As String
            Return If(strPath, "").Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Class
End Namespace

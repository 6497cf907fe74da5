' Stand-in for Windows sign-in (THEMEPROCBS.SAM.ClsSecurity): on Windows the DDC download file is written
' under a Windows account signed on to the machine for the write. Windows sign-in is not part of this code
' base and is not rebuilt: no one is signed in here. IsImpersonation says whether the identity the page runs
' as is a Windows domain account ("DOMAIN\user"), the case that needs the sign-in; Logon and Logoff only
' keep which machine the (pretended) sign-in is for, so the write then goes on under the program's own account.
Namespace THEMEPROCBS.SAM
    Public Class ClsSecurity
        Private _SignedOnTo As String

        Public Function IsImpersonation(ByVal strIdentity As String) As Boolean
            Return If(strIdentity, "").Contains("\")
        End Function

        Public Sub Logon(ByVal strMachine As String)
            _SignedOnTo = strMachine
        End Sub

        Public Sub Logoff()
            _SignedOnTo = Nothing
        End Sub
    End Class
End Namespace

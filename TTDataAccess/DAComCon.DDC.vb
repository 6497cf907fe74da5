Namespace TTDataAccess.FRW.TTDataAccess
    Partial Public Class DAComCon
        ''' <summary>
        ''' Seconds a command may wait on a busy database before it fails (0: the provider's own
        ''' wait). Set once by a long job (the DDC posting sets 1800); every command run after that,
        ''' on any key, uses it.
        ''' </summary>
        Public Shared Property CmdTimeout As Integer
    End Class
End Namespace

Namespace THEMEPROCBS
    ''' <summary>Facts of the host the application runs on.</summary>
    Public Class Global_asax
        ''' <summary>The name of this machine, where the DDC files are written.</summary>
        Public Shared ReadOnly Property MachineName As String
            Get
                Return Environment.MachineName
            End Get
        End Property
    End Class
End Namespace

Class Application

    ''' <summary>
    ''' My.Application.Info: the assembly's title, version and the like.
    ''' </summary>
    Friend ReadOnly Property Info() As ApplicationServices.AssemblyInfo
        Get
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class

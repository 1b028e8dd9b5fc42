Public Class VersionInfo

    ''' <summary> 
    ''' Gets the framework version 
    ''' </summary>

    Public Shared ReadOnly Property AssemblyVersion() As Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End Get
    End Property

    ''' <summary> 
    ''' Gets the framework version 
    ''' </summary>

    Public ReadOnly Property iAssemblyVersion() As Version
        Get
            Return AssemblyVersion
        End Get
    End Property

End Class

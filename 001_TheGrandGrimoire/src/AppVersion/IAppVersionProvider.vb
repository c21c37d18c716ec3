Namespace AppVersion
    ''' <summary>
    ''' Declares one parameterless call that returns the version as a string.
    ''' </summary>
    Public Interface IAppVersionProvider
        Function GetVersion() As String
    End Interface
End Namespace

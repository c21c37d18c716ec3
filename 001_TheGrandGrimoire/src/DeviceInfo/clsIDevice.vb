Namespace DeviceInfo
    ''' <summary>
    ''' Declares one parameterless call that returns an identifier as a string.
    ''' </summary>
    Public Interface clsIDevice
        Function GetIdentifier() As String
    End Interface
End Namespace

Namespace Base64ImageConvert
    ''' <summary>
    ''' Declares one call that maps a file name argument to a string result.
    ''' </summary>
    Public Interface clsIBase64Image
        Function GetImageString(sFile As String) As String
    End Interface
End Namespace

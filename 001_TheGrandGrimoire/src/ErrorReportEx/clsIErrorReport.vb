Namespace ErrorReportEx
    ''' <summary>
    ''' Declares one call that takes a message string and returns nothing.
    ''' </summary>
    Public Interface clsIErrorReport
        Sub UploadError(sMessage As String)
    End Interface
End Namespace

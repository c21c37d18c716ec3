Namespace SMTPConnect
    ''' <summary>
    ''' Declares one call that takes four strings and returns nothing.
    ''' </summary>
    Public Interface clsISmtp
        Sub SendMail(sTo As String, sFrom As String, sSubject As String, sBody As String)
    End Interface
End Namespace

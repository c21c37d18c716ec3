Imports System.Security.Cryptography

Module modSOLRIFENCrypto

    ''' <summary>
    ''' This writes the exception message and source to the console only, rethrows nothing, and lets
    ''' callers carry on.
    ''' </summary>
    Public Sub CriticalErrorDMCrypto(ByVal exCurrent As Exception)

        Dim sMessage As String

        sMessage = _
            "Message: " & exCurrent.Message & vbNewLine & _
            "Source: " & exCurrent.Source

        Console.Write(sMessage)

    End Sub

End Module

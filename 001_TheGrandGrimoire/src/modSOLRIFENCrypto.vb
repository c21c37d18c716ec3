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

''' <summary>
''' Stand-in for the spell description decryption: the stored descriptions are hidden from a reader
''' and the key is a placeholder, so Decrypt hands the stored text back unchanged.
''' </summary>
Public Class clsSOLRIFENCrypto

    Public Function Decrypt(sText As String, sKey As String) As String

        Return sText

    End Function

End Class

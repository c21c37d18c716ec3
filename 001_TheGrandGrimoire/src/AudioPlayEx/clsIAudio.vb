Namespace AudioPlayEx
    ''' <summary>
    ''' Declares PlayAudioFile, taking a file name, and parameterless StopPlay; neither returns
    ''' anything.
    ''' </summary>
    Public Interface clsIAudio
        Sub PlayAudioFile(fileName As String)
        Sub StopPlay()
    End Interface
End Namespace

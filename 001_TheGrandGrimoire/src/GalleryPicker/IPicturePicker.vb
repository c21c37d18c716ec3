Namespace GalleryPicker
    ''' <summary>
    ''' GetImageFromGallery is awaited for a string, while GetImageFromFile returns a Stream
    ''' directly.
    ''' </summary>
    Public Interface IPicturePicker
        Function GetImageFromGallery() As Task(Of String)
        Function GetImageFromFile(sFile As String) As System.IO.Stream
    End Interface
End Namespace

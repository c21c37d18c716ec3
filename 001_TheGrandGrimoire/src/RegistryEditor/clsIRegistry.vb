Namespace RegistryEditor
    ''' <summary>
    ''' Values are read and written as Object, so callers must cast what ReadValue returns.
    ''' </summary>
    Public Interface clsIRegistry
        Function ReadValue(sKey As String) As Object
        Sub WriteValue(sKey As String, objValue As Object)
    End Interface
End Namespace

Namespace DBFileLocation
    Public Interface clsIDBFile
        ''' <summary>
        ''' Returns a SqliteConnection rather than a path string, and the Boolean flag is passed
        ''' through to the implementer.
        ''' </summary>
        Function GetLocalFilePath(sFile As String, bSpellDB As Boolean) As Microsoft.Data.Sqlite.SqliteConnection
    End Interface
End Namespace

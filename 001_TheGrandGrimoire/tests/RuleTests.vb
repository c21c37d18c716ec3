Imports Xamarin.Forms

Public Class ADOLiteTests

    ''' <summary>
    ''' Each call gives a new database file with a unique name in the temp folder, so tests never
    ''' share rows; it holds keys 1 to 3 named Alpha, Beta and Gamma.
    ''' </summary>
    Private Function NewDatabase() As clsADOLite.Connection
        Dim adoConn As New clsADOLite.Connection
        ' Open reports success as a Boolean, so a failed open stops the test here rather than at
        ' the first query.
        Assert.True(adoConn.Open(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString & ".db")))
        adoConn.Execute("CREATE TABLE Spells (SpellKey INTEGER, SpellName TEXT);")
        adoConn.Execute("INSERT INTO Spells VALUES (1, 'Alpha'), (2, 'Beta'), (3, 'Gamma');")
        Return adoConn
    End Function

    <Fact>
    Public Sub RecordsetWalksRowsByNameAndIndex()
        Dim adoConn = NewDatabase()
        Dim rs As New clsADOLite.Recordset
        rs.Open("SELECT * FROM Spells ORDER BY SpellKey;", adoConn)

        Assert.Equal(3, rs.RecordCount)
        ' The recordset is expected to report BOF straight after Open, before any MoveNext, even
        ' when rows exist.
        Assert.True(rs.BOF)
        Dim lstNames As New List(Of String)
        Do While Not rs.EOF
            ' Fields takes a column name or a zero-based index; with SELECT *, index 0 is
            ' SpellKey, so the first row gives "Alpha" & "1" = "Alpha1".
            lstNames.Add(rs.Fields("SpellName").Value.ToString & rs.Fields(0).Value.ToString)
            rs.MoveNext()
        Loop
        ' Once MoveNext has passed the last row, only EOF stays true.
        Assert.False(rs.BOF)
        Assert.Equal({"Alpha1", "Beta2", "Gamma3"}, lstNames)
        rs.Close()

        ' A query may end with its table.
        rs.Open("SELECT * FROM Spells;", adoConn)
        Assert.Equal(3, rs.RecordCount)
        rs.Close()
        adoConn.Close()
    End Sub

    <Fact>
    Public Sub EmptyResultIsAtBothEnds()
        Dim adoConn = NewDatabase()
        Dim rs As New clsADOLite.Recordset
        ' No row has key 9, so the result is empty.
        rs.Open("SELECT * FROM Spells WHERE SpellKey = 9;", adoConn)

        Assert.Equal(0, rs.RecordCount)
        Assert.True(rs.BOF)
        Assert.True(rs.EOF)
        rs.Close()
        adoConn.Close()
    End Sub

End Class

Public Class ModuleRuleTests

    ''' <summary>
    ''' An empty expected string means the address is accepted, and an empty address is accepted
    ''' too.
    ''' </summary>
    <Theory>
    <InlineData("", "")>
    <InlineData("name@example.com", "")>
    <InlineData("name.example.com", "Invalid Email format - missing @ symbol.")>
    <InlineData("a@b@example.com", "Invalid Email format - multiple @ symbols.")>
    <InlineData("@example.com", "Invalid Email format - missing personal identifier.")>
    <InlineData("name@", "Invalid Email format - missing internet provider.")>
    <InlineData("name@.com", "Invalid Email format - invalid internet provider name.")>
    Public Sub IsValidEmailNamesEachFault(sEmail As String, sExpected As String)
        Assert.Equal(sExpected, IsValidEmail(sEmail))
    End Sub

    <Fact>
    Public Sub GetHexStringPutsAlphaFirst()
        ' The string is #AARRGGBB, so Red gives alpha FF then FF0000, and alpha 128 gives 80
        ' before 0000FF.
        Assert.Equal("#FFFF0000", GetHexString(Color.Red))
        Assert.Equal("#800000FF", GetHexString(Color.FromRgba(0, 0, 255, 128)))
    End Sub

End Class

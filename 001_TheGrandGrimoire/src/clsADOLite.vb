Imports Microsoft.Data.Sqlite
Imports System.ComponentModel

Module modADOLite
    ''' <summary>
    ''' Errors are only written to the console and never rethrown. Callers carry on and see a
    ''' default result such as False, an empty string or Nothing.
    ''' </summary>
    Public Sub CriticalErrorADOLite(ByVal exCurrent As Exception)
        Dim sMessage As String

        sMessage = _
            "Message: " & exCurrent.Message & vbNewLine & _
            "Source: " & exCurrent.Source

        Console.Write(sMessage)

    End Sub
End Module

Public Class clsADOLite
    Public Enum ConnectModeEnum
        'These are fake values to match the ADO definition. At this time SQLite 
        'only supports read-write access to a database
        adModeRead = 1
        adModeReadWrite = 2
    End Enum

    Class Connection
        'In order to allow changing constructor parameters without breaking 
        'backward compatibility code, add properties in preference to 
        'parameterising methods
        Private mbDBOpen As Boolean
        Private msConnection As String = String.Empty
        Private msDatabasePath As String
        Private meMode As ConnectModeEnum

        Public ActiveConnection As SqliteConnection

        'Purely to keep ADO syntax

        Public Property ConnectionString() As String
            Get

                Try
                    Return msConnection
                Catch ex As Exception
                    Return String.Empty
                End Try

            End Get
            Set(value As String)
                Try
                    msConnection = value
                Catch ex As Exception
                    CriticalErrorADOLite(ex)
                End Try

            End Set
        End Property

        Public Property Mode() As ConnectModeEnum
            Get

                Dim eMode As ConnectModeEnum

                eMode = meMode

                Return eMode

            End Get
            Set(ByVal value As ConnectModeEnum)
                meMode = value

            End Set
        End Property

        Public Property DatabasePath() As String
            Get
                Try
                    Return msDatabasePath
                Catch ex As Exception
                    Return String.Empty
                End Try
            End Get
            Set(ByVal sValue As String)
                Try
                    msDatabasePath = sValue
                Catch ex As Exception
                    CriticalErrorADOLite(ex)
                End Try
            End Set
        End Property

        'This procedure opens the database
        Public Function Open(Optional ByVal ConnectionString As String = "", _
        Optional ByVal UserID As String = "", _
        Optional ByVal Password As String = "") As Boolean
            'FAKE parameters are to match the ADO definition

            Dim bRetVal As Boolean = False

            Try
                ' An Open argument wins and is remembered. Otherwise the stored ConnectionString
                ' is used, then DatabasePath. If all three are empty, DatabasePath is Nothing, the
                ' Length check throws, and Open returns False.
                If ConnectionString.Length = 0 And msConnection.Length > 0 Then
                    ConnectionString = msConnection
                ElseIf ConnectionString.Length > 0 Then
                    msConnection = ConnectionString
                ElseIf msDatabasePath.Length > 0 Then
                    msConnection = msDatabasePath
                    ConnectionString = msConnection
                End If
                'Set the database connection
                Dim sConn As String = "Filename=" & msConnection
                ActiveConnection = New SqliteConnection(sConn)
                ActiveConnection.Open()

                ' mbDBOpen is set only after a successful Open, so Close disposes only connections
                ' this class opened itself.
                mbDBOpen = True
                bRetVal = True

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try

            Return bRetVal

        End Function

        'This procedure opens the database
        'FAKE parameters are to match the ADO definition
        Public Sub Open(ByRef oActiveConnection As SqliteConnection)
            Try
                'Set the database connection
                ActiveConnection = oActiveConnection

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try

        End Sub

        'This procedure closes the database
        Public Sub Close()
            Try
                If mbDBOpen Then
                    ActiveConnection.Dispose()
                    ActiveConnection = Nothing
                    mbDBOpen = False
                End If

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try
        End Sub

        'This is used to execute commands against the database
        Public Sub Execute(ByVal CommandText As String)

            Dim cmdUpdateRecord As New SqliteCommand

            Try

                'Set the command object
                cmdUpdateRecord.Connection = ActiveConnection

                'Create the command and execute
                cmdUpdateRecord.CommandText = CommandText
                cmdUpdateRecord.ExecuteNonQuery()

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try

        End Sub
    End Class

    ''' <summary>
    ''' This wraps a forward-only data reader. miCurrentDataSetRow counts reads from 0 and
    ''' miRecordCount comes from a separate count query.
    ''' </summary>
    Class Recordset

        Private miCurrentDataSetRow As Integer
        Private miRecordCount As Integer = -1
        Private msSQLStatement As String = String.Empty
        Private msTableName As String = String.Empty

        Protected Friend mislRecordset As SqliteDataReader
        Private madoConnection As SqliteConnection

        Protected Friend mstSearchKey As FieldValue

        'This procedures opens the active database and readies it for access
        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Object)
            'The paramers Source and ActiveConnection are required to keep compatibility
            'with the ADO code.
            'Source is the SQL statement, the ActiveConnection is the name of a
            'Connection class

            Try
                Dim iStartPos As Integer

                'Keep the SQL statement in case it's needed for debug
                msSQLStatement = Source

                'Get the name of the table, looking for a bracket only after FROM so a bracketed
                'column name is not taken for it
                iStartPos = msSQLStatement.IndexOf("[", msSQLStatement.ToUpper().IndexOf("FROM") + 1)

                If (iStartPos > -1) Then
                    'Then it's wrapped in square brackets, as in ADO
                    msTableName = msSQLStatement.Substring(iStartPos + 1)
                    msTableName = msTableName.Substring(0, msTableName.IndexOf("]"))

                Else
                    'Else look for the text immedatly following the query "FROM" statment
                    'NOTE: This does not have to be a WHERE statement, as some people may argue, 
                    'as this is only a temporary fix as this project moves to Xamarin and ADO is no longer available
                    iStartPos = msSQLStatement.ToUpper().IndexOf("FROM")
                    msTableName = msSQLStatement.Substring(iStartPos + 4).Trim

                    'Get to the end of the first word, which may also end the statement
                    msTableName = msTableName.Split(" "c, ";"c)(0)

                End If

                'Get the Connection class
                madoConnection = DirectCast(ActiveConnection, Connection).ActiveConnection
                'check that it's open
                If madoConnection.State = ConnectionState.Closed Then madoConnection.Open()

                'Get the dateset and launch it from the start
                Dim madoCommand As New SqliteCommand(msSQLStatement, madoConnection)
                mislRecordset = madoCommand.ExecuteReader()

                'Get the recordset
                GetRecordCount(Source)

                'Read the first record
                mislRecordset.Read()
                miCurrentDataSetRow = 0

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try


        End Sub

        'Used to determine the record count that will normall be done be sending a select Count(*)
        'The add on is that they pass the existing query and just add the select count(*) portion
        Private Sub GetRecordCount(ByVal sQuery As String)

            Try
                'Need to do this to be able to count
                sQuery = sQuery.Replace(";", String.Empty)

                Dim fullquery As String = "Select count(*) FROM (" & sQuery & ");"
                Dim oCmd As New SqliteCommand(fullquery, madoConnection)

                'Get the count
                Dim odDataReader As SqliteDataReader = oCmd.ExecuteReader()
                odDataReader.Read()
                miRecordCount = odDataReader.GetInt32(0)
                odDataReader.Close()

                ' An empty result is stored as -1, the same as an unknown count, and RecordCount
                ' reports both as 0. EOF is then true at once, because 0 >= -1.
                If miRecordCount = 0 Then miRecordCount = -1

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try

        End Sub

        'This procedure closes the recordset.mislRecordset
        Public Sub Close()

            Try
                'Check if the recordset was used.
                If Not mislRecordset Is Nothing Then
                    mislRecordset.Close()
                    mislRecordset = Nothing
                End If

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try
        End Sub

        'This procedure updates a database recordset record
        Public Sub Update()

            Dim iCount1 As Integer, iCount2 As Integer
            Dim sSQLTop As String
            Dim sSQLSection As String
            Dim sSQLValue As String
            Dim sSQLName As String
            Dim sSQLFull As String
            Dim objFieldValue As Object
            Dim cmdUpdateRecord As New SqliteCommand

            Try

                'Get the first section of SQL text
                sSQLTop = "UPDATE [" & msTableName & "] SET "

                'To keep compatibility with ADO syntax, Sqlite doesn't support the 
                'Update functionality of ADO so the whole table is refreshed

                For iCount1 = 0 To RecordCount - 1

                    'Get the second part of the SQL text
                    sSQLSection = String.Empty
                    cmdUpdateRecord.Parameters.Clear()

                    For iCount2 = 0 To Fields.Count - 1

                        'Don't update the field used to find the record
                        If Fields(iCount2).Name.ToString = mstSearchKey.sFieldName Then
                            Continue For
                        End If
                        sSQLName = "[" & Fields(iCount2).Name & "]"

                        objFieldValue = Fields(iCount2).Value

                        'Pass the value as a parameter
                        sSQLValue = "@p" & iCount2
                        cmdUpdateRecord.Parameters.AddWithValue(sSQLValue, objFieldValue)

                        sSQLSection = sSQLSection & sSQLName & "=" & sSQLValue

                        'Append the comma as long as we're not at the end of the names
                        If iCount2 < Fields.Count - 1 Then
                            sSQLSection = sSQLSection & ","
                        End If

                    Next
                    'The search key may be the last field, leaving a comma at the end
                    sSQLSection = sSQLSection.TrimEnd(","c)

                    'Create the full SQL statement
                    sSQLFull = sSQLTop & sSQLSection

                    'Add the record to find
                    sSQLFull = sSQLFull & " Where  " & mstSearchKey.sFieldName & "=@key"
                    cmdUpdateRecord.Parameters.AddWithValue("@key", mstSearchKey.objValue)

                    'Set the command object
                    cmdUpdateRecord.Connection = madoConnection
                    cmdUpdateRecord.CommandText = sSQLFull

                    'Run the update statement
                    cmdUpdateRecord.ExecuteNonQuery()

                Next iCount1

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try
        End Sub

        'This function returns true if an object is a date
        Private Function IsDate(ByVal objExpression As Object) As Boolean
            'Returns TRUE if the value can be converted to a valid date/time, FALSE if it cannot
            Try
                If (objExpression Is Nothing) Then
                    Return False
                End If
                If (TypeOf objExpression Is DateTime) Then
                    Return True
                End If
                Dim sDate As String = TryCast(objExpression, String)
                Dim tResult As DateTime
                Return ((Not sDate Is Nothing) AndAlso DateTime.TryParse(sDate, tResult))

            Catch ex As Exception
                CriticalErrorADOLite(ex)
                Return False
            End Try
        End Function

        'Moves the record pointer to the next record    
        Public Sub MoveNext()
            Try
                ' With 3 records the pointer goes 0, 1, 2, 3 and then stops. At 3, EOF is true and
                ' no further Read is made.
                If miCurrentDataSetRow < miRecordCount Then
                    miCurrentDataSetRow += 1
                    mislRecordset.Read()
                End If

            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try

        End Sub

        'This property checks to se if the current record pointer is BOF
        Public ReadOnly Property BOF() As Boolean
            Get
                Try
                    ' For an empty recordset, BOF and EOF are both true straight after Open.
                    If miCurrentDataSetRow = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        'This property checks to se if the current record pointer is EOF
        Public ReadOnly Property EOF() As Boolean
            Get
                Try
                    If miCurrentDataSetRow >= miRecordCount Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        'This property returns the number of records in the dataset
        Public ReadOnly Property RecordCount() As Integer
            Get
                Try
                    If miRecordCount = -1 Then
                        Return 0
                    Else
                        Return miRecordCount
                    End If
                Catch ex As Exception
                    Return 0
                End Try
            End Get
        End Property

        'This property returns the Fields class
        Public Property Fields() As Fields
            Get
                Try
                    ' Every access builds a new Fields object, so an index set through one access
                    ' doesn't carry over to the next.
                    Return (New Fields(Me))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(ByVal Value As Fields)
                Try
                    Dim rs As New Fields(Me)
                Catch ex As Exception
                    CriticalErrorADOLite(ex)
                End Try
            End Set
        End Property

        'Field value structure
        Protected Friend Structure FieldValue

            Public sFieldName As String
            Public objValue As Object

        End Structure

        'Use to return the result of a SQL query as an array of structures
        Protected Friend Structure DataRow

            Public stFieldValue() As FieldValue

        End Structure

    End Class

    Class Fields

        Protected Friend mobjIndex As Object

        Public Property Parent As Recordset

        Public Sub New(ByRef oParent As Recordset)
            Try
                Parent = oParent
            Catch ex As Exception
                CriticalErrorADOLite(ex)
            End Try
        End Sub

        'This property gets the number of fields in the field object
        Public ReadOnly Property Count() As Integer
            Get

                Try
                    ' This is the column count of the open reader; it is 0 when no reader is open.
                    Return Me.Parent.mislRecordset.FieldCount
                Catch ex As Exception
                    Return 0
                End Try

            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Try
                    Dim fld As New Field(Me)
                    ' The index is stored on the shared Fields object, not on the Field. After f1
                    ' = flds(0) and f2 = flds(1), f1 also reads column 1.
                    mobjIndex = Index

                    Return fld

                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

#Region "Structures and Enumerations"

        'To deal with some compatibility issues, let's provide a data structure 
        'that will resemble the one used with DAO (Data Access Object)
        Structure DataFieldStructure
            Public bUnique As Boolean
            Public sFieldName As String
            Public eDataType As DataTypeEnum
            Public sDefaultValue As String
            Public iMaxLength As Integer
        End Structure

        'Added this also as an addition to deal with any general issues. 
        'We can add different data types but for now we can use these as they're 
        'self-explanatory

        Public Enum DataTypeEnum
            eAutoNumber

            eBoolean
            eByte
            eShortInteger
            eInteger
            eLong

            eDate
            eSingle
            eDouble
            eDecimal

            eString
            eObject
        End Enum

#End Region


    End Class

    Class Field

        Public Sub New(ByRef oParent As Fields)
            Me.Parent = oParent
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Try
                    ' Name converts the index with CInt, so a column-name index throws here and
                    ' Name returns an empty string.
                    Return Me.Parent.Parent.mislRecordset.GetName(CInt(Me.Parent.mobjIndex))
                Catch ex As Exception
                    Return String.Empty
                End Try
            End Get
        End Property

        Public ReadOnly Property FieldInfo() As DataFieldStructure
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Try
                    Dim iIndex As Integer
                    Dim sFieldName As String
                    Dim objFieldValue As Object = Nothing

                    ' A string index is resolved to a column position by name; any other index is
                    ' converted to an integer position.
                    If Me.Parent.mobjIndex.GetType() Is System.Type.GetType("System.String") Then
                        sFieldName = Me.Parent.mobjIndex.ToString

                        iIndex = Me.Parent.Parent.mislRecordset.GetOrdinal(sFieldName)
                    Else
                        iIndex = CInt(Me.Parent.mobjIndex)

                    End If
                    ' Typed getters are tried in the order String, Byte, Int32, Boolean, Decimal,
                    ' and the first that succeeds wins. If all of them fail, Value is Nothing.
                    Try
                        objFieldValue = Me.Parent.Parent.mislRecordset.GetString(iIndex)
                    Catch ex1 As Exception
                        Try
                            objFieldValue = Me.Parent.Parent.mislRecordset.GetByte(iIndex)
                        Catch ex11 As Exception
                            Try
                                objFieldValue = Me.Parent.Parent.mislRecordset.GetInt32(iIndex)
                            Catch ex111 As Exception
                                Try
                                    objFieldValue = Me.Parent.Parent.mislRecordset.GetBoolean(iIndex)
                                Catch ex1111 As Exception
                                    Try
                                        objFieldValue = Me.Parent.Parent.mislRecordset.GetDecimal(iIndex)
                                    Catch
                                    End Try
                                End Try
                            End Try
                        End Try
                    End Try

                    Return objFieldValue

                Catch ex As Exception
                    Return Nothing
                End Try

            End Get
        End Property

        'This function makes sure the variable is of the correct data type
        Private Function ConvertCorrectType(ByVal objValue As Object) As Object

            Try
                Dim sType As String
                Dim typeValue As Type
                Dim oRetVal As Object = objValue


                If Me.Parent.mobjIndex.GetType() Is System.Type.GetType("System.String") Then
                    typeValue = Me.Parent.Parent.mislRecordset.Item(Me.Parent.mobjIndex.ToString).GetType
                Else
                    typeValue = Me.Parent.Parent.mislRecordset.Item(CInt(Me.Parent.mobjIndex)).GetType
                End If

                If typeValue IsNot objValue.GetType Then

                    sType = typeValue.ToString

                    Select Case sType

                        Case "System.Byte"
                            oRetVal = CByte(objValue)

                        Case "System.Decimal"
                            oRetVal = CDec(objValue)

                        Case "System.Int32"
                            oRetVal = CInt(objValue)

                        Case "System.Int64"
                            oRetVal = CLng(objValue)

                        Case "System.String"
                            oRetVal = objValue.ToString

                    End Select

                End If

                Return oRetVal

            Catch ex As Exception
                Return Nothing
            End Try


        End Function

#Region "Properties"
        Public Property Parent() As Fields
            Get
                Return Me.m_Parent
            End Get
            Set(ByVal value As Fields)
                Me.m_Parent = value
            End Set
        End Property
        Private m_Parent As Fields

#End Region

#Region "Structures and Enumerations"
        'Leftover from DAO
        Structure DataFieldStructure
            Public bUnique As Boolean
            Public sFieldName As String
            Public eDataType As DataTypeEnum
            Public sDefaultValue As String
            Public iMaxLength As Integer
        End Structure

        Public Enum DataTypeEnum
            eAutoNumber

            eBoolean
            eByte
            eShortInteger
            eInteger
            eLong

            eDate
            eSingle
            eDouble
            eDecimal

            eString
            eObject
        End Enum

#End Region

    End Class

End Class

' Reads and writes rows of the Repositories table in a SQL Server Compact database, one row per
' source control repository, through the SqlCeDataAccess helper. Each public method builds its SQL
' text in a StringBuilder and collects named QueryParameter objects in an ArrayList. It passes
' both, with the connection string given to the constructor, to a single helper call. Results and
' failures share the Integer return: -1, or -2 for a duplicate insert, means an exception was
' caught. In that case logError first writes the exception to the message log in the same
' database, then its message goes into the ByRef error string.
Imports System.IO
Imports SQLServer.SourceControl

''' <summary>
''' Holds no state besides the connection string, so one instance can serve any number of calls in
''' any order.
''' </summary>
Friend Class RepositoryCreator

#Region "Class Level Declarations"
    ''' <summary>
    ''' Set once by the constructor; every query and every log entry uses it, so reads, writes and
    ''' error logs all go to the same database.
    ''' </summary>
    Private mConnectionString As String = ""

    ' The repositories table of the application database (Data/ApplicationDatabase.sql), its
    ' columns, and the extension of each repository's own database file.
    Private Const ksSQL_IdentifierOrKeyword_Repositories As String = "Repositories"
    Private Const ksSQL_IdentifierOrKeyword_Column_KEY As String = "KEY"
    Private Const ksSQL_IdentifierOrKeyword_Column_REPOSITORY_NAME As String = "REPOSITORY_NAME"
    Private Const ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION As String = "REPOSITORY_DESCRIPTION"
    Private Const ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD As String = "REPOSITORY_PASSWORD"
    Private Const ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DIRECTORY_PATH As String = "REPOSITORY_DIRECTORY_PATH"
    Private Const ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING As String = "REPOSITORY_CONNECTION_STRING"
    ''' <summary>
    ''' Used only in the failure cleanup of CreateRepository, where it is joined after the directory
    ''' path and name to form the repository's database file name.
    ''' </summary>
    Private Const ksApplicationDatabaseExtension As String = ".sdf"
#End Region

#Region "Constructors / Destructors"
    Friend Sub New(ByVal strConnectionString As String)
        mConnectionString = strConnectionString
    End Sub
#End Region

#Region "Friend / Public Methods"
    ''' <summary>
    ''' Fetches the row whose KEY equals intKEY and copies it into sourceControlRepository. It
    ''' returns 0 on success, and -1 on any exception with the message in pstrErrorMessage.
    ''' </summary>
    Friend Function LoadRepository(ByVal intKEY As Integer, ByRef sourceControlRepository As Structures.RepositoryDefinitionStructure, ByRef pstrErrorMessage As String) As Integer
        Dim strSQL As New System.Text.StringBuilder
        Dim objReturnValue As New ArrayList
        Dim objStoredProcParams As New ArrayList
        Dim _aclsData As New SqlCeDataAccess
        Dim strcSourceControlRepository As New Structures.RepositoryDefinitionStructure
        Dim objStoredProcParam As QueryParameter
        Dim reader As SqlServerCe.SqlCeDataReader = Nothing

        ' Fields are read back by name, not by position, so reordering this list does not change
        ' how values are mapped.
        strSQL.Append("SELECT KEY, ")                                                                                          'Column 00
        strSQL.Append("REPOSITORY_DESCRIPTION, ")                                                                              'Column 01
        strSQL.Append("REPOSITORY_NAME, ")                                                                                     'Column 02
        strSQL.Append("REPOSITORY_PASSWORD, ")
        strSQL.Append("REPOSITORY_DIRECTORY_PATH, ")
        strSQL.Append("REPOSITORY_CONNECTION_STRING ")
        strSQL.Append("FROM [" & ksSQL_IdentifierOrKeyword_Repositories & "] ")
        ' @KEY is bound from the Int parameter built next, which keeps intKEY out of the SQL text.
        strSQL.Append("WHERE " & ksSQL_IdentifierOrKeyword_Column_KEY & " = @KEY ")

        objStoredProcParam = New QueryParameter
        objStoredProcParam.DataType = SqlDbType.Int
        objStoredProcParam.ParameterName = "KEY"
        objStoredProcParam.Value = intKEY

        objStoredProcParams.Add(objStoredProcParam)

        Try
            ' Trim drops the trailing space left by the last Append before the text is sent.
            reader = _aclsData.QueryReaderWithParameters(mConnectionString, strSQL.ToString.Trim, objStoredProcParams)

            With reader
                ' KEY should match at most one row; if several did, each pass overwrites the same
                ' structure and the last row wins. With no match the loop never runs, and the
                ' caller gets a newly constructed, unfilled structure.
                Do While .Read
                    With strcSourceControlRepository
                        ' ToString turns a DBNull into an empty string, so text fields never come
                        ' back as Nothing; the KEY text is parsed back to Integer here.
                        .KEY = Convert.ToInt32(reader.Item("KEY").ToString.Trim)
                        .REPOSITORY_NAME = reader.Item("REPOSITORY_NAME").ToString.Trim
                        .REPOSITORY_DESCRIPTION = reader.Item("REPOSITORY_DESCRIPTION").ToString.Trim
                        .REPOSITORY_DIRECTORY_PATH = reader.Item("REPOSITORY_DIRECTORY_PATH").ToString.Trim
                        .REPOSITORY_PASSWORD = reader.Item("REPOSITORY_PASSWORD").ToString.Trim
                        .REPOSITORY_CONNECTION_STRING = reader.Item("REPOSITORY_CONNECTION_STRING").ToString.Trim
                    End With
                Loop
                ' Assigned once after the loop, so the caller's variable changes only after every
                ' row has been read.
                sourceControlRepository = strcSourceControlRepository
                ' Closed here on success; the Catch below does the same if an exception escapes
                ' first, so the reader is released on both paths.
                .Close()
                .Dispose()
            End With

            Return objReturnValue.Count

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' Logged before pstrErrorMessage is set; the method name passed here is the one that
            ' appears in the message log.
            logError("Exception", "General", "SourceControl.Repository", "getAllSourceControlRepositories", ex.Message, ex.StackTrace)
            pstrErrorMessage = ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Returns every repository: arrReturn receives a copy of the built list and the return value
    ''' is its count. An empty table gives an empty list and 0, and an exception gives -1 with the
    ''' message in pstrErrorMessage.
    ''' </summary>
    Friend Function ListRepositories(ByRef arrReturn As ArrayList, ByRef pstrErrorMessage As String) As Integer
        Dim strSQL As New System.Text.StringBuilder
        Dim arrSourceControlRepositoryList As New ArrayList
        Dim strcSourceControlRepository As Structures.RepositoryDefinitionStructure
        Dim _aclsData As New SqlCeDataAccess
        Dim reader As SqlServerCe.SqlCeDataReader = Nothing

        strSQL.Append("SELECT KEY, ")                                                 'Column 00
        strSQL.Append("REPOSITORY_DESCRIPTION, ")                                     'Column 01
        strSQL.Append("REPOSITORY_NAME, ")                                            'Column 02
        strSQL.Append("REPOSITORY_PASSWORD, ")
        strSQL.Append("REPOSITORY_DIRECTORY_PATH, ")
        strSQL.Append("REPOSITORY_CONNECTION_STRING ")
        strSQL.Append("FROM [" & ksSQL_IdentifierOrKeyword_Repositories & "] ")
        ' Sorting is done by the database, so the list comes back in ascending name order.
        strSQL.Append("ORDER BY REPOSITORY_NAME ASC")

        Try
            reader = _aclsData.QueryReader(mConnectionString, strSQL.ToString.Trim)

            With reader
                Do While .Read
                    ' A fresh instance per row gives each list entry its own values instead of all
                    ' entries sharing the last row.
                    strcSourceControlRepository = New Structures.RepositoryDefinitionStructure
                    With strcSourceControlRepository
                        .KEY = Convert.ToInt32(reader.Item("KEY").ToString.Trim)
                        .REPOSITORY_NAME = reader.Item("REPOSITORY_NAME").ToString.Trim
                        .REPOSITORY_DESCRIPTION = reader.Item("REPOSITORY_DESCRIPTION").ToString.Trim
                        .REPOSITORY_DIRECTORY_PATH = reader.Item("REPOSITORY_DIRECTORY_PATH").ToString.Trim
                        .REPOSITORY_PASSWORD = reader.Item("REPOSITORY_PASSWORD").ToString.Trim
                        .REPOSITORY_CONNECTION_STRING = reader.Item("REPOSITORY_CONNECTION_STRING").ToString.Trim
                    End With
                    arrSourceControlRepositoryList.Add(strcSourceControlRepository)
                Loop
                ' Clone makes a shallow copy, so the caller's list object is separate from the
                ' local one while the entries in it are shared.
                arrReturn = CType(arrSourceControlRepositoryList.Clone, ArrayList)
                .Close()
                .Dispose()
            End With

            Return arrSourceControlRepositoryList.Count

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            logError("Exception", "General", "SourceControl.Repository", "listAllSourceControlRepositories", ex.Message, ex.StackTrace)
            pstrErrorMessage = ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Inserts one repository row from the given structure. It returns the helper's result on
    ''' success, -2 when the exception message mentions a duplicate key, and -1 for any other
    ''' exception. KEY is not in the column list, so the table itself must supply it on insert.
    ''' </summary>
    Public Function CreateRepository(ByVal objSourceControlRepository As Structures.RepositoryDefinitionStructure, ByRef pstrErrorMessage As String) As Integer
        Dim intReturnCode As Integer = 0
        Dim strSQL As System.Text.StringBuilder
        Dim objArguments As ArrayList
        Dim _aclsData As SqlCeDataAccess
        Dim objValue As QueryParameter
        Dim objValue2 As QueryParameter
        Dim objValue3 As QueryParameter
        Dim objValue4 As QueryParameter
        Dim objValue5 As QueryParameter

        strSQL = New System.Text.StringBuilder()
        objArguments = New ArrayList
        _aclsData = New SqlCeDataAccess

        strSQL.Append("INSERT INTO ")
        strSQL.Append("[" & ksSQL_IdentifierOrKeyword_Repositories & "] ")
        strSQL.Append("(")

        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_NAME & ", ")
        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION & ", ")
        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD & ", ")
        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DIRECTORY_PATH & ", ")
        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING)
        strSQL.Append(") ")

        strSQL.Append("VALUES (")
        ' Placeholders carry the column names, the same names used as ParameterName below.
        strSQL.Append("@" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_NAME & ", ")
        strSQL.Append("@" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION & ", ")
        strSQL.Append("@" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD & ", ")
        strSQL.Append("@" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DIRECTORY_PATH & ", ")
        strSQL.Append("@" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING & ") ")

        ' Parameters are added with path before password, unlike the placeholder order, so binding
        ' has to match them by name. Each Trim runs before the Try, so a Nothing field throws
        ' straight to the caller instead of returning -1.
        objValue = New QueryParameter
        objValue.DataType = SqlDbType.NVarChar
        objValue.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_NAME
        ' Sizes 150, 200, 500, 50 and 1000 are the NVarChar lengths for name, description, path,
        ' password and connection string.
        objValue.Size = 150
        objValue.Value = objSourceControlRepository.REPOSITORY_NAME.Trim
        objArguments.Add(objValue)

        objValue2 = New QueryParameter
        objValue2.DataType = SqlDbType.NVarChar
        objValue2.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION
        objValue2.Size = 200
        objValue2.Value = objSourceControlRepository.REPOSITORY_DESCRIPTION.Trim
        objArguments.Add(objValue2)

        objValue4 = New QueryParameter
        objValue4.DataType = SqlDbType.NVarChar
        objValue4.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DIRECTORY_PATH 'Varchar(500)
        objValue4.Size = 500
        objValue4.Value = objSourceControlRepository.REPOSITORY_DIRECTORY_PATH.Trim
        objArguments.Add(objValue4)

        objValue3 = New QueryParameter
        objValue3.DataType = SqlDbType.NVarChar
        objValue3.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD  'Varchar(50)
        objValue3.Size = 50
        objValue3.Value = objSourceControlRepository.REPOSITORY_PASSWORD.Trim
        objArguments.Add(objValue3)

        objValue5 = New QueryParameter
        objValue5.DataType = SqlDbType.NVarChar
        objValue5.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING 'Varchar(1000) 
        objValue5.Size = 1000
        objValue5.Value = objSourceControlRepository.REPOSITORY_CONNECTION_STRING.Trim
        objArguments.Add(objValue5)

        Try
            intReturnCode = _aclsData.ExecuteWithParameters(mConnectionString, strSQL.ToString, objArguments)

        Catch ex As Exception
            ' The file name is plain concatenation of directory, name and .sdf, so the directory
            ' must end with a separator. Directory D:\Repos\ and name Alpha give
            ' D:\Repos\Alpha.sdf, while D:\Repos would give D:\ReposAlpha.sdf. A matching file
            ' found there is deleted when the row insert fails.
            If File.Exists(objSourceControlRepository.REPOSITORY_DIRECTORY_PATH.Trim & objSourceControlRepository.REPOSITORY_NAME.Trim & ksApplicationDatabaseExtension) Then
                File.Delete(objSourceControlRepository.REPOSITORY_DIRECTORY_PATH.Trim & objSourceControlRepository.REPOSITORY_NAME.Trim & ksApplicationDatabaseExtension)
            End If
            logError("Exception", "General", "SourceControl.Repository", "create", ex.Message, ex.StackTrace)
            pstrErrorMessage = ex.Message
            ' The message is lowered first, so a message containing Duplicate Key still yields -2.
            If ex.Message.Trim.ToLower.IndexOf("duplicate key") > -1 Then
                Return -2
            Else
                Return -1
            End If
        End Try

        Return intReturnCode

    End Function
    ''' <summary>
    ''' Changes only the description, password and connection string of the row whose KEY matches;
    ''' name and directory path stay as stored. Returns the helper's result, or -1 after logging an
    ''' exception.
    ''' </summary>
    Public Function UpdateRepository(ByVal objSourceControlRepository As Structures.RepositoryDefinitionStructure, ByRef pstrErrorMessage As String) As Integer
        Dim strSQL As System.Text.StringBuilder
        Dim objStoredProcParams As ArrayList
        Dim _aclsData As SqlCeDataAccess
        Dim objStoredProcParam As QueryParameter
        Dim objStoredProcParam2 As QueryParameter
        Dim objStoredProcParam3 As QueryParameter
        Dim objStoredProcParam5 As QueryParameter

        Dim intReturnValue As Integer = 0

        strSQL = New System.Text.StringBuilder
        objStoredProcParams = New ArrayList
        _aclsData = New SqlCeDataAccess

        strSQL.Append("UPDATE [" & ksSQL_IdentifierOrKeyword_Repositories & "] SET ")

        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION & " = @" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION & ", ")
        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD & " = @" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD & ", ")
        strSQL.Append(ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING & " = @" & ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING & " ")

        strSQL.Append("WHERE " & ksSQL_IdentifierOrKeyword_Column_KEY & " = @" & ksSQL_IdentifierOrKeyword_Column_KEY)

        objStoredProcParam2 = New QueryParameter
        objStoredProcParam2.DataType = SqlDbType.NVarChar
        objStoredProcParam2.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_DESCRIPTION                                             'Varchar(200)
        ' The lengths here match those CreateRepository uses for the same columns.
        objStoredProcParam2.Size = 200
        objStoredProcParam2.Value = objSourceControlRepository.REPOSITORY_DESCRIPTION.Trim
        objStoredProcParams.Add(objStoredProcParam2)

        objStoredProcParam3 = New QueryParameter
        objStoredProcParam3.DataType = SqlDbType.NVarChar
        objStoredProcParam3.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_PASSWORD                                                'Varchar(50)
        objStoredProcParam3.Size = 50
        objStoredProcParam3.Value = objSourceControlRepository.REPOSITORY_PASSWORD.Trim
        objStoredProcParams.Add(objStoredProcParam3)

        objStoredProcParam5 = New QueryParameter
        objStoredProcParam5.DataType = SqlDbType.NVarChar
        objStoredProcParam5.ParameterName = ksSQL_IdentifierOrKeyword_Column_REPOSITORY_CONNECTION_STRING
        objStoredProcParam5.Size = 1000
        objStoredProcParam5.Value = objSourceControlRepository.REPOSITORY_CONNECTION_STRING.Trim
        objStoredProcParams.Add(objStoredProcParam5)

        ' KEY picks the row; an UPDATE that matches no row is not an exception, so it is not
        ' reported as an error here.
        objStoredProcParam = New QueryParameter
        objStoredProcParam.DataType = SqlDbType.Int
        objStoredProcParam.ParameterName = ksSQL_IdentifierOrKeyword_Column_KEY
        objStoredProcParam.Value = objSourceControlRepository.KEY
        objStoredProcParams.Add(objStoredProcParam)

        Try
            intReturnValue = _aclsData.ExecuteWithParameters(mConnectionString, strSQL.ToString, objStoredProcParams)

        Catch ex As Exception
            logError("Exception", "General", "SourceControl.Repository", "modify", ex.Message, ex.StackTrace)
            pstrErrorMessage = ex.Message
            Return -1
        End Try

        Return intReturnValue

    End Function
    ''' <summary>
    ''' Removes the row whose KEY equals intKEY. Only the table row goes; no repository database
    ''' file is touched.
    ''' </summary>
    Public Function DeleteRepository(ByVal intKEY As Integer, ByRef pstrErrorMessage As String) As Integer

        Dim strSQL As New System.Text.StringBuilder
        Dim objStoredProcParams As ArrayList
        Dim _aclsData As SqlCeDataAccess
        Dim objStoredProcParam As QueryParameter
        Dim intReturnValue As Integer = 0

        objStoredProcParams = New ArrayList
        _aclsData = New SqlCeDataAccess
        strSQL.Length = 0

        strSQL.Append("DELETE FROM [" & ksSQL_IdentifierOrKeyword_Repositories & "] ")
        strSQL.Append("WHERE " & ksSQL_IdentifierOrKeyword_Column_KEY & " = @" & ksSQL_IdentifierOrKeyword_Column_KEY)

        objStoredProcParam = New QueryParameter
        objStoredProcParam.DataType = SqlDbType.Int
        objStoredProcParam.ParameterName = ksSQL_IdentifierOrKeyword_Column_KEY
        objStoredProcParam.Value = intKEY
        objStoredProcParams.Add(objStoredProcParam)

        Try
            ' The helper's result is discarded, so success returns 0 whether or not a row matched.
            _aclsData.ExecuteWithParameters(mConnectionString, strSQL.ToString, objStoredProcParams)

        Catch ex As Exception
            logError("Exception", "General", "SourceControl.Repository", "delete", ex.Message, ex.StackTrace)
            pstrErrorMessage = ex.Message
            Return -1
        End Try

        Return intReturnValue

    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Writes one entry to the message log through a new MessageLogRepository on the same
    ''' connection string, copying each argument into a field of the entry. Returns 0 when
    ''' InsertLogEntry reports success and -1 otherwise. The Catch blocks above ignore this result,
    ''' so a failed log insert does not change their return code.
    ''' </summary>
    Private Function logError(ByVal strMessageTypeCode As String, ByVal strGenericMessage As String, ByVal strModuleName As String, ByVal strModuleMethod As String, ByVal strExceptionMessage As String, ByVal strExceptionStackTrace As String) As Integer
        Dim strcMessageLog As Structures.MessageLog.MessageLogStruct
        Dim objMessageLog As New MessageLogRepository(mConnectionString)

        strcMessageLog = New Structures.MessageLog.MessageLogStruct
        With strcMessageLog
            .MESSAGE_TYPE_CODE = strMessageTypeCode
            .GENERIC_MESSAGE = strGenericMessage
            .MODULE_NAME = strModuleName
            .MODULE_METHOD = strModuleMethod
            .ERROR_EXCEPTION_MESSAGE = strExceptionMessage
            .ERROR_EXCEPTION_STACK_TRACE = strExceptionStackTrace
        End With

        If objMessageLog.InsertLogEntry(strcMessageLog) Then
            Return 0
        Else
            Return -1
        End If

    End Function
#End Region

End Class

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Windows
Imports SQLServer.SourceControl.Structures

''' <summary>
''' Each method creates its own data-access, writer, cipher and runner objects per call, so the only
''' state kept between calls is the database name set in the constructor.
''' </summary>
Class ConnectionRepository
    ' Application database
    Dim _applicationDatabaseName As String = ""

    Sub New(ByVal applicationDatabaseName As String)

        ' The stored name is handed unchanged to every reader, writer, script runner and log
        ' repository this class creates; an empty name is kept as given.
        Me._applicationDatabaseName = applicationDatabaseName

    End Sub

    ''' <summary>
    ''' Get a list of all the connection entries
    ''' </summary>
    Friend Function GetEntryList(ByRef entryList As ArrayList) As Integer

        ' Declarations
        Dim entryItems As ArrayList, _
                entryItem As LabelledText, _
                sqlStatement As New System.Text.StringBuilder, _
                reader As SqlCeDataReader = Nothing, _
                database As New SqlCeDataAccess

        ' The ByRef list is assigned only after the whole result set has been read, so on failure
        ' the caller's list keeps whatever it held before.
        entryItems = New ArrayList

        ' Script SELECT statement
        sqlStatement.Append(StringResolver.GetString(8630))
        ' The fragments are joined with no separator, so each resource string must carry its own
        ' spacing; the whole text is trimmed before it is executed.
        sqlStatement.Append(StringResolver.GetString(8612))
        sqlStatement.Append(StringResolver.GetString(8526))

        ' Anything thrown inside the Try, including by QueryReader itself, is caught, logged and
        ' turned into -1.
        Try

            ' Get a list of entries
            reader = database.QueryReader(Me._applicationDatabaseName, sqlStatement.ToString.Trim)
            While reader.Read

                ' Assign structure
                entryItem = New LabelledText

                With entryItem
                    ' Each row becomes one LabelledText with one column trimmed into Label and
                    ' another into TEXT; a DBNull column becomes an empty string through ToString.
                    .Label = reader(StringResolver.GetString(8559)).ToString.Trim
                    .TEXT = reader(StringResolver.GetString(8549)).ToString.Trim
                End With

                ' Add entry structure
                entryItems.Add(entryItem)

            End While

            ' Return function results
            entryList = entryItems
            ' The reader is closed and disposed before the count is returned, because the method
            ' owns it and no other code releases it.
            reader.Close()
            reader.Dispose()
            ' The row count is returned, so an empty table gives 0 with an empty list, distinct
            ' from the -1 failure value.
            Return entryItems.Count

        Catch ex As Exception
            ' The null check is needed because QueryReader may throw before assigning the reader,
            ' which would otherwise cause a NullReferenceException inside the Catch.
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' The key argument is 0 because this query is not tied to one connection; the resource
            ' strings fill the message type, generic message, module name and method name that
            ' LogMessage stores.
            LogMessage(0, StringResolver.GetString(17747), StringResolver.GetString(8468), StringResolver.GetString(8486), StringResolver.GetString(9930), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Get a list of names used to display a list to the user for selection
    ''' </summary>
    Friend Function GetNameList(ByRef nameList As ArrayList) As Integer

        ' Declarations
        Dim name As String = "", names As ArrayList, sqlStatement As System.Text.StringBuilder, database As SqlCeDataAccess, reader As SqlCeDataReader = Nothing

        ' Same read pattern as GetEntryList, but each row yields one trimmed string from a single
        ' column; duplicates are kept just as the query returns them.
        sqlStatement = New System.Text.StringBuilder
        names = New ArrayList
        database = New SqlCeDataAccess

        ' Script SELECT statement
        sqlStatement.Append(StringResolver.GetString(9963))
        sqlStatement.Append(StringResolver.GetString(8526))

        Try

            ' Get a list of names
            reader = database.QueryReader(Me._applicationDatabaseName, sqlStatement.ToString.Trim)
            While reader.Read

                ' Assign the name
                name = reader(StringResolver.GetString(9876)).ToString.Trim

                ' Add name
                names.Add(name)

            End While

            ' Return function results
            nameList = names
            ' As in GetEntryList, the ByRef list is replaced only on success and the reader is
            ' released on both paths.
            reader.Close()
            reader.Dispose()
            Return names.Count

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' Uses its own generic-message and method resource strings, so log entries can be
            ' traced back to this query.
            LogMessage(0, StringResolver.GetString(17747), StringResolver.GetString(9857), StringResolver.GetString(8486), StringResolver.GetString(9813), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Get a list of names for a server
    ''' </summary>
    Friend Function GetNamesByFilter(ByVal server As String, ByRef nameList As ArrayList) As Integer

        ' Declarations
        Dim name As String = "", names As ArrayList, parameters As ArrayList, sqlStatement As System.Text.StringBuilder, database As SqlCeDataAccess, serverParameter As QueryParameter, reader As SqlCeDataReader = Nothing

        ' Same shape as GetNameList, but the SELECT ends with filter fragments and a bound server
        ' parameter.
        sqlStatement = New System.Text.StringBuilder
        parameters = New ArrayList
        names = New ArrayList
        database = New SqlCeDataAccess

        ' Script SELECT statement
        sqlStatement.Append(StringResolver.GetString(9836))
        sqlStatement.Append(StringResolver.GetString(8526))
        sqlStatement.Append(StringResolver.GetString(9786))
        sqlStatement.Append(StringResolver.GetString(10206))

        ' Set parameters
        serverParameter = New QueryParameter
        With serverParameter
            .DataType = SqlDbType.NVarChar
            .ParameterName = StringResolver.GetString(10213)
            ' Every server parameter in this class is NVarChar with size 150.
            .Size = 150
            .Value = server
        End With
        parameters.Add(serverParameter)

        Try

            ' Returns a data reader
            reader = database.QueryReaderWithParameters(Me._applicationDatabaseName, sqlStatement.ToString.Trim, parameters)
            ' The names come from a different column than the one GetNameList reads.
            While reader.Read

                ' Assign the name
                name = reader(StringResolver.GetString(10128)).ToString.Trim

                ' Add name
                names.Add(name)

            End While

            ' Return function results
            nameList = names
            reader.Close()
            reader.Dispose()
            Return names.Count

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' Logged with key 0, as the query filters by server and not by a connection key.
            LogMessage(0, StringResolver.GetString(17747), StringResolver.GetString(10174), StringResolver.GetString(8486), StringResolver.GetString(10049), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Get a list of entries for a server and instance
    ''' </summary>
    Friend Function GetEntriesByFilter(ByVal server As String, ByVal instance As String, ByRef entryList As ArrayList) As Integer

        ' Declarations
        Dim entryItems As ArrayList, parameters As ArrayList, sqlStatement As System.Text.StringBuilder, database As SqlCeDataAccess, serverParameter As QueryParameter, instanceParameter As QueryParameter, entryItem As LabelledText, reader As SqlCeDataReader = Nothing

        ' Builds its SELECT from the same first fragments as GetItemsByName, then appends 10007
        ' and binds a second, instance parameter.
        sqlStatement = New System.Text.StringBuilder
        parameters = New ArrayList
        entryItems = New ArrayList
        database = New SqlCeDataAccess

        ' Script SELECT statement
        sqlStatement.Append(StringResolver.GetString(9425))
        sqlStatement.Append(StringResolver.GetString(9444))
        sqlStatement.Append(StringResolver.GetString(8526))
        sqlStatement.Append(StringResolver.GetString(9786))
        sqlStatement.Append(StringResolver.GetString(10007))

        ' Server
        serverParameter = New QueryParameter
        With serverParameter
            .DataType = SqlDbType.NVarChar
            .ParameterName = StringResolver.GetString(10213)
            .Size = 150
            .Value = server
        End With
        parameters.Add(serverParameter)

        ' Instance
        instanceParameter = New QueryParameter
        With instanceParameter
            .DataType = SqlDbType.NVarChar
            .ParameterName = StringResolver.GetString(9468)
            .Size = 150
            ' instance.Trim runs outside the Try, so a Nothing instance throws a
            ' NullReferenceException to the caller and nothing is logged. For input " Inst ", the
            ' comparison uses "INST"; when that equals resource 29914 the parameter is sent as an
            ' empty string, and otherwise the untrimmed " Inst " is sent.
            If instance.Trim.ToUpper.Equals(StringResolver.GetString(29914)) Then
                .Value = ""
            Else
                .Value = instance
            End If
        End With
        parameters.Add(instanceParameter)

        Try

            ' Returns a data reader
            reader = database.QueryReaderWithParameters(Me._applicationDatabaseName, sqlStatement.ToString.Trim, parameters)
            While reader.Read

                ' Assign structure
                entryItem = New LabelledText

                With entryItem
                    ' Rows map to LabelledText in the same way and from the same columns as in
                    ' GetEntryList.
                    .Label = reader(StringResolver.GetString(8559)).ToString.Trim
                    .TEXT = reader(StringResolver.GetString(8549)).ToString.Trim
                End With

                ' Add entry structure
                entryItems.Add(entryItem)

            End While

            ' Return function results
            entryList = entryItems
            reader.Close()
            reader.Dispose()
            Return entryItems.Count

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' The generic-message and method resource strings are the same as those used by
            ' GetItemsByName, so log rows from the two methods cannot be told apart by these
            ' fields.
            LogMessage(0, StringResolver.GetString(17747), StringResolver.GetString(9351), StringResolver.GetString(8486), StringResolver.GetString(9289), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Get a list of entries for a server
    ''' </summary>
    Friend Function GetItemsByName(ByVal server As String, ByRef itemList As ArrayList) As Integer

        ' Declarations
        Dim items As ArrayList, parameters As ArrayList, sqlStatement As System.Text.StringBuilder, database As SqlCeDataAccess, serverParameter As QueryParameter, item As LabelledText, reader As SqlCeDataReader = Nothing

        ' The SELECT matches GetEntriesByFilter up to fragment 9786 but leaves out 10007, and only
        ' the server parameter is bound.
        sqlStatement = New System.Text.StringBuilder
        parameters = New ArrayList
        items = New ArrayList
        database = New SqlCeDataAccess

        ' Script SELECT statement
        sqlStatement.Append(StringResolver.GetString(9425))
        sqlStatement.Append(StringResolver.GetString(9444))
        sqlStatement.Append(StringResolver.GetString(8526))
        sqlStatement.Append(StringResolver.GetString(9786))

        ' Set parameters
        serverParameter = New QueryParameter
        With serverParameter
            .DataType = SqlDbType.NVarChar
            .ParameterName = StringResolver.GetString(10213)
            .Size = 150
            .Value = server
        End With
        parameters.Add(serverParameter)

        Try

            ' Returns a data reader
            reader = database.QueryReaderWithParameters(Me._applicationDatabaseName, sqlStatement.ToString.Trim, parameters)
            While reader.Read

                ' Assign structure
                item = New LabelledText

                With item
                    .Label = reader(StringResolver.GetString(8559)).ToString.Trim
                    .TEXT = reader(StringResolver.GetString(8549)).ToString.Trim
                End With

                ' Add item structure
                items.Add(item)

            End While

            ' Return function results
            itemList = items
            reader.Close()
            reader.Dispose()
            Return items.Count

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' The failure path returns -1 and leaves the caller's itemList untouched.
            LogMessage(0, StringResolver.GetString(17747), StringResolver.GetString(9351), StringResolver.GetString(8486), StringResolver.GetString(9289), ex.Message, ex.StackTrace)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Load the settings of a database connection based on its key
    ''' </summary>
    Friend Function LoadConnectionSettings(ByRef databaseConnection As DatabaseConnectionStructure) As Integer

        ' Declarations
        Dim result As String = "", encryption As RijndaelCipher, connectionSettings As DatabaseConnectionStructure, parameters As ArrayList, sqlStatement As System.Text.StringBuilder, database As SqlCeDataAccess, keyParameter As QueryParameter, windowsAuthentication As Char, results As ArrayList, reader As SqlCeDataReader

        sqlStatement = New System.Text.StringBuilder
        parameters = New ArrayList
        results = New ArrayList
        encryption = New RijndaelCipher
        database = New SqlCeDataAccess
        ' A new structure is filled instead of the caller's one, so when no row matches, the ByRef
        ' argument comes back with a fresh structure's default fields, KEY included, and the
        ' method still returns 0.
        connectionSettings = New DatabaseConnectionStructure
        reader = Nothing

        ' Script SELECT statement
        sqlStatement.Append(StringResolver.GetString(8630))
        sqlStatement.Append(StringResolver.GetString(9669))
        sqlStatement.Append(StringResolver.GetString(9652))
        sqlStatement.Append(StringResolver.GetString(9267))
        sqlStatement.Append(StringResolver.GetString(9710))
        sqlStatement.Append(StringResolver.GetString(9603))
        sqlStatement.Append(StringResolver.GetString(9224))
        sqlStatement.Append(StringResolver.GetString(9318))
        sqlStatement.Append(StringResolver.GetString(9690))
        sqlStatement.Append(StringResolver.GetString(9546))

        ' Connection key parameter
        keyParameter = New QueryParameter
        ' Only KEY is read from the incoming structure; it is bound as an Int with no size.
        With keyParameter
            .DataType = SqlDbType.Int
            .ParameterName = StringResolver.GetString(6978)
            .Value = databaseConnection.KEY
        End With
        parameters.Add(keyParameter)

        Try

            ' Returns a data reader
            reader = database.QueryReaderWithParameters(Me._applicationDatabaseName, sqlStatement.ToString.Trim, parameters)

            ' Get the first record
            While reader.Read

                ' Convert.ToInt32 on the trimmed text throws on an empty or non-numeric value,
                ' which ends in the Catch with -1.
                connectionSettings.KEY = Convert.ToInt32(reader(StringResolver.GetString(8559)).ToString.Trim)
                connectionSettings.SERVER = database.ToSingleQuotes(reader(StringResolver.GetString(9876)).ToString.Trim)
                connectionSettings.SQL_SERVER_INSTANCE = database.ToSingleQuotes(reader(StringResolver.GetString(10128)).ToString.Trim)
                connectionSettings.DATABASE = database.ToSingleQuotes(reader(StringResolver.GetString(8549)).ToString.Trim)
                ' Convert.ToChar on a string throws unless the string is exactly one character
                ' long, so an empty or longer flag value makes the whole load fail.
                connectionSettings.WINDOWS_AUTHENTICATION = Convert.ToChar(reader(StringResolver.GetString(9498)).ToString.Trim)
                windowsAuthentication = connectionSettings.WINDOWS_AUTHENTICATION

                ' Credentials are read only when the flag equals the single character from
                ' resource 22996; for any other flag, USER_ID and PASSWORD are set empty even if
                ' the row holds values.
                If windowsAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then

                    connectionSettings.USER_ID = reader(StringResolver.GetString(9479)).ToString.Trim

                    ' Decrypt password
                    result = encryption.Decrypt(reader(StringResolver.GetString(9520)).ToString.Trim)
                    connectionSettings.PASSWORD = result

                Else
                    connectionSettings.USER_ID = ""
                    connectionSettings.PASSWORD = ""
                End If

                connectionSettings.COMMENTS = database.ToSingleQuotes(reader(StringResolver.GetString(9507)).ToString.Trim)
                ' Exit While keeps only the first row, so if several rows share the key the rest
                ' are ignored.
                Exit While

            End While

            ' Return function results
            databaseConnection = connectionSettings
            ' The caller's structure is replaced before the reader is released.
            reader.Close()
            reader.Dispose()

        Catch ex As Exception
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            ' Logged under databaseConnection.KEY, which is still the requested key unless the
            ' failure came after the assignment above.
            LogMessage(databaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(10962), StringResolver.GetString(8486), StringResolver.GetString(10990), ex.Message, ex.StackTrace)
            Return -1
        End Try

        ' Ok
        Return 0

    End Function

    ''' <summary>
    ''' Add a new database connection
    ''' </summary>
    Friend Function SaveConnection(ByVal databaseConnection As DatabaseConnectionStructure) As Integer

        ' Declarations
        Dim returnCode As Integer = 0, connectionKey As Integer = 0, dataIndex As Integer = 0, messages As Integer = 0, writer As System.Text.StringBuilder, parameters As ArrayList, connection As System.Data.SqlServerCe.SqlCeConnection, transaction As System.Data.SqlServerCe.SqlCeTransaction, instructions As DatabaseWriter, encryption As RijndaelCipher, database As SqlCeDataAccess, windowsAuthentication As Char, result As String

        Dim serverParameter As QueryParameter, instanceParameter As QueryParameter, databaseParameter As QueryParameter, windowsAuthenticationParameter As QueryParameter, userIDParameter As QueryParameter, passwordParameter As QueryParameter, commentsParameter As QueryParameter

        ' Acts on a new connection and a Nothing transaction, which are handed to DatabaseWriter
        ' and later to CommitAndClose.
        result = ""
        writer = New System.Text.StringBuilder
        parameters = New ArrayList

        encryption = New RijndaelCipher
        database = New SqlCeDataAccess
        connection = New System.Data.SqlServerCe.SqlCeConnection

        transaction = Nothing
        instructions = New DatabaseWriter(Me._applicationDatabaseName)

        ' Script database insert statement
        writer.Append(StringResolver.GetString(10467))
        writer.Append(StringResolver.GetString(6030))
        writer.Append(StringResolver.GetString(11208))
        writer.Append(StringResolver.GetString(11260))
        writer.Append(StringResolver.GetString(11031))
        writer.Append(StringResolver.GetString(11065))
        writer.Append(StringResolver.GetString(10461))
        writer.Append(StringResolver.GetString(10889))
        writer.Append(StringResolver.GetString(10931))
        writer.Append(StringResolver.GetString(5672))
        writer.Append(StringResolver.GetString(6120))
        writer.Append(StringResolver.GetString(5962))
        writer.Append(StringResolver.GetString(10433))
        writer.Append(StringResolver.GetString(11144))
        writer.Append(StringResolver.GetString(11175))
        writer.Append(StringResolver.GetString(11079))
        writer.Append(StringResolver.GetString(10916))
        writer.Append(StringResolver.GetString(10849))
        writer.Append(StringResolver.GetString(10822))
        writer.Append(StringResolver.GetString(5756))

        ' Server
        serverParameter = New QueryParameter
        serverParameter.DataType = SqlDbType.NVarChar
        serverParameter.ParameterName = StringResolver.GetString(10213)
        serverParameter.Size = 150
        serverParameter.Value = database.ToDoubleQuotes(databaseConnection.SERVER)
        parameters.Add(serverParameter)

        ' Instance
        instanceParameter = New QueryParameter
        instanceParameter.DataType = SqlDbType.NVarChar
        instanceParameter.ParameterName = StringResolver.GetString(9468)
        instanceParameter.Size = 150
        instanceParameter.Value = database.ToDoubleQuotes(databaseConnection.SQL_SERVER_INSTANCE)
        parameters.Add(instanceParameter)

        ' Database
        databaseParameter = New QueryParameter
        databaseParameter.DataType = SqlDbType.NVarChar
        databaseParameter.ParameterName = StringResolver.GetString(10753)
        databaseParameter.Size = 150
        databaseParameter.Value = database.ToDoubleQuotes(databaseConnection.DATABASE)
        parameters.Add(databaseParameter)

        ' Windows authentication
        windowsAuthenticationParameter = New QueryParameter
        windowsAuthenticationParameter.DataType = SqlDbType.NChar
        windowsAuthenticationParameter.ParameterName = StringResolver.GetString(10802)
        ' The authentication flag is a single NChar; the same flag decides further down whether
        ' the password is encrypted or stored empty.
        windowsAuthenticationParameter.Size = 1
        windowsAuthenticationParameter.Value = databaseConnection.WINDOWS_AUTHENTICATION
        parameters.Add(windowsAuthenticationParameter)

        ' User id
        userIDParameter = New QueryParameter
        userIDParameter.DataType = SqlDbType.NVarChar
        userIDParameter.ParameterName = StringResolver.GetString(11165)
        ' User id allows 25 characters, password 50 and comments 500; for the password the limit
        ' applies to the encrypted text, not the plain one.
        userIDParameter.Size = 25
        userIDParameter.Value = databaseConnection.USER_ID
        parameters.Add(userIDParameter)

        ' Password
        passwordParameter = New QueryParameter
        passwordParameter.DataType = SqlDbType.NVarChar
        passwordParameter.ParameterName = StringResolver.GetString(11231)
        passwordParameter.Size = 50
        windowsAuthentication = databaseConnection.WINDOWS_AUTHENTICATION

        ' The comparison matches LoadConnectionSettings: for the resource 22996 flag the encrypted
        ' password is bound, and for any other flag an empty string is stored.
        If windowsAuthentication.Equals(Convert.ToChar(StringResolver.GetString(22996))) Then

            ' Encrypt password
            result = encryption.Encrypt(databaseConnection.PASSWORD)
            passwordParameter.Value = result
        Else
            passwordParameter.Value = ""
        End If
        parameters.Add(passwordParameter)

        ' Comments
        commentsParameter = New QueryParameter
        commentsParameter.DataType = SqlDbType.NVarChar
        commentsParameter.ParameterName = StringResolver.GetString(10370)
        commentsParameter.Size = 500
        commentsParameter.Value = database.ToDoubleQuotes(databaseConnection.COMMENTS)
        parameters.Add(commentsParameter)

        ' Execute insert
        Try
            ' The value from ExecuteWithTransaction becomes the method's result if the later steps
            ' succeed; an exception here returns -1 before CommitAndClose is called.
            returnCode = instructions.ExecuteWithTransaction(writer.ToString(), parameters, connection, transaction)
        Catch ex As Exception
            LogMessage(databaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(10431), StringResolver.GetString(8486), StringResolver.GetString(10318), ex.Message, ex.StackTrace)
            Return -1
        End Try

        ' The commit runs only after the insert returned without throwing; a negative result from
        ' CommitAndClose becomes -1 without a log entry from this method.
        messages = instructions.CommitAndClose(connection, transaction)
        If messages < 0 Then
            Return -1
        End If

        ' Get new key
        messages = Me.ReadScalarId(databaseConnection, connectionKey)

        If messages < 0 Then
            Return -1
        Else
            Return returnCode
        End If

    End Function

    ''' <summary>
    ''' Update an existing database connection
    ''' </summary>
    Friend Function InsertConnection(ByVal databaseConnection As DatabaseConnectionStructure) As Integer

        ' Declarations
        Dim returnCode As Integer = 0, errorCode As Integer, result As String, writer As System.Text.StringBuilder, encryption As RijndaelCipher, items As ArrayList, database As SqlCeDataAccess

        Dim serverParameter As QueryParameter, instanceParameter As QueryParameter, databaseParameter As QueryParameter, windowsAuthenticationParameter As QueryParameter, userIDParameter As QueryParameter, passwordParameter As QueryParameter, commentsParameter As QueryParameter, keyParameter As QueryParameter

        ' Runs a single parameterised statement straight through SqlCeDataAccess, with no separate
        ' transaction or commit step.
        result = ""
        writer = New System.Text.StringBuilder
        items = New ArrayList

        encryption = New RijndaelCipher
        database = New SqlCeDataAccess

        ' Script UPDATE statement
        writer.Append(StringResolver.GetString(11974))
        writer.Append(StringResolver.GetString(10348))
        writer.Append(StringResolver.GetString(10242))
        writer.Append(StringResolver.GetString(10702))
        writer.Append(StringResolver.GetString(10570))
        writer.Append(StringResolver.GetString(10510))
        writer.Append(StringResolver.GetString(10540))
        writer.Append(StringResolver.GetString(10720))
        writer.Append(StringResolver.GetString(10629))

        ' Connection server
        serverParameter = New QueryParameter
        serverParameter.DataType = SqlDbType.NVarChar
        serverParameter.ParameterName = StringResolver.GetString(10213)
        serverParameter.Size = 150
        serverParameter.Value = database.ToDoubleQuotes(databaseConnection.SERVER)
        items.Add(serverParameter)

        ' Instance
        instanceParameter = New QueryParameter
        instanceParameter.DataType = SqlDbType.NVarChar
        instanceParameter.ParameterName = StringResolver.GetString(9468)
        instanceParameter.Size = 150
        instanceParameter.Value = database.ToDoubleQuotes(databaseConnection.SQL_SERVER_INSTANCE)
        items.Add(instanceParameter)

        ' Database
        databaseParameter = New QueryParameter
        databaseParameter.DataType = SqlDbType.NVarChar
        databaseParameter.ParameterName = StringResolver.GetString(10753)
        databaseParameter.Size = 150
        databaseParameter.Value = database.ToDoubleQuotes(databaseConnection.DATABASE)
        items.Add(databaseParameter)

        ' Windows authentication
        windowsAuthenticationParameter = New QueryParameter
        windowsAuthenticationParameter.DataType = SqlDbType.NChar
        windowsAuthenticationParameter.ParameterName = StringResolver.GetString(10802)
        windowsAuthenticationParameter.Size = 1
        windowsAuthenticationParameter.Value = databaseConnection.WINDOWS_AUTHENTICATION
        items.Add(windowsAuthenticationParameter)

        ' User id
        userIDParameter = New QueryParameter
        userIDParameter.DataType = SqlDbType.NVarChar
        userIDParameter.ParameterName = StringResolver.GetString(11165)
        userIDParameter.Size = 25
        userIDParameter.Value = databaseConnection.USER_ID
        items.Add(userIDParameter)

        ' Password
        passwordParameter = New QueryParameter
        passwordParameter.DataType = SqlDbType.NVarChar
        passwordParameter.ParameterName = StringResolver.GetString(11231)
        passwordParameter.Size = 50

        ' Encrypt password
        result = encryption.Encrypt(databaseConnection.PASSWORD)
        passwordParameter.Value = result
        items.Add(passwordParameter)

        ' Comments
        commentsParameter = New QueryParameter
        commentsParameter.DataType = SqlDbType.NVarChar
        commentsParameter.ParameterName = StringResolver.GetString(10370)
        commentsParameter.Size = 500
        commentsParameter.Value = database.ToDoubleQuotes(databaseConnection.COMMENTS)
        items.Add(commentsParameter)

        ' Connection key
        keyParameter = New QueryParameter
        keyParameter.DataType = SqlDbType.Int
        keyParameter.ParameterName = StringResolver.GetString(6978)
        ' KEY is bound as an Int under the same parameter name used by LoadConnectionSettings and
        ' RemoveConnection.
        keyParameter.Value = databaseConnection.KEY
        items.Add(keyParameter)

        Try

            ' Execute the update statement passing the parameters
            returnCode = database.ExecuteWithParameters(Me._applicationDatabaseName, writer.ToString, items)

        Catch ex As Exception
            LogMessage(databaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(12001), StringResolver.GetString(8486), StringResolver.GetString(11952), ex.Message, ex.StackTrace)
            ' Any exception is logged under the connection's key and reported as -1.
            errorCode = -1
            Return errorCode
        End Try

        Return returnCode

    End Function

    ''' <summary>
    ''' Remove a database connection
    ''' </summary>
    Friend Function RemoveConnection(ByVal connectionKey As Integer) As Integer

        ' Declarations
        Dim returnCode As Integer, messages As Integer = 0, writer As System.Text.StringBuilder, parameters As ArrayList, database As SqlCeDataAccess, connection As System.Data.SqlServerCe.SqlCeConnection, transaction As System.Data.SqlServerCe.SqlCeTransaction, routines As DatabaseWriter, keyParameter As QueryParameter

        ' Uses the same DatabaseWriter pattern as SaveConnection: a new connection and a Nothing
        ' transaction are passed to each step and finished by CommitAndClose.
        returnCode = 0
        writer = New System.Text.StringBuilder
        parameters = New ArrayList
        database = New SqlCeDataAccess
        connection = New System.Data.SqlServerCe.SqlCeConnection
        transaction = Nothing
        routines = New DatabaseWriter(Me._applicationDatabaseName)

        ' Script delete statements
        writer.Append(StringResolver.GetString(11862))
        ' Two fragments are joined and the text is trimmed before execution; the only bound value
        ' is the key.
        writer.Append(StringResolver.GetString(11889))

        ' Connection key param
        keyParameter = New QueryParameter
        keyParameter.DataType = SqlDbType.Int
        keyParameter.ParameterName = StringResolver.GetString(6978)
        keyParameter.Value = connectionKey

        ' Add parameters
        parameters.Add(keyParameter)

        Try
            ' An exception here returns -1 before ExecuteInsert or the commit are reached.
            returnCode = routines.ExecuteWithTransaction(writer.ToString().Trim, parameters, connection, transaction)
        Catch ex As Exception
            LogMessage(connectionKey, StringResolver.GetString(17747), StringResolver.GetString(11783), StringResolver.GetString(8486), StringResolver.GetString(12246), ex.Message, ex.StackTrace)
            Return -1
        End Try

        ' ExecuteInsert receives the same connection and transaction ByRef, so it runs after the
        ' statements above and before the commit; a negative result returns -1 without calling
        ' CommitAndClose.
        messages = ExecuteInsert(connectionKey, connection, transaction)
        If messages < 0 Then
            Return -1
        End If

        ' The commit is the last step, reached only when both earlier steps succeeded.
        messages = routines.CommitAndClose(connection, transaction)
        If messages < 0 Then
            Return -1
        End If

        ' The value returned is the one from ExecuteWithTransaction, not from ExecuteInsert or
        ' CommitAndClose.
        Return returnCode

    End Function

    ''' <summary>
    ''' Read the key of a connection
    ''' </summary>
    Public Function ReadScalarId(ByVal databaseConnection As DatabaseConnectionStructure, ByRef connectionKey As Integer) As Integer

        ' Declarations
        Dim writer As New System.Text.StringBuilder, value As Object = Nothing, database As New SqlCeDataAccess

        ' Script SELECT statement
        writer.Append(StringResolver.GetString(12276))
        ' No parameters are bound, since Nothing is passed, so the query does not depend on the
        ' structure; databaseConnection is used only for its KEY in the log entry.
        writer.Append(StringResolver.GetString(8526))

        Try
            value = database.QueryScalarWithParameters(Me._applicationDatabaseName, writer.ToString.Trim, Nothing)
            ' Convert.ToInt32 turns a Nothing result into 0, while a DBNull result throws and
            ' yields -1.
            connectionKey = Convert.ToInt32(value)
        Catch ex As Exception
            LogMessage(databaseConnection.KEY, StringResolver.GetString(17747), StringResolver.GetString(12190), StringResolver.GetString(8486), StringResolver.GetString(12204), ex.Message, ex.StackTrace)
            Return -1
        End Try

        ' 0 reports success; the value read is delivered only through the ByRef connectionKey.
        Return 0

    End Function

    Private Function SaveSequence(ByVal databaseConnection As DatabaseConnectionStructure, ByVal connectionKey As Integer, ByVal sequence As Integer) As Integer

        ' Hands the work to a new ScriptRunner2 bound to the same database and returns its result
        ' unchanged.
        Dim runner As New ScriptRunner2(Me._applicationDatabaseName)
        Return runner.SaveSequenceValue(databaseConnection, connectionKey, sequence)

    End Function

    Private Function ExecuteInsert(ByVal connectionKey As Integer, ByRef sqlConnection As System.Data.SqlServerCe.SqlCeConnection, ByRef sqlTransaction As System.Data.SqlServerCe.SqlCeTransaction) As Integer

        ' Passes the caller's connection and transaction ByRef, so the runner works on the same
        ' objects that RemoveConnection commits afterwards.
        Dim runner As New ScriptRunner2(Me._applicationDatabaseName)
        Return runner.ExecuteInsertStatement(connectionKey, sqlConnection, sqlTransaction)

    End Function

    Private Function LogMessage(ByVal databaseConnectionKey As Integer, ByVal messageTypeCode As String, ByVal genericMessage As String, ByVal moduleName As String, ByVal moduleMethod As String, ByVal messageText As String, ByVal stackTrace As String) As Integer

        ' Declarations
        Dim messageLogStructure As MessageLog.MessageLogStruct, log As New MessageLogRepository2(Me._applicationDatabaseName)

        ' Set log parameters
        messageLogStructure = New MessageLog.MessageLogStruct
        ' Each argument is copied into its own field of the log structure, and one row is written
        ' through MessageLogRepository2 to the same application database.
        messageLogStructure.DATABASE_CONNECTION_KEY = databaseConnectionKey
        messageLogStructure.MESSAGE_TYPE_CODE = messageTypeCode
        messageLogStructure.GENERIC_MESSAGE = genericMessage
        messageLogStructure.MODULE_NAME = moduleName
        messageLogStructure.MODULE_METHOD = moduleMethod
        messageLogStructure.ERROR_EXCEPTION_MESSAGE = messageText
        messageLogStructure.ERROR_EXCEPTION_STACK_TRACE = stackTrace

        ' Persist log
        If log.InsertMessage(messageLogStructure) = True Then
            ' Returns 0 when InsertMessage reports True and -1 otherwise; the callers in this
            ' class do not check this value.
            Return 0
        Else
            Return -1
        End If

    End Function

End Class

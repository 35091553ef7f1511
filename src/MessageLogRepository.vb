''' <summary>
''' This class provides a mechanism for writing Success &amp; Failure messages to a data source. This can then be used
''' in other methods that make up a choregraphy of database inserts, in order to track their progress and success.
''' </summary>
Friend Class MessageLogRepository

#Region "declarations"
    Private messageCount As Integer = 0
    Private connectionKey As Integer
    Private logConnectionString As String
#End Region

#Region "constructors"
    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks>
    ''' The constructor initializes class level variable values.
    ''' </remarks>
    Public Sub New()
        ' An empty connection string is passed unchanged to every SqlCeDataAccess call. Nothing in
        ' this class checks it before use.
        Me.connectionKey = 0
        Me.logConnectionString = String.Empty
    End Sub
    ''' <summary>
    ''' This constructor sets the message log connection string to the passed in one.
    ''' </summary>
    ''' <param name="messageLogConnectionString">String that holds the value of
    ''' the message log DB connection string</param>
    Public Sub New(ByVal messageLogConnectionString As String)
        Me.connectionKey = 0
        Me.logConnectionString = String.Empty
        Me.logConnectionString = messageLogConnectionString
    End Sub
    ''' <summary>
    ''' This constructor sets the message log connection string and the DB connection to the passed in one.
    ''' </summary>
    ''' <param name="messageLogConnectionString">String that holds the value of
    ''' the message log DB connection string</param>
    ''' <param name="databaseConnectionKey">Integer that represents the
    ''' key used to identify the connection in the table</param>
    Public Sub New(ByVal messageLogConnectionString As String, ByVal databaseConnectionKey As Integer)
        Me.connectionKey = 0
        Me.logConnectionString = String.Empty
        Me.logConnectionString = messageLogConnectionString
        ' The key is stored only for filtering in ReadMessageLogs. Other methods do not read it.
        Me.connectionKey = databaseConnectionKey
    End Sub

#End Region

#Region "methods"
    ''' <summary>
    ''' This method counts the records in the database that match the passed in
    ''' message type code and module method.
    ''' </summary>
    ''' <param name="messageTypeCode">String that holds the value of
    ''' the first filter field in the table</param>
    ''' <param name="moduleMethod">String that holds the value of
    ''' the second filter field in the table</param>
    ''' <param name="recordCount">Integer that receives the value returned by the database</param>
    ''' <returns>Integer that is 0 on success and -1 on failure</returns>
    Public Function InsertMessage(ByVal messageTypeCode As String, ByVal moduleMethod As String, _
                                  ByRef recordCount As Integer) As Integer

        Dim messageLogAccessObj As SqlCeDataAccess = Nothing
        Dim sbSQLSelectStatement As System.Text.StringBuilder = Nothing
        Dim parameterValue As Object = Nothing
        Dim alParameterArrayList As System.Collections.ArrayList = Nothing
        Dim sqlParam As QueryParameter = Nothing
        Dim sqlParamMTC As QueryParameter = Nothing
        Dim messageLogStructObj As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct = Nothing

        sbSQLSelectStatement = New System.Text.StringBuilder

        alParameterArrayList = New System.Collections.ArrayList

        parameterValue = New Object

        messageLogAccessObj = New SqlCeDataAccess

        sbSQLSelectStatement.Append(StringResolver.GetString(82591))
        sbSQLSelectStatement.Append(StringResolver.GetString(82572))

        ' Trim is called on both filter arguments outside the Try, so Nothing throws
        ' NullReferenceException to the caller. An empty or whitespace-only value simply drops
        ' that filter.
        If messageTypeCode.Trim.Length > 0 Then
            sbSQLSelectStatement.Append(StringResolver.GetString(48501))
            sbSQLSelectStatement.Append(StringResolver.GetString(48417))
            sbSQLSelectStatement.Append(StringResolver.GetString(82614))
        End If

        If moduleMethod.Trim.Length > 0 Then
            ' The second filter is joined with one of two fragments depending on whether the
            ' statement already contains the resolved marker text. The type-code block above must
            ' therefore be appended before this check, or the wrong joining fragment is chosen.
            If (sbSQLSelectStatement.ToString.IndexOf(StringResolver.GetString(82529)) > -1) Then
                sbSQLSelectStatement.Append(StringResolver.GetString(82457))
            Else
                sbSQLSelectStatement.Append(StringResolver.GetString(82486))
            End If
        End If

        ' Each parameter is added under the same condition that appended its filter fragment
        ' above. If the conditions fall out of step, the statement's placeholders and the
        ' parameter list no longer match.
        If messageTypeCode.Trim.Length > 0 Then
            sqlParamMTC = New QueryParameter

            sqlParamMTC.DataType = SqlDbType.NVarChar
            sqlParamMTC.ParameterName = StringResolver.GetString(82893)
            sqlParamMTC.Size = 10
            sqlParamMTC.Value = messageTypeCode

            alParameterArrayList.Add(sqlParamMTC)
        End If

        If moduleMethod.Trim.Length > 0 Then
            sqlParam = New QueryParameter

            sqlParam.DataType = SqlDbType.NVarChar
            sqlParam.ParameterName = StringResolver.GetString(82938)
            sqlParam.Size = moduleMethod.Length
            sqlParam.Value = moduleMethod

            alParameterArrayList.Add(sqlParam)
        End If

        Try
            'Execute SQL select statement and retrieve the scalar value.
            'This passes through the module method and message type code if they
            'where entered.
            parameterValue = messageLogAccessObj.QueryScalarWithParameters(logConnectionString, sbSQLSelectStatement.ToString.Trim, _
                                     alParameterArrayList)

            ' A Nothing scalar fails at ToString, and non-numeric text fails in Convert.ToInt32.
            ' Both land in the catch, which returns -1 and leaves recordCount holding the caller's
            ' value.
            recordCount = Convert.ToInt32(parameterValue.ToString.Trim)

        Catch ex As Exception
            messageLogStructObj = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

            messageLogStructObj.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)

            ' InsertLogEntry binds no parameter from MESSAGE_CREATE_DATE. The value set here is
            ' not sent with the insert.
            messageLogStructObj.MESSAGE_CREATE_DATE = System.DateTime.Now.ToString.Trim

            messageLogStructObj.GENERIC_MESSAGE = StringResolver.GetString(82839)

            messageLogStructObj.MODULE_NAME = StringResolver.GetString(82860)

            messageLogStructObj.MODULE_METHOD = StringResolver.GetString(82923)

            messageLogStructObj.ERROR_EXCEPTION_MESSAGE = ex.Message

            messageLogStructObj.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace

            ' The result of InsertLogEntry is ignored. If that save fails, it writes its own
            ' text-log entry, and this method still returns -1.
            InsertLogEntry(messageLogStructObj)

            Return -1

        End Try

        Return 0

    End Function
    ''' <summary>
    ''' This method retrieves records by message type and/or module and method name.
    ''' </summary>
    ''' <param name="returnSelectFieldForDuplicateColumns">Integer that is passed to the query
    ''' as a parameter.</param>
    ''' <param name="messageType">String that holds the message type filter.</param>
    ''' <param name="moduleNameAndMethodCSV">String that holds the
    ''' module name and method filter.</param>
    ''' <param name="moduleNameAndMethodCSVFailureFrequencyArrayList">ArrayList that receives
    ''' the message log records read</param>
    ''' <returns>Integer that holds the record count, or -1 on failure</returns>
    Public Function ReadMessageLogs(ByVal returnSelectFieldForDuplicateColumns As Integer, ByVal messageType As String, _
                            ByVal moduleNameAndMethodCSV As String, _
                            ByRef moduleNameAndMethodCSVFailureFrequencyArrayList As System.Collections.ArrayList) As Integer

        Dim rowCount As Integer = Nothing

        Dim messageLogStructStructlstCurrencyObj As System.Collections.ArrayList = Nothing
        Dim messageLogStructStructObj As  _
            SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct = Nothing
        Dim alParameterArrayList As System.Collections.ArrayList = Nothing
        Dim sbSelStatement As System.Text.StringBuilder = Nothing
        Dim messageLogStructAccessObj As SqlCeDataAccess = Nothing
        Dim sqlParamKey As QueryParameter = Nothing
        Dim sqlParamDCK As QueryParameter = Nothing
        Dim sqlParam As QueryParameter = Nothing
        Dim sqlParamMSN As QueryParameter = Nothing
        Dim sqlReader As System.Data.SqlServerCe.SqlCeDataReader = Nothing
        Dim messageLogStructObj As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct = Nothing

        ' rowCount starts at 0 and rises once per row read, so on success it is the number of rows
        ' returned.
        rowCount = 0

        'Instantiate select statement obj.
        sbSelStatement = New System.Text.StringBuilder

        'Initialize ArrayList to hold parameters
        alParameterArrayList = New System.Collections.ArrayList

        'Set up ArrayList to hold summary row objects
        messageLogStructStructlstCurrencyObj = New System.Collections.ArrayList

        messageLogStructAccessObj = New SqlCeDataAccess

        sbSelStatement.Append(StringResolver.GetString(82704))
        sbSelStatement.Append(StringResolver.GetString(82121))
        sbSelStatement.Append(StringResolver.GetString(82048))
        sbSelStatement.Append(StringResolver.GetString(82081))
        sbSelStatement.Append(StringResolver.GetString(82807))
        sbSelStatement.Append(StringResolver.GetString(82720))
        sbSelStatement.Append(StringResolver.GetString(82775))
        sbSelStatement.Append(StringResolver.GetString(82689))
        sbSelStatement.Append(StringResolver.GetString(82146))
        sbSelStatement.Append(StringResolver.GetString(82572))

        If messageType.Trim.Length > 0 Then
            sbSelStatement.Append(StringResolver.GetString(48501))
            sbSelStatement.Append(StringResolver.GetString(48417))
            sbSelStatement.Append(StringResolver.GetString(82614))
        End If

        If moduleNameAndMethodCSV.Trim.Length > 0 Then
            If sbSelStatement.ToString.IndexOf(StringResolver.GetString(82529)) > -1 Then
                sbSelStatement.Append(StringResolver.GetString(82457))
            Else
                sbSelStatement.Append(StringResolver.GetString(82486))
            End If
        End If

        ' These trailing clauses come after the optional filters, so any new filter must be
        ' appended before this point.
        sbSelStatement.Append(StringResolver.GetString(81999))
        sbSelStatement.Append(StringResolver.GetString(82033))
        sbSelStatement.Append(StringResolver.GetString(81941))

        ' The two Int parameters are always added first and in this order, followed by the
        ' optional type and module parameters in the same order as their fragments. The list order
        ' must keep matching the placeholders in the statement.
        sqlParamKey = New QueryParameter
        sqlParamKey.DataType = SqlDbType.Int
        sqlParamKey.ParameterName = StringResolver.GetString(82391)
        sqlParamKey.Value = returnSelectFieldForDuplicateColumns
        alParameterArrayList.Add(sqlParamKey)

        sqlParamDCK = New QueryParameter
        sqlParamDCK.DataType = SqlDbType.Int
        sqlParamDCK.ParameterName = StringResolver.GetString(81953)
        ' This is the only place the key passed to the constructor is used. InsertLogEntry takes
        ' its key from the struct instead.
        sqlParamDCK.Value = Me.connectionKey
        alParameterArrayList.Add(sqlParamDCK)

        If messageType.Trim.Length > 0 Then
            sqlParam = New QueryParameter

            sqlParam.DataType = SqlDbType.NVarChar
            sqlParam.ParameterName = StringResolver.GetString(82893)
            sqlParam.Size = 10
            sqlParam.Value = messageType

            alParameterArrayList.Add(sqlParam)
        End If

        If moduleNameAndMethodCSV.Trim.Length > 0 Then
            sqlParamMSN = New QueryParameter

            sqlParamMSN.DataType = SqlDbType.NVarChar
            sqlParamMSN.ParameterName = StringResolver.GetString(82938)
            sqlParamMSN.Size = moduleNameAndMethodCSV.Length
            sqlParamMSN.Value = moduleNameAndMethodCSV

            alParameterArrayList.Add(sqlParamMSN)
        End If

        Try
            'Execute SQL select statement and retrieve datareader.
            'This passes through the module method and message type code if they
            'where entered.
            sqlReader = messageLogStructAccessObj.QueryReaderWithParameters(logConnectionString, sbSelStatement.ToString.Trim, _
                                                 alParameterArrayList)

            While sqlReader.Read

                'Increment row count
                rowCount += 1

                'Create new structure instance for each row retrieved so that
                'separate objects are created. 
                messageLogStructStructObj = New _
                    SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

                ' An empty (DBNull) key or connection key reads as an empty string, and
                ' Convert.ToInt32 throws FormatException on it. For example, if the third of five
                ' rows has a null key, the method returns -1 and the two rows already read are
                ' discarded.
                messageLogStructStructObj.KEY = Convert.ToInt32(sqlReader(StringResolver.GetString(82318)).ToString.Trim)

                messageLogStructStructObj.DATABASE_CONNECTION_KEY = Convert.ToInt32 _
                    (sqlReader(StringResolver.GetString(82402)).ToString.Trim)

                messageLogStructStructObj.MESSAGE_CREATE_DATE = sqlReader(StringResolver.GetString(82426)).ToString.Trim

                messageLogStructStructObj.MESSAGE_TYPE_CODE = sqlReader(StringResolver.GetString(82205)).ToString.Trim

                messageLogStructStructObj.GENERIC_MESSAGE = sqlReader(StringResolver.GetString(82310)).ToString.Trim

                messageLogStructStructObj.MODULE_NAME = sqlReader(StringResolver.GetString(82285)).ToString.Trim

                messageLogStructStructObj.MODULE_METHOD = sqlReader(StringResolver.GetString(82298)).ToString.Trim

                messageLogStructStructObj.ERROR_EXCEPTION_MESSAGE = sqlReader(StringResolver.GetString(82256)).ToString.Trim

                messageLogStructStructObj.ERROR_EXCEPTION_STACK_TRACE = sqlReader(StringResolver.GetString(82346)).ToString.Trim

                messageLogStructStructlstCurrencyObj.Add(messageLogStructStructObj)

            End While

            ' The output list is assigned only after every row has been read. On any failure, the
            ' caller's list is left as it was. Clone copies the list itself, not its elements.
            moduleNameAndMethodCSVFailureFrequencyArrayList = CType(messageLogStructStructlstCurrencyObj.Clone, Global.System.Collections.ArrayList)

        Catch ex As Exception
            messageLogStructObj = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

            messageLogStructObj.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)

            messageLogStructObj.MESSAGE_CREATE_DATE = System.DateTime.Now.ToString.Trim

            messageLogStructObj.GENERIC_MESSAGE = StringResolver.GetString(82178)

            messageLogStructObj.MODULE_NAME = StringResolver.GetString(82860)

            messageLogStructObj.MODULE_METHOD = StringResolver.GetString(83672)

            messageLogStructObj.ERROR_EXCEPTION_MESSAGE = ex.Message

            messageLogStructObj.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace

            InsertLogEntry(messageLogStructObj)

            Return -1

        Finally
            If sqlReader IsNot Nothing Then
                sqlReader.Close()
            End If

        End Try

        ' The returned count always equals the number of items in the output list. With no
        ' matching rows, it returns 0 with an empty list.
        Return rowCount
    End Function
    ''' <summary>
    ''' This method retrieves the values of one field from the table.
    ''' </summary>
    ''' <param name="returnValuesCSV">ArrayList that receives the field values
    ''' returned by the database.</param>
    ''' <returns>Integer that holds the number of rows read, or -1 on failure</returns>
    Public Function ReadStringColumn(ByRef returnValuesCSV As System.Collections.ArrayList) As Integer

        Dim rowCount As Integer = Nothing

        Dim alModuleFieldValuesArray As System.Collections.ArrayList = Nothing
        Dim sbSelStatement As System.Text.StringBuilder = Nothing
        Dim messageLogStructAccessObj As SqlCeDataAccess = Nothing
        Dim messageLogStructObj As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct = Nothing
        Dim sqlReader As System.Data.SqlServerCe.SqlCeDataReader = Nothing

        'Instantiate select statement obj.
        sbSelStatement = New System.Text.StringBuilder

        alModuleFieldValuesArray = New System.Collections.ArrayList

        messageLogStructAccessObj = New SqlCeDataAccess

        sbSelStatement.Append(StringResolver.GetString(83920))
        sbSelStatement.Append(StringResolver.GetString(83556))
        sbSelStatement.Append(StringResolver.GetString(83653))
        sbSelStatement.Append(StringResolver.GetString(83635))
        sbSelStatement.Append(StringResolver.GetString(82572))

        Try
            'Execute SQL select statement and retrieve datareader.
            sqlReader = messageLogStructAccessObj.QueryReader(logConnectionString, sbSelStatement.ToString.Trim)

            While sqlReader.Read

                'Increment row count
                rowCount += 1

                ' Each value is trimmed, and a DBNull value is stored as an empty string rather
                ' than failing.
                alModuleFieldValuesArray.Add(sqlReader(StringResolver.GetString(83904)).ToString.Trim)

            End While

            ' As in ReadMessageLogs, the output is replaced only after a complete read. On failure
            ' it returns -1 and the caller's list is unchanged.
            returnValuesCSV = CType(alModuleFieldValuesArray.Clone, Global.System.Collections.ArrayList)

        Catch ex As Exception
            messageLogStructObj = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

            messageLogStructObj.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)

            messageLogStructObj.MESSAGE_CREATE_DATE = System.DateTime.Now.ToString.Trim

            messageLogStructObj.GENERIC_MESSAGE = StringResolver.GetString(83868)

            messageLogStructObj.MODULE_NAME = StringResolver.GetString(82860)

            messageLogStructObj.MODULE_METHOD = StringResolver.GetString(83954)

            messageLogStructObj.ERROR_EXCEPTION_MESSAGE = ex.Message

            messageLogStructObj.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace

            InsertLogEntry(messageLogStructObj)

            Return -1

        Finally
            If sqlReader IsNot Nothing Then
                sqlReader.Close()
            End If

        End Try

        Return rowCount

    End Function
    ''' <summary>
    ''' This method executes a statement against the message log data source. If it fails, the error
    ''' is saved to the data source, or written to the log file if that save fails too.
    ''' </summary>
    ''' <returns>Integer that is 0 on success and -1 on failure</returns>
    Public Function WriteErrorLog() As Integer

        Dim returnValue As Integer = Nothing
        Dim sqlStatement As String = ""
        'contains all comment information
        Dim sbComment As System.Text.StringBuilder = Nothing
        Dim objCommentData As LogWriter = Nothing
        Dim messageLogStructAccessObj As SqlCeDataAccess = Nothing
        Dim messageLogStructObj As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct = Nothing

        sbComment = New System.Text.StringBuilder

        objCommentData = New LogWriter

        messageLogStructAccessObj = New SqlCeDataAccess

        messageLogStructObj = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

        sqlStatement = StringResolver.GetString(83883)

        Try
            ' The affected-row count is not checked. Any statement that does not throw returns 0,
            ' including one that affects no rows.
            returnValue = messageLogStructAccessObj.ExecuteWithParameters(logConnectionString, sqlStatement, Nothing)

        Catch ex As Exception
            messageLogStructObj.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)

            messageLogStructObj.MESSAGE_CREATE_DATE = System.DateTime.Now.ToString.Trim

            messageLogStructObj.GENERIC_MESSAGE = StringResolver.GetString(83804)

            messageLogStructObj.MODULE_NAME = StringResolver.GetString(83809)

            messageLogStructObj.MODULE_METHOD = StringResolver.GetString(83837)

            messageLogStructObj.ERROR_EXCEPTION_MESSAGE = ex.Message

            messageLogStructObj.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace

            ' The text-file entry is written only when saving the error row also fails, so one of
            ' the two stores always receives the failure.
            If InsertLogEntry(messageLogStructObj) = False Then
                sbComment.Append(StringResolver.GetString(83741))
                sbComment.Append(StringResolver.GetString(83725) & System.DateTime.Now.ToString.Trim & StringResolver.GetString(83716))
                sbComment.Append(StringResolver.GetString(83770) & messageLogStructObj.MODULE_NAME.Trim & StringResolver.GetString(83716))
                sbComment.Append(StringResolver.GetString(83751) & messageLogStructObj.MODULE_METHOD.Trim & StringResolver.GetString(83716))
                ' Convert.ToString turns a Nothing exception message into an empty string, so
                ' building the entry cannot throw here.
                sbComment.Append(StringResolver.GetString(83763) & Convert.ToString(messageLogStructObj.ERROR_EXCEPTION_MESSAGE) & StringResolver.GetString(83716))

                objCommentData.WriteLogEntry(sbComment.ToString.Trim)
            End If

            Return -1

        End Try

        Return 0
    End Function
    ''' <summary>
    ''' This method attempts to save the passed in structure object 
    ''' to the datasource and writes the error to the log file if the save fails.
    ''' </summary>
    ''' <param name="messageLogStruct">This structure object contains, among other fields
    ''' the properties representing the soruce control audit DB table Module Method field.</param>
    ''' <returns>Boolean indicating if save was successful or not.</returns>
    Public Function InsertLogEntry(ByVal messageLogStruct As _
                          SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct) As Boolean

        Dim returnValue As Integer = Nothing

        Dim sbSQLInsertStatement As System.Text.StringBuilder = Nothing
        Dim alParameterArrayList As System.Collections.ArrayList = Nothing
        Dim messageLogStructAccessObj As SqlCeDataAccess = Nothing
        Dim sqlParamKey As QueryParameter = Nothing
        Dim sqlParamMTC As QueryParameter = Nothing
        Dim sqlParamGM As QueryParameter = Nothing
        Dim sqlParamMName As QueryParameter = Nothing
        Dim sqlParamMM As QueryParameter = Nothing
        Dim sqlParamEM As QueryParameter = Nothing
        Dim sqlParamEST As QueryParameter = Nothing
        'contains all comment information
        Dim sbComment As System.Text.StringBuilder = Nothing
        Dim objCommentData As LogWriter = Nothing

        sbSQLInsertStatement = New System.Text.StringBuilder
        alParameterArrayList = New System.Collections.ArrayList
        messageLogStructAccessObj = New SqlCeDataAccess

        sbSQLInsertStatement.Append(StringResolver.GetString(84722))
        sbSQLInsertStatement.Append(StringResolver.GetString(6030))
        sbSQLInsertStatement.Append(StringResolver.GetString(84711))
        sbSQLInsertStatement.Append(StringResolver.GetString(83284))
        sbSQLInsertStatement.Append(StringResolver.GetString(83319))
        sbSQLInsertStatement.Append(StringResolver.GetString(83231))
        sbSQLInsertStatement.Append(StringResolver.GetString(83159))
        sbSQLInsertStatement.Append(StringResolver.GetString(83099))
        sbSQLInsertStatement.Append(StringResolver.GetString(83198))
        sbSQLInsertStatement.Append(StringResolver.GetString(82997))
        sbSQLInsertStatement.Append(StringResolver.GetString(5672))
        sbSQLInsertStatement.Append(StringResolver.GetString(6120))
        sbSQLInsertStatement.Append(StringResolver.GetString(5962))
        sbSQLInsertStatement.Append(StringResolver.GetString(39776))
        sbSQLInsertStatement.Append(StringResolver.GetString(83246))
        sbSQLInsertStatement.Append(StringResolver.GetString(83029))
        sbSQLInsertStatement.Append(StringResolver.GetString(83055))
        sbSQLInsertStatement.Append(StringResolver.GetString(39848))
        sbSQLInsertStatement.Append(StringResolver.GetString(83413))
        sbSQLInsertStatement.Append(StringResolver.GetString(83427))
        sbSQLInsertStatement.Append(StringResolver.GetString(83384))
        sbSQLInsertStatement.Append(StringResolver.GetString(5756))

        ' Parameters are added in the order the insert statement's placeholders expect: connection
        ' key, type code, generic message, module name, module method, exception message, stack
        ' trace.
        sqlParamKey = New QueryParameter
        sqlParamKey.DataType = SqlDbType.Int
        sqlParamKey.ParameterName = StringResolver.GetString(6978)
        ' The connection key comes from the struct, not from this instance. The structs built in
        ' this class's catch blocks never set it.
        sqlParamKey.Value = messageLogStruct.DATABASE_CONNECTION_KEY
        alParameterArrayList.Add(sqlParamKey)

        sqlParamMTC = New QueryParameter
        ' NChar with Size 1 matches the single Char produced by Convert.ToChar below.
        sqlParamMTC.DataType = SqlDbType.NChar
        sqlParamMTC.ParameterName = StringResolver.GetString(82950)
        sqlParamMTC.Size = 1
        ' Convert.ToChar needs MESSAGE_TYPE_CODE to be exactly one character. An empty or longer
        ' string throws FormatException, and Nothing throws ArgumentNullException. This runs
        ' before the Try, so the exception goes to the caller and no text-log entry is written.
        ' The catch blocks in this class all pass the value resolved from 17747, which must
        ' therefore be one character.
        sqlParamMTC.Value = Convert.ToChar(messageLogStruct.MESSAGE_TYPE_CODE)
        alParameterArrayList.Add(sqlParamMTC)

        sqlParamGM = New QueryParameter
        sqlParamGM.DataType = SqlDbType.NVarChar
        sqlParamGM.ParameterName = StringResolver.GetString(83258)
        sqlParamGM.Size = 500
        sqlParamGM.Value = messageLogStruct.GENERIC_MESSAGE
        alParameterArrayList.Add(sqlParamGM)

        sqlParamMName = New QueryParameter
        sqlParamMName.DataType = SqlDbType.NVarChar
        sqlParamMName.ParameterName = StringResolver.GetString(38045)
        sqlParamMName.Size = 150
        sqlParamMName.Value = messageLogStruct.MODULE_NAME
        alParameterArrayList.Add(sqlParamMName)

        sqlParamMM = New QueryParameter
        sqlParamMM.DataType = SqlDbType.NVarChar
        sqlParamMM.ParameterName = StringResolver.GetString(84683)
        sqlParamMM.Size = 150
        sqlParamMM.Value = messageLogStruct.MODULE_METHOD
        alParameterArrayList.Add(sqlParamMM)

        sqlParamEM = New QueryParameter
        sqlParamEM.DataType = SqlDbType.NVarChar
        sqlParamEM.ParameterName = StringResolver.GetString(83107)
        sqlParamEM.Size = 1000
        sqlParamEM.Value = messageLogStruct.ERROR_EXCEPTION_MESSAGE
        alParameterArrayList.Add(sqlParamEM)

        sqlParamEST = New QueryParameter
        ' NText is used with no Size, so the stack trace is not given the length limit the other
        ' text fields have.
        sqlParamEST.DataType = SqlDbType.NText
        sqlParamEST.ParameterName = StringResolver.GetString(83077)
        sqlParamEST.Value = messageLogStruct.ERROR_EXCEPTION_STACK_TRACE
        alParameterArrayList.Add(sqlParamEST)

        Try
            'Execute SQL insert statement, passing through a structure and parameters.
            returnValue = messageLogStructAccessObj.ExecuteWithParameters(logConnectionString, sbSQLInsertStatement.ToString, _
                                               alParameterArrayList)

        Catch ex As Exception
            ' The builder and writer are created only on failure, so a successful insert allocates
            ' neither.
            sbComment = New System.Text.StringBuilder

            objCommentData = New LogWriter

            sbComment.Append(StringResolver.GetString(83741))
            sbComment.Append(StringResolver.GetString(83725) & System.DateTime.Now.ToString.Trim & StringResolver.GetString(83716))
            ' MODULE_NAME and MODULE_METHOD are trimmed without a null check, so a struct with
            ' either left as Nothing throws here inside the catch and escapes to the caller.
            ' ERROR_EXCEPTION_MESSAGE goes through Convert.ToString, so Nothing there becomes an
            ' empty string instead.
            sbComment.Append(StringResolver.GetString(83770) & messageLogStruct.MODULE_NAME.Trim & StringResolver.GetString(83716))
            sbComment.Append(StringResolver.GetString(83751) & messageLogStruct.MODULE_METHOD.Trim & StringResolver.GetString(83716))
            sbComment.Append(StringResolver.GetString(83763) & Convert.ToString(messageLogStruct.ERROR_EXCEPTION_MESSAGE) & StringResolver.GetString(83716))

            objCommentData.WriteLogEntry(sbComment.ToString.Trim)

            ' False tells callers the row was not saved. WriteErrorLog relies on this to decide
            ' whether to write its own text entry.
            Return False

        End Try

        Return True
    End Function
#End Region


End Class

''' <summary>
''' Runs the statements that store script numbers and module entries
''' in the source control database
''' </summary>
''' <remarks></remarks>
Friend Class ScriptRunner2

    ''' <summary>
    ''' Connection string given to the constructor. It is passed to every SqlCeDataAccess call,
    ''' every DatabaseWriter and the message-log repository in LogError, so all reads,
    ''' non-transactional writes and error logging in this class go to the same database.
    ''' </summary>
    Private objConnectionString As String = ""

    ''' <summary>
    ''' The string is stored as given, with no check. A bad value only shows up later, when a query
    ''' fails and that method logs and returns -1.
    ''' </summary>
    Friend Sub New(ByVal pConString As String)
        objConnectionString = pConString
    End Sub

    ''' <summary>
    ''' Gets the next number for a given script
    ''' </summary>
    ''' <param name="pLogDate"></param>
    ''' <param name="pDatabaseConnection"></param>
    ''' <param name="pScript"></param>
    ''' <param name="pCode"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function GetNextVersionNumber(ByVal pLogDate As String,
                                         ByVal pDatabaseConnection As SQLServer.SourceControl.Structures.DatabaseConnectionStructure,
                                         ByVal pScript As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure,
                                         ByRef pCode As Integer) As Integer

        ' Holds the scalar the query returns. It is left as Nothing when the query yields no
        ' value, and that case is handled separately below.
        Dim objResult As Object = Nothing
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess

        ' The statement text is joined from five resolved fragments in this order. Any change to a
        ' fragment or to the order changes the SQL and must still match the three parameter names
        ' added below.
        objSqlStatement.Append(StringResolver.GetString(38029))
        objSqlStatement.Append(StringResolver.GetString(38057))
        objSqlStatement.Append(StringResolver.GetString(37954))
        objSqlStatement.Append(StringResolver.GetString(37892))
        objSqlStatement.Append(StringResolver.GetString(38695))

        ' The key parameter comes from the connection structure's KEY. The same key is also used
        ' to file any error logged by this method.
        Dim objKeyParam As New QueryParameter
        objKeyParam.DataType = SqlDbType.Int
        objKeyParam.ParameterName = StringResolver.GetString(6978)
        objKeyParam.Value = pDatabaseConnection.KEY
        objDBParams.Add(objKeyParam)

        ' The log date goes in as NVarChar of size 30, exactly as the caller formatted it. The
        ' string is not parsed or checked here.
        Dim objDateParam As New QueryParameter
        objDateParam.DataType = SqlDbType.NVarChar
        objDateParam.ParameterName = StringResolver.GetString(38711)
        objDateParam.Size = 30
        objDateParam.Value = pLogDate
        objDBParams.Add(objDateParam)

        Dim objNameParam As New QueryParameter
        objNameParam.DataType = SqlDbType.NVarChar
        objNameParam.ParameterName = StringResolver.GetString(38045)
        objNameParam.Size = 200
        objNameParam.Value = pScript.SQL_MODULE_NAME
        objDBParams.Add(objNameParam)

        Try

            ' The statement is trimmed before it is sent. The three parameters are bound by their
            ' resolved names, not by position.
            objResult = objDataAccess.QueryScalarWithParameters(objConnectionString, objSqlStatement.ToString().Trim(), objDBParams)

            ' The next number is one past the stored value. If the query returns 4, pCode becomes
            ' 5. If it returns Nothing, numbering starts at 1. A DBNull.Value result is not
            ' Nothing, so it reaches Convert.ToInt32, which throws for DBNull, and control goes to
            ' the Catch.
            If Not objResult Is Nothing Then
                pCode = Convert.ToInt32(objResult) + 1
            Else
                pCode = 1
            End If

        Catch ex As Exception
            ' On any failure the error is logged under the connection key, and pCode keeps
            ' whatever value the caller passed in. The resolved strings supply the message type,
            ' generic message, module name and method name.
            LogError(pDatabaseConnection.KEY,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(38386),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(38307),
                     ex.Message,
                     ex.StackTrace)
            Return -1
        End Try
        ' A return of 0 only means success. The version number itself is passed back through the
        ' ByRef pCode, so callers must read pCode and test the return value for -1.
        Return 0
    End Function

    ''' <summary>
    ''' Gets a sorted list of the stored entries
    ''' </summary>
    ''' <param name="pFields"></param>
    ''' <param name="pList"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function LoadSortedEntries(ByRef pFields As IntegerFields,
                                      ByRef pList As System.Collections.ArrayList) As Integer

        ' Count of loaded entries. It stays 0 if the reader returns no rows.
        Dim intCount As Integer = 0
        Dim strText As String = ""
        Dim strCompare As String
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objList As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess

        objSqlStatement.Append(StringResolver.GetString(38169))
        objSqlStatement.Append(StringResolver.GetString(38057))
        objSqlStatement.Append(StringResolver.GetString(37954))
        objSqlStatement.Append(StringResolver.GetString(38270))

        ' The only filter is pFields.Field2, sent as an Int. The same value is also the key for
        ' any error this method logs.
        Dim objParam As New QueryParameter
        objParam.DataType = SqlDbType.Int
        objParam.ParameterName = StringResolver.GetString(6978)
        objParam.Value = pFields.Field2
        objDBParams.Add(objParam)

        ' The reader is declared outside the Try so that the Finally block can still reach and
        ' dispose it when the query or the loop throws.
        Dim objDataReader As SqlServerCe.SqlCeDataReader = Nothing

        Try

            objDataReader = objDataAccess.QueryReaderWithParameters(objConnectionString, objSqlStatement.ToString().Trim(), objDBParams)

            ' Each row becomes one LabelledText. The list is built locally and only handed back
            ' after every row has been read and sorted.
            While objDataReader.Read()

                Dim objEntry As New LabelledText

                ' The column is read by its resolved name and trimmed. A DBNull value gives an
                ' empty string here.
                strText = objDataReader(StringResolver.GetString(38186)).ToString().Trim()
                ' The first character keeps its case and the rest are lowercased, so "ABC" becomes
                ' "Abc". A one-character value stays as it is. An empty value makes Substring(0,
                ' 1) throw, which ends the whole load through the Catch.
                strText = strText.Substring(0, 1) & strText.Substring(1, strText.Trim().Length - 1).ToLower()
                ' The recased value is kept in strCompare because strText may be replaced below,
                ' while every comparison in the chain must test the recased form.
                strCompare = strText

                ' The chain maps certain recased values to replacement display text. The first
                ' match wins. A value that matches none keeps its recased form, so "Abc" with no
                ' match stays "Abc".
                If strCompare = StringResolver.GetString(38207) Then
                    strText = StringResolver.GetString(39640)
                ElseIf strCompare = StringResolver.GetString(39630) Then
                    strText = StringResolver.GetString(39617)
                ElseIf strCompare = StringResolver.GetString(39664) Then
                    strText = StringResolver.GetString(39658)
                ElseIf strCompare = StringResolver.GetString(39570) Then
                    strText = StringResolver.GetString(39575)
                ElseIf strCompare = StringResolver.GetString(39614) Then
                    strText = StringResolver.GetString(39600)
                ElseIf strCompare = StringResolver.GetString(39513) Then
                    strText = StringResolver.GetString(39490)
                End If

                ' Label is read again from the row and only trimmed, so it keeps the stored
                ' casing. TEXT holds the recased or replaced display form.
                objEntry.Label = objDataReader(StringResolver.GetString(38186)).ToString().Trim()
                objEntry.TEXT = strText.Trim()
                objList.Add(objEntry)

            End While

            ' The entries are sorted with ObjectStringComparer. It compares a property read by
            ' name through late binding, not the entries' own ordering.
            objList.Sort(New ObjectStringComparer)

            ' pList is replaced only after a full read and sort. On any failure the caller's list
            ' is left as it was.
            pList = objList

            ' The reader is closed here on the success path. The Finally block disposes it again
            ' on every path.
            objDataReader.Close()
            objDataReader.Dispose()

            ' The return value is the number of entries. The entries themselves reach the caller
            ' through pList.
            intCount = objList.Count

        Catch ex As Exception
            ' Errors are logged under pFields.Field2, and -1 is returned. This lets callers tell a
            ' failure apart from an empty result of 0.
            LogError(pFields.Field2,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(39541),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(39430),
                     ex.Message,
                     ex.StackTrace)
            Return -1
        Finally
            ' Finally runs after a Return -1 as well, so the reader is disposed even when reading
            ' or sorting threw.
            If Not objDataReader Is Nothing Then
                objDataReader.Dispose()
            End If
        End Try
        Return intCount
    End Function

    ''' <summary>
    ''' Stores a module update within the given transaction
    ''' </summary>
    ''' <param name="pLogDate"></param>
    ''' <param name="pDatabaseConnection"></param>
    ''' <param name="pScript"></param>
    ''' <param name="pCount"></param>
    ''' <param name="pConnection"></param>
    ''' <param name="pTransaction"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteModuleUpdate(ByVal pLogDate As String,
                                        ByVal pDatabaseConnection As SQLServer.SourceControl.Structures.DatabaseConnectionStructure,
                                        ByVal pScript As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure,
                                        ByRef pCount As Integer,
                                        ByRef pConnection As SqlServerCe.SqlCeConnection,
                                        ByRef pTransaction As SqlServerCe.SqlCeTransaction) As Integer

        ' Holds the writer's result. It is only returned when no exception occurs.
        Dim intResult As Integer = 0
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess
        ' The writer gets the connection string, but the statement below runs on the caller's
        ' connection and transaction.
        Dim objDataWriter As New DatabaseWriter(objConnectionString)

        ' The statement is built from fourteen resolved fragments and sent untrimmed. Its
        ' parameter names must match the four parameters bound below.
        objSqlStatement.Append(StringResolver.GetString(39462))
        objSqlStatement.Append(StringResolver.GetString(6030))
        objSqlStatement.Append(StringResolver.GetString(39904))
        objSqlStatement.Append(StringResolver.GetString(39126))
        objSqlStatement.Append(StringResolver.GetString(39167))
        objSqlStatement.Append(StringResolver.GetString(39877))
        objSqlStatement.Append(StringResolver.GetString(5672))
        objSqlStatement.Append(StringResolver.GetString(6120))
        objSqlStatement.Append(StringResolver.GetString(5962))
        objSqlStatement.Append(StringResolver.GetString(39776))
        objSqlStatement.Append(StringResolver.GetString(39731))
        objSqlStatement.Append(StringResolver.GetString(39848))
        objSqlStatement.Append(StringResolver.GetString(39759))
        objSqlStatement.Append(StringResolver.GetString(5756))

        ' The key, date and name parameters use the same resolved names, types and sizes as in
        ' GetNextVersionNumber. A number read there and the row written here therefore refer to
        ' the same key, date and module name.
        Dim objKeyParam As New QueryParameter
        objKeyParam.DataType = SqlDbType.Int
        objKeyParam.ParameterName = StringResolver.GetString(6978)
        objKeyParam.Value = pDatabaseConnection.KEY
        objDBParams.Add(objKeyParam)

        Dim objDateParam As New QueryParameter
        objDateParam.DataType = SqlDbType.NVarChar
        objDateParam.ParameterName = StringResolver.GetString(38711)
        objDateParam.Size = 30
        objDateParam.Value = pLogDate
        objDBParams.Add(objDateParam)

        Dim objNameParam As New QueryParameter
        objNameParam.DataType = SqlDbType.NVarChar
        objNameParam.ParameterName = StringResolver.GetString(38045)
        objNameParam.Size = 200
        objNameParam.Value = pScript.SQL_MODULE_NAME
        objDBParams.Add(objNameParam)

        ' pCount is sent as an Int. Although it is passed ByRef, this method only reads it and
        ' never changes it.
        Dim objCountParam As New QueryParameter
        objCountParam.DataType = SqlDbType.Int
        objCountParam.ParameterName = StringResolver.GetString(39813)
        objCountParam.Value = pCount
        objDBParams.Add(objCountParam)

        Try

            ' The write joins the caller's transaction. Commit or rollback belongs to the caller,
            ' and this method does not end the transaction.
            intResult = objDataWriter.ExecuteWithTransaction(objSqlStatement.ToString(), objDBParams, pConnection, pTransaction)

        Catch ex As Exception
            ' The error is logged through LogError, which only gets the connection string, not
            ' pConnection or pTransaction. The log write is therefore not part of the transaction
            ' this method was given.
            LogError(pDatabaseConnection.KEY,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(39140),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(39075),
                     ex.Message,
                     ex.StackTrace)
            ' -1 tells the caller the write failed, so the caller can decide whether to roll back
            ' the shared transaction.
            Return -1
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Stores a value for a given key
    ''' </summary>
    ''' <param name="pDatabaseConnection"></param>
    ''' <param name="pValue"></param>
    ''' <param name="pKey"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function SaveSequenceValue(ByVal pDatabaseConnection As SQLServer.SourceControl.Structures.DatabaseConnectionStructure,
                                      ByVal pValue As Integer,
                                      ByVal pKey As Integer) As Integer

        ' Holds the number returned by ExecuteWithParameters.
        Dim intResult As Integer = 0
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess
        Dim objDataWriter As New DatabaseWriter(objConnectionString)

        ' The statement is made of three resolved fragments. Its two parameters are the key and
        ' the value below.
        objSqlStatement.Append(StringResolver.GetString(38974))
        objSqlStatement.Append(StringResolver.GetString(39304))
        objSqlStatement.Append(StringResolver.GetString(39037))

        ' The key parameter uses its own resolved name and comes from pKey, not from the
        ' connection structure.
        Dim objKeyParam As New QueryParameter
        objKeyParam.DataType = SqlDbType.Int
        objKeyParam.ParameterName = StringResolver.GetString(39413)
        objKeyParam.Value = pKey
        objDBParams.Add(objKeyParam)

        Dim objValueParam As New QueryParameter
        objValueParam.DataType = SqlDbType.Int
        objValueParam.ParameterName = StringResolver.GetString(39389)
        objValueParam.Value = pValue
        objDBParams.Add(objValueParam)

        Try

            ' This runs through SqlCeDataAccess on the connection string, outside any caller
            ' transaction. It takes effect even if a surrounding transaction is rolled back later.
            intResult = objDataAccess.ExecuteWithParameters(objConnectionString, objSqlStatement.ToString(), objDBParams)

        Catch ex As Exception
            ' The failure is logged under the connection's KEY, not under pKey, so the log entry
            ' is filed by connection.
            LogError(pDatabaseConnection.KEY,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(39239),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(39228),
                     ex.Message,
                     ex.StackTrace)
            Return -1
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Stores a deploy script within the given transaction
    ''' </summary>
    ''' <param name="pLogDate"></param>
    ''' <param name="pDatabaseConnection"></param>
    ''' <param name="pScript"></param>
    ''' <param name="pCount"></param>
    ''' <param name="pConnection"></param>
    ''' <param name="pTransaction"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteDeployScript(ByVal pLogDate As String,
                                        ByVal pDatabaseConnection As SQLServer.SourceControl.Structures.DatabaseConnectionStructure,
                                        ByVal pScript As SQLServer.SourceControl.Structures.SMO.SqlScriptStructure,
                                        ByRef pCount As Integer,
                                        ByRef pConnection As SqlServerCe.SqlCeConnection,
                                        ByRef pTransaction As SqlServerCe.SqlCeTransaction) As Integer

        ' Holds the writer's result for the caller. On failure -1 is returned instead.
        Dim intResult As Integer = 0
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess
        Dim objDataWriter As New DatabaseWriter(objConnectionString)

        ' The statement uses five resolved fragments and takes the same four parameters as
        ' ExecuteModuleUpdate.
        objSqlStatement.Append(StringResolver.GetString(38974))
        objSqlStatement.Append(StringResolver.GetString(40696))
        objSqlStatement.Append(StringResolver.GetString(37954))
        objSqlStatement.Append(StringResolver.GetString(40590))
        objSqlStatement.Append(StringResolver.GetString(40536))

        ' The key, date, name and count parameters below are built exactly as in
        ' ExecuteModuleUpdate. Any change to one set of names must be made to both.
        Dim objKeyParam As New QueryParameter
        objKeyParam.DataType = SqlDbType.Int
        objKeyParam.ParameterName = StringResolver.GetString(6978)
        objKeyParam.Value = pDatabaseConnection.KEY
        objDBParams.Add(objKeyParam)

        Dim objDateParam As New QueryParameter
        objDateParam.DataType = SqlDbType.NVarChar
        objDateParam.ParameterName = StringResolver.GetString(38711)
        objDateParam.Size = 30
        objDateParam.Value = pLogDate
        objDBParams.Add(objDateParam)

        Dim objNameParam As New QueryParameter
        objNameParam.DataType = SqlDbType.NVarChar
        objNameParam.ParameterName = StringResolver.GetString(38045)
        objNameParam.Size = 200
        objNameParam.Value = pScript.SQL_MODULE_NAME
        objDBParams.Add(objNameParam)

        Dim objCountParam As New QueryParameter
        objCountParam.DataType = SqlDbType.Int
        objCountParam.ParameterName = StringResolver.GetString(39813)
        objCountParam.Value = pCount
        objDBParams.Add(objCountParam)

        Try

            ' The statement runs inside the caller's transaction. It is committed or rolled back
            ' together with the other writes in that transaction.
            intResult = objDataWriter.ExecuteWithTransaction(objSqlStatement.ToString(), objDBParams, pConnection, pTransaction)

        Catch ex As Exception
            ' The resolved message and method strings here are specific to this method, so the log
            ' shows which write failed.
            LogError(pDatabaseConnection.KEY,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(40554),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(40497),
                     ex.Message,
                     ex.StackTrace)
            Return -1
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Runs an insert statement for a given key within the given transaction
    ''' </summary>
    ''' <param name="pKey"></param>
    ''' <param name="pConnection"></param>
    ''' <param name="pTransaction"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteInsertStatement(ByVal pKey As Integer,
                                           ByRef pConnection As SqlServerCe.SqlCeConnection,
                                           ByRef pTransaction As SqlServerCe.SqlCeTransaction) As Integer

        ' Holds the writer's result. It is returned only when no exception occurs.
        Dim intResult As Integer = 0
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess
        Dim objDataWriter As New DatabaseWriter(objConnectionString)

        ' Two resolved fragments form the statement, which is trimmed before it is run. Its only
        ' parameter is the key.
        objSqlStatement.Append(StringResolver.GetString(40899))
        objSqlStatement.Append(StringResolver.GetString(37954))

        Dim objKeyParam As New QueryParameter
        objKeyParam.DataType = SqlDbType.Int
        objKeyParam.ParameterName = StringResolver.GetString(6978)
        objKeyParam.Value = pKey
        objDBParams.Add(objKeyParam)

        Try

            ' The statement runs on the caller's connection and transaction. pConnection and
            ' pTransaction are only passed on, never reassigned.
            intResult = objDataWriter.ExecuteWithTransaction(objSqlStatement.ToString().Trim(), objDBParams, pConnection, pTransaction)

        Catch ex As Exception
            ' The error is logged under pKey. It uses the same generic message and method strings
            ' as ExecuteBatchScript, so log entries from the two share those fields.
            LogError(pKey,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(40934),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(40866),
                     ex.Message,
                     ex.StackTrace)
            Return -1
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Runs a statement for a given key and text within the given transaction
    ''' </summary>
    ''' <param name="pLogDate"></param>
    ''' <param name="pKey"></param>
    ''' <param name="pConnection"></param>
    ''' <param name="pTransaction"></param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Friend Function ExecuteBatchScript(ByVal pLogDate As String,
                                       ByVal pKey As Integer,
                                       ByRef pConnection As SqlServerCe.SqlCeConnection,
                                       ByRef pTransaction As SqlServerCe.SqlCeTransaction) As Integer

        ' Holds the writer's result. It is returned only when no exception occurs.
        Dim intResult As Integer = 0
        Dim objSqlStatement As New System.Text.StringBuilder
        Dim objDBParams As New System.Collections.ArrayList
        Dim objDataAccess As New SqlCeDataAccess
        Dim objDataWriter As New DatabaseWriter(objConnectionString)

        ' The statement starts with the same two fragments as ExecuteInsertStatement and adds a
        ' third, so it takes a date parameter as well as the key.
        objSqlStatement.Append(StringResolver.GetString(40899))
        objSqlStatement.Append(StringResolver.GetString(37954))
        objSqlStatement.Append(StringResolver.GetString(40590))

        Dim objKeyParam As New QueryParameter
        objKeyParam.DataType = SqlDbType.Int
        objKeyParam.ParameterName = StringResolver.GetString(6978)
        objKeyParam.Value = pKey
        objDBParams.Add(objKeyParam)

        ' The date is bound as NVarChar of size 30, the same as in the other methods that take
        ' pLogDate.
        Dim objDateParam As New QueryParameter
        objDateParam.DataType = SqlDbType.NVarChar
        objDateParam.ParameterName = StringResolver.GetString(38711)
        objDateParam.Size = 30
        objDateParam.Value = pLogDate
        objDBParams.Add(objDateParam)

        Try

            ' The trimmed statement runs inside the caller's transaction. Any rollback is left to
            ' the caller.
            intResult = objDataWriter.ExecuteWithTransaction(objSqlStatement.ToString().Trim(), objDBParams, pConnection, pTransaction)

        Catch ex As Exception
            LogError(pKey,
                     StringResolver.GetString(17747),
                     StringResolver.GetString(40934),
                     StringResolver.GetString(38330),
                     StringResolver.GetString(40866),
                     ex.Message,
                     ex.StackTrace)
            Return -1
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Writes an error to the message log
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Private Function LogError(ByVal pKey As Integer,
                              ByVal pMessageTypeCode As String,
                              ByVal pGenericMessage As String,
                              ByVal pModuleName As String,
                              ByVal pModuleMethod As String,
                              ByVal pExceptionMessage As String,
                              ByVal pStackTrace As String) As Integer

        ' A new repository is created for each logged error, using the stored connection string.
        Dim objMessageLog As New MessageLogRepository2(objConnectionString)
        Dim objMessage As New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

        ' Each argument is copied into the matching field of the message structure. No value is
        ' checked or changed.
        objMessage.DATABASE_CONNECTION_KEY = pKey
        objMessage.MESSAGE_TYPE_CODE = pMessageTypeCode
        objMessage.GENERIC_MESSAGE = pGenericMessage
        objMessage.MODULE_NAME = pModuleName
        objMessage.MODULE_METHOD = pModuleMethod
        objMessage.ERROR_EXCEPTION_MESSAGE = pExceptionMessage
        objMessage.ERROR_EXCEPTION_STACK_TRACE = pStackTrace

        ' Returns -1 when InsertMessage reports failure and 0 otherwise. Every caller in this
        ' class ignores this result. Nothing here catches an exception from InsertMessage, so one
        ' raised there would leave the caller's Catch block and bypass its -1 return.
        If Not objMessageLog.InsertMessage(objMessage) Then
            Return -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Comparer used by LoadSortedEntries to order the LabelledText entries by one property.
    ''' </summary>
    Public Class ObjectStringComparer
        Implements System.Collections.IComparer

        ''' <summary>
        ''' The property named by the resolved string is read from both objects through late-bound
        ''' CallByName, trimmed and compared with String.Compare, which is case-sensitive and
        ''' culture-aware. If the property is Nothing, ToString throws. ArrayList.Sort wraps that in
        ''' an InvalidOperationException, which LoadSortedEntries catches before returning -1.
        ''' </summary>
        Public Function Compare(ByVal pObject1 As Object, ByVal pObject2 As Object) As Integer Implements System.Collections.IComparer.Compare
            Return String.Compare(CallByName(pObject1, StringResolver.GetString(40829), CallType.Get).ToString().Trim(),
                                  CallByName(pObject2, StringResolver.GetString(40829), CallType.Get).ToString().Trim())
        End Function

    End Class

End Class

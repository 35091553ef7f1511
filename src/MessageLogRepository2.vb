''' <summary>
''' Reads, writes and deletes message log rows through SqlCeDataAccess. Each command is built from
''' fragments returned by StringResolver.GetString, and its values are passed as typed
''' QueryParameter objects collected in an ArrayList. Every call hands m_sort_column to the data
''' access layer as its first argument, and FindMessages also binds m_bridge_value, so the
''' constructor fixes both for the life of an instance. Exceptions raised inside each method's Try
''' block are caught and recorded by filling a MessageLogStruct and passing it to InsertMessage, and
''' failure is reported as -1 or False. InsertMessage is the shared sink; when its own insert fails,
''' it falls back to writing a text entry through LogWriter.
''' </summary>
Friend Class MessageLogRepository2
#Region " Class Member Declarations "
Dim m_total_pages As Integer
''' <summary>
''' Only FindMessages reads this, binding it as an Int parameter in both of its branches; it stays 0
''' unless the two-argument constructor supplies a value.
''' </summary>
Dim m_bridge_value As Integer
''' <summary>
''' Every SqlCeDataAccess call in this class passes this as its first argument, so all queries,
''' commands and error inserts made by one instance use the same value.
''' </summary>
Dim m_sort_column As String
#End Region

#Region " Class Methods "
''' <summary>
''' Leaves the bridge value at 0, so FindMessages binds 0 for that parameter on instances built this
''' way.
''' </summary>
Public Sub New(ByVal sort_column As String)
m_total_pages = 0
m_bridge_value = 0
m_sort_column = ""
m_sort_column = sort_column
End Sub

''' <summary>
''' Same as the one-argument constructor, but it stores bridge_value for FindMessages. There is no
''' range check, so any Integer, including a negative one, is bound as given.
''' </summary>
Public Sub New(ByVal sort_column As String, ByVal bridge_value As Integer)
m_total_pages = 0
m_bridge_value = 0
m_sort_column = ""
m_sort_column = sort_column
m_bridge_value = bridge_value
End Sub

#End Region

#Region " Class Function Members "

''' <summary>
''' Builds a scalar query and returns its result as an Integer, also copying it into p_KEY. The
''' query text and parameter list depend on p_DatabaseConnectionKey and on which of p_Code and
''' p_MessageTypeCode are non-blank after trimming. On any failure inside the Try it logs through
''' InsertMessage and returns -1, leaving p_KEY as the caller passed it. Neither string may be
''' Nothing: their Trim calls run before the Try, so a NullReferenceException would reach the caller
''' unlogged.
''' </summary>
Public Function SaveEntry(ByVal p_DatabaseConnectionKey As Integer, ByVal p_Code As String, ByVal p_MessageTypeCode As String, ByRef p_KEY As Integer) As Integer
    'Declare all local variables
    Dim myConnection As SqlCeDataAccess
    Dim mySqlCeCommand As System.Text.StringBuilder
    Dim myParameters As QueryParameter = Nothing
    Dim myParametersCollection As System.Collections.ArrayList
    Dim myObject As Object
    Dim ex As Exception
    Dim myMessageLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

    'Initialize local variables
    mySqlCeCommand = New System.Text.StringBuilder
    myParametersCollection = New System.Collections.ArrayList
    myObject = New Object
    myConnection = New SqlCeDataAccess

    'Build the SQL String
    If p_DatabaseConnectionKey > 0 Then
        ' A positive key adds a third fragment after the two shared leading ones, and the key
        ' parameter added below goes with it, which is why both sit under the same test.
        mySqlCeCommand.Append(StringResolver.GetString(82591))
        mySqlCeCommand.Append(StringResolver.GetString(84666))
        mySqlCeCommand.Append(StringResolver.GetString(84653))
        ' A blank or whitespace-only code adds neither the clause nor its parameter; for example
        ' p_Code = "  " trims to length 0, so the query runs without a code filter.
        If p_Code.Trim.Length > 0 Then
            mySqlCeCommand.Append(StringResolver.GetString(84577))
            mySqlCeCommand.Append(StringResolver.GetString(84956))
            mySqlCeCommand.Append(StringResolver.GetString(84885))
        End If
        If p_MessageTypeCode.Trim.Length > 0 Then
            mySqlCeCommand.Append(StringResolver.GetString(84807))
        End If

        'Add Parameters
        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(6978)
        myParameters.Value = p_DatabaseConnectionKey
        myParametersCollection.Add(myParameters)

        If p_Code.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82893)
            ' Size 10 for the code and size 1 for the message type are used in both branches here
            ' and again in FindMessages.
            myParameters.Size = 10
            myParameters.Value = p_Code
            myParametersCollection.Add(myParameters)
        End If

        If p_MessageTypeCode.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82938)
            myParameters.Size = 1
            myParameters.Value = p_MessageTypeCode
            myParametersCollection.Add(myParameters)
        End If
    End If

    ' Zero is handled separately and a negative key matches neither test, so for a negative key
    ' both the command text and the parameter list are still empty when passed to
    ' QueryScalarWithParameters.
    If p_DatabaseConnectionKey = 0 Then
        mySqlCeCommand.Append(StringResolver.GetString(82591))
        mySqlCeCommand.Append(StringResolver.GetString(84666))
        If p_Code.Trim.Length > 0 Then
            ' With key 0 no key fragment or key parameter is added, and the code filter uses its
            ' own set of three fragments.
            mySqlCeCommand.Append(StringResolver.GetString(84755))
            mySqlCeCommand.Append(StringResolver.GetString(84172))
            mySqlCeCommand.Append(StringResolver.GetString(84155))
        End If
        If p_MessageTypeCode.Trim.Length > 0 Then
            ' Chooses between two type-filter fragments by checking whether the resolved text for
            ' 82529 already occurs in the command built so far. The only text here that varies
            ' between calls is the optional code filter above, so that is what this check can
            ' respond to; moving the code block after this one would change which fragment is
            ' picked.
            If mySqlCeCommand.ToString.IndexOf(StringResolver.GetString(82529)) > -1 Then
                mySqlCeCommand.Append(StringResolver.GetString(84075))
            Else
                mySqlCeCommand.Append(StringResolver.GetString(83969))
            End If
        End If

        'Add Parameters
        If p_Code.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82893)
            myParameters.Size = 10
            myParameters.Value = p_Code
            myParametersCollection.Add(myParameters)
        End If

        If p_MessageTypeCode.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82938)
            myParameters.Size = 1
            myParameters.Value = p_MessageTypeCode
            myParametersCollection.Add(myParameters)
        End If
    End If

    Try
        myObject = myConnection.QueryScalarWithParameters(m_sort_column, mySqlCeCommand.ToString.Trim, myParametersCollection)
        ' Passing the result through ToString and Convert.ToInt32 makes a Nothing result raise
        ' NullReferenceException, and a DBNull result becomes an empty string that Convert.ToInt32
        ' rejects. Both land in the Catch and yield -1 with p_KEY unchanged. A result of "42"
        ' gives 42.
        p_KEY = Convert.ToInt32(myObject.ToString.Trim)
        Return p_KEY

    Catch ex
        'Log an error for this one
        myMessageLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        myMessageLogStruct.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)
        myMessageLogStruct.MESSAGE_CREATE_DATE = DateTime.Now.ToString.Trim
        myMessageLogStruct.GENERIC_MESSAGE = StringResolver.GetString(82839)
        myMessageLogStruct.MODULE_NAME = StringResolver.GetString(84445)
        myMessageLogStruct.MODULE_METHOD = StringResolver.GetString(82923)
        myMessageLogStruct.ERROR_EXCEPTION_MESSAGE = ex.Message
        myMessageLogStruct.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace
        InsertMessage(myMessageLogStruct)
        Return -1
    End Try

End Function

'Return specific records
Public Function FindMessages(ByVal p_DatabaseConnectionKey As Integer, ByVal p_FilterKey As Integer, ByVal p_Code As String, ByVal p_MessageTypeCode As String, ByRef p_MessageLog_Collection As System.Collections.ArrayList) As Integer
    'Declare all local variables
    Dim myRecordCount As Integer = 0
    ' Builds a reader query, reads each row into a MessageLogStruct and returns the row count,
    ' handing the rows back through p_MessageLog_Collection. p_Code and p_MessageTypeCode must not
    ' be Nothing because they are trimmed before the Try. On failure it logs through
    ' InsertMessage, returns -1 and leaves p_MessageLog_Collection as passed, even if some rows
    ' had already been read.
    Dim mySqlCeCommand As System.Text.StringBuilder = New System.Text.StringBuilder
    Dim myParametersCollection As System.Collections.ArrayList = New System.Collections.ArrayList
    Dim myMessageLogCollection As System.Collections.ArrayList = New System.Collections.ArrayList
    Dim myReader As System.Data.SqlServerCe.SqlCeDataReader = Nothing
    Dim myConnection As SqlCeDataAccess = New SqlCeDataAccess
    Dim myParameters As QueryParameter = Nothing
    Dim myMessageLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
    Dim myErrorLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
    Dim ex As Exception

    'Build the SQL String
    If p_DatabaseConnectionKey > 0 Then
        ' The first twelve fragments are shared by both branches. From the thirteenth on they
        ' differ, and this branch adds the fragments that go with the database key parameter.
        mySqlCeCommand.Append(StringResolver.GetString(84423))
        mySqlCeCommand.Append(StringResolver.GetString(85685))
        mySqlCeCommand.Append(StringResolver.GetString(85827))
        mySqlCeCommand.Append(StringResolver.GetString(85868))
        mySqlCeCommand.Append(StringResolver.GetString(84324))
        mySqlCeCommand.Append(StringResolver.GetString(85654))
        mySqlCeCommand.Append(StringResolver.GetString(85920))
        mySqlCeCommand.Append(StringResolver.GetString(84462))
        mySqlCeCommand.Append(StringResolver.GetString(85986))
        mySqlCeCommand.Append(StringResolver.GetString(84352))
        mySqlCeCommand.Append(StringResolver.GetString(85895))
        mySqlCeCommand.Append(StringResolver.GetString(85757))
        mySqlCeCommand.Append(StringResolver.GetString(84228))
        mySqlCeCommand.Append(StringResolver.GetString(84312))
        If p_Code.Trim.Length > 0 Then
            mySqlCeCommand.Append(StringResolver.GetString(85568))
            mySqlCeCommand.Append(StringResolver.GetString(85552))
            mySqlCeCommand.Append(StringResolver.GetString(85767))
        End If
        If p_MessageTypeCode.Trim.Length > 0 Then
            mySqlCeCommand.Append(StringResolver.GetString(85226))
        End If
        ' Three closing fragments follow the optional filters in this branch; the zero-key branch
        ' uses a different closing set.
        mySqlCeCommand.Append(StringResolver.GetString(85125))
        mySqlCeCommand.Append(StringResolver.GetString(85113))
        mySqlCeCommand.Append(StringResolver.GetString(85155))

        'Add Parameters
        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(6978)
        myParameters.Value = p_DatabaseConnectionKey
        myParametersCollection.Add(myParameters)

        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(82391)
        myParameters.Value = p_FilterKey
        myParametersCollection.Add(myParameters)

        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(81953)
        myParameters.Value = m_bridge_value
        myParametersCollection.Add(myParameters)

        If p_Code.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82893)
            myParameters.Size = 10
            myParameters.Value = p_Code
            myParametersCollection.Add(myParameters)
        End If

        If p_MessageTypeCode.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82938)
            myParameters.Size = 1
            myParameters.Value = p_MessageTypeCode
            myParametersCollection.Add(myParameters)
        End If
    End If

    ' A negative key again matches neither branch, so an empty command and an empty parameter list
    ' reach QueryReaderWithParameters.
    If p_DatabaseConnectionKey = 0 Then
        mySqlCeCommand.Append(StringResolver.GetString(84423))
        mySqlCeCommand.Append(StringResolver.GetString(85685))
        mySqlCeCommand.Append(StringResolver.GetString(85827))
        mySqlCeCommand.Append(StringResolver.GetString(85868))
        mySqlCeCommand.Append(StringResolver.GetString(84324))
        mySqlCeCommand.Append(StringResolver.GetString(85654))
        mySqlCeCommand.Append(StringResolver.GetString(85920))
        mySqlCeCommand.Append(StringResolver.GetString(84462))
        mySqlCeCommand.Append(StringResolver.GetString(85986))
        mySqlCeCommand.Append(StringResolver.GetString(84352))
        mySqlCeCommand.Append(StringResolver.GetString(85895))
        mySqlCeCommand.Append(StringResolver.GetString(85757))
        ' From here the zero-key branch uses its own fragments, and the database key parameter is
        ' left out below, so the list holds filter key, bridge value and the optional code and
        ' type.
        mySqlCeCommand.Append(StringResolver.GetString(85455))
        If p_Code.Trim.Length > 0 Then
            mySqlCeCommand.Append(StringResolver.GetString(85385))
            mySqlCeCommand.Append(StringResolver.GetString(85023))
            mySqlCeCommand.Append(StringResolver.GetString(85375))
        End If
        If p_MessageTypeCode.Trim.Length > 0 Then
            mySqlCeCommand.Append(StringResolver.GetString(85226))
        End If
        mySqlCeCommand.Append(StringResolver.GetString(85280))
        mySqlCeCommand.Append(StringResolver.GetString(82033))
        mySqlCeCommand.Append(StringResolver.GetString(81941))

        'Add Parameters
        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(82391)
        myParameters.Value = p_FilterKey
        myParametersCollection.Add(myParameters)

        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(81953)
        myParameters.Value = m_bridge_value
        myParametersCollection.Add(myParameters)

        If p_Code.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82893)
            myParameters.Size = 10
            myParameters.Value = p_Code
            myParametersCollection.Add(myParameters)
        End If

        If p_MessageTypeCode.Trim.Length > 0 Then
            myParameters = New QueryParameter
            myParameters.DataType = System.Data.SqlDbType.NVarChar
            myParameters.ParameterName = StringResolver.GetString(82938)
            myParameters.Size = 1
            myParameters.Value = p_MessageTypeCode
            myParametersCollection.Add(myParameters)
        End If
    End If

    Try
        ' If opening the reader throws, myReader stays Nothing and the Finally block skips Close.
        myReader = myConnection.QueryReaderWithParameters(m_sort_column, mySqlCeCommand.ToString.Trim, myParametersCollection)
        While myReader.Read
            myRecordCount += 1
            myMessageLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
            ' Both integer columns go through ToString and Convert.ToInt32, so a NULL in either
            ' becomes an empty string that fails conversion. The Catch then discards every row
            ' read so far and returns -1. A NULL text column simply becomes an empty string.
            myMessageLogStruct.KEY = Convert.ToInt32(myReader(StringResolver.GetString(86637)).ToString.Trim)
            myMessageLogStruct.DATABASE_CONNECTION_KEY = Convert.ToInt32(myReader(StringResolver.GetString(86759)).ToString.Trim)
            myMessageLogStruct.MESSAGE_CREATE_DATE = myReader(StringResolver.GetString(86617)).ToString.Trim
            myMessageLogStruct.MESSAGE_TYPE_CODE = myReader(StringResolver.GetString(86732)).ToString.Trim
            myMessageLogStruct.GENERIC_MESSAGE = myReader(StringResolver.GetString(86770)).ToString.Trim
            myMessageLogStruct.MODULE_NAME = myReader(StringResolver.GetString(86696)).ToString.Trim
            myMessageLogStruct.MODULE_METHOD = myReader(StringResolver.GetString(86656)).ToString.Trim
            myMessageLogStruct.ERROR_EXCEPTION_MESSAGE = myReader(StringResolver.GetString(86554)).ToString.Trim
            myMessageLogStruct.ERROR_EXCEPTION_STACK_TRACE = myReader(StringResolver.GetString(86598)).ToString.Trim
            myMessageLogStruct.DATABASE = myReader(StringResolver.GetString(8549)).ToString.Trim
            myMessageLogCollection.Add(myMessageLogStruct)
        End While
        ' ArrayList.Clone makes a shallow copy, and the caller's variable is replaced with it
        ' rather than receiving added rows. With three rows the method returns 3 and the list
        ' holds three structs; with none it returns 0 and an empty list.
        p_MessageLog_Collection = CType(myMessageLogCollection.Clone, System.Collections.ArrayList)
        Return myRecordCount

    Catch ex
        'Log an error for this one
        myErrorLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        myErrorLogStruct.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)
        myErrorLogStruct.MESSAGE_CREATE_DATE = DateTime.Now.ToString.Trim
        myErrorLogStruct.GENERIC_MESSAGE = StringResolver.GetString(82178)
        myErrorLogStruct.MODULE_NAME = StringResolver.GetString(84445)
        myErrorLogStruct.MODULE_METHOD = StringResolver.GetString(83672)
        myErrorLogStruct.ERROR_EXCEPTION_MESSAGE = ex.Message
        myErrorLogStruct.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace
        InsertMessage(myErrorLogStruct)
        Return -1
    Finally
        ' Runs on both success and failure, so the reader is closed before the method returns
        ' either the count or -1.
        If myReader IsNot Nothing Then
            myReader.Close()
        End If
    End Try

End Function

''' <summary>
''' Collects one trimmed text column from every row of a reader query into p_ModuleNames and returns
''' how many rows were read. Only a positive key adds a key fragment and a parameter; zero and
''' negative keys both take the unparameterized branch. On failure it logs, returns -1 and leaves
''' p_ModuleNames unchanged.
''' </summary>
Public Function LoadModuleNames(ByVal p_DatabaseConnectionKey As Integer, ByRef p_ModuleNames As System.Collections.ArrayList) As Integer
    'Declare all local variables
    Dim myRecordCount As Integer = 0
    Dim mySqlCeCommand As System.Text.StringBuilder
    Dim myParametersCollection As System.Collections.ArrayList
    Dim myModuleNames As System.Collections.ArrayList
    Dim myConnection As SqlCeDataAccess
    Dim myParameters As QueryParameter = Nothing
    Dim myReader As System.Data.SqlServerCe.SqlCeDataReader = Nothing
    Dim ex As Exception
    Dim myMessageLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct

    'Initialize local variables
    mySqlCeCommand = New System.Text.StringBuilder
    myParametersCollection = New System.Collections.ArrayList
    myModuleNames = New System.Collections.ArrayList
    myConnection = New SqlCeDataAccess

    'Build the SQL String
    If p_DatabaseConnectionKey > 0 Then
        ' The five leading fragments are shared by both branches; the positive-key branch adds one
        ' more, and its parameter is bound right after.
        mySqlCeCommand.Append(StringResolver.GetString(83920))
        mySqlCeCommand.Append(StringResolver.GetString(86541))
        mySqlCeCommand.Append(StringResolver.GetString(86944))
        mySqlCeCommand.Append(StringResolver.GetString(87038))
        mySqlCeCommand.Append(StringResolver.GetString(84666))
        mySqlCeCommand.Append(StringResolver.GetString(84653))

        'Add Parameters
        myParameters = New QueryParameter
        myParameters.DataType = System.Data.SqlDbType.Int
        myParameters.ParameterName = StringResolver.GetString(6978)
        myParameters.Value = p_DatabaseConnectionKey
        myParametersCollection.Add(myParameters)
    Else
        ' This Else covers both 0 and negative keys, so a negative key runs the same five-fragment
        ' query as zero instead of an empty command.
        mySqlCeCommand.Append(StringResolver.GetString(83920))
        mySqlCeCommand.Append(StringResolver.GetString(86541))
        mySqlCeCommand.Append(StringResolver.GetString(86944))
        mySqlCeCommand.Append(StringResolver.GetString(87038))
        mySqlCeCommand.Append(StringResolver.GetString(84666))
    End If

    Try
        ' The same key test picks the call, so parameters are passed only when the command carries
        ' the extra key fragment.
        If p_DatabaseConnectionKey > 0 Then
            myReader = myConnection.QueryReaderWithParameters(m_sort_column, mySqlCeCommand.ToString.Trim, myParametersCollection)
        Else
            myReader = myConnection.QueryReader(m_sort_column, mySqlCeCommand.ToString.Trim)
        End If
        While myReader.Read
            myRecordCount += 1
            ' Rows are added in reader order, with no de-duplication in this method; on success
            ' the count equals the list length.
            myModuleNames.Add(myReader(StringResolver.GetString(83904)).ToString.Trim)
        End While
        ' The caller's list is replaced only after every row has been read, so a failure midway
        ' leaves it untouched.
        p_ModuleNames = CType(myModuleNames.Clone, System.Collections.ArrayList)
        Return myRecordCount

    Catch ex
        'Log an error for this one
        myMessageLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        myMessageLogStruct.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)
        myMessageLogStruct.MESSAGE_CREATE_DATE = DateTime.Now.ToString.Trim
        myMessageLogStruct.GENERIC_MESSAGE = StringResolver.GetString(83868)
        myMessageLogStruct.MODULE_NAME = StringResolver.GetString(84445)
        myMessageLogStruct.MODULE_METHOD = StringResolver.GetString(83954)
        myMessageLogStruct.ERROR_EXCEPTION_MESSAGE = ex.Message
        myMessageLogStruct.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace
        InsertMessage(myMessageLogStruct)
        Return -1
    Finally
        ' Closes the reader on both the success path and the failure path.
        If myReader IsNot Nothing Then
            myReader.Close()
        End If
    End Try

End Function

''' <summary>
''' Executes one fixed command, taken whole from a single resolved string, with no parameters. It
''' returns 0 on success or -1 on failure, and the affected-row count in myResult does not influence
''' the result. It takes no input, so every call runs the same command against the instance's
''' m_sort_column.
''' </summary>
Public Function WriteErrorLog() As Integer
    'Declare all local variables
    Dim myResult As Integer = 0
    Dim mySqlString As String = ""
    Dim myConnection As SqlCeDataAccess
    Dim ex As Exception
    Dim myMessageLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
    Dim myLogText As System.Text.StringBuilder
    Dim myLogWriter As LogWriter

    'Initialize local variables
    myConnection = New SqlCeDataAccess
    mySqlString = StringResolver.GetString(86815)

    Try
        myResult = myConnection.ExecuteWithParameters(m_sort_column, mySqlString, Nothing)
        Return 0

    Catch ex
        'Log an error for this one
        myMessageLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        myMessageLogStruct.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)
        myMessageLogStruct.MESSAGE_CREATE_DATE = DateTime.Now.ToString.Trim
        myMessageLogStruct.GENERIC_MESSAGE = StringResolver.GetString(86831)
        ' This module name is a different resolved string from the one used by SaveEntry,
        ' FindMessages and LoadModuleNames; RemoveEntries uses this same one.
        myMessageLogStruct.MODULE_NAME = StringResolver.GetString(83809)
        myMessageLogStruct.MODULE_METHOD = StringResolver.GetString(86785)
        myMessageLogStruct.ERROR_EXCEPTION_MESSAGE = ex.Message
        myMessageLogStruct.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace
        ' Only when the database insert of the error itself reports False does this block build a
        ' text entry for LogWriter.
        If Not InsertMessage(myMessageLogStruct) Then
            myLogText = New System.Text.StringBuilder
            myLogWriter = New LogWriter
            myLogText.Append(StringResolver.GetString(83741))
            ' Each line joins a resolved label, a value and the resolved string 83716. The final
            ' ToString.Trim strips leading and trailing whitespace from the whole text only.
            myLogText.Append(StringResolver.GetString(83725) & DateTime.Now.ToString.Trim & StringResolver.GetString(83716))
            myLogText.Append(StringResolver.GetString(83770) & myMessageLogStruct.MODULE_NAME.Trim & StringResolver.GetString(83716))
            myLogText.Append(StringResolver.GetString(83751) & myMessageLogStruct.MODULE_METHOD.Trim & StringResolver.GetString(83716))
            ' Convert.ToString leaves a Nothing message as Nothing, and the & operator treats that
            ' as an empty string, so a missing exception message still produces this line.
            myLogText.Append(StringResolver.GetString(83763) & Convert.ToString(myMessageLogStruct.ERROR_EXCEPTION_MESSAGE) & StringResolver.GetString(83716))
            myLogWriter.WriteLogEntry(myLogText.ToString.Trim)
        End If
        Return -1
    End Try

End Function

''' <summary>
''' Executes one fixed command with a single Int parameter carrying p_DatabaseConnectionKey and
''' returns 0 on success or -1 on failure. The key is bound for any value, including 0 and
''' negatives, with no branching on it as in the query methods. The affected-row count is not
''' returned, so 0 does not tell whether any row matched.
''' </summary>
Public Function RemoveEntries(ByVal p_DatabaseConnectionKey As Integer) As Integer
    'Declare all local variables
    Dim myResult As Integer = 0
    Dim mySqlString As String = ""
    Dim myParametersCollection As System.Collections.ArrayList
    Dim myConnection As SqlCeDataAccess
    Dim myParameters As QueryParameter
    Dim ex As Exception
    Dim myMessageLogStruct As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
    Dim myLogText As System.Text.StringBuilder
    Dim myLogWriter As LogWriter

    'Initialize local variables
    myParametersCollection = New System.Collections.ArrayList
    myConnection = New SqlCeDataAccess
    ' The command is a single resolved string, so the key parameter name bound below, the same one
    ' the other methods use, must match a placeholder in that text.
    mySqlString = StringResolver.GetString(86214)

    'Add Parameters
    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.Int
    myParameters.ParameterName = StringResolver.GetString(6978)
    myParameters.Value = p_DatabaseConnectionKey
    myParametersCollection.Add(myParameters)

    Try
        myResult = myConnection.ExecuteWithParameters(m_sort_column, mySqlString, myParametersCollection)
        Return 0

    Catch ex
        'Log an error for this one
        myMessageLogStruct = New SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct
        myMessageLogStruct.MESSAGE_TYPE_CODE = StringResolver.GetString(17747)
        myMessageLogStruct.MESSAGE_CREATE_DATE = DateTime.Now.ToString.Trim
        ' The generic message and method name differ from WriteErrorLog's, while the type code and
        ' module name are shared with it.
        myMessageLogStruct.GENERIC_MESSAGE = StringResolver.GetString(86091)
        myMessageLogStruct.MODULE_NAME = StringResolver.GetString(83809)
        myMessageLogStruct.MODULE_METHOD = StringResolver.GetString(86185)
        myMessageLogStruct.ERROR_EXCEPTION_MESSAGE = ex.Message
        myMessageLogStruct.ERROR_EXCEPTION_STACK_TRACE = ex.StackTrace
        ' Uses the same file fallback as WriteErrorLog, built from this struct's module, method
        ' and exception message.
        If Not InsertMessage(myMessageLogStruct) Then
            myLogText = New System.Text.StringBuilder
            myLogWriter = New LogWriter
            myLogText.Append(StringResolver.GetString(83741))
            myLogText.Append(StringResolver.GetString(83725) & DateTime.Now.ToString.Trim & StringResolver.GetString(83716))
            myLogText.Append(StringResolver.GetString(83770) & myMessageLogStruct.MODULE_NAME.Trim & StringResolver.GetString(83716))
            myLogText.Append(StringResolver.GetString(83751) & myMessageLogStruct.MODULE_METHOD.Trim & StringResolver.GetString(83716))
            myLogText.Append(StringResolver.GetString(83763) & Convert.ToString(myMessageLogStruct.ERROR_EXCEPTION_MESSAGE) & StringResolver.GetString(83716))
            myLogWriter.WriteLogEntry(myLogText.ToString.Trim)
        End If
        Return -1
    End Try

End Function

''' <summary>
''' Inserts one MessageLogStruct as a row through a parameterized command and returns True on
''' success. It binds seven parameters: database key, type code, generic message, module name,
''' module method, exception message and stack trace. MESSAGE_CREATE_DATE and DATABASE on the struct
''' are not bound. On a database failure it writes a text entry through LogWriter and returns False.
''' </summary>
Public Function InsertMessage(ByVal p_MessageLog As SQLServer.SourceControl.Structures.MessageLog.MessageLogStruct) As Boolean
    'Declare all local variables
    Dim myResult As Integer = 0
    Dim mySqlCeCommand As System.Text.StringBuilder
    Dim myParametersCollection As System.Collections.ArrayList
    Dim myConnection As SqlCeDataAccess
    Dim myParameters As QueryParameter
    Dim ex As Exception
    Dim myLogText As System.Text.StringBuilder
    Dim myLogWriter As LogWriter

    'Initialize local variables
    mySqlCeCommand = New System.Text.StringBuilder
    myParametersCollection = New System.Collections.ArrayList
    myConnection = New SqlCeDataAccess

    'Build the SQL String
    mySqlCeCommand.Append(StringResolver.GetString(86365))
    mySqlCeCommand.Append(StringResolver.GetString(6030))
    mySqlCeCommand.Append(StringResolver.GetString(86343))
    mySqlCeCommand.Append(StringResolver.GetString(86118))
    mySqlCeCommand.Append(StringResolver.GetString(86022))
    mySqlCeCommand.Append(StringResolver.GetString(86063))
    mySqlCeCommand.Append(StringResolver.GetString(86504))
    mySqlCeCommand.Append(StringResolver.GetString(86416))
    mySqlCeCommand.Append(StringResolver.GetString(86451))
    mySqlCeCommand.Append(StringResolver.GetString(86475))
    mySqlCeCommand.Append(StringResolver.GetString(5672))
    mySqlCeCommand.Append(StringResolver.GetString(6120))
    mySqlCeCommand.Append(StringResolver.GetString(5962))
    mySqlCeCommand.Append(StringResolver.GetString(39776))
    mySqlCeCommand.Append(StringResolver.GetString(83246))
    mySqlCeCommand.Append(StringResolver.GetString(83029))
    mySqlCeCommand.Append(StringResolver.GetString(83055))
    mySqlCeCommand.Append(StringResolver.GetString(39848))
    mySqlCeCommand.Append(StringResolver.GetString(83413))
    mySqlCeCommand.Append(StringResolver.GetString(83427))
    mySqlCeCommand.Append(StringResolver.GetString(83384))
    mySqlCeCommand.Append(StringResolver.GetString(5756))

    'Add Parameters
    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.Int
    myParameters.ParameterName = StringResolver.GetString(6978)
    myParameters.Value = p_MessageLog.DATABASE_CONNECTION_KEY
    myParametersCollection.Add(myParameters)

    ' Convert.ToChar needs a string of exactly one character. An empty or longer MESSAGE_TYPE_CODE
    ' raises FormatException, and Nothing raises ArgumentNullException. This conversion runs
    ' before the Try, so such an exception is not caught here.
    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.NChar
    myParameters.ParameterName = StringResolver.GetString(82950)
    myParameters.Size = 1
    myParameters.Value = Convert.ToChar(p_MessageLog.MESSAGE_TYPE_CODE)
    myParametersCollection.Add(myParameters)

    ' Sizes are 500 for the generic message, 150 each for module name and method, and 1000 for the
    ' exception message; the stack trace is bound as NText with no size.
    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.NVarChar
    myParameters.ParameterName = StringResolver.GetString(83258)
    myParameters.Size = 500
    myParameters.Value = p_MessageLog.GENERIC_MESSAGE
    myParametersCollection.Add(myParameters)

    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.NVarChar
    myParameters.ParameterName = StringResolver.GetString(38045)
    myParameters.Size = 150
    myParameters.Value = p_MessageLog.MODULE_NAME
    myParametersCollection.Add(myParameters)

    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.NVarChar
    myParameters.ParameterName = StringResolver.GetString(84683)
    myParameters.Size = 150
    myParameters.Value = p_MessageLog.MODULE_METHOD
    myParametersCollection.Add(myParameters)

    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.NVarChar
    myParameters.ParameterName = StringResolver.GetString(83107)
    myParameters.Size = 1000
    myParameters.Value = p_MessageLog.ERROR_EXCEPTION_MESSAGE
    myParametersCollection.Add(myParameters)

    myParameters = New QueryParameter
    myParameters.DataType = System.Data.SqlDbType.NText
    myParameters.ParameterName = StringResolver.GetString(83077)
    myParameters.Value = p_MessageLog.ERROR_EXCEPTION_STACK_TRACE
    myParametersCollection.Add(myParameters)

    Try
        ' Unlike in the query methods, the command text is not trimmed. myResult is stored, but
        ' any successful execution returns True whatever the row count.
        myResult = myConnection.ExecuteWithParameters(m_sort_column, mySqlCeCommand.ToString, myParametersCollection)
        Return True

    Catch ex
        'Write the error to the log file
        myLogText = New System.Text.StringBuilder
        myLogWriter = New LogWriter
        myLogText.Append(StringResolver.GetString(83741))
        myLogText.Append(StringResolver.GetString(83725) & DateTime.Now.ToString.Trim & StringResolver.GetString(83716))
        ' MODULE_NAME and MODULE_METHOD are trimmed directly, so they must not be Nothing, or this
        ' fallback itself throws from inside the Catch.
        myLogText.Append(StringResolver.GetString(83770) & p_MessageLog.MODULE_NAME.Trim & StringResolver.GetString(83716))
        myLogText.Append(StringResolver.GetString(83751) & p_MessageLog.MODULE_METHOD.Trim & StringResolver.GetString(83716))
        myLogText.Append(StringResolver.GetString(83763) & Convert.ToString(p_MessageLog.ERROR_EXCEPTION_MESSAGE) & StringResolver.GetString(83716))
        myLogWriter.WriteLogEntry(myLogText.ToString.Trim)
        Return False
    End Try

End Function

#End Region

End Class

' Acts as a thin façade that forwards each count or listing request to a per-object-kind scripting
' class. The constructor stores one option value, chosen by the option name. Every Count/List pair
' then builds a fresh helper from scriptOption and returns that helper's integer result unchanged.
' No helper instance is cached between calls, so each call depends only on the stored option and
' the arguments passed in. Count methods give their total back through the ByRef count argument,
' and List methods give theirs back through the ByRef scripts list.
Imports SQLServer.SourceControl.Structures

Friend Class ConnectionWrapper
    ''' <summary>
    ''' Filled by the constructor only when optionName matches the first resolved key; otherwise it
    ''' keeps its empty default.
    ''' </summary>
    Private primaryOption As String = ""
    ''' <summary>
    ''' This value is handed to every helper constructed below, so it is effectively fixed for the
    ''' wrapper's lifetime once the constructor has run.
    ''' </summary>
    Private scriptOption As String = ""

    ''' <summary>
    ''' Routes optionValue into at most one of the two option fields; a name matching neither key
    ''' leaves both empty strings.
    ''' </summary>
    Public Sub New(ByVal optionName As String, ByVal optionValue As String)
        Dim mode As String
        ' Upper-casing and trimming lets names such as " abc " and "ABC" compare alike; a Nothing
        ' optionName throws at this point.
        mode = optionName.ToUpper().Trim()
        If mode = StringResolver.GetString(18610) Then
            Me.primaryOption = optionValue
        ElseIf mode = StringResolver.GetString(19666) Then
            scriptOption = optionValue
        End If
    End Sub

    ''' <summary>
    ''' Delegates to a new FlagSummaryBuilder and returns its default text as-is.
    ''' </summary>
    Public Function GetVersion() As String
        Dim builder As New FlagSummaryBuilder()
        Return builder.GetDefaultText()
    End Function

    ''' <summary>
    ''' Both arguments pass through untyped; any type checking is left to BuildDescription.
    ''' </summary>
    Public Function FormatPair(ByVal first As Object, ByVal second As Object) As String
        Dim builder As New FlagSummaryBuilder()
        Return builder.BuildDescription(first, second)
    End Function

    ''' <summary>
    ''' The exporter fills count through the ByRef parameter, and the function's own return value is
    ''' that exporter's integer result.
    ''' </summary>
    Public Function CountJobs(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New JobQuery(scriptOption)
        Return exporter.CountModifiedTables(connection, count)
    End Function

    ''' <summary>
    ''' Unlike most of the List methods below, connection is ByRef here, so it reaches
    ''' GetModifiedTableScripts by reference.
    ''' </summary>
    Public Function ListJobs(ByRef connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New JobQuery(scriptOption)
        Return exporter.GetModifiedTableScripts(connection, scripts)
    End Function

    Public Function CountLogins(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New ViewScriptExporter(scriptOption)
        Return exporter.CountModifiedViews(connection, count)
    End Function

    ''' <summary>
    ''' connection is ByRef here as well, and scripts is filled by the exporter rather than created
    ''' in this wrapper.
    ''' </summary>
    Public Function ListLogins(ByRef connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New ViewScriptExporter(scriptOption)
        Return exporter.GetModifiedViewScripts(connection, scripts)
    End Function

    Public Function CountRoles(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New ProcedureScriptExporter(scriptOption)
        Return exporter.CountModifiedProcedures(connection, count)
    End Function

    Public Function ListRoles(ByRef connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New ProcedureScriptExporter(scriptOption)
        Return exporter.GetModifiedProcedureScripts(connection, scripts)
    End Function

    ''' <summary>
    ''' The method name differs from the helper it calls; the result and count come from
    ''' ScriptExporter.CountModifiedTriggers.
    ''' </summary>
    Public Function CountTables(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New ScriptExporter(scriptOption)
        Return exporter.CountModifiedTriggers(connection, count)
    End Function

    ''' <summary>
    ''' Reuses ScriptExporter with the same scriptOption as CountTables, so this count and list pair
    ''' share the same configuration.
    ''' </summary>
    Public Function ListTables(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New ScriptExporter(scriptOption)
        Return exporter.ExportTableScripts(connection, scripts)
    End Function

    Public Function CountViews(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New FunctionScriptExporter(scriptOption)
        Return exporter.CountModifiedFunctions(connection, count)
    End Function

    Public Function ListViews(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New FunctionScriptExporter(scriptOption)
        Return exporter.ExportFunctionScripts(connection, scripts)
    End Function

    Public Function CountProcedures(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New UserDefinedTypeScripter(scriptOption)
        Return exporter.CountChangedDataTypes(connection, count)
    End Function

    Public Function ListProcedures(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New UserDefinedTypeScripter(scriptOption)
        Return exporter.ScriptDataTypes(connection, scripts)
    End Function

    ''' <summary>
    ''' The count here comes from ScriptModifiedTableTypes, which receives count ByRef like the
    ''' other count calls.
    ''' </summary>
    Public Function CountTriggers(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New TableTypeScriptExporter(scriptOption)
        Return exporter.ScriptModifiedTableTypes(connection, count)
    End Function

    Public Function ListTriggers(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New TableTypeScriptExporter(scriptOption)
        Return exporter.GetTableTypeScripts(connection, scripts)
    End Function

    Public Function CountIndexes(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New SequenceScriptReader(scriptOption)
        Return exporter.CountModifiedSequences(connection, count)
    End Function

    Public Function ListIndexes(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New SequenceScriptReader(scriptOption)
        Return exporter.GetSequenceScripts(connection, scripts)
    End Function

    Public Function CountFunctions(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New SynonymTracker(scriptOption)
        Return exporter.CountChangedSynonyms(connection, count)
    End Function

    Public Function ListFunctions(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New SynonymTracker(scriptOption)
        Return exporter.ScriptChangedSynonyms(connection, scripts)
    End Function

    Public Function CountSchemas(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New AggregateScriptExporter(scriptOption)
        Return exporter.ExportChangedAggregates(connection, count)
    End Function

    Public Function ListSchemas(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New AggregateScriptExporter(scriptOption)
        Return exporter.ExportAggregateScripts(connection, scripts)
    End Function

    ''' <summary>
    ''' The same forwarding pattern is used with ScriptExporter2, and a fresh instance is created
    ''' per call.
    ''' </summary>
    Public Function CountUsers(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New ScriptExporter2(scriptOption)
        Return exporter.ExportScriptsCount(connection, count)
    End Function

    Public Function ListUsers(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New ScriptExporter2(scriptOption)
        Return exporter.ExportScripts(connection, scripts)
    End Function

    Public Function CountAssemblies(ByVal connection As DatabaseConnectionStructure, ByRef count As Integer) As Integer
        Dim exporter As New QueueScriptExporter(scriptOption)
        Return exporter.CountModifiedQueues(connection, count)
    End Function

    Public Function ListAssemblies(ByVal connection As DatabaseConnectionStructure, ByRef scripts As ArrayList) As Integer
        Dim exporter As New QueueScriptExporter(scriptOption)
        Return exporter.ExportQueueScripts(connection, scripts)
    End Function

    ''' <summary>
    ''' Takes no ByRef output and returns whatever TestConnection reports for the given connection.
    ''' </summary>
    Public Function CountObjects(ByVal connection As DatabaseConnectionStructure) As Integer
        Dim tester As New ServerConnectionTester(scriptOption)
        Return tester.TestConnection(connection)
    End Function
End Class

Imports System.Data.SqlServerCe
Imports SQLServer.SourceControl.Structures

Public Class DataAccessTests

    Private Shared Function NameParameter(ByVal value As String) As ArrayList
        Dim parameter As New QueryParameter With {.ParameterName = "REPOSITORY_NAME", .DataType = SqlDbType.NVarChar, .Size = 150, .Value = value}
        Return New ArrayList From {parameter}
    End Function

    ''' <summary>
    ''' Runs on its own call with the connection string instead of the test's connection. So it
    ''' counts after that connection is closed and sees only what the two transactions left behind.
    ''' </summary>
    Private Shared Function CountNamed(ByVal data As SqlCeDataAccess, ByVal db As TestDatabase, ByVal name As String) As Integer
        Return CInt(data.QueryScalarWithParameters(db.ConnectionString, "SELECT COUNT(*) FROM [Repositories] WHERE REPOSITORY_NAME = @REPOSITORY_NAME", NameParameter(name)))
    End Function

    <Fact>
    Public Sub RowsWrittenInATransactionStayAfterCommitAndGoAfterRollback()
        Dim db As New TestDatabase()
        Dim data As New SqlCeDataAccess()
        Const insert As String = "INSERT INTO [Repositories] (REPOSITORY_NAME) VALUES (@REPOSITORY_NAME)"

        ' One connection carries both transactions in turn: the second begins on the same
        ' connection after the first is committed.
        Dim connection As SqlCeConnection = data.CreateConnection(db.ConnectionString)
        Dim transaction As SqlCeTransaction = data.BeginTransaction(connection)
        ' 1 is the affected-row count for the single inserted row.
        Assert.Equal(1, data.ExecuteNonQueryWithParameters(connection, transaction, insert, NameParameter("kept")))
        data.CommitTransaction(transaction)
        transaction = data.BeginTransaction(connection)
        data.ExecuteNonQueryWithParameters(connection, transaction, insert, NameParameter("dropped"))
        data.RollbackTransaction(transaction)
        connection.Close()

        Assert.Equal(1, CountNamed(data, db, "kept"))
        Assert.Equal(0, CountNamed(data, db, "dropped"))
        ' With only "kept" left, the unfiltered select has one row, and the scalar is that row's
        ' name. Nothing is passed as the parameter list because the statement binds no parameters.
        Assert.Equal("kept", data.QueryScalarWithParameters(db.ConnectionString, "SELECT REPOSITORY_NAME FROM [Repositories]", Nothing))
    End Sub

    <Fact>
    Public Sub ABrokenStatementRaisesSqlCeException()
        Dim db As New TestDatabase()
        ' [NoSuchTable] is not in the shipped schema, so running the statement must surface as
        ' SqlCeException and not as some other exception type.
        Assert.Throws(Of SqlCeException)(Sub() Call New SqlCeDataAccess().ExecuteWithParameters(db.ConnectionString, "INSERT INTO [NoSuchTable] VALUES (1)", Nothing))
    End Sub

    ''' <summary>
    ''' Each repository gets its own .sdf named after it inside the test's folder. Folder already
    ''' ends with a directory separator, so the name is appended directly.
    ''' </summary>
    Private Shared Function Definition(ByVal db As TestDatabase, ByVal name As String, ByVal description As String) As RepositoryDefinitionStructure
        Return New RepositoryDefinitionStructure With {
            .REPOSITORY_NAME = name, .REPOSITORY_DESCRIPTION = description, .REPOSITORY_PASSWORD = "",
            .REPOSITORY_DIRECTORY_PATH = db.Folder, .REPOSITORY_CONNECTION_STRING = "Data Source=" & db.Folder & name & ".sdf"}
    End Function

    <Fact>
    Public Sub RepositoriesAreCreatedListedLoadedUpdatedAndDeleted()
        Dim db As New TestDatabase()
        Dim creator As New RepositoryCreator(db.ConnectionString)
        Dim message As String = ""
        Dim list As New ArrayList()

        ' Zeta is created before Alpha. The listing assertions below therefore expect the list in
        ' name order, not creation order.
        Assert.Equal(1, creator.CreateRepository(Definition(db, "Zeta", "second"), message))
        Assert.Equal(1, creator.CreateRepository(Definition(db, "Alpha", "first"), message))
        Assert.Equal(2, creator.ListRepositories(list, message))
        Dim alpha As RepositoryDefinitionStructure = DirectCast(list(0), RepositoryDefinitionStructure)
        Assert.Equal("Alpha", alpha.REPOSITORY_NAME)
        Assert.Equal("Zeta", DirectCast(list(1), RepositoryDefinitionStructure).REPOSITORY_NAME)

        Dim loaded As New RepositoryDefinitionStructure()
        ' LoadRepository reports success as 0, while CreateRepository and UpdateRepository return
        ' 1. The key comes from the listed entry.
        Assert.Equal(0, creator.LoadRepository(alpha.KEY, loaded, message))
        Assert.Equal("first", loaded.REPOSITORY_DESCRIPTION)
        Assert.Equal(db.Folder, loaded.REPOSITORY_DIRECTORY_PATH)

        loaded.REPOSITORY_DESCRIPTION = "changed"
        loaded.REPOSITORY_NAME = "Renamed"
        Assert.Equal(1, creator.UpdateRepository(loaded, message))
        creator.LoadRepository(alpha.KEY, loaded, message)
        Assert.Equal("changed", loaded.REPOSITORY_DESCRIPTION)
        ' The name is still "Alpha" after the update, so UpdateRepository is expected to store the
        ' new description but not the new name.
        Assert.Equal("Alpha", loaded.REPOSITORY_NAME)

        ' The same list object is reused, and the assertions expect it to hold only Zeta
        ' afterwards, not the earlier two entries as well.
        Assert.Equal(0, creator.DeleteRepository(alpha.KEY, message))
        Assert.Equal(1, creator.ListRepositories(list, message))
        Assert.Equal("Zeta", DirectCast(list(0), RepositoryDefinitionStructure).REPOSITORY_NAME)
    End Sub

    <Fact>
    Public Sub PreparingARepositoryWhoseFileExistsKeepsThatFile()
        Dim db As New TestDatabase()
        Dim message As String = ""
        Dim existing As RepositoryDefinitionStructure = Definition(db, "Kept", "existing")
        existing.REPOSITORY_DIRECTORY_PATH = db.Folder & "\"
        Dim file As String = existing.REPOSITORY_DIRECTORY_PATH & "Kept.sdf"
        IO.File.WriteAllText(file, "stored scripts")

        ' -2 is the result expected when the repository's file is already there. The next
        ' assertion checks that the file's content is unchanged rather than replaced by a new
        ' database.
        Assert.Equal(-2, New RepositoryDatabase(db.ConnectionString).PrepareRepository(existing, message))
        Assert.Equal("stored scripts", IO.File.ReadAllText(file))
    End Sub

End Class

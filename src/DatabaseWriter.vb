' Runs parameterised SQL Server Compact commands inside a transaction that the caller carries
' across calls. ExecuteWithTransaction opens a connection and transaction on first use and hands
' both back through its ByRef arguments. The caller passes them into later calls and ends the unit
' of work with CommitAndClose or RollbackAndClose, which also close and dispose both objects.
Imports System.Data.SqlServerCe

Friend Class DatabaseWriter
    Private mConnectionString As String = ""

    Friend Sub New(connectionString As String)
        mConnectionString = connectionString
    End Sub

    Friend Function ExecuteWithTransaction(sql As String, ByRef parameters As ArrayList, ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer
        Dim result As Integer = 0
        Dim dataAccess As New SqlCeDataAccess
        Dim settings As New SettingsStore

        ' Only a Nothing transaction starts a new connection. Otherwise the passed connection is
        ' used as it is, so it must be the one that owns that transaction.
        If transaction Is Nothing Then
            connection = dataAccess.CreateConnection(mConnectionString)
            transaction = dataAccess.BeginTransaction(connection)
            settings.Connection = connection
            settings.Transaction = transaction
        End If

        Try
            result = dataAccess.ExecuteNonQueryWithParameters(connection, transaction, sql, parameters)
        Catch ex As Exception
            ' A failed command rolls the transaction back before the error is rethrown; if the
            ' rollback itself fails, that error replaces the original one.
            Try
                dataAccess.RollbackTransaction(transaction)
            Catch rollbackEx As Exception
                Throw rollbackEx
            End Try
            Throw ex
        End Try

        Return result
    End Function

    Friend Function CommitAndClose(ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer
        Dim dataAccess As New SqlCeDataAccess
        Try
            ' The commit comes before Close and Dispose so the work finishes while the connection
            ' is still open; the function always returns 0.
            dataAccess.CommitTransaction(transaction)
            dataAccess = Nothing
            connection.Close()
            connection.Dispose()
            transaction.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
        Return 0
    End Function

    Friend Function RollbackAndClose(ByRef connection As SqlCeConnection, ByRef transaction As SqlCeTransaction) As Integer
        Dim dataAccess As New SqlCeDataAccess
        Try
            dataAccess.RollbackTransaction(transaction)
            dataAccess = Nothing
            connection.Close()
            connection.Dispose()
            transaction.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
        Return 0
    End Function
End Class

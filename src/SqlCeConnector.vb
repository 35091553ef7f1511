' Opens SQL Server Compact connections from a connection string held by each connector instance.
Imports System.Data.SqlServerCe

Class SqlCeConnector
#Region "constructor"
    Friend Sub New(ByVal pDBString As String)
        ' The string is trimmed once here, so surrounding spaces never reach the connection.
        DBString = pDBString.Trim()

    End Sub
#End Region

#Region "properties"
    Private DBString As String = ""
#End Region

#Region "method function"

#Region "SqlCe"
    Friend Sub Open(ByRef pconn As SqlCeConnection)
        Try
            ' The new open connection goes back through the ByRef argument, and the caller owns
            ' and must close it.
            pconn = New SqlCeConnection(DBString)
            pconn.Open()
        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region
#End Region


End Class

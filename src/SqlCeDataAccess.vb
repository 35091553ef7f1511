' Runs SQL against a SQL Server Compact database, either on a connection opened per call or on a
' connection and transaction supplied by the caller. The reader methods open their own connection
' and hand it to the returned reader, which closes it when the reader is closed. The statement
' methods take a connection and an optional transaction, so several calls can share one
' transaction. Such a connection comes from CreateConnection and a transaction from
' BeginTransaction, and CommitTransaction or RollbackTransaction ends it. ExecuteBatch runs a list
' of CommandRequest items in one transaction. Parameter lists are ArrayLists of QueryParameter,
' copied into SqlCeParameter objects in list order.
Imports System.Data.SqlServerCe

Class SqlCeDataAccess
#Region "Constructor"
    Sub New()

    End Sub

    Public Sub New(ByVal pDBName As String)
        DBName = pDBName

    End Sub
#End Region

#Region "Properties"
    Private DBName As String = ""
    Private sqlcetr As SqlCeTransaction
#End Region

#Region "Methods Class"

    ''' <summary>
    ''' The caller must close the returned reader. CommandBehavior.CloseConnection then closes the
    ''' connection opened here, which is not kept anywhere else. If the query fails, the connection
    ''' is closed before the exception leaves.
    ''' </summary>
    Public Function QueryReader(ByVal pDBPath As String, ByVal pSQL As String) As SqlCeDataReader
        Dim vrtn As SqlCeDataReader = Nothing
        Dim vconn As SqlCeConnection = Nothing
        Dim vcommand As SqlCeCommand = Nothing

        Try
            ' The connection comes back through the ByRef argument; if opening fails, vconn stays
            ' Nothing and the Finally block has nothing to close.
            sqlCe_Connect(pDBPath, vconn)

            '-- Buat Command
            vcommand = New SqlCeCommand(pSQL, vconn)
            vcommand.CommandType = CommandType.Text

            '-- Eksekusi Query Command 
            vrtn = vcommand.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            If vcommand IsNot Nothing Then
                vcommand.Dispose()
            End If
            ' When no reader was returned, nothing else owns the connection, so it is closed here.
            If vrtn Is Nothing AndAlso vconn IsNot Nothing Then
                vconn.Close()
            End If
        End Try

        Return vrtn
    End Function

    ''' <summary>
    ''' Same ownership rule as QueryReader: the caller closes the returned reader, and that closes
    ''' the connection; on failure the connection is closed here. A Nothing pSqlState runs the query
    ''' with no parameters.
    ''' </summary>
    Public Function QueryReaderWithParameters(ByVal pDBPath As String, ByVal pSQL As String, ByRef pSqlState As ArrayList) As SqlCeDataReader
        Dim vtemp As DataSet = Nothing
        Dim vrtn As SqlCeDataReader = Nothing
        Dim vconn As SqlCeConnection = Nothing
        Dim vcommand As SqlCeCommand = Nothing
        Dim vsqlParam As SqlCeParameter

        Try
            sqlCe_Connect(pDBPath, vconn)
            '-- Buat Command
            vcommand = New SqlCeCommand(pSQL, vconn)
            vcommand.CommandType = CommandType.Text

            '-- Tambah Parameter
            If pSqlState IsNot Nothing Then
                Dim v As QueryParameter
                Dim vit As IEnumerator
                vit = pSqlState.GetEnumerator

                ' Each element must be a QueryParameter; the conversion on the next line throws on
                ' any other type, and the failure path then closes the connection.
                Do While vit.MoveNext
                    v = vit.Current
                    With v
                        ' Direction is always Input from QueryParameter, so no output values come
                        ' back through the list.
                        vsqlParam = New SqlCeParameter(.ParameterName, .DataType)
                        vsqlParam.Direction = .Direction
                        vsqlParam.Value = .Value
                        vsqlParam.Size = .Size
                    End With
                    vcommand.Parameters.Add(vsqlParam)
                Loop
            End If

            '-- Eksekusi Query Command 
            vrtn = vcommand.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            If vcommand IsNot Nothing Then
                vcommand.Dispose()
            End If
            ' When no reader was returned, nothing else owns the connection, so it is closed here.
            If vrtn Is Nothing AndAlso vconn IsNot Nothing Then
                vconn.Close()
            End If
        End Try

        Return vrtn
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query gives no rows. The
    ''' reader closes the connection it opened. If pSqlState is Nothing, the query runs with no
    ''' parameters.
    ''' </summary>
    Public Function QueryScalarWithParameters(ByVal pDBPath As String, ByVal pSQL As String, ByRef pSqlState As ArrayList) As Object
        Dim vrtn As Object = Nothing
        Dim vreader As SqlCeDataReader = QueryReaderWithParameters(pDBPath, pSQL, pSqlState)

        Try
            If vreader.Read() Then
                ' A NULL in the first column comes back as DBNull.Value, not Nothing, so callers
                ' must check for both.
                vrtn = vreader(0)
            End If
        Finally
            ' Closing the reader also closes its connection, because the reader was opened with
            ' CommandBehavior.CloseConnection.
            vreader.Close()
        End Try

        Return vrtn
    End Function

    ''' <summary>
    ''' Runs one statement on its own connection, outside any caller's transaction, and returns the
    ''' number of rows affected. If parSQL is Nothing, it runs with no parameters.
    ''' </summary>
    Public Function ExecuteWithParameters(ByVal pDBPath As String, ByVal pSQL As String, ByRef parSQL As ArrayList) As Integer
        Dim vconn As SqlCeConnection = CreateConnection(pDBPath)

        Try
            Return ExecuteNonQueryWithParameters(vconn, Nothing, pSQL, parSQL)
        Finally
            ' Close and Dispose run whether the statement succeeds or throws, so the connection
            ' opened above never outlives the call.
            vconn.Close()
            vconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs pSQL on the caller's connection within pTrans, which may be Nothing, and returns the
    ''' first column of the first row; the connection stays open for further calls.
    ''' </summary>
    Public Function ExecuteScalar(ByVal pConn As SqlCeConnection, _
                         ByVal pTrans As SqlCeTransaction, ByVal pSQL As String) As Object
        Dim vrtn As Object
        Dim vcommand As SqlCeCommand = Nothing

        Try
            vcommand = New SqlCeCommand(pSQL, pConn)
            vcommand.Transaction = pTrans
            vcommand.CommandType = CommandType.Text

            vrtn = vcommand.ExecuteScalar()
        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            vcommand.Dispose()
        End Try

        Return vrtn
    End Function

    ''' <summary>
    ''' Returns the count of rows changed by pSQL on the caller's open connection; pTrans may be
    ''' Nothing for work outside a transaction, and the connection is left open.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal pConn As SqlCeConnection, _
                         ByVal pTrans As SqlCeTransaction, _
                         ByVal pSQL As String) As Integer
        Dim vrtn As Integer = 0
        Dim vcommand As SqlCeCommand = Nothing

        Try
            vcommand = New SqlCeCommand(pSQL, pConn)
            vcommand.Transaction = pTrans
            vcommand.CommandType = CommandType.Text
            vrtn = vcommand.ExecuteNonQuery()
        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            vcommand.Dispose()
        End Try

        Return vrtn
    End Function

    ''' <summary>
    ''' The parameterized form of ExecuteNonQuery: parSQL holds QueryParameter items added in list
    ''' order, and Nothing adds none; the caller still owns the connection and transaction.
    ''' </summary>
    Public Function ExecuteNonQueryWithParameters(ByVal pConn As SqlCeConnection, _
                   ByVal pTrans As SqlCeTransaction, _
                   ByVal pSQL As String, _
                    ByRef parSQL As ArrayList) As Integer
        Dim v As Integer = 0
        Dim vcommand As SqlCeCommand = Nothing
        Dim vsqlParam As SqlCeParameter
        Try
            '-- Buat Command
            vcommand = New SqlCeCommand(pSQL, pConn)
            vcommand.Transaction = pTrans
            vcommand.CommandType = CommandType.Text

            '-- Tambah Parameter
            If parSQL IsNot Nothing Then
                Dim vv As QueryParameter
                Dim vit As IEnumerator
                vit = parSQL.GetEnumerator

                Do While vit.MoveNext
                    vv = vit.Current
                    With vv
                        vsqlParam = New SqlCeParameter(.ParameterName, .DataType)
                        vsqlParam.Direction = .Direction
                        vsqlParam.Value = .Value
                        vsqlParam.Size = .Size
                    End With
                    vcommand.Parameters.Add(vsqlParam)
                Loop
            End If

            '-- Eksekusi Query Command 
            v = vcommand.ExecuteNonQuery()

        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            vcommand.Dispose()
        End Try

        Return v
    End Function
    ''' <summary>
    ''' Runs every CommandRequest in parSQL, in list order, on one new connection and transaction. A
    ''' failure in any statement rolls back the earlier ones and rethrows; otherwise all are
    ''' committed together. Each item's RowsAffected is set as it runs.
    ''' </summary>
    Public Sub ExecuteBatch(ByVal pDBPath As String, ByRef parSQL As ArrayList)
        Dim vconn As SqlCeConnection = Nothing
        Dim vt As SqlCeTransaction = Nothing
        Dim vlbAbort As Boolean = False

        Try
            sqlCe_Connect(pDBPath, vconn)
            vt = vconn.BeginTransaction()
            Dim v As CommandRequest
            Dim vit As IEnumerator
            vit = parSQL.GetEnumerator

            Do While vit.MoveNext
                v = vit.Current
                ' GETDATE() is matched case-sensitively on the original text, while CAST, NEWID()
                ' and SUATAN are matched after ToUpper; for example, text containing only
                ' getdate() does not match, but cast( does.
                If v.CommandText.IndexOf("GETDATE()") > -1 _
                    Or v.CommandText.ToUpper.IndexOf("CAST") > -1 _
                    Or v.CommandText.ToUpper.IndexOf("NEWID()") > -1 _
                    Or v.CommandText.ToUpper.IndexOf("SUATAN") > -1 Then
                    ' Only a matched statement with an empty parameter list skips parameter
                    ' binding; a matched statement with parameters takes the same call as the Else
                    ' branch.
                    If v.Parameters.Count = 0 Then  'tabel yg pake value(getdate()), value(newid) dan value(suatan)
                        v.RowsAffected = ExecuteNonQuery(vconn, vt, v.CommandText)
                    Else                        'pastikan tabel yg sedang berjalan bukan tabel yg pake value(getdate()), value(newid) dan value(suatan)
                        v.RowsAffected = ExecuteNonQueryWithParameters(vconn, vt, v.CommandText, v.Parameters)
                    End If
                Else
                    v.RowsAffected = ExecuteNonQueryWithParameters(vconn, vt, v.CommandText, v.Parameters)
                End If
            Loop
        Catch ex As SqlCeException
            ' The flag stops the Finally block from committing a transaction that has just been
            ' rolled back.
            vlbAbort = True
            ' vt is still Nothing when opening the connection or starting the transaction failed,
            ' and then there is nothing to roll back.
            If vt IsNot Nothing Then
                vt.Rollback()
            End If
            Throw ex

        Catch ex As Exception
            vlbAbort = True
            If vt IsNot Nothing Then
                vt.Rollback()
            End If
            Throw ex
        Finally
            ' The flag is still False only when no exception occurred, so every statement in the
            ' list has succeeded.
            If vlbAbort = False Then
                vt.Commit()
            End If
            If vconn IsNot Nothing Then
                vconn.Close()
                vconn.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection using pDBPath as the connection string and returns it through pConn; the
    ''' caller owns it from then on.
    ''' </summary>
    Private Sub sqlCe_Connect(ByVal pDBPath As String, ByRef pConn As SqlCeConnection)
        Dim vcls As SqlCeConnector

        vcls = New SqlCeConnector(pDBPath)
        Try
            vcls.Open(pConn)
        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The caller owns the returned open connection and must close it after passing it to
    ''' ExecuteScalar, ExecuteNonQuery or ExecuteNonQueryWithParameters.
    ''' </summary>
    Public Function CreateConnection(ByVal pDBPath As String) As SqlCeConnection
        Dim vconn As SqlCeConnection = Nothing
        sqlCe_Connect(pDBPath, vconn)
        Return vconn
    End Function

    ''' <summary>
    ''' Starts a transaction on an already open connection. Pass it, together with that same
    ''' connection, to the statement methods, then end it with CommitTransaction or
    ''' RollbackTransaction.
    ''' </summary>
    Public Function BeginTransaction(ByRef pConn As SqlCeConnection) As SqlCeTransaction
        Dim vtrn As SqlCeTransaction
        vtrn = pConn.BeginTransaction()
        Return vtrn
    End Function

    Public Sub CommitTransaction(ByRef pTrans As SqlCeTransaction)
        Try
            pTrans.Commit()
        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub RollbackTransaction(ByRef pTrans As SqlCeTransaction)
        Try
            pTrans.Rollback()
        Catch ex As SqlCeException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#Region "Helper"
    Public Function ToDoubleQuotes(ByVal pValor As String) As String
        ' Replaces every single quote with a double quote; for example, it's becomes it"s.
        Return pValor.Replace("'"c, """"c)

    End Function

    Public Function ToSingleQuotes(ByVal pValor As String) As String
        Return pValor.Replace(""""c, "'"c)

    End Function
#End Region

#End Region

End Class

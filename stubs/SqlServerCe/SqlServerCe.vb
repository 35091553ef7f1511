' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which is Windows-only. It holds only the
' members the project calls and hands each call on to SQLite through Mono.Data.Sqlite: a ".sdf" file
' here is a SQLite database file. A password in the connection string is ignored (no encryption).
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    ''' <summary>Raised for every SQLite error, so callers' Catch ex As SqlCeException still holds.</summary>
    Public Class SqlCeException
        Inherits Common.DbException

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>Hands calls on to SQLite and turns its errors into SqlCeException.</summary>
    Friend Module HandOn
        Function Run(Of T)(ByVal work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, ex)
            End Try
        End Function

        Sub RunSub(ByVal work As Action)
            Run(Function()
                    work()
                    Return True
                End Function)
        End Sub

        ''' <summary>"Data Source=C:\dir\name.sdf;Password=x" gives "C:/dir/name.sdf" on Unix.</summary>
        Function FilePath(ByVal connectionString As String) As String
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            If Not builder.ContainsKey("Data Source") Then Return ""
            Return CStr(builder("Data Source")).Trim().Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Module

    Public Class SqlCeConnection
        Implements IDisposable
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New()
            Inner = New SqliteConnection()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = FilePath(connectionString)
            builder.FailIfMissing = True
            Inner = New SqliteConnection(builder.ToString())
        End Sub

        Public Sub Open()
            RunSub(AddressOf Inner.Open)
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub

        Public Function BeginTransaction() As SqlCeTransaction
            Return New SqlCeTransaction(Run(Function() Inner.BeginTransaction()))
        End Function
    End Class

    Public Class SqlCeTransaction
        Implements IDisposable
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal inner As SqliteTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            RunSub(AddressOf Inner.Commit)
        End Sub

        Public Sub Rollback()
            RunSub(AddressOf Inner.Rollback)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeParameter
        Friend ReadOnly Inner As New SqliteParameter()

        Public Sub New(ByVal name As String, ByVal type As SqlDbType)
            Inner.ParameterName = name
            Select Case type
                Case SqlDbType.Int : Inner.DbType = DbType.Int32
                Case SqlDbType.DateTime : Inner.DbType = DbType.DateTime
                ' Every other SqlDbType, such as Bit, BigInt or Float, is also given to SQLite as
                ' a string in this stub, unlike SQL Server Compact, which keeps the type the
                ' parameter was made with.
                Case Else : Inner.DbType = DbType.String ' NVarChar, NChar, NText
            End Select
        End Sub

        Public Property Direction As ParameterDirection
            Get
                Return Inner.Direction
            End Get
            Set(ByVal value As ParameterDirection)
                Inner.Direction = value
            End Set
        End Property

        Public Property Value As Object
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As Object)
                Inner.Value = value
            End Set
        End Property

        Public Property Size As Integer
            Get
                Return Inner.Size
            End Get
            Set(ByVal value As Integer)
                Inner.Size = value
            End Set
        End Property
    End Class

    Public Class SqlCeParameterCollection
        Private ReadOnly _command As SqliteCommand

        Friend Sub New(ByVal command As SqliteCommand)
            _command = command
        End Sub

        Public Sub Add(ByVal parameter As SqlCeParameter)
            _command.Parameters.Add(parameter.Inner)
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Private ReadOnly _inner As SqliteCommand
        Private _transaction As SqlCeTransaction

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            ' SQL Server Compact's identity column becomes SQLite's self-numbering key.
            commandText = Text.RegularExpressions.Regex.Replace(commandText, "\bINT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY\b", "INTEGER PRIMARY KEY AUTOINCREMENT", Text.RegularExpressions.RegexOptions.IgnoreCase)
            _inner = New SqliteCommand(commandText, connection.Inner)
            Parameters = New SqlCeParameterCollection(_inner)
        End Sub

        Public ReadOnly Property Parameters As SqlCeParameterCollection

        Public Property CommandType As CommandType
            Get
                Return _inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                _inner.CommandType = value
            End Set
        End Property

        Public Property Transaction As SqlCeTransaction
            Get
                Return _transaction
            End Get
            Set(ByVal value As SqlCeTransaction)
                _transaction = value
                _inner.Transaction = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlCeDataReader
            Return New SqlCeDataReader(Run(Function() _inner.ExecuteReader(behavior)))
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function() _inner.ExecuteScalar())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function() _inner.ExecuteNonQuery())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeDataReader
        Implements IDisposable
        Private ReadOnly _inner As SqliteDataReader

        Friend Sub New(ByVal inner As SqliteDataReader)
            _inner = inner
        End Sub

        Public Function Read() As Boolean
            Return Run(Function() _inner.Read())
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _inner(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return _inner(ordinal)
            End Get
        End Property

        Public Sub Close()
            _inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeEngine
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Property LocalConnectionString As String

        ''' <summary>Makes an empty database file; an existing file is an error, not overwritten.</summary>
        Public Sub CreateDatabase()
            Dim file As String = FilePath(LocalConnectionString)
            If IO.File.Exists(file) Then Throw New SqlCeException("The database file already exists: " & file, Nothing)
            SqliteConnection.CreateFile(file)
        End Sub

        ''' <summary>
        ''' Compacts the local database in place; when the destination names a data source, the
        ''' compacted file is then copied there. An empty data source (with only a password) means
        ''' in place.
        ''' </summary>
        Public Sub Compact(ByVal destinationConnectionString As String)
            Dim destination As String = ""
            If destinationConnectionString IsNot Nothing Then destination = FilePath(destinationConnectionString)
            Using connection As New SqlCeConnection(LocalConnectionString)
                connection.Open()
                Using command As New SqlCeCommand("VACUUM", connection)
                    command.ExecuteNonQuery()
                End Using
            End Using
            ' SQL Server Compact writes the compacted database to the destination and leaves the
            ' local file as it was; this stub vacuums the local file itself first and then copies
            ' it, so the source is always changed.
            If destination.Length > 0 Then IO.File.Copy(FilePath(LocalConnectionString), destination)
        End Sub
    End Class

End Namespace

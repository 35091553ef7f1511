Namespace SQLServer.SourceControl.Structures

    ''' <summary>
    ''' The Database Connection Structure
    ''' </summary>
    Public Structure DatabaseConnectionStructure

#Region "Properties"
        ''' <summary>
        ''' The Database Connection Key
        ''' </summary>
        Public Property KEY As Integer

        ''' <summary>
        ''' The Server which holds the SQL Database
        ''' </summary>
        Public Property SERVER As String

        ''' <summary>
        ''' The SQL Server Instance which holds the SQL Database
        ''' </summary>
        Public Property SQL_SERVER_INSTANCE As String

        ''' <summary>
        ''' The Project Database
        ''' </summary>
        Public Property DATABASE As String

        ''' <summary>
        ''' When Y this indicates that the Database Connection uses Windows Authentication
        ''' </summary>
        Public Property WINDOWS_AUTHENTICATION As Char

        ''' <summary>
        ''' The user_id used as part of the connection string to the databases
        ''' </summary>
        Public Property USER_ID As String

        ''' <summary>
        ''' The password used as part of the connection string to the database
        ''' </summary>
        Public Property PASSWORD As String

        ''' <summary>
        ''' Comments associated with the database connection
        ''' </summary>
        Public Property COMMENTS As String

#End Region

#Region "Constructors"

#End Region



    End Structure

End Namespace

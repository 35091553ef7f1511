' Checks a DatabaseConnectionStructure field by field in a fixed order and stops at the first
' failure, returning False and putting a message in the ByRef ValidationMessage. Server and
' database names must be non-blank in all cases. Format checks through NameValidator run only when
' the storage setting read at construction equals "FILESYSTEM", ignoring case. User and password
' checks run only when the connection uses SQL authentication. Because of the order, a connection
' with several problems reports only the first one, for example a blank server before a blank
' database.
Imports System.Configuration
Imports SQLServer.SourceControl.Structures
Imports SQLServer.SourceControl.Enumerations

Class ConnectionValidator
    ''' <summary>
    ''' Read once per instance in the constructor and compared to "FILESYSTEM" with ToUpper, so
    ''' "FileSystem" also turns on the format checks.
    ''' </summary>
    Private internalDataStorageEngine As String

    Public Sub New()
        Dim settingsContainer As New SettingsStore
        Me.internalDataStorageEngine = settingsContainer.DatabaseName
    End Sub

    Public Function ValidateConnection(ByVal DatabaseConnection As DatabaseConnectionStructure, ByRef ValidationMessage As String) As Boolean
        Dim StringValidator As New NameValidator

        ' Trimming first means a whitespace-only value such as "   " is treated as empty and
        ' rejected.
        If DatabaseConnection.SERVER.Trim.Length = 0 Then
            ValidationMessage = "Server name cannot be empty."
            Return False
        End If

        If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
            If StringValidator.ValidateName(DatabaseConnection.SERVER.Trim) = False Then
                ValidationMessage = "Server name was not of a valid format."
                Return False
            End If
        End If

        ' The instance name is optional, so a blank value skips its format check and the
        ' connection can still pass.
        If DatabaseConnection.SQL_SERVER_INSTANCE.Trim.Length > 0 Then
            If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
                If StringValidator.ValidateName(DatabaseConnection.SQL_SERVER_INSTANCE.Trim) = False Then
                    ValidationMessage = "SQL Server Instance name was not of a valid format."
                    Return False
                End If
            End If
        End If

        If DatabaseConnection.DATABASE.Trim.Length = 0 Then
            ValidationMessage = "Database name cannot be empty."
            Return False
        End If

        If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
            If StringValidator.ValidateName(DatabaseConnection.DATABASE.Trim) = False Then
                ValidationMessage = "Database name was not of a valid format."
                Return False
            End If
        End If

        ' The flag is a single Char compared against the SQL_AUTHENTICATION enum member converted
        ' to Char, so any other value skips all credential checks and goes straight to success.
        If DatabaseConnection.WINDOWS_AUTHENTICATION.Equals(Convert.ToChar(DatabaseConnectionWindowsOrSQLAuthentication.SQL_AUTHENTICATION)) Then
            If DatabaseConnection.USER_ID.Trim.Length = 0 Then
                ValidationMessage = "SQL Server Authentication Username cannot be empty."
                Return False
            End If

            If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
                If StringValidator.ValidateName(DatabaseConnection.USER_ID.Trim) = False Then
                    ValidationMessage = "SQL Server Authentication Username was not of a valid format."
                    Return False
                End If
            End If

            If DatabaseConnection.PASSWORD.Trim.Length = 0 Then
                ValidationMessage = "Password cannot be empty."
                Return False
            End If

            ' Quotes and semicolons are rejected whatever the storage setting is, so "ab;c" fails
            ' here before ValidatePassword is reached.
            If DatabaseConnection.PASSWORD.Trim.IndexOf("'") > -1 Or DatabaseConnection.PASSWORD.Trim.IndexOf(";") > -1 Then
                ValidationMessage = "Password contains invalid special characters such as ',;'."
                Return False
            End If

            If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
                If StringValidator.ValidatePassword(DatabaseConnection.PASSWORD.Trim) = False Then
                    ValidationMessage = "Password was not of a valid format. It should contain valid Ascii characters. It should not contain '['."
                    Return False
                End If
            End If
        End If

        ' Reached only when every applicable check passed, and in that case ValidationMessage is
        ' left as the caller passed it.
        Return True
    End Function
End Class

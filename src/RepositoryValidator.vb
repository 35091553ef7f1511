' Checks a RepositoryDefinitionStructure in a fixed order, stopping at the first failure and
' returning False with a message in the ByRef ValidationMessage. The directory path, name and
' description must be non-blank in all cases. The formats of the name, password and description
' are checked with NameValidator only when the storage setting captured at construction equals
' "FILESYSTEM", ignoring case. The password is optional.
Imports System.ComponentModel
Imports System.Configuration
Imports SQLServer.SourceControl.Structures

Class RepositoryValidator
    ''' <summary>
    ''' Taken from SettingsStore.DatabaseName in the constructor and compared case-insensitively to
    ''' "FILESYSTEM" before each format check.
    ''' </summary>
    Private internalDataStorageEngine As String

    Public Sub New()
        Dim settingsContainer As New SettingsStore
        Me.internalDataStorageEngine = settingsContainer.DatabaseName
    End Sub

    Public Function ValidateRepository(ByRef RepositoryDefinition As RepositoryDefinitionStructure, ByRef ValidationMessage As String) As Boolean
        Dim StringValidator As New NameValidator

        ' The path is only tested for being non-blank. No format check is applied to it under any
        ' setting.
        If RepositoryDefinition.REPOSITORY_DIRECTORY_PATH.Trim.Length = 0 Then
            ValidationMessage = "Repository directory path cannot be empty."
            Return False
        End If

        If RepositoryDefinition.REPOSITORY_NAME.Trim.Length = 0 Then
            ValidationMessage = "Repository name cannot be empty."
            Return False
        End If

        If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
            If StringValidator.ValidateName(RepositoryDefinition.REPOSITORY_NAME.Trim) = False Then
                ValidationMessage = "Repository name was not of a valid format. It should contain english characters and numbers only. No special characters are allowed."
                Return False
            End If
        End If

        If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
            ' A blank or whitespace-only password skips validation, so a repository without a
            ' password is accepted.
            If RepositoryDefinition.REPOSITORY_PASSWORD.Trim.Length > 0 Then
                ' The untrimmed password is passed here, so any surrounding spaces reach
                ' ValidatePassword even though the emptiness test trimmed them.
                If StringValidator.ValidatePassword(RepositoryDefinition.REPOSITORY_PASSWORD) = False Then
                    ValidationMessage = "Repository password was not of a valid format. It should contain valid Ascii characters. It should not contain '['."
                    Return False
                End If
            End If
        End If

        If RepositoryDefinition.REPOSITORY_DESCRIPTION.Trim.Length = 0 Then
            ValidationMessage = "Description for the repository cannot be empty."
            Return False
        End If

        If internalDataStorageEngine.ToUpper.Equals("FILESYSTEM") = True Then
            ' The description is also passed untrimmed, unlike the name check above.
            If StringValidator.ValidateName(RepositoryDefinition.REPOSITORY_DESCRIPTION) = False Then
                ValidationMessage = "Repository description was not of a valid format. It should contain english characters and numbers."
                Return False
            End If
        End If

        ' Reached only after every applicable check passed, and ValidationMessage is left
        ' untouched in that case.
        Return True
    End Function
End Class

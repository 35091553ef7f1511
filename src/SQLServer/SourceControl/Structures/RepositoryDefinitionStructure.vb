Namespace SQLServer.SourceControl.Structures
    ''' <summary>
    ''' The Repository Definition Structure
    ''' </summary>
    Public Structure RepositoryDefinitionStructure
#Region "Properties"
        ''' <summary>
        ''' the Repository Key
        ''' </summary>
        Public Property KEY As Integer

        ''' <summary>
        ''' The Repository Name
        ''' </summary>
        Public Property REPOSITORY_NAME As String

        ''' <summary>
        ''' The Repository Description
        ''' </summary>
        Public Property REPOSITORY_DESCRIPTION As String

        ''' <summary>
        ''' The Repository Directory
        ''' </summary>
        Public Property REPOSITORY_DIRECTORY_PATH As String

        ''' <summary>
        ''' The Repository Password
        ''' </summary>
        Public Property REPOSITORY_PASSWORD As String

        ''' <summary>
        ''' The Repository Connection String
        ''' </summary>
        Public Property REPOSITORY_CONNECTION_STRING As String

#End Region

    End Structure

End Namespace

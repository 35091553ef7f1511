''' <summary>
''' Message types and texts of the repository pages. The types are compared after ToUpper, so they
''' are upper case.
''' </summary>
Friend Module Messager
    Friend Const fstrERROR As String = "ERROR"
    Friend Const fstrINFORMATION As String = "INFORMATION"
    Friend Const fstrNOTSET As String = "Not set"
    Friend Const fstrAPPLICATION_TITLE As String = "SQL Server Source Control"
    Friend Const fstrREPOSITORIESLOADED As String = "No repositories have been created yet."
    Friend Const fstrREPOSITORIESLOADEDERROR As String = "The repositories could not be loaded."
    Friend Const Confirm_DeleteRepository As String = "Are you sure you want to delete the selected repository?"
End Module

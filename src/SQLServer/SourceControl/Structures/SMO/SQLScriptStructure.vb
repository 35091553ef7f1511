Imports System.Runtime.InteropServices

Namespace SQLServer.SourceControl.Structures.SMO

    ''' <summary>
    ''' SQL Code Scripts Structure
    ''' </summary>
    Public Structure SqlScriptStructure

        ''' <summary>
        ''' The record key
        ''' </summary>
        Public Property RECORD_KEY As Integer

        ''' <summary>
        ''' The schema associated with the SQL Object
        ''' </summary>
        Public Property SQL_SCHEMA_NAME As String

        ''' <summary>
        ''' The table associated with the SQL Object.
        ''' When the SQL Object is a table this property will be blank.
        ''' </summary>
        Public Property SQL_TABLE_NAME As String

        ''' <summary>
        ''' The name of the SQL Object
        ''' </summary>
        Public Property SQL_MODULE_NAME As String

        ''' <summary>
        ''' Classification of the SQL Object
        ''' </summary>
        Public Property SQL_MODULE_TYPE As String

        ''' <summary>
        ''' Data Type associated with the SQL Object
        ''' </summary>
        Public Property SQL_DATA_TYPE As String

        ''' <summary>
        ''' Annotated length for each Data Type
        ''' </summary>
        Public Property SQL_DATA_TYPE_LENGTH As Integer

        ''' <summary>
        ''' Character based length of the SQL Script.  Utilized to ensure that only ''Diff'' 
        '''  (Differences) are extracted into the appropriate SQL Script.
        ''' </summary>
        Public Property SQL_SCRIPT_LENGTH As Integer

        ''' <summary>
        ''' Accounts for the Version Number of the SQL Object
        ''' </summary>
        Public Property SQL_VERSION_NO As Integer

        ''' <summary>
        ''' The date and time that the SQL Script was created
        ''' </summary>
        Public Property SQL_CREATION_DATE As Date

        ''' <summary>
        ''' The script to be executed and/or extracted from the object for use in 
        '''  an external environments
        ''' </summary>
        Public Property SQL_SCRIPT As String

    End Structure

End Namespace

' Carries a single log message as a value type, pairing two integer keys with string fields for
' the message type, a creation date held as text, the message, its source module and method, the
' exception text and the target database.
Namespace SQLServer.SourceControl.Structures.MessageLog
    Public Structure MessageLogStruct

        ''' <summary>
        ''' Sets the seven message strings to empty strings; KEY and DATABASE_CONNECTION_KEY stay 0
        ''' and DATABASE stays Nothing, so code that reads DATABASE must allow for Nothing.
        ''' </summary>
        Public Sub New(pboolInitialize As Boolean)
            MESSAGE_TYPE_CODE = ""
            MESSAGE_CREATE_DATE = ""
            GENERIC_MESSAGE = ""
            MODULE_NAME = ""
            MODULE_METHOD = ""
            ERROR_EXCEPTION_MESSAGE = ""
            ERROR_EXCEPTION_STACK_TRACE = ""
        End Sub

        Public Property KEY As Integer
        Public Property DATABASE_CONNECTION_KEY As Integer
        Public Property MESSAGE_TYPE_CODE As String
        Public Property MESSAGE_CREATE_DATE As String
        Public Property GENERIC_MESSAGE As String
        Public Property MODULE_NAME As String
        Public Property MODULE_METHOD As String
        Public Property ERROR_EXCEPTION_MESSAGE As String
        Public Property ERROR_EXCEPTION_STACK_TRACE As String
        Public Property DATABASE As String

    End Structure
End Namespace

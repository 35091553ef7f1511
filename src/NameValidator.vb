Imports System.Configuration

Class NameValidator
    Public Function ValidatePassword(ByVal ContentString As String) As Boolean
        Dim StringValidator As RegexStringValidator
        ' Trimmed text must be 1 to 260 characters with no '['. Any mismatch exception becomes
        ' False.
        StringValidator = New RegexStringValidator("^[^\[]{1,260}$")
        Try
            ' Trim runs first, so surrounding spaces don't count toward the 260 limit, and a
            ' Nothing argument throws inside the Try, which returns False.
            StringValidator.Validate(ContentString.Trim)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Function ValidateName(ByVal ContentString As String) As Boolean
        Dim StringValidator As RegexStringValidator
        ' {0,260} lets empty text pass, while 261 characters fail.
        StringValidator = New RegexStringValidator("^[A-Za-z\._ -]{0,260}$")
        Dim StringValidator2 As RegexStringValidator
        StringValidator2 = New RegexStringValidator("^[A-Za-z0-9\._ -]{0,260}$")

        Try
            ' Digits fail here: "Ann 2" is rejected by this letters-only pattern, so the method
            ' returns False before the second check runs.
            StringValidator.Validate(ContentString.Trim)
        Catch ex As Exception
            Return False
        End Try

        Try
            StringValidator2.Validate(ContentString.Trim)
        Catch ex As Exception
            Return False
        End Try

        ' Reached only when both patterns matched the trimmed text.
        Return True
    End Function
End Class

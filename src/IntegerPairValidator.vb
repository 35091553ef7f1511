''' <summary>
''' Parses two strings as Int32 values and requires each to be at least 10, checking the first
''' completely before the second and returning False with a message at the first failure.
''' Convert.ToInt32 exceptions are caught, so "abc" and out-of-range input such as "3000000000" both
''' give the "not an integer" message, while "5" or "-20" parse and then fail the minimum of 10.
''' </summary>
Class IntegerPairValidator
    Public Function ValidateIntegerPair(ByVal FirstIntegerString As String, ByVal SecondIntegerString As String, ByRef ValidationMessage As String) As Boolean
        Dim i As Integer = 0

        If FirstIntegerString.Trim.Length = 0 Then
            ValidationMessage = "First value cannot be empty."
            Return False
        End If

        Try
            i = Convert.ToInt32(FirstIntegerString.Trim)
            If i < 10 Then
                ValidationMessage = "First value was less than 10 milliseconds."
                Return False
            End If
        Catch ex As Exception
            ValidationMessage = "First value was not an integer value."
            Return False
        End Try

        If SecondIntegerString.Trim.Length = 0 Then
            ValidationMessage = "Second value cannot be empty."
            Return False
        End If

        Try
            i = Convert.ToInt32(SecondIntegerString.Trim)
            If i < 10 Then
                ValidationMessage = "Second value was less than 10 milliseconds."
                Return False
            End If
        Catch ex As Exception
            ValidationMessage = "Second value was not an integer value."
            Return False
        End Try

        Return True
    End Function
End Class

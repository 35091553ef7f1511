''' <summary>
''' Pins the validators' rules by example. Names and passwords pass with outer spaces and their
''' allowed punctuation, and fail on a disallowed character or at 261 characters. A password of
''' spaces alone also fails. The integer pair passes at exactly 10 and leaves the message empty.
''' Each failure sets a message naming the first or second value; 3000000000, beyond Int32, is
''' reported as not an integer.
''' </summary>
Public Class ValidatorTests

    <Fact>
    Public Sub NamesAndPasswordsFollowTheirPatterns()
        Dim validator As New NameValidator()
        Assert.True(validator.ValidateName(" Main repository_v.b-a "))
        Assert.False(validator.ValidateName("Main$"))
        Assert.False(validator.ValidateName(New String("a"c, 261)))

        Assert.True(validator.ValidatePassword(" p@ss:word! "))
        Assert.False(validator.ValidatePassword("pass[word"))
        Assert.False(validator.ValidatePassword("   "))
        Assert.False(validator.ValidatePassword(New String("p"c, 261)))
    End Sub

    <Fact>
    Public Sub PageSizesMustBothBeWholeNumbersOfAtLeastTen()
        Dim validator As New IntegerPairValidator()
        Dim message As String = ""
        Assert.True(validator.ValidateIntegerPair(" 10 ", "250", message))
        Assert.Equal("", message)

        Assert.False(validator.ValidateIntegerPair("9", "250", message))
        Assert.Equal("First value was less than 10 milliseconds.", message)
        Assert.False(validator.ValidateIntegerPair("10", "", message))
        Assert.Equal("Second value cannot be empty.", message)
        Assert.False(validator.ValidateIntegerPair("10", "3000000000", message))
        Assert.Equal("Second value was not an integer value.", message)
    End Sub

End Class

''' <summary>
''' Builds a text value from late-bound lookups. BuildDescription reads a Boolean property from
''' useLibrary, and when it is True it returns the same resolved text as GetDefaultText. Otherwise
''' it starts from one resolved string and then, for each of twelve resolved keys in a fixed order,
''' appends one of two resolved strings depending on whether BooleanContains finds that key in obj.
''' BooleanContains walks a collection property of obj and compares a second property of each
''' element, lowercased, against the key. All property names and text pieces come from
''' StringResolver at run time, and the class holds no state of its own.
''' </summary>
Friend Class FlagSummaryBuilder

    Friend Sub New()
    End Sub

    Friend Function GetDefaultText() As String
        Return StringResolver.GetString(87904)
    End Function

    Friend Function BuildDescription(ByVal useLibrary As Object, ByVal obj As Object) As String
        Dim OptionConstraints As String = ""

        ' CallByName resolves the property at run time, so useLibrary can be any object that
        ' exposes it. CBool converts whatever comes back, and a missing property or a value that
        ' cannot be converted raises an exception that this method does not catch.
        Dim IsAvailable As Boolean = CBool(CallByName(useLibrary, StringResolver.GetString(87822), CallType.Get))

        If (IsAvailable = True) Then
            Return StringResolver.GetString(87904)
        End If

        ' The result depends on position: the opening piece is followed by exactly one piece per
        ' check below, so reordering or removing a check shifts every later position in the
        ' returned text.
        OptionConstraints = StringResolver.GetString(87812)

        If (BooleanContains(obj, StringResolver.GetString(87867)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If

        If (BooleanContains(obj, StringResolver.GetString(87849)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If

        If (BooleanContains(obj, StringResolver.GetString(87843)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If

        If (BooleanContains(obj, StringResolver.GetString(87249)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If

        If (BooleanContains(obj, StringResolver.GetString(87246)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        If (BooleanContains(obj, StringResolver.GetString(87281)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        If (BooleanContains(obj, StringResolver.GetString(87193)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        If (BooleanContains(obj, StringResolver.GetString(87174)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        If (BooleanContains(obj, StringResolver.GetString(87228)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        If (BooleanContains(obj, StringResolver.GetString(87221)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        If (BooleanContains(obj, StringResolver.GetString(87200)) = False) Then
            OptionConstraints &= StringResolver.GetString(87812)
        Else
            OptionConstraints &= StringResolver.GetString(87850)
        End If
        ' This last check differs from the eleven before it: it appends a different pair of
        ' resolved strings for the absent and present cases.
        If (BooleanContains(obj, StringResolver.GetString(87115)) = False) Then
            OptionConstraints &= StringResolver.GetString(18568)
        Else
            OptionConstraints &= StringResolver.GetString(23736)
        End If

        Return OptionConstraints
    End Function

    ''' <summary>
    ''' Returns a truth value if there is a match
    ''' </summary>
    Private Function BooleanContains(ByVal containsObj As Object, ByVal value As String) As Boolean
        ' Returns False when the collection is empty, and the first match stops the scan.
        For Each obj As Object In CallByName(containsObj, StringResolver.GetString(87106), CallType.Get)
            ' Only the element side is lowercased, so a match needs the key exactly as passed to
            ' equal the lowercased element value.
            If CallByName(obj, StringResolver.GetString(87164), CallType.Get).ToString().ToLower().Equals(value) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

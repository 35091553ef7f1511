' Stand-in for the program's table of hidden strings (SQL texts, column and control names,
' messages), which the project does not hold. It decodes nothing: each id gives a marker made from
' the id alone, the same for the same id and different for different ids, upper case with no outer
' spaces, so that comparisons of one resolved string with another still tell them apart.
Friend Module StringResolver

    Friend Function GetString(ByVal id As Integer) As String
        Return "#" & id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Module

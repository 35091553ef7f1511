''' <summary>
''' Holds sixteen Integer properties, Field1 through Field16, as one value type, so assigning an
''' instance copies all sixteen and a new instance starts with each of them at 0; it has no methods.
''' </summary>
Friend Structure IntegerFields
#Region "Properties"
    Public Property Field1 As Integer
    Public Property Field2 As Integer
    Public Property Field3 As Integer
    Public Property Field4 As Integer
    Public Property Field5 As Integer
    Public Property Field6 As Integer
    Public Property Field7 As Integer
    Public Property Field8 As Integer
    Public Property Field9 As Integer
    Public Property Field10 As Integer
    Public Property Field11 As Integer
    Public Property Field12 As Integer
    Public Property Field13 As Integer
    Public Property Field14 As Integer
    Public Property Field15 As Integer
    Public Property Field16 As Integer

#End Region
End Structure

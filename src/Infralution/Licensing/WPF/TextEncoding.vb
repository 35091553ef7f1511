Namespace Infralution.Licensing.WPF

    ''' <summary>
    ''' Represents the conversion between binary and text
    ''' </summary>
    Public Enum TextEncoding

        ''' <summary>
        ''' Converts binary to text using hexadecimal digits
        ''' </summary>
        Hex

        ''' <summary>
        ''' Converts binary to text using Base 32 encoding
        ''' </summary>
        Base32
    End Enum

End Namespace

''' <summary>
''' The conversions of mGlob's ConvertEncoding (ToAscii, ToUnicode, case changes).
''' </summary>
Public Enum ConversionEnum As Integer
    TOLowerCase = 0
    ToUpperCase = 1
    ToUnicode = 2
    FromUniCode = 3
End Enum

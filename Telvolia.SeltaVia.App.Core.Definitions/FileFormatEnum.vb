''' <summary>
''' Format name written into ResourceJson.FileFormat.
''' </summary>
Public Enum FileFormatEnum
    BINARY
    png
End Enum

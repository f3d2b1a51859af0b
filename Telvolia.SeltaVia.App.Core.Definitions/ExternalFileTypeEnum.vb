''' <summary>
''' Kind of external file a data set is imported from.
''' </summary>
Public Enum ExternalFileTypeEnum
    CSV
    Excel
End Enum

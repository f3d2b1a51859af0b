''' <summary>
''' How many of an app's mappings are disabled: none, some (PARTIAL) or all (TOTAL).
''' </summary>
Public Enum MappingStatusEnum
    NONE
    [PARTIAL]
    TOTAL
End Enum

''' <summary>
''' Which visibility condition of an element is edited: the form's, the report's, or a report
''' table row's.
''' </summary>
Public Enum VisibilityConditionModeEnum
    [Default]
    report
    report_table_row
End Enum

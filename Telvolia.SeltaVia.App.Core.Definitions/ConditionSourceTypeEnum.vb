''' <summary>
''' Kind of value editor a visibility condition offers for its source field. [Default] is the
''' zero value, so a condition without a matching field gets the default editor.
''' </summary>
Public Enum ConditionSourceTypeEnum
    [Default]
    OberflächenControl
    text
    time
    date_
    date_time
    number
    multiline
    numeric
End Enum

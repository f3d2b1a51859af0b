''' <summary>
''' Colour theme of the designer window.
''' </summary>
Public Enum ThemeEnum
    Light
    Dark
End Enum

Option Strict On
Option Explicit On


Partial Public Class MappingSettingsControl
End Class

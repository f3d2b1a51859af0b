' Pairs a numeric mapping type code with a display title, filled per enum member by
' NewMappingControl.Init.
Imports Telvolia.SeltaVia.App.Core

Public Class MappingType

    Public Property Type As Integer
    Public Property Title As String

End Class

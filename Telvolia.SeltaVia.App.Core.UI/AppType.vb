' Holds a numeric type code and its display title as a simple data pair.
Imports Telvolia.SeltaVia.App.Core

Public Class AppType

    Public Property Type As Integer
    Public Property Title As String

End Class

''' <summary>
''' Mapping id, title, integer type and two flags that default to False.
''' </summary>
Public Class MappingTemplate

    Public Property MappingId As Guid

    Public Property IsDemoMapping As Boolean = False

    Public Property IsSeparator As Boolean = False

    Public Property Title As String

    Public Property Type As Integer = 0

End Class

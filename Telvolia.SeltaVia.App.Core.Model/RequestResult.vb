''' <summary>
''' Carries a response string and an error message; the constructor sets neither.
''' </summary>
Public Class RequestResult
    Public Sub New()
    End Sub

    Public Property Response As String

    Public Property ErrorMessage As String
End Class

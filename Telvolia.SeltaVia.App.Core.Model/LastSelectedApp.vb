''' <summary>
''' Pairs a domain string with an app id that may be Nothing.
''' </summary>
Public Class LastSelectedApp
    Public Property Domain As String
    Public Property AppId As Guid?
End Class

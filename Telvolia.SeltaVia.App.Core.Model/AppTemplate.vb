''' <summary>
''' Holds an app id, title, integer type and three flags, all defaulting to False.
''' </summary>
Public Class AppTemplate

    Public Property AppId As Guid

    Public Property IsDemoIxtaTo As Boolean = False

    Public Property IsTemplateIxtaTo As Boolean = False

    Public Property IsSeparator As Boolean = False

    Public Property Title As String

    Public Property Type As Integer = 0



End Class

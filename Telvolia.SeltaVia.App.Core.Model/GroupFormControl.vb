''' <summary>
''' Structure block holding the controls of a page.
''' </summary>
Public Class GroupFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Group
        Me.Header = "Gruppe"
        Me.Category = CategoryTypeEnum.Structur
        Me.SetImage = "appbar_group"
        Me.Description = "Mit der Gruppe fassen Sie Bausteine zu einer Seite zusammen."
        ' A group only gathers blocks into a page and holds no value, so the Required, time stamp,
        ' read-only and placeholder options are hidden while styling stays available.
        Me.ShowRequired = False
        Me.ShowTimeStamp = False
        Me.ShowReadOnly = False
        Me.UseInPlaceHolder = False
        Me.ShowStyling = True
    End Sub
End Class

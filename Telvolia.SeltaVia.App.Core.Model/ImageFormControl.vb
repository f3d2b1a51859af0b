''' <summary>
''' Display block showing an image; it takes no input.
''' </summary>
Public Class ImageFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Image
        Me.Header = "Bild"
        Me.Category = CategoryTypeEnum.Display
        Me.SetImage = "appbar_image"
        Me.Description = "Mit dem Bild-Baustein können Sie dem Benutzer ein Bild anzeigen."
        ' An image only displays content and takes no input, so the Required, time stamp,
        ' read-only and placeholder options are hidden, while styling is still offered.
        Me.ShowRequired = False
        Me.ShowTimeStamp = False
        Me.ShowReadOnly = False
        Me.UseInPlaceHolder = False
        Me.ShowStyling = True
    End Sub
End Class

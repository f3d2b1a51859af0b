' Defines an input-category drawing control. The constructor sets its designer metadata, turns off
' placeholder use, shows the required, min/max and styling settings, and limits the range to
' Minimum 0 and Maximum 1.
Imports DalnoFen.Types
Public Class DrawingFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Drawing
        Me.Header = "Zeichnung"
        Me.Category = CategoryTypeEnum.Input
        Me.SetImage = "appbar_draw_brush"
        Me.Description = "Mit dem Zeichnungsbaustein kann der Benutzer mit dem Finger oder einem Stift direkt auf dem Bildschirm des Mobilgeräts zeichnen. Die Zeichnung wird als Bilddatei gespeichert."
        Me.ShowRequired = True
        Me.UseInPlaceHolder = False
        Me.Mode = TimeMode.None
        Me.ShowMinMax = True
        Me.Minimum = 0
        Me.Maximum = 1
        Me.ShowStyling = True
    End Sub
End Class

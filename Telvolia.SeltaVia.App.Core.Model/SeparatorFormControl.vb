' Defines a display-category separator line. The constructor sets its metadata, a height of 1 and
' a black color, hides the min/max, required, timestamp, read-only and placeholder settings, and
' keeps styling shown.
Imports DalnoFen.Types
Public Class SeparatorFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Separator
        Me.Header = "Trennlinie"
        Me.Category = CategoryTypeEnum.Display
        Me.SetImage = "appbar_minus"
        Me.Description = "Mit der Trennlinie können Sie Eingabefelder im Standard-Modus optisch voneinander trennen."
        Me.ShowMinMax = False
        Me.ShowRequired = False
        Me.Mode = TimeMode.None
        Me.Height = 1
        Me.Color = Drawing.Color.Black
        Me.ShowTimeStamp = False
        Me.ShowReadOnly = False
        Me.UseInPlaceHolder = False
        Me.ShowStyling = True
    End Sub
End Class

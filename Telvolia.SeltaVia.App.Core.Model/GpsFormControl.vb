''' <summary>
''' Block that records the device position as GPS coordinates.
''' </summary>
Public Class GpsFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Gps
        Me.Header = "GPS-Koordinaten"
        Me.Category = CategoryTypeEnum.DateTime
        Me.SetImage = "appbar_location_circle"
        Me.Description = "Mit dem GPS-Baustein wird die aktuelle Position des Mobilgerätes als GPS-Koordinaten erfasst."
        Me.ShowRequired = True
        Me.ShowStyling = True
    End Sub
End Class

' Defines a location control. The constructor sets its designer metadata, places it under the
' DateTime category, shows the required setting and sets no time mode.
Imports DalnoFen.Types
Public Class LocationFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Location
        Me.Header = "Location"
        Me.Description = "Mit dem Location-Baustein kann der Benutzer einen Wegpunkt von einer Karte wählen."
        Me.Category = CategoryTypeEnum.DateTime
        Me.SetImage = "appbar_map_gps"
        Me.ShowRequired = True
        Me.Mode = TimeMode.None
    End Sub
End Class

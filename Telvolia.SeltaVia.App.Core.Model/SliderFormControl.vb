''' <summary>
''' Sets up the designer entry for a slider selector block by assigning its type, German header and
''' description, icon and category, and showing the required, min/max, content and styling options.
''' </summary>
Public Class SliderFormControl
    Inherits FormControlDesigner

    Sub New()
        Type = DalnoFen.Types.FormControlType.Slider
        Header = "Schieberegler"
        Description = "Mit dem Schieberegler-Baustein kann der Benutzer einen Wert zwischen Min/Max auswählen."
        Category = DalnoFen.Types.CategoryTypeEnum.Selector
        SetImage = "appbar_dimension_arrow_line_width"
        ShowRequired = True
        ShowMinMax = True
        ShowContent = True
        Mode = DalnoFen.Types.TimeMode.None
        ' Default bounds of the selectable value are zero to ten.
        Minimum = 0
        Maximum = 10
        ShowStyling = True
    End Sub

End Class

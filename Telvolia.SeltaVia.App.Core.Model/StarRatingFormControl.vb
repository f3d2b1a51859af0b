''' <summary>
''' Sets up the star-rating input with type code 16, enabling min/max, required, content, data-set
''' and styling settings.
''' </summary>
Public Class StarRatingFormControl
        Inherits FormControlDesigner

        Public Sub New()
            MyBase.New()
            Type = 16
            Header = "Bewertungssterne"
            Description = "Mit den Bewertungssternen kann der Benutzer eine Bewertung abgeben. Sie können die Anzahl der Sterne bestimmen."
            Category = CategoryTypeEnum.Input
            SetImage = "appbar_star"
            ShowMinMax = True
            ShowRequired = True
            UseInPlaceHolder = False
            ShowContent = True
            ' Default star range from zero to ten, editable through the min/max setting enabled
            ' above.
            Minimum = 0
            Maximum = 10
        CanDataSet = True

        Mode = TimeMode.None
        ShowStyling = True
    End Sub

End Class

''' <summary>
''' Sets up the rating-scale input with type code 12 and a thumbs-up image, enabling the timestamp,
''' required, placeholder and styling settings.
''' </summary>
Public Class RatingScaleFormControl
    Inherits FormControlDesigner

    Public Sub New()
        MyBase.New()

        Type = 12
        Header = "Punkteskala"
        Category = CategoryTypeEnum.Input
        SetImage = "appbar_thumbs_up"
        Description = "Mit der Punkteskala kann der Benutzer eine Bewertung mittels einer Skala abgeben. Sie können die Zeilen- und die Spaltenüberschriften vorgeben."
        ShowTimeStamp = True
        ShowRequired = True
        UseInPlaceHolder = True
        ShowStyling = True

    End Sub

End Class

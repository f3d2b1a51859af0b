''' <summary>
''' Configures a display-only text block for the form designer: the constructor fixes the inherited
''' metadata so the control is typed as text, grouped under display, marked as not an input field,
''' shown in reports, styleable, and given no time mode or timestamp.
''' </summary>
Public Class TextFormControl
    Inherits FormControlDesigner
    Sub New()
        Type = DalnoFen.Types.FormControlType.Text
        Header = "Beschreibungstext"
        SetImage = "abc"
        Category = DalnoFen.Types.CategoryTypeEnum.Display
        Description = "Mit der Beschriftung können Sie einen Text verfassen, der dem Benutzer anzeigt wird. Dieser Baustein eignet sich gut für erklärende Texte: beim Start der App, vor längeren Abschnitten oder zum Schluss, um dem Benutzer zu erklären, was mit seinen Eingaben passieren wird."
        ShowRequired = True
        ShowTimeStamp = False
        UseInPlaceHolder = False
        IsInputField = False
        ShowInReport = True
        Mode = DalnoFen.Types.TimeMode.None
        ShowReadOnly = False
        CanDataSet = True
        ShowStyling = True
    End Sub
End Class

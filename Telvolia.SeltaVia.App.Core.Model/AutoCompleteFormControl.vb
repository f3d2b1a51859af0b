' Sets up the designer entry for a selector-category autocomplete control. The constructor fills
' in its type, header, icon name and German description, shows the required and options settings,
' and sets no time mode.
Imports DalnoFen.Types
Public Class AutoCompleteFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.AutoComplete
        Me.Header = "Autocomplete"
        Me.Category = CategoryTypeEnum.Selector
        Me.SetImage = "combobox"
        Me.Description = "Mit den Autocomplete-Baustein hat der Benutzer die Möglichkeit einen Eintrag aus einer vorgegebenen Werteliste auswählen durch Tippen auszuwählen. Die zu verwendenden Wertelisten können gespeichert und geladen werden."
        Me.ShowRequired = True
        Me.ShowOptions = True
        Me.Mode = TimeMode.None
    End Sub
End Class

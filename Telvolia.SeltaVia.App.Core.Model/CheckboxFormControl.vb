Imports DalnoFen.Types
''' <summary>
''' Palette preset for checkboxes, a selector control whose entries come from its option list.
''' </summary>
Public Class CheckboxFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Checkbox
        Me.Header = "Kontrollkästchen"
        Me.Category = CategoryTypeEnum.Selector
        Me.SetImage = "appbar_check"
        Me.Description = "Mit den Kontrollkästchen kann der Benutzer einer oder mehreren Optionen zustimmen. Die Kontrollkästchen eignen sich z.B. für eine Zustimmung, eine Checkliste oder die gleichzeitige Auswahl von mehreren Möglichkeiten. Jeder Wert in der Werteliste erzeugt ein Kontrollkästchen. Geben Sie z.B. 4 Werte ein, werden dem Benutzer 4 Kontrollkästchen zur Auswahl angezeigt."
        ' With ShowOptions on, FormControlDesigner.MissingOptionsWarning reports a missing option
        ' while the list is empty and no data list is set.
        Me.ShowRequired = True
        ' Each value in the option list produces one checkbox, so 4 values give the user 4
        ' checkboxes.
        Me.ShowOptions = True
        Me.Mode = TimeMode.None
        Me.ShowStyling = True
    End Sub
End Class

''' <summary>
''' Selection list block; its values are the options offered.
''' </summary>
Public Class OptionsFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Options
        Me.Header = "Auswahlliste"
        Me.Category = CategoryTypeEnum.Selector
        Me.SetImage = "appbar_list"
        Me.Description = "Mit der Auswahlliste kann der Benutzer einen Wert aus einer vorgegebenen Werteliste auswählen."
        Me.ShowRequired = True
        ' ShowOptions lets the designer edit the list of values the user picks from; Required
        ' stays available because the user must choose one of them.
        Me.ShowOptions = True
        Me.CanDataSet = True
        Me.ShowStyling = True
    End Sub
End Class

''' <summary>
''' Sets up the designer entry for a radio-button input with type code 11, a German header and
''' description, input category, and options, required, data-set and styling settings enabled.
''' </summary>
Public Class RadioButtonFormControl
        Inherits FormControlDesigner
        Public Sub New()
            MyBase.New()

            Type = 11
            Header = "Optionsfelder"
            Category = CategoryTypeEnum.Input
            SetImage = "radio"
            Description = "Mit den Optionsfeldern kann der Benutzer zwischen mehreren Optionen (Möglichkeiten) auswählen. Sie können jede einzelne Option mit einem Zielbaustein verknüpfen. Nach der Auswahl dieser Option durch den Benutzer wird der Zielbaustein direkt angesprungen. "
            ' Options are shown because each choice can be linked to a target block, as the
            ' description states.
            ShowOptions = True
            ShowRequired = True
            Mode = TimeMode.None
        CanDataSet = True
        ShowContentStyling = True
        ShowStyling = True
        End Sub
    End Class

''' <summary>
''' Text input block; TextMode makes it a single- or multi-line, number, e-mail, phone or web field.
''' </summary>
Public Class TextBoxFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Textbox
        Me.Header = "Textfeld"
        Me.Category = CategoryTypeEnum.Input
        Me.SetImage = "appbar_textbox"
        Me.Description = "Mit dem Textfeld kann der Benutzer einen einzeiligen Text eingeben. Sie können die minimale und maximale Länge bestimmen."
        Me.ShowMinMax = True
        Me.ShowRequired = True
        Me.ShowContent = True
        Me.CanDataSet = True
        Me.ShowStyling = True
    End Sub
End Class

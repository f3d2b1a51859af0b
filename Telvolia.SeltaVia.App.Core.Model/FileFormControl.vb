Imports DalnoFen.Types
''' <summary>
''' Palette preset for adding existing files, an input control with an adjustable file count range.
''' </summary>
Public Class FileFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.File
        Me.Header = "Datei hinzufügen"
        Me.Description = "Mit dem Datei-Baustein kann der Benutzer ein oder mehrere bestehende Dateien hinzufügen."
        Me.Category = CategoryTypeEnum.Input
        Me.SetImage = "appbar_page_multiple"
        Me.ShowRequired = True
        Me.ShowMinMax = True
        Me.Mode = TimeMode.None
        ' Defaults to 0 to 10 files; ShowMinMax lets the designer change this range.
        Me.Minimum = 0
        Me.Maximum = 10
        ' Styling is offered, as in the photo and drawing blocks.
        Me.ShowStyling = True
    End Sub
End Class

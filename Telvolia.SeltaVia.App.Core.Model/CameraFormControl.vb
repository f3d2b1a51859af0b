Imports DalnoFen.Types
''' <summary>
''' Palette preset for the photo block, with every setting fixed in the constructor after the base
''' constructor has wired the change events.
''' </summary>
Public Class CameraFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Camera
        Me.Header = "Foto"
        Me.Description = "Mit dem Foto-Baustein kann der Benutzer Fotos mit der Kamera des Mobilgerätes aufnehmen oder vorhandene Fotos aus dem Gerätespeicher übernehmen. Sie können die minimale und maximale Anzahl der aufzunehmenden Fotos bestimmen."
        Me.Category = CategoryTypeEnum.Input
        Me.SetImage = "appbar_camera"
        ' ShowMinMax exposes Minimum and Maximum in the property editor, so the designer can
        ' change the default photo count range.
        Me.ShowMinMax = True
        Me.ShowRequired = True
        Me.UseInPlaceHolder = False
        ' Defaults to between 0 and 5 photos; placeholder use is off, as in the drawing block.
        Me.Minimum = 0
        Me.Maximum = 5
        Me.Mode = TimeMode.None
        Me.ShowStyling = True
    End Sub
End Class

''' <summary>
''' Sets up the designer entry for an audio-recording input block by assigning its type, German
''' header and description, microphone icon and Input category, and choosing which option panels the
''' editor shows.
''' </summary>
Public Class AudioFormControl
    Inherits FormControlDesigner

    ''' <summary>
    ''' Defaults let the user make between zero and five recordings.
    ''' </summary>
    Sub New()
        Type = DalnoFen.Types.FormControlType.Audio
        Header = "Audio-Aufnahme"
        Description = "Mit der Audioaufnahme kann der Benutzer Tonaufzeichnungen mit dem Mikrofon des Mobilgerätes vornehmen. Sie können die minimale und maximale Anzahl der Aufnahmen bestimmen."
        Category = DalnoFen.Types.CategoryTypeEnum.Input
        SetImage = "appbar_microphone_google"
        ShowMinMax = True
        ShowRequired = True
        ' Placeholder use is switched off, while the min/max, required and styling options stay
        ' visible.
        UseInPlaceHolder = False
        Minimum = 0
        Maximum = 5
        Mode = DalnoFen.Types.TimeMode.None
        ShowStyling = True
    End Sub

End Class

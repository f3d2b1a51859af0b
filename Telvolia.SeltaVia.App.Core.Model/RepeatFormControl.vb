''' <summary>
''' Sets up the repeat block with type code 13 in the structure category rather than input. It shows
''' the min/max setting and hides the required, timestamp, placeholder and read-only settings.
''' </summary>
Public Class RepeatFormControl
        Inherits FormControlDesigner

        Public Sub New()
            MyBase.New()

            Type = 13
            Header = "Wiederholung"
            SetImage = "appbar_repeat"
            Category = CategoryTypeEnum.Structur
            Description = "Mit Hilfe der Wiederholung können Bausteine mehrfach hintereinander zur Datenerfassung durchlaufen werden. Dies ist für Erfassungsprozesse von Einheiten mit gleichen Eigenschaften nützlich, z.B. Erfassung von Teilnehmern, Geräteabnahmen, Inventarisierung u.v.m. Sie können die Minimal- und Maximalanzahl der Wiederholungen bestimmen."
        ShowMinMax = True
        ShowRequired = False
        ShowTimeStamp = False
        UseInPlaceHolder = False
        ' Default repetition bounds, zero to ten passes. The description says these are the
        ' minimum and maximum counts.
        Maximum = 10
        Minimum = 0
        Mode = TimeMode.None
        ShowReadOnly = False
        ShowStyling = True

    End Sub

    End Class

' Defines the date/time control. Its constructors fill in designer metadata, and its Mode override
' ties content visibility to the chosen time mode. The parameterless constructor keeps today as
' the default date.
Imports DalnoFen.Types
Imports Newtonsoft.Json

Public Class DateTimeFormControl
    Inherits FormControlDesigner
    Public Sub New()
        Me.New(True)
    End Sub
    Public Sub New(use_today As Boolean)
        MyBase.New()
        Me.Type = FormControlType.DateTime
        Me.Header = "Datum- und Zeit-Erfassung"
        Me.Category = CategoryTypeEnum.DateTime
        Me.SetImage = "appbar_calendar"
        Me.Description = "Mit dem Datum- und Zeit-Baustein kann der Benutzer eine Datums- und/oder eine Uhrzeitangabe auswählen. Sie können bestimmen, ob nur ein Datum, nur eine Uhrzeit oder beides erfasst werden kann. Sie können eine Vorbelegung auf eine bestimmte Anzahl der Tage, Monate oder Jahre in der Zukunft oder Vergangenheit bestimmen. Die Vorbelegung bezieht sich auf den Zeitpunkt der Ausführung der App."
        Me.ShowContent = True
        Me.ShowRequired = True
        Me.CanDataSet = True
        Me.ShowStyling = True
        ' CustomData is set only when today is not the default. It becomes a Newtonsoft JSON
        ' object such as {"DefaultDateToday":"False"}, because CStr(False) yields "False".
        If Not use_today Then
            Dim customdata As New Dictionary(Of CustomDataEnum, String)
            customdata.Add(CustomDataEnum.DefaultDateToday, CStr(False))

            Me.CustomData = JsonConvert.SerializeObject(customdata)
        End If

    End Sub
    Public Overrides Property Mode As TimeMode
        Get
            Return MyBase.Mode
        End Get
        Set(value As TimeMode)
            MyBase.Mode = value
            ' The base Mode is stored first. TimeStamp then hides the content setting, and every
            ' other mode shows it again.
            If value = TimeMode.TimeStamp Then
                Me.ShowContent = False
            Else
                Me.ShowContent = True
            End If
        End Set
    End Property
End Class

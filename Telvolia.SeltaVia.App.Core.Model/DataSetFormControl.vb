''' <summary>
''' Designer entry for a dataset selector control. The constructor sets its type, German header and
''' description, Selector category and icon. It enables the required and styling options and hides
''' read-only.
''' </summary>
Public Class DataSetFormControl
    Inherits FormControlDesigner

    Sub New()
        Type = DalnoFen.Types.FormControlType.DataSet
        Header = "Datensatzauswahl"
        Description = "Mit dem Datensatz-Baustein kann der Benutzer aus einem Satz von Daten wählen. Nachfolgende Bausteine werden mit den entsprechenden Daten gefüllt."
        Category = DalnoFen.Types.CategoryTypeEnum.Selector
        SetImage = "appbar_database"
        ShowRequired = True
        Mode = DalnoFen.Types.TimeMode.None
        ShowReadOnly = False
        ShowStyling = True
    End Sub

End Class

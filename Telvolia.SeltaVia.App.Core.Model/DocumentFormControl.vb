Imports DalnoFen.Types
''' <summary>
''' Palette preset for the document block, a display control that shows a document to the user.
''' </summary>
Public Class DocumentFormControl
    Inherits FormControlDesigner
    Public Sub New()
        MyBase.New()
        Me.Type = FormControlType.Document
        Me.Header = "Dokument"
        Me.Category = CategoryTypeEnum.Display
        Me.SetImage = "appbar_page"
        Me.Description = "Mit dem Dokumentenbaustein können Sie dem Benutzer ein Dokument anzeigen, um z.B. Hinweise zu den aufzunehmenden Daten zu geben."
        Me.ShowRequired = False
        Me.Mode = TimeMode.None
        ' ShowTimeStamp, ShowReport and ShowReadOnly default to True in FormControlDesigner, so
        ' they have to be switched off here.
        Me.ShowTimeStamp = False
        ' Display-only block, so the required, timestamp, report and read-only options are all
        ' switched off.
        Me.ShowInReport = False
        Me.ShowReport = False
        Me.ShowReadOnly = False
        ' Styling stays available even though the other options are switched off.
        Me.ShowStyling = True
    End Sub

End Class

' Holds user preferences. The check, preview and description switches default to True, preview
' layout defaults to Default, and Layout and LastSelectedApp start as new empty objects.
Imports System.Windows.Media.TextFormatting
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Interfaces
Imports Telvolia.SeltaVia.App.Core.Definitions

Public Class Settings
    Public Property Domain As String
    Public Property Password As String
    Public Property Layout As New WindowLayout
    Public Property CheckForUpdate As Boolean = True
    Public Property ShowPreview As Boolean = True
    Public Property ShowElementDescription As Boolean = True
    Public Property PreviewLayout As PreviewLayoutEnum = PreviewLayoutEnum.Default
    Public Property LastSelectedApp As New List(Of LastSelectedApp)

End Class

' Describes an update check result: availability, version strings, download location, a required
' flag, release date and size. Available and Required default to False.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class Update
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    Public Property Available As Boolean = False
    Public Property Version As String
    Public Property Current As String
    Public Property Download As String

    Public Property Required As Boolean = False
    Public Property Release As Date
    Public Property Size As Integer

End Class

' Carries one item's source, persisted and display positions as plain integers; nothing here keeps
' them consistent.
Imports System.Runtime.ExceptionServices
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Model

Public Class IndexList
    Public Property SourceIndex As Integer

    Public Property PersistedIndex As Integer

    Public Property DisplayIndex As Integer
End Class

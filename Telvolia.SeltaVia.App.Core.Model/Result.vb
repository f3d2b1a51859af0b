' Carries the outcome of an operation. By default Success is True, ErrorString is empty and every
' change flag is False.
Imports Telvolia.SeltaVia.App.Core.Model

Public Class Result
    Public Property Success As Boolean = True
    Public Property ErrorString As String = String.Empty
    ''' <summary>
    ''' Each list is created with the object, so callers can add items without a null check, and an
    ''' empty list means nothing was returned.
    ''' </summary>
    Public Property Apps As New List(Of WorkflowAppDesigner)
    Public Property DataLists As New List(Of DataList)
    Public Property Users As New List(Of User)
    Public Property ColorSchemes As New List(Of ColorScheme)
    Public Property Reports As New List(Of Report)
    Public Property Mappings As New List(Of DalnoFen.Models.Pris.Mapping)
    Public Property Results As New List(Of IXTATOResult)
    Public Property Tasks As New List(Of IxtaToTask)
    Public Property Groups As New List(Of Group)
    Public Property AppChanged As Boolean = False
    ''' <summary>
    ''' Left at DateTimeOffset's default until it is assigned.
    ''' </summary>
    Public Property AppChangedAt As DateTimeOffset
    Public Property MappingChanged As Boolean = False
    Public Property MappingChangedAt As DateTimeOffset
    Public Property DataListChanged As Boolean = False
    Public Property ResourceChanged As Boolean = False
    Public Property CancelOperation As Boolean = False
End Class

' New instances start visible, enabled, not UI-only, with an empty observable condition list
' joined by And.
Imports System.Collections.ObjectModel
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Types

Partial Public Class VisibilityCondition
    Private _is_visible As Boolean = True
    Private _link As LinkTypeEnum = LinkTypeEnum.And
    Private WithEvents _conditions As New ObservableCollection(Of ICondition)
    Private _is_enabled As Boolean = True
    Private _is_uionly As Boolean = False
End Class

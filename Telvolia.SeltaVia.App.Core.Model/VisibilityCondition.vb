' Exposes a visibility flag, a link operator and a condition list, raising PropertyChanged for
' binding and ControlChanged when anything that affects the outcome changes. Both collection edits
' and edits to individual conditions feed ControlChanged, because each added condition gets
' Condition_PropertyChanged attached.
Imports System.ComponentModel
Imports DalnoFen.Models

Partial Public Class VisibilityCondition


    ''' <summary>
    ''' Every raise in the shown code passes False for deep.
    ''' </summary>
    Public Event ControlChanged(deep As Boolean)

    Public Property IsVisible() As Boolean Implements DalnoFen.Interfaces.BriteNex.IVisibilityCondition.IsVisible
        Get
            Return _is_visible
        End Get
        Set(value As Boolean)
            ' Only an actual change notifies, so assigning the current value raises nothing.
            If Not _is_visible.Equals(value) Then
                _is_visible = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsVisible)))
                RaiseEvent ControlChanged(False)
            End If
        End Set
    End Property
    Public Property Link() As DalnoFen.Types.LinkTypeEnum Implements DalnoFen.Interfaces.BriteNex.IVisibilityCondition.Link
        Get
            Return _link
        End Get
        Set(value As DalnoFen.Types.LinkTypeEnum)
            ' Unlike IsVisible, both events fire even when the same link is assigned again.
            _link = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Link)))
            RaiseEvent ControlChanged(False)
        End Set
    End Property
    <Newtonsoft.Json.JsonProperty>
    Public Property Conditions() As IList(Of DalnoFen.Interfaces.BriteNex.ICondition) Implements DalnoFen.Interfaces.BriteNex.IVisibilityCondition.Conditions
        Get
            Return _conditions
        End Get
        Set(value As IList(Of DalnoFen.Interfaces.BriteNex.ICondition))
            ' Replacing the whole list raises only PropertyChanged, not ControlChanged. The
            ' conditions it already holds get the same listener as added ones.
            _conditions = value
            If value IsNot Nothing Then
                For Each item As Condition In value
                    AddHandler item.PropertyChanged, AddressOf Condition_PropertyChanged
                Next
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Conditions)))
        End Set
    End Property

    ''' <summary>
    ''' ControlChanged fires for every collection action, including Remove and Reset, before a newly
    ''' added condition is hooked.
    ''' </summary>
    Private Sub _conditions_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _conditions.CollectionChanged
        RaiseEvent ControlChanged(False)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            ' ObservableCollection.Add reports a single item in NewItems, so index 0 is the
            ' condition just added.
            AddHandler CType(e.NewItems(0), Condition).PropertyChanged, AddressOf Condition_PropertyChanged
        End If
    End Sub

End Class

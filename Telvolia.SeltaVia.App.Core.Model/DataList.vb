' Named list of IValue items that tracks edits. It subscribes to each item added to its observable
' collection and sets IsChanged to True when a still-contained item reports a property change.
' Name, IsChanged and HashValue notify only on an actual change, while Items and Mapping notify on
' every set. The flags, Mapping and HasMapping are kept out of JSON and XML serialization. Nothing
' here sets IsChanged back to False.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Designer
Imports DalnoFen.Models.Pris
Imports Newtonsoft.Json

Public Class DataList
    Implements IDataList, INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Backing fields for the two flags; both start False, and their setters raise no
    ''' PropertyChanged.
    ''' </summary>
    Private _IsDemoList As Boolean = False
    Private _IsTemplateList As Boolean = False
    <JsonIgnore, XmlIgnore>
    Public Property IsDemoList As Boolean Implements IDataList.IsDemoList
        Get
            Return _IsDemoList
        End Get
        Set
            _IsDemoList = Value
        End Set
    End Property

    <JsonIgnore, XmlIgnore>
    Public Property IsTemplateList As Boolean Implements IDataList.IsTemplateList
        Get
            Return _IsTemplateList
        End Get
        Set
            _IsTemplateList = Value
        End Set
    End Property

    Public Property Id As Guid? Implements IDataList.Id

    ''' <summary>
    ''' WithEvents ties _items_CollectionChanged to whichever collection this field holds, so
    ''' assigning Items moves the subscription to the new collection.
    ''' </summary>
    Private WithEvents _items As New ObservableCollection(Of IValue)
    ''' <summary>
    ''' The setter throws InvalidCastException unless given an ObservableCollection(Of IValue).
    ''' Items already inside the assigned collection get no item handler, since only Add and Replace
    ''' subscribe. The old collection's items unsubscribe on their next change.
    ''' </summary>
    <JsonProperty>
    Public Property Items As IList(Of IValue) Implements IDataList.Items
        Get
            Return _items
        End Get
        Set
            _items = CType(Value, ObservableCollection(Of IValue))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Items"))
        End Set
    End Property

    Private _name As String = ""
    Public Property Name As String Implements IDataList.Name
        Get
            Return _name
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so setting Nothing on the
            ' initial "" raises no event and leaves _name as "".
            If _name <> value Then
                _name = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            End If
        End Set
    End Property

    Private _is_changed As Boolean
    Public Property IsChanged As Boolean Implements IDataList.IsChanged
        Get
            Return _is_changed
        End Get
        Set(value As Boolean)
            If value <> _is_changed Then
                _is_changed = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChanged"))
            End If
        End Set
    End Property

    Public Property CreatedAt As DateTimeOffset Implements IDataList.CreatedAt
    Public Property DeletedAt As DateTimeOffset? Implements IDataList.DeletedAt
    Public Property ModifiedAt As DateTimeOffset Implements IDataList.ModifiedAt
    Public Property ReferenceId As Guid Implements IDataList.ReferenceId

    Private _hash_value As String
    Public Property HashValue As String Implements IDataList.HashValue
        Get
            Return _hash_value
        End Get
        Set(value As String)
            ' Starts as Nothing; as with Name, setting "" from Nothing raises nothing and keeps
            ' Nothing.
            If _hash_value <> value Then
                _hash_value = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HashValue"))
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


#Region "Mapping"

    <JsonIgnore, XmlIgnore>
    Public ReadOnly Property HasMapping As Boolean
        Get
            Return Me.Mapping IsNot Nothing
        End Get
    End Property

    <JsonIgnore, XmlIgnore>
    Public Property Mapping As Mapping
        Get
            Return _mapping
        End Get
        Set(ByVal value As Mapping)
            ' HasMapping is derived from this field, so both names are notified on every set, even
            ' when the value is unchanged.
            _mapping = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Mapping"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasMapping"))
        End Set
    End Property

    Dim _mapping As Mapping = Nothing

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds and replacements are tracked, and an add alone does not set IsChanged; a later property change
    ''' of that item does. Each added item must be non-null and implement
    ''' INotifyPropertyChanged, or the cast or AddHandler throws. Removed or replaced items lose their
    ''' handler; items gone after a clear lose it on their next change.
    ''' </summary>
    Private Sub _items_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _items.CollectionChanged
        If e.Action = NotifyCollectionChangedAction.Remove OrElse e.Action = NotifyCollectionChangedAction.Replace Then
            ' Only the first old and new item is handled, which matches ObservableCollection's
            ' single-item events; Move matches neither branch and keeps the subscription.
            Dim oldItem = TryCast(e.OldItems(0), INotifyPropertyChanged)
            If oldItem IsNot Nothing Then RemoveHandler oldItem.PropertyChanged, AddressOf Item_PropertyChanged
        End If
        If e.Action = NotifyCollectionChangedAction.Add OrElse e.Action = NotifyCollectionChangedAction.Replace Then
            AddHandler (CType(e.NewItems(0), INotifyPropertyChanged)).PropertyChanged, AddressOf Item_PropertyChanged
        End If
    End Sub

    Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' A sender that is not an IValue casts to Nothing, fails Contains and takes the removal
        ' branch.
        If _items.Contains(TryCast(sender, IValue)) Then
            IsChanged = True
        Else
            RemoveHandler (CType(sender, INotifyPropertyChanged)).PropertyChanged, AddressOf Item_PropertyChanged
        End If
    End Sub

#End Region

End Class

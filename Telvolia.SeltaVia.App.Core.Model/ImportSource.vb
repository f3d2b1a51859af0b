' Bindable models for an import source. ImportSource pairs a DataTable with an observable
' collection of ImportSourceColumn entries. Each entry carries a selection flag, an index, a
' column name, preview text and a target string. Both classes implement INotifyPropertyChanged,
' but notification rules differ per property: some fire only on change, some on every assignment,
' and Index never fires.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class ImportSource
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Property Columns As ObservableCollection(Of ImportSourceColumn)
        Get
            Return _columns
        End Get
        Set(value As ObservableCollection(Of ImportSourceColumn))
            _columns = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Columns"))
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty collection, so callers can add columns without assigning one. Replacing
    ''' the whole collection raises Columns. Adding items is reported only through the collection's
    ''' own change events.
    ''' </summary>
    Private _columns As ObservableCollection(Of ImportSourceColumn) = New ObservableCollection(Of ImportSourceColumn)


    Public Property DataTable As DataTable
        Get
            Return _dt
        End Get
        Set(value As DataTable)
            _dt = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DataTable"))
        End Set
    End Property

    Private _dt As DataTable


End Class


Public Class ImportSourceColumn
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            If value <> _selected Then
                _selected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Selected"))
            End If
        End Set
    End Property

    Private _selected As Boolean


    ''' <summary>
    ''' Assignments raise no PropertyChanged, so views bound to Index are not refreshed when it
    ''' changes.
    ''' </summary>
    Public Property Index As Integer
        Get
            Return _index
        End Get
        Set(value As Integer)
            _index = value
        End Set
    End Property

    Private _index As Integer

    Public Property Column As String
        Get
            Return _column
        End Get
        Set(value As String)
            ' VB treats Nothing and "" as equal here. Switching between them neither stores the
            ' new value nor notifies.
            If value <> _column Then
                _column = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Column"))
            End If
        End Set
    End Property

    Private _column As String

    Public Property Preview As String
        Get
            Return _preview
        End Get
        Set(value As String)
            ' Preview and Target notify on every assignment, even when the value is unchanged.
            _preview = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Preview"))
        End Set
    End Property

    Private _preview As String

    Public Property Target As String
        Get
            Return _target
        End Get
        Set(value As String)
            _target = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Target"))
        End Set
    End Property

    Private _target As String

End Class

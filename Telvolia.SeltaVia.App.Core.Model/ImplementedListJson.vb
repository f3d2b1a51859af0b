' Wraps a private List(Of T) as a full IList(Of T) and forwards every read to it. Each change
' raises CollectionChanged with a Reset action: setting an item, Insert, RemoveAt, Add, Clear and
' a successful Remove. Enumeration goes through MyListEnumerator over an array copy taken when
' GetEnumerator is called. A loop therefore sees the list as it was when the loop started.
Imports System.ComponentModel
Imports System.Collections.Specialized

Public Class ImplementedListJson(Of T)
    Implements ComponentModel.INotifyPropertyChanged, IList(Of T), INotifyCollectionChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event CollectionChanged As System.Collections.Specialized.NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    ''' <summary>
    ''' Backing store for every member; nothing else holds the items.
    ''' </summary>
    Private _list As New List(Of T)
#Region "IList"

    Public Property Item(index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            Return _list(index)
        End Get
        Set(ByVal value As T)
            _list(index) = value
            ' Every change here and below sends Reset, which carries no item or index. Listeners
            ' must re-read the whole list, even after a single Add.
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
        Get
            Return _list.Count
        End Get
    End Property

    ''' <summary>
    ''' Always False, so callers may use every mutating member.
    ''' </summary>
    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub Insert(index As Integer, item As T) Implements System.Collections.Generic.IList(Of T).Insert
        _list.Insert(index, item)
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub
    Public Sub RemoveAt(index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        _list.RemoveAt(index)
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Sub Add(item As T) Implements System.Collections.Generic.IList(Of T).Add
        _list.Add(item)
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.IList(Of T).Clear
        _list.Clear()
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements System.Collections.Generic.IList(Of T).CopyTo
        _list.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        Return _list.IndexOf(item)
    End Function

    Public Function Contains(item As T) As Boolean Implements System.Collections.Generic.IList(Of T).Contains
        Return _list.Contains(item)
    End Function

    Public Function Remove(item As T) As Boolean Implements System.Collections.Generic.IList(Of T).Remove

        ' The event fires only when an item was really removed. A missing item returns False with
        ' no notification.
        If _list.Remove(item) Then
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetEnumerator() As IEnumerator(Of T) Implements System.Collections.Generic.IList(Of T).GetEnumerator
        ' ToArray copies the current items, so adding or removing during a For Each changes the
        ' list but not the running loop.
        Return New MyListEnumerator(Of T)(_list.ToArray)
    End Function

    ''' <summary>
    ''' The non-generic path delegates to the generic one, so both enumeration forms walk the same
    ''' kind of copy.
    ''' </summary>
    Private Function GetEnumerator1() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
#End Region
End Class

''' <summary>
''' Walks a fixed array by index, starting before the first element.
''' </summary>
Public Class MyListEnumerator(Of T)
    Implements IEnumerator(Of T)

    Private _list As T()
    ''' <summary>
    ''' Starting at -1 makes the first MoveNext land on index 0.
    ''' </summary>
    Private _position As Integer = -1

    Public Sub New(list As T())
        _list = list
    End Sub

    Public ReadOnly Property Current As T Implements System.Collections.Generic.IEnumerator(Of T).Current
        Get
            ' Indexes the array directly. Reading Current before the first MoveNext (-1), or after
            ' it returned False, throws IndexOutOfRangeException.
            Return _list(_position)
        End Get
    End Property

    Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property
    Public Sub Reset() Implements IEnumerator.Reset
        _position = -1
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        _position += 1
        ' Increments first, then tests the bound. For a 2-element array the calls return True (0),
        ' True (1), then False (2), and later calls stay False.
        Return _position < _list.Count()
    End Function

    Private disposedValue As Boolean
    ''' <summary>
    ''' Only records that disposal happened; the enumerator holds nothing but the array reference.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
        End If
        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in der Methode 'Dispose(disposing As Boolean)' ein.
        Dispose(disposing:=True)
    End Sub

End Class

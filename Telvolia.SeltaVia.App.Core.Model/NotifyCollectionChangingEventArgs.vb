' Describes a collection change before it happens: the kind of change and the affected items.
' Because it inherits CancelEventArgs, a handler can set Cancel to stop the change. Items are
' stored as a non-generic IList and returned as a typed sequence.
Imports System.ComponentModel
Imports System.Collections.Specialized

Public Class NotifyCollectionChangingEventArgs(Of T)
    Inherits CancelEventArgs
    Public Sub New()
        m_Action = NotifyCollectionChangedAction.Move
        m_Items = New T() {}
    End Sub

    Public Sub New(ByVal action As NotifyCollectionChangedAction, ByVal item As T)
        m_Action = action
        m_Items = New T() {item}
    End Sub

    ''' <summary>
    ''' The sequence must already implement IList, such as an array or a List(Of T). It is cast, not
    ''' copied, so later changes to it show through Items.
    ''' </summary>
    Public Sub New(ByVal action As NotifyCollectionChangedAction, ByVal items As IEnumerable(Of T))
        m_Action = action
        m_Items = CType(items, IList)
    End Sub

    Private m_Action As NotifyCollectionChangedAction
    Public ReadOnly Property Action() As NotifyCollectionChangedAction
        Get
            Return m_Action
        End Get
    End Property

    Private m_Items As IList
    Public ReadOnly Property Items() As IEnumerable(Of T)
        Get
            Return CType(m_Items, IEnumerable(Of T))
        End Get
    End Property
End Class

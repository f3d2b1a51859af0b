Imports System.Collections.Specialized
Imports DalnoFen.Interfaces.BriteNex

''' <summary>
''' A page as the designer edits it. GroupsChanged reports an edit of a control on the page (deep
''' when controls were added or removed); ControlInputFieldNameChanged names the control whose
''' field name changed.
''' </summary>
Public Class PageDesigner
    Inherits PageJson

    Public Event GroupsChanged(deep As Boolean)
    Public Event ControlInputFieldNameChanged(element As IFormControl)

    Public Sub New()
        MyBase.New()
        AddHandler CType(Content, INotifyCollectionChanged).CollectionChanged, AddressOf Content_CollectionChanged
    End Sub

    ''' <summary>
    ''' Whether the groups of the page show their frame next to the delete button.
    ''' </summary>
    Public Property ShowTrash As Boolean = True

    Private Sub Content_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each c In e.OldItems.OfType(Of FormControlDesigner)()
                RemoveHandler c.ControlChanged, AddressOf Control_ControlChanged
                RemoveHandler c.InputFieldNameChanged, AddressOf Control_InputFieldNameChanged
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each c In e.NewItems.OfType(Of FormControlDesigner)()
                AddHandler c.ControlChanged, AddressOf Control_ControlChanged
                AddHandler c.InputFieldNameChanged, AddressOf Control_InputFieldNameChanged
                c.SelectedPage = Me
            Next
        End If
        RaiseEvent GroupsChanged(True)
    End Sub

    Private Sub Control_ControlChanged(deep As Boolean)
        RaiseEvent GroupsChanged(deep)
    End Sub

    Private Sub Control_InputFieldNameChanged(element As IFormControl)
        RaiseEvent ControlInputFieldNameChanged(element)
    End Sub
End Class

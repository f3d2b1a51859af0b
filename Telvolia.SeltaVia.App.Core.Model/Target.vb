' A bindable item with an id, a name and a placeholder flag that defaults to True. Each setter
' raises PropertyChanged unconditionally, and CompareTo orders items by name.
Imports System.ComponentModel

Public Class Target
    Implements INotifyPropertyChanged
    Implements IComparable

    Private _id As String
    Private _name As String
    Private _use_in_placeholder As Boolean = True

    Public Property Id As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value

            ' call property change...
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Id)))
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value

            ' call property change...
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
        End Set
    End Property

    Public Property UseInPlaceHolder As Boolean
        Get
            Return _use_in_placeholder
        End Get
        Set(value As Boolean)
            _use_in_placeholder = value

            ' call property change...
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UseInPlaceHolder)))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Equal names give 0, a null object gives -1, and differently named objects are ordered by name.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If obj Is Nothing Then Return -1
        ' obj is typed Object, so obj.Name is resolved at run time: any object with a Name member
        ' can be compared, and one without throws. Names use VB string comparison, so a Name of
        ' "Alpha" compared against "Beta" returns -1 and the reverse returns 1.
        If Name <> obj.Name Then Return If(Name < obj.Name, -1, 1)
        If Name = obj.Name Then
            Return 0
        End If

        Return 1
    End Function

End Class


''' <summary>
''' A PasswordBox whose Password can be bound. PasswordBox.Password is no dependency property, so
''' this control holds the box and copies the text both ways.
''' </summary>
Public Class BindablePasswordBox
    Inherits Decorator

    Public Shared ReadOnly PasswordProperty As DependencyProperty = DependencyProperty.Register("Password", GetType(String), GetType(BindablePasswordBox),
        New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnPasswordPropertyChanged))

    Private ReadOnly _box As New PasswordBox
    Private _is_updating As Boolean

    Public Sub New()
        Child = _box
        AddHandler _box.PasswordChanged, AddressOf Box_PasswordChanged
    End Sub

    Public Property Password As String
        Get
            Return CStr(GetValue(PasswordProperty))
        End Get
        Set(value As String)
            SetValue(PasswordProperty, value)
        End Set
    End Property

    Public Sub SelectAll()
        _box.SelectAll()
    End Sub

    Private Sub Box_PasswordChanged(sender As Object, e As RoutedEventArgs)
        ' The flag keeps the property callback from writing the same text back into the box, which
        ' would move the caret to the start.
        _is_updating = True
        Password = _box.Password
        _is_updating = False
    End Sub

    Private Shared Sub OnPasswordPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim self As BindablePasswordBox = CType(d, BindablePasswordBox)
        If self._is_updating Then Return
        self._box.Password = If(CStr(e.NewValue), String.Empty)
    End Sub
End Class

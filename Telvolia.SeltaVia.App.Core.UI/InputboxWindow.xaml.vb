' Asks the user for one line of text. Init sets the title, question and optional default, and the
' bound properties raise PropertyChanged so the window shows them. The confirm command is enabled
' only while InputValue has non-whitespace text, and it closes with DialogResult True. The cancel
' button closes with False, so a ShowDialog caller should read InputValue only after True.
Imports System.ComponentModel

''' <summary>
''' Interaction logic for Inputbox.xaml
''' </summary>
Public Class InputBoxWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _window_title As String

    Public Property WindowTitle As String
        Get
            Return _window_title
        End Get
        Set(value As String)
            _window_title = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(WindowTitle)))
        End Set
    End Property


    Private _input_value As String

    Public Property InputValue As String
        Get
            Return _input_value
        End Get
        Set(value As String)
            _input_value = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(InputValue)))
        End Set
    End Property

    Private _question As String

    Public Property Question As String
        Get
            Return _question
        End Get
        Set(value As String)
            _question = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Question)))
        End Set
    End Property


    Public Sub Init(question As String, title As String, Optional default_value As String = "")
        Me.WindowTitle = title
        Me.Question = question
        ' A blank or whitespace default leaves InputValue as it was, Nothing on a fresh window, so
        ' confirm stays disabled until the user types.
        If Not String.IsNullOrWhiteSpace(default_value) Then
            Me.InputValue = default_value
        End If
    End Sub


    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Not String.IsNullOrWhiteSpace(Me.InputValue)
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        DialogResult = True
        Me.Close()
        e.Handled = True
    End Sub

    Private Sub Button_Click_Cancel(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub


    ''' <summary>
    ''' InitializeComponent loads the XAML and creates the bound controls before any property is
    ''' set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class

' Shows an Account passed in through Init as a bindable property. A hyperlink opens a web page by
' handing it to explorer.exe, and a button closes the window.
Imports System.ComponentModel
Imports System.Windows

Public Class TestModeWindow
    Inherits Window
    Implements INotifyPropertyChanged

#Region " Private fields "

    Private _account As Model.Account

#End Region

#Region " Ctor "

    Public Sub New()
        Me.InitializeComponent()
    End Sub

#End Region

#Region " Public properties "

    Public Property Account() As Model.Account
        Get
            Return Me._account
        End Get
        Set(Value As Model.Account)
            Me._account = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property

#End Region

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Public methods "

    ''' <summary>
    ''' The Account setter raises PropertyChanged, so bindings refresh even when Init runs after the
    ''' window is constructed.
    ''' </summary>
    Public Sub Init(ByRef account As Model.Account)
        Me.Account = account
    End Sub

#End Region

#Region " Eventhandler "

    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        System.Diagnostics.Process.Start("explorer.exe", "https://www.vendor.example/preise/")
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

#End Region


End Class

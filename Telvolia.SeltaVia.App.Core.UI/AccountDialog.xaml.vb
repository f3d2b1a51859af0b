' Dialog that exposes one Account for binding. Init assigns it through the property setter, which
' raises PropertyChanged so the bound controls show the new account. The button only closes the
' window.
Imports System
Imports System.ComponentModel
Imports System.Windows
Imports Telvolia.SeltaVia.App.Core.Model
Imports System.Windows.Controls

Public Class AccountDialog
    Implements System.ComponentModel.INotifyPropertyChanged
    Private _account As Account 
    Property Account As Account 
        Set(value As Account)
            ' The event is raised on every set, even when the same object is assigned again.
            _account = value                             
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))            
        End Set
        Get
            Return _account 
        End Get
    End Property


    Public Sub New()
        InitializeComponent()        
    End Sub   


    Public Sub Init(account As Account)
        Me.Account = account
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class

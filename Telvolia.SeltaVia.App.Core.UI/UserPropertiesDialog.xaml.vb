' Edits one user in a modal window and saves the user through the service on a worker thread.
' Callers set PasswordRequired to choose between creating and updating, then call Init with the
' user and the account before showing the window. The OK command stays disabled until the user has
' a non-blank email. Running it shows a busy message and calls CreateUser or UpdateUser in the
' background. On completion it clears the busy state, then either closes with DialogResult True or
' shows the error. Each property raises PropertyChanged so the bound view follows it.
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class UserPropertiesDialog
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Lazy builds the service on the first read of TelvoliaService, so a dialog closed without
    ''' saving never creates one.
    ''' </summary>
    Private _telvolia_service As New Lazy(Of Telvolia.SeltaVia.App.Core.Services.TelvoliaService)


    Public ReadOnly Property TelvoliaService As Telvolia.SeltaVia.App.Core.Services.TelvoliaService
        Get
            Return _telvolia_service.Value
        End Get
    End Property

    Private _is_busy As Boolean = False
    Public Property IsBusy As Boolean
        Get
            Return _is_busy
        End Get
        Set(value As Boolean)
            _is_busy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property

    Private _busy_message As String = String.Empty
    Public Property BusyMessage As String
        Get
            Return _busy_message
        End Get
        Set(value As String)
            _busy_message = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
        End Set
    End Property

    Private _user As New Model.User
    Public Property User As Model.User
        Get
            Return _user
        End Get
        Set(value As Model.User)
            _user = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("User"))
        End Set
    End Property

    ''' <summary>
    ''' Also serves as the mode switch: True means the user is new and gets created, False means an
    ''' existing user gets updated.
    ''' </summary>
    Private _password_required As Boolean = False
    Public Property PasswordRequired As Boolean
        Get
            Return _password_required
        End Get
        Set(value As Boolean)
            _password_required = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PasswordRequired"))
        End Set
    End Property

    Private _account As Model.Account
    Public Property Account As Model.Account
        Get
            Return _account
        End Get
        Set(value As Model.Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property


    Private Sub CommandBinding_CanExecute_Ok(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' WPF routing re-queries this, so OK enables once the email holds non-whitespace text, and
        ' a Nothing user keeps it disabled.
        e.CanExecute = User IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(User.Email)
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_Ok(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _bg As New BackgroundWorker

        If PasswordRequired Then
            Busy(Core.Resources.Strings.Busy_UserCreate)
        Else
            Busy(Core.Resources.Strings.Busy_UserUpdate)
        End If

        ' The work handler throws on a failed result, so the failure text reaches
        ' RunWorkerCompleted through es.Error back on the UI thread.
        AddHandler _bg.DoWork, AddressOf backgroundOk_doWork
        AddHandler _bg.RunWorkerCompleted, AddressOf backgroundOk_runWorkerCompleted
        _bg.RunWorkerAsync()
        e.Handled = True
    End Sub


    Public Sub Init(user As Model.User, account As Model.Account)
        Me.User = user
        Me.Account = account
    End Sub


    Private Sub Button_Click_Close(sender As Object, e As System.Windows.RoutedEventArgs)
        DialogResult = False
        Me.Close()
        e.Handled = True
    End Sub


#Region "Busy"

    ''' <summary>
    ''' An empty or whitespace message clears the busy state. Otherwise the message is set before
    ''' IsBusy, so the indicator appears already showing the new text.
    ''' </summary>
    Private Sub Busy(Optional message As String = "")
        If Not String.IsNullOrWhiteSpace(message) Then
            BusyMessage = message
            IsBusy = True
        Else
            IsBusy = False
            BusyMessage = String.Empty
        End If
    End Sub

    Private Sub backgroundOk_doWork(senders As Object, es As DoWorkEventArgs)
        ' Runs on the worker thread. Each failure message is the resource text plus a line break
        ' plus the service's ErrorString.
        If PasswordRequired Then
            Dim _result = TelvoliaService.CreateUser(Account, User)

            If Not _result.Success Then
                Throw New Exception(Core.Resources.Strings.Users_CreateFailure & vbCrLf & _result.ErrorString)
            End If
        Else
            Dim _result = TelvoliaService.UpdateUser(Account, User)
            If Not _result.Success Then
                Throw New Exception(Core.Resources.Strings.Users_UpdateFailure & vbCrLf & _result.ErrorString)
            End If
        End If
    End Sub

    Private Sub backgroundOk_runWorkerCompleted(senders As Object, es As RunWorkerCompletedEventArgs)
        ' Busy state is cleared on both outcomes, so after a failed save the dialog stays open and
        ' editable for another attempt.
        Busy()
        If es.Error Is Nothing Then
            DialogResult = True
            Me.Close()
        Else
            MsgBox(es.Error.Message, MsgBoxStyle.Critical, Core.Resources.Strings.Users_Caption)
        End If
    End Sub

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

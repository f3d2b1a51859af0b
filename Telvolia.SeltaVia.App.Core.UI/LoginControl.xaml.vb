' Provides a login form that checks the entered account, runs the service login on a background
' thread and reports the outcome through events. Init must supply an Account first, because the
' login command stays disabled while Account is Nothing. Pressing login raises Login_Start and
' then starts a BackgroundWorker. When the worker ends, Login_Complete is raised whatever the
' outcome. Failures show a message box, and LoginSuccess carries the account and the returned
' users only when the service reports success.
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Resources
Imports Telvolia.SeltaVia.App.Core.Services
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Xceed.Wpf.Toolkit

Partial Public Class LoginControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    Dim Shared _logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(LoginControl))
    ''' <summary>
    ''' Created together with the control and reused for every login attempt; it is called from the
    ''' worker thread in bw_DoWork.
    ''' </summary>
    Dim _cc_service As New TelvoliaService

    Event LoginSuccess(acc As Account, users As List(Of User))
    Event Login_Start()
    Event Login_Complete()
    Event Close()
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _account As Account
    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value
            ' Notifies bindings so the form's fields switch to the new account object.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Account)))
        End Set
    End Property

    Public Sub Init(ByRef acc As Account)
        _logger.Debug("Init")
        Me.Account = acc
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        If Me.Account IsNot Nothing Then
            ' The command is enabled only when the login is non-blank and contains "@", and the
            ' password is non-blank. If Account is Nothing, CanExecute keeps its default of False.
            e.CanExecute = (Not String.IsNullOrWhiteSpace(Me.Account.DomainLogin)) AndAlso Not String.IsNullOrWhiteSpace(Me.Account.PasswordLogin) AndAlso Account.DomainLogin.Contains("@")
        End If
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

        RaiseEvent Login_Start()

        ' A new worker is created per attempt. DoWork runs off the UI thread, and
        ' RunWorkerCompleted comes back on the UI thread, so bw_Completed can show dialogs and
        ' raise events safely.
        Dim BW As New BackgroundWorker()
        AddHandler BW.DoWork, AddressOf bw_DoWork
        AddHandler BW.RunWorkerCompleted, AddressOf bw_Completed
        BW.RunWorkerAsync()

        e.Handled = True
    End Sub

    Public Sub FocusFirst()
        Me.txtDomain.Focus()
    End Sub

    Private Sub Hyperlink_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        System.Diagnostics.Process.Start("explorer.exe", "https://www.vendor.example")
    End Sub

    Private Sub Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        System.Diagnostics.Process.Start("explorer.exe", "https://portal.vendor.example/Account/ForgotPassword")
    End Sub


    Private Sub LoginControl_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

    End Sub

    Private Sub LoginControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            Me.txtDomain.SelectAll()
        End If
    End Sub

    Private Sub LoginControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Focus()
        Me.txtDomain.Focus()
        Me.txtDomain.SelectAll()
    End Sub

    Private Sub txtDomain_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtDomain.GotFocus
        txtDomain.SelectAll()
    End Sub

    Private Sub txtPassword_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtPassword.GotFocus
        txtPassword.SelectAll()
    End Sub

    Private Sub bw_DoWork(bw_sender As Object, bw_e As ComponentModel.DoWorkEventArgs)
        ' Takes the text after the first "@", for example "1000@abc" gives "abc". If there is no
        ' "@", IndexOf returns -1 and the whole login is kept.
        Dim domName = Me.Account.DomainLogin.Substring(Me.Account.DomainLogin.IndexOf("@") + 1)
        ' Logins not starting with "1000" are refused before the service is called. The thrown
        ' exception is captured by the worker and arrives as bw_e.Error.
        If Not Me.Account.DomainLogin.StartsWith("1000") Then
            Throw New Exception($"Der Benutzer {Account.DomainLogin} verfügt über keine Administrationsberechtigungen. Bitte melden Sie sich mit dem Administrator-Benutzer 1000@{domName} an.")
        End If
        ' The result object is read late-bound in bw_Completed for Success, ErrorString and Users.
        bw_e.Result = _cc_service.Login(Account, False)
    End Sub

    Private Sub bw_Completed(bw_sender As Object, bw_e As ComponentModel.RunWorkerCompletedEventArgs)
        ' Raised before any checks so listeners can end their busy state on both success and
        ' failure.
        RaiseEvent Login_Complete()

        If bw_e.Error IsNot Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show(bw_e.Error.Message, Strings.Login, MessageBoxButton.OK, MessageBoxImage.Error)
            ' Reading Result when Error is set would throw, so the handler must return here.
            Exit Sub
        End If

        If Not bw_e.Result.Success Then
            Xceed.Wpf.Toolkit.MessageBox.Show(bw_e.Result.ErrorString, Strings.Login, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            If bw_e.Result.Success Then
                RaiseEvent LoginSuccess(Me.Account, bw_e.Result.Users)
            End If
        End If

    End Sub

End Class

' Deletes an app for an account, or recalls it from selected account users, and shows which users
' it is assigned to. Init stores the account and app, and then Reset clears all user checkmarks
' and loads the app's user assignments on a BackgroundWorker. When the load completes, the account
' users that match are rechecked, and IsBusy and IsBusyContent are updated while the work runs.
' The Delete and Recall buttons call the shared service and raise DeleteSuccess or RecallSuccess
' so the host can react. The CanExecute handler allows the bound command only while users are
' selected.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports log4net

Partial Public Class DeleteControl
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(DeleteControl))

    Public Event DeleteSuccess(app_id As Guid)
    Public Event RecallSuccess()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The Lazy builds the service on first access and then reuses it; its default mode is
    ''' thread-safe, which matters because the background worker also reads this property.
    ''' </summary>
    Private ReadOnly Property CCService As TelvoliaService
        Get
            Return _cc_service.Value
        End Get
    End Property
    Private _cc_service As New Lazy(Of TelvoliaService)

    Public Property IsBusy As Boolean
        Set(value As Boolean)
            _is_busy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
        Get
            Return _is_busy
        End Get
    End Property
    Private _is_busy As Boolean

    Public Property IsBusyContent As String
        Set(value As String)
            _is_busy_content = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusyContent"))
        End Set
        Get
            Return _is_busy_content
        End Get
    End Property

    Private _is_busy_content As String

    ''' <summary>
    ''' Only Init sets this, so it stays Nothing until Init runs.
    ''' </summary>
    Public ReadOnly Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
    End Property
    Private _app As WorkflowAppDesigner

    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            ' Users is computed from Account, so a change notification for Users is raised as
            ' well, which makes bindings on Users refresh.
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Users"))
        End Set
    End Property
    Private _account As Account

    Public ReadOnly Property Users As List(Of User)
        Get
            ' If Account is Nothing the whole chain yields Nothing; otherwise each read builds a
            ' new list without users whose UserId is "1000".
            Return Account?.Users.Where(Function(f) f.UserId <> "1000").ToList()
        End Get
    End Property

    ''' <summary>
    ''' Init must come before Reset and the buttons, which all dereference Account and _app.
    ''' </summary>
    Public Sub Init(ByRef acc As Account, ByRef app As WorkflowAppDesigner)
        _logger.Debug("Init")
        _app = app
        Account = acc
    End Sub

    ''' <summary>
    ''' Checkmarks are cleared first, so a stale selection does not remain when the load fails or is
    ''' never started.
    ''' </summary>
    Public Sub Reset()
        SetIsChecked(False)
        UpdateUserResources()
    End Sub

    Private Sub SetBusy()
        SetBusy("")
    End Sub

    ''' <summary>
    ''' A null or whitespace message clears the busy state; any other message sets the text before
    ''' raising IsBusy.
    ''' </summary>
    Private Sub SetBusy(message As String)
        If Not String.IsNullOrWhiteSpace(message) Then
            IsBusyContent = message
            IsBusy = True
        Else
            IsBusy = False
        End If
    End Sub

    Private Sub UpdateUserResources()
        Dim bw As New BackgroundWorker
        AddHandler bw.DoWork, Sub(s As Object, e As DoWorkEventArgs)
                                  SetBusy("Lade Benutzerzuordnungen")
                                  ' DoWork runs off the UI thread, and its result reaches
                                  ' RunWorkerCompleted through e.Result.
                                  e.Result = CCService.GetUsersByAppId(Account, App.Id.Value)
                              End Sub
        AddHandler bw.RunWorkerCompleted,
            Sub(s As Object, e As RunWorkerCompletedEventArgs)
                ' All users are unchecked before the returned ones are checked again, so only
                ' users assigned to the app end up checked.
                Account.UnCheckAllUsers()
                ' Reading e.Result after a failure would rethrow, so res is set only without an
                ' error, and OrElse keeps res.Success from being read on Nothing.
                Dim res As Result = If(e.Error Is Nothing, CType(e.Result, Result), Nothing)
                If e.Error IsNot Nothing OrElse Not res.Success Then
                    MsgBox("Fehler beim Abrufen der Benutzerzuordnungen.", MsgBoxStyle.Critical)
                    SetBusy()
                    ' This makes WPF run CanExecute again, so the command state follows the new
                    ' checkmarks.
                    CommandManager.InvalidateRequerySuggested()
                    Exit Sub
                End If
                SetBusy("Aktualisiere Benutzerzuordnungen")
                Dim app_users As List(Of User) = res.Users
                If app_users.Any() Then
                    For Each ac_user As User In Account.Users
                        ' Matching is by Id: if the service returns users A and C, account users A
                        ' and C become checked and B stays unchecked.
                        Dim matched_user = app_users.Where(Function(f) f.Id = ac_user.Id).FirstOrDefault()
                        If matched_user IsNot Nothing Then
                            ac_user.IsChecked = True
                        End If
                    Next
                End If
                SetBusy()
                CommandManager.InvalidateRequerySuggested()
            End Sub
        ' Without a non-empty app Id no load starts, and the checkmarks stay cleared from Reset.
        If App IsNot Nothing AndAlso App.Id.HasValue AndAlso App.Id.Value <> Guid.Empty Then
            bw.RunWorkerAsync()
        End If
    End Sub

    Private Sub SetIsChecked(is_checked As Boolean)
        ' The "1000" exclusion matches the Users property, so that user's check state is never
        ' changed here.
        For Each account_user As User In Account.Users.Where(Function(f) f.UserId <> "1000")
            account_user.IsChecked = is_checked
        Next
    End Sub

    ''' <summary>
    ''' Works as a toggle: if any user is selected all are cleared, otherwise all are selected.
    ''' </summary>
    Private Sub Button_Click_Select(sender As Object, e As RoutedEventArgs)
        If Account.HasUsersSelected Then
            SetIsChecked(False)
        Else
            SetIsChecked(True)
        End If

    End Sub

    Private Sub Button_Click_Delete(sender As Object, e As RoutedEventArgs)
        Try
            ' If DeleteApp throws, or the app Id has no value, the error box is shown and
            ' DeleteSuccess is not raised.
            CCService.DeleteApp(Account, _app)
            RaiseEvent DeleteSuccess(_app.Id.Value)
        Catch ex As Exception
            MsgBox("Fehler beim Löschen der IxtaTo.", MsgBoxStyle.Critical)
        End Try
        e.Handled = True
        e.Handled = True
    End Sub

    Private Sub Button_Click_Recall(sender As Object, e As RoutedEventArgs)
        ' The service is called only with a selection, RecallSuccess is raised only on a
        ' successful result, and exceptions from RecallApp are not caught here.
        If Account.HasUsersSelected Then
            If CCService.RecallApp(Account,
                               _app,
                               Account.SelectedUsers) _
           .Success Then
                RaiseEvent RecallSuccess()
            End If
        End If

    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Account IsNot Nothing AndAlso Account.HasUsersSelected
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Nothing is passed as the event args, which works because Button_Click_Recall never reads
        ' them.
        Button_Click_Recall(Me, Nothing)
        e.Handled = True
    End Sub
End Class

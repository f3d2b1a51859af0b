' Lists an account's users with text search, deletion, editing and creation. Init must run first:
' it stores the account and wraps Account.Users in the ListCollectionView that the list binds to,
' and Delete, Edit and the filter all work through that view or account. Editing and creating both
' open UserPropertiesDialog, editing on a clone in update mode and creating on a fresh user in
' create mode. Results are copied back only when that dialog returns True. The New command is
' capped by the account's configured user count.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Xceed.Wpf.Toolkit

Public Class UsersDialog
    Inherits System.Windows.Window
    Implements INotifyPropertyChanged

    Private _telvolia_service As New Lazy(Of Telvolia.SeltaVia.App.Core.Services.TelvoliaService)


    Public ReadOnly Property TelvoliaService As Telvolia.SeltaVia.App.Core.Services.TelvoliaService
        Get
            Return _telvolia_service.Value
        End Get
    End Property

    Private _users_view As ListCollectionView
    Public Property UsersView As ListCollectionView
        Get
            Return _users_view
        End Get
        Set(value As ListCollectionView)
            _users_view = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UsersView"))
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

    Private _searchText As String = String.Empty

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

    Private _busy_message As String = Core.Resources.Strings.Busy_Waiting
    Public Property BusyMessage As String
        Get
            Return _busy_message
        End Get
        Set(value As String)
            _busy_message = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
        End Set
    End Property

    ''' <summary>
    ''' Account must not be Nothing here, since its Users collection is read at once; removal and
    ''' filtering act on that same collection through the view.
    ''' </summary>
    Public Sub Init(ByRef account As Model.Account)
        Me.Account = account
        UsersView = New ListCollectionView(Me.Account.Users)
    End Sub


    Private Sub Button_Click_Delete(sender As Object, e As System.Windows.RoutedEventArgs)
        If MsgBox(Core.Resources.Strings.Question_DeleteUser, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Core.Resources.Strings.Users_Caption) = MsgBoxResult.Yes Then
            ' The clicked button sits in a list row, so its DataContext is that row's user; any
            ' other DataContext is ignored.
            Dim user = CType(sender, FrameworkElement).DataContext
            If user IsNot Nothing AndAlso TypeOf user Is Model.User Then
                Try
                    ' The service call runs on the UI thread, and the user leaves the view only if
                    ' it returns normally. Any exception shows the delete failure message and
                    ' keeps the row.
                    TelvoliaService.DeleteUser(Account, user)
                    UsersView.Remove(user)
                Catch ex As Exception
                    MsgBox(Core.Resources.Strings.Users_DeleteFailure, MsgBoxStyle.Critical, Core.Resources.Strings.Users_Caption)
                End Try
            End If
        End If
        e.Handled = True
    End Sub
    Private Sub Button_Click_Edit(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim user = CType(sender, FrameworkElement).DataContext
        If user IsNot Nothing AndAlso TypeOf user Is Model.User Then
            Dim _user = CType(user, Model.User)
            Dim _userProperties = New UserPropertiesDialog
            _userProperties.Owner = Window.GetWindow(Me)
            _userProperties.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            _userProperties.PasswordRequired = False
            ' The dialog gets a clone, so cancelling or a failed update leaves the listed user
            ' untouched. After a True result, only email, phone, first name and name are copied
            ' back onto the listed object.
            _userProperties.Init(_user.Clone, Account)

            Dim _result = _userProperties.ShowDialog
            If _result.HasValue AndAlso _result Then
                _user.Email = _userProperties.User.Email
                _user.Phone = _userProperties.User.Phone
                _user.Firstname = _userProperties.User.Firstname
                _user.Name = _userProperties.User.Name
            End If
            _user = Nothing
        End If
        e.Handled = True
    End Sub

    Private Sub Button_Click_Close(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub


    Private Sub CommandBinding_CanExecute_New(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' For example, with Configuration.Users at 5 the command is enabled while the account has
        ' 0 to 4 users and disabled at 5.
        e.CanExecute = Account IsNot Nothing AndAlso Account.Users.Count < Account.Configuration.Users
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_New(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim _userProperties = New UserPropertiesDialog
        _userProperties.Owner = Window.GetWindow(Me)
        _userProperties.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        _userProperties.PasswordRequired = True
        _userProperties.Init(New Model.User, Account)

        Dim _result = _userProperties.ShowDialog
        If _result.HasValue AndAlso _result Then
            ' A True result means the service already created the user, so only a clone of the
            ' dialog's user is added to the account's list.
            Dim _user = _userProperties.User.Clone
            Account.Users.Add(_user)
        End If
        e.Handled = True
    End Sub

    Private Sub WatermarkTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        _searchText = CType(sender, WatermarkTextBox).Text
        HandleFilter()
        e.Handled = True
    End Sub

    Private Sub HandleFilter()
        ' The filter is reassigned and the view refreshed on every text change, so the list
        ' follows the current _searchText.
        Dim filteredView = CollectionViewSource.GetDefaultView(UsersView)
        filteredView.Filter = AddressOf FilterPredicate
        filteredView.Refresh()
    End Sub
    ''' <summary>
    ''' Blank search text matches every user. Otherwise first name, email and name are compared in
    ''' lower case, so typing "Ann" matches a first name "joanna". UserId is checked against the
    ''' text as typed and is case-sensitive.
    ''' </summary>
    Private Function FilterPredicate(item As Model.User) As Boolean
        If Not String.IsNullOrWhiteSpace(_searchText) Then
            Dim search = _searchText.ToLower
            If item.Firstname.ToLower.Contains(search) Then Return True
            If item.Email.ToLower.Contains(search) Then Return True
            If item.Name.ToLower.Contains(search) Then Return True
            If item.UserId.Contains(_searchText) Then Return True
            Return False
        End If
        Return True
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

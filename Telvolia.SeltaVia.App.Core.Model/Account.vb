Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports DalnoFen.Models.Pris
Imports Telvolia.SeltaVia.App.Core.Definitions

''' <summary>
''' The logged-in portal account and what the designer loaded for it. Domain holds the login
''' ("user@domain") once TelvoliaService.Login has accepted DomainLogin and PasswordLogin.
''' </summary>
Public Class Account
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each setter of Domain, Password, DomainLogin and PasswordLogin raises this on every
    ''' assignment, even when the value is the same; the three preview setters raise it only when
    ''' the value actually changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised when ShowPreview, ShowElementDescription or PreviewLayout changes.
    ''' </summary>
    Public Event PreviewConfigurationChanged()

    Private _domain As String
    Private _password As String
    Private _domain_login As String
    Private _password_login As String
    ''' <summary>
    ''' A new account shows the preview and the element descriptions, with the Default layout.
    ''' </summary>
    Private _show_preview As Boolean = True
    Private _show_element_description As Boolean = True
    Private _preview_layout As PreviewLayoutEnum = PreviewLayoutEnum.Default

    Public Property Domain As String
        Get
            Return _domain
        End Get
        Set(value As String)
            ' User and FullUsername are computed from Domain on every read, so no notification is
            ' raised for them here.
            _domain = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Domain)))
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Password)))
        End Set
    End Property

    ''' <summary>
    ''' Login name typed in the login form.
    ''' </summary>
    Public Property DomainLogin As String
        Get
            Return _domain_login
        End Get
        Set(value As String)
            _domain_login = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DomainLogin)))
        End Set
    End Property

    Public Property PasswordLogin As String
        Get
            Return _password_login
        End Get
        Set(value As String)
            _password_login = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PasswordLogin)))
        End Set
    End Property

    ''' <summary>
    ''' The user id before the "@" of Domain; without one, the administrator "1000" that the other
    ''' portal calls send.
    ''' </summary>
    Public ReadOnly Property User As String
        Get
            ' The id is everything before the first "@": "u42@portal" gives "u42", while a Domain
            ' without "@", or an empty or Nothing Domain, gives "1000".
            If Not String.IsNullOrEmpty(Domain) AndAlso Domain.Contains("@") Then Return Domain.Substring(0, Domain.IndexOf("@"))
            Return "1000"
        End Get
    End Property

    ''' <summary>
    ''' "user@domain", the key of this account's cached apps.
    ''' </summary>
    Public ReadOnly Property FullUsername As String
        Get
            If Not String.IsNullOrEmpty(Domain) AndAlso Domain.Contains("@") Then Return Domain
            ' Reached only when Domain has no "@", so User is "1000" here: "portal" gives
            ' "1000@portal", and an empty or Nothing Domain gives "1000@".
            Return User & "@" & Domain
        End Get
    End Property

    Public Property SaveCredentials As Boolean

    ''' <summary>
    ''' Created together with the account, so LastDayOfTestMode can read StartDate without a null
    ''' check.
    ''' </summary>
    Public Property Configuration As New Configuration

    Public ReadOnly Property LastDayOfTestMode As String
        Get
            ' The trial ends thirty days after Configuration.StartDate, and that date is written
            ' as day.month.year after the prefix text.
            Return "Testzeitraum bis " & Configuration.StartDate.AddDays(30).ToString("dd.MM.yyyy")
        End Get
    End Property

    ''' <summary>
    ''' The collections start empty rather than Nothing, so the queries below work on a fresh
    ''' account.
    ''' </summary>
    Public Property Users As New ObservableCollection(Of User)
    Public Property Groups As New List(Of Group)
    Public Property DataLists As New ObservableCollection(Of DataList)
    Public Property DataListMappings As New ObservableCollection(Of Mapping)
    Public Property ColorSchemes As New ObservableCollection(Of ColorScheme)
    Public Property DemoApps As New List(Of WorkflowAppDesigner)
    Public Property TemplateApps As New List(Of WorkflowAppDesigner)

    Public ReadOnly Property HasUsersSelected As Boolean
        Get
            ' False when Users is empty or no user is checked.
            Return Users.Any(Function(f) f.IsChecked)
        End Get
    End Property

    ''' <summary>
    ''' Ids of the checked users, comma separated, as TelvoliaService.PublishApp and RecallApp send
    ''' them.
    ''' </summary>
    Public ReadOnly Property SelectedUsers As String
        Get
            ' Checked ids are joined in list order with a comma and a space: checked ids 3 and 7
            ' give "3, 7", and with none checked the result is an empty string.
            Return String.Join(", ", Users.Where(Function(f) f.IsChecked).Select(Function(f) f.Id).ToArray())
        End Get
    End Property

    ''' <summary>
    ''' Clears every check mark, after which HasUsersSelected is False and SelectedUsers is empty.
    ''' </summary>
    Public Sub UnCheckAllUsers()
        For Each u In Users
            u.IsChecked = False
        Next
    End Sub

    Public Property ShowPreview As Boolean
        Get
            Return _show_preview
        End Get
        Set(value As Boolean)
            ' An unchanged value returns here, so neither event fires; a real change raises
            ' PropertyChanged first and PreviewConfigurationChanged after it, in the same order in
            ' all three preview setters.
            If _show_preview = value Then Return
            _show_preview = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ShowPreview)))
            RaiseEvent PreviewConfigurationChanged()
        End Set
    End Property

    Public Property ShowElementDescription As Boolean
        Get
            Return _show_element_description
        End Get
        Set(value As Boolean)
            If _show_element_description = value Then Return
            _show_element_description = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ShowElementDescription)))
            RaiseEvent PreviewConfigurationChanged()
        End Set
    End Property

    Public Property PreviewLayout As PreviewLayoutEnum
        Get
            Return _preview_layout
        End Get
        Set(value As PreviewLayoutEnum)
            If _preview_layout = value Then Return
            _preview_layout = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PreviewLayout)))
            RaiseEvent PreviewConfigurationChanged()
        End Set
    End Property
End Class

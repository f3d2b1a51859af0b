' Holds a domain user's profile, timestamps, identifiers and a list of Guids behind IDomainUser,
' plus two UI flags, IsChecked and IsDisabled, that raise PropertyChanged only when their value
' actually changes. The other properties are auto-properties that raise no events. Username and
' Password are read-only and can be set only through SaveCredentials. The display names are
' rebuilt on each read from Firstname and Name. Clone returns a shallow copy.
Imports System.ComponentModel
Imports DalnoFen.Interfaces.Portal
Imports System.Xml.Serialization


Public Class User
    Implements INotifyPropertyChanged
    Implements DalnoFen.Interfaces.Portal.IDomainUser
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Backing fields for the two notifying flags; a new or deserialized user starts with both
    ''' False.
    ''' </summary>
    Private _is_checked As Boolean = False
    Private _is_disabled As Boolean = False

    ''' <summary>
    ''' Starts BriteNex empty so callers can add to it without a null check.
    ''' </summary>
    Sub New()
        BriteNex = New ObjectModel.ObservableCollection(Of Guid)
    End Sub

    ''' <summary>
    ''' Ignored by both JSON and XML serialization, so the flag is view state only and comes back
    ''' False after a round trip.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property IsChecked As Boolean
        Get
            Return _is_checked
        End Get
        Set(value As Boolean)
            ' The equality guard keeps a repeated assignment of the same value from raising
            ' PropertyChanged and refreshing bindings for nothing.
            If _is_checked <> value Then
                _is_checked = value
                ' The string must match the property name exactly, or bound listeners will not
                ' pick up the change.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
            End If
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore>
    <XmlIgnore>
    Public Property IsDisabled As Boolean
        Get
            Return _is_disabled
        End Get
        Set(value As Boolean)
            If value <> _is_disabled Then
                _is_disabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsDisabled"))
            End If
        End Set
    End Property


    Public Property Address As IAddress Implements IDomainUser.Address
    Public Property Agb As Boolean Implements IDomainUser.Agb
    Public Property Company As String Implements IDomainUser.Company
    Public Property Domain As String Implements IDomainUser.Domain
    Public Property Email As String Implements IDomainUser.Email

    Public ReadOnly Property FullName As String
        Get
            ' The & operator treats Nothing as an empty string, so Firstname "Ana" and Name "Lee"
            ' give "Ana Lee", while a missing Firstname gives " Lee" with a leading space.
            Return Firstname & " " & Name
        End Get
    End Property

    Public ReadOnly Property NameWithId As String
        Get
            ' Firstname "Ana", Name "Lee" and UserId "42" give "Ana Lee (42)".
            Return $"{Firstname} {Name} ({UserId})"
        End Get
    End Property

    Public Property Firstname As String Implements IDomainUser.Firstname
    Public Property IpAddress As String Implements IDomainUser.IpAddress
    Public Property Name As String Implements IDomainUser.Name
    ''' <summary>
    ''' This property is read-only, so its backing field is written only by SaveCredentials.
    ''' </summary>
    Public ReadOnly Property Password As String Implements IDomainUser.Password
    Public Property Phone As String Implements IDomainUser.Phone
    Public Property UserId As String Implements IDomainUser.UserId

    Public ReadOnly Property Username As String Implements IDomainUser.Username
    ''' <summary>
    ''' Builds the same text as FullName.
    ''' </summary>
    Public ReadOnly Property UsernameLabel As String Implements IDomainUser.UsernameLabel
        Get
            Return Me.Firstname & " " & Me.Name
        End Get
    End Property

    Public Property UstId As String Implements IDomainUser.UstId

    Public Property CreatedAt As DateTimeOffset Implements IDomainUser.CreatedAt
    Public Property DeletedAt As DateTimeOffset? Implements IDomainUser.DeletedAt
    Public Property Id As Guid? Implements IDomainUser.Id
    Public Property ModifiedAt As DateTimeOffset Implements IDomainUser.ModifiedAt
    Public Property ReferenceId As Guid Implements IDomainUser.ReferenceId

    ''' <summary>
    ''' The public setter can replace the list created in the constructor with any IList, including
    ''' Nothing.
    ''' </summary>
    Public Property BriteNex As IList(Of Guid) Implements IDomainUser.BriteNex
    Public Property CustomInformation As String Implements IDomainUser.CustomInformation

    ''' <summary>
    ''' Stores the login name and password of this user; nothing is checked or sent.
    ''' </summary>
    Public Sub SaveCredentials(userName As String, password As String) Implements IDomainUser.SaveCredentials
        ' These lines assign the backing fields directly because the Username and Password
        ' properties have no setters.
        _Username = userName
        _Password = password
    End Sub

    Public Function Clone() As User
        ' Shallow copy: BriteNex and Address stay shared with the original, so adding to the
        ' clone's BriteNex also changes this user's list.
        Return Me.MemberwiseClone
    End Function
End Class

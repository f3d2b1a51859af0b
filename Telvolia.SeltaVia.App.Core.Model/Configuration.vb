' Holds a group of counters (users, apps, data lists, space, retention), dates, text settings such
' as package, template id and payment period, a test flag and a list of feature names. Each setter
' stores the value and raises PropertyChanged unconditionally, even when the value is unchanged.
' HasPRIS is the only derived value: it is computed from Features on every read and never gets a
' PropertyChanged event of its own.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class Configuration
    Implements INotifyPropertyChanged

    Private _users As Integer = 0
    Private _apps As Integer = 0
    Private _space As Integer = 0
    Private _runtime As Date
    Private _data_lists As Integer = 0
    Private _package As String = ""
    Private _template_id As String = ""

    ''' <summary>
    ''' Defaults to the text "monthly"; the other text fields start as "" rather than Nothing.
    ''' </summary>
    Private _payment_period As String = "monthly"

    ''' <summary>
    ''' The two DateTimeOffset fields keep the type's default value until assigned.
    ''' </summary>
    Private _next_period_date As DateTimeOffset
    Private _retention As Integer
    Private _start_date As DateTimeOffset
    Private _is_test_package As Boolean = False

    ''' <summary>
    ''' Trims and lowercases each feature before checking the "pris" prefix, so " PRIS-Basic "
    ''' matches while "xpris" does not. Features and its entries must be non-null, because Where and
    ''' Trim run on them.
    ''' </summary>
    Public ReadOnly Property HasPRIS As Boolean
        Get
            Return Features.Where(Function(f) f.Trim().ToLower().StartsWith("pris")).Any()
        End Get
    End Property

    ''' <summary>
    ''' Created eagerly so HasPRIS and bindings find a list from the start; changes inside it raise
    ''' the collection's own CollectionChanged, not this class's PropertyChanged.
    ''' </summary>
    Private _features As ObservableCollection(Of String) = New ObservableCollection(Of String)

    Public Property Users() As Integer
        Get
            Return _users
        End Get
        Set(ByVal value As Integer)
            _users = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Users)))
        End Set
    End Property

    Public Property Apps() As Integer
        Get
            Return _apps
        End Get
        Set(ByVal value As Integer)
            _apps = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Apps)))
        End Set
    End Property

    Public Property Space() As Integer
        Get
            Return _space
        End Get
        Set(ByVal value As Integer)
            _space = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Space)))
        End Set
    End Property

    Public Property Runtime() As Date
        Get
            Return _runtime
        End Get
        Set(ByVal value As Date)
            _runtime = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Runtime)))
        End Set
    End Property

    Public Property DataLists() As Integer
        Get
            Return _data_lists
        End Get
        Set(ByVal value As Integer)
            _data_lists = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DataLists)))
        End Set
    End Property

    Public Property Package() As String
        Get
            Return _package
        End Get
        Set(ByVal value As String)
            _package = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Package)))
        End Set
    End Property

    Public Property TemplateId() As String
        Get
            Return _template_id
        End Get
        Set(ByVal value As String)
            _template_id = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemplateId)))
        End Set
    End Property

    Public Property PaymentPeriod() As String
        Get
            Return _payment_period
        End Get
        Set(ByVal value As String)
            _payment_period = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PaymentPeriod)))
        End Set
    End Property

    Public Property NextPeriodDate() As DateTimeOffset
        Get
            Return _next_period_date
        End Get
        Set(ByVal value As DateTimeOffset)
            _next_period_date = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(NextPeriodDate)))
        End Set
    End Property

    Public Property Retention() As Integer
        Get
            Return _retention
        End Get
        Set(ByVal value As Integer)
            _retention = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Retention)))
        End Set
    End Property

    Public Property StartDate() As DateTimeOffset
        Get
            Return _start_date
        End Get
        Set(ByVal value As DateTimeOffset)
            _start_date = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StartDate)))
        End Set
    End Property

    Public Property IsTestPackage As Boolean
        Get
            Return _is_test_package
        End Get
        Set(value As Boolean)
            _is_test_package = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsTestPackage)))
        End Set
    End Property


    Public Property Features As ObservableCollection(Of String)
        Get
            Return _features
        End Get
        Set(value As ObservableCollection(Of String))
            ' Replacing the whole list is the only change announced as Features. Handlers attached
            ' to the old collection's CollectionChanged keep watching that old instance, and
            ' HasPRIS may change without any event.
            _features = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Features)))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

' Main ribbon window of the designer. It holds the app, mapping, data list and account being
' edited as bindable properties that raise PropertyChanged, and exposes services that are built on
' first access. The constructor hooks the TelvoliaService events: app update and create events
' refresh the transformer copy, and busy messages drive the IsBusy state. In data-list mapping
' mode, DataList drives Mapping, and each Mapping assignment re-initialises the settings mapping
' control. TransformApp keeps a separate copy of App's pages and form controls, and HandleTheme
' switches the resource dictionaries to dark when the system background is black.
Imports System.ComponentModel
Imports System.Windows
Imports Telvolia.SeltaVia.App.Core
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.UI
Imports DalnoFen.Interfaces
Imports DalnoFen.Models
Imports DalnoFen.AppTransformer.Usercontrol
Imports System.Windows.Controls
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Models.BriteNex
Imports DalnoFen.Models.Pris
Imports Windows.UI.Notifications
Imports Windows.UI.ViewManagement

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared by every MainWindow instance and created once, when the class is first used.
    ''' </summary>
    Private Shared _logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(MainWindow))


    ''' <summary>
    ''' Each service field is built by its parameterless constructor on the first read of Value
    ''' through the matching property, then reused. Lazy's default mode lets only one thread run
    ''' that constructor.
    ''' </summary>
    Private _app_service As New Lazy(Of AppService)()


    Private _cc_service As New Lazy(Of TelvoliaService)()
    Private _update_service As New Lazy(Of UpdateService)()
    Private _mapping_service As New Lazy(Of MappingService)()
    Private _report_service As New Lazy(Of ReportService)()
    Private _json_service As New Lazy(Of JsonService)()


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Stays Light unless HandleTheme finds a black system background; ThemeUri is derived from
    ''' this field.
    ''' </summary>
    Private _theme As ThemeEnum = ThemeEnum.Light
    Private _design_mode As DesignModeEnum = DesignModeEnum.None2


    ''' <summary>
    ''' WithEvents lets Handles clauses in this class bind to the object's events. Assigning through
    ''' the property moves those bindings from the old object to the new one.
    ''' </summary>
    Private WithEvents _mapping As Mapping
    Private _datalist As DataList
    Private WithEvents _app As WorkflowAppDesigner
    Private _is_busy As Boolean = False
    Private _is_busy_content As String
    Private WithEvents _account As Account


    Private _trans_mapping As IMapping
    Private _trans_app As ICApp


    ''' <summary>
    ''' Starts as the light theme and is replaced only by HandleTheme; ThemeUri does not read this
    ''' field.
    ''' </summary>
    Private _theme_uri As New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Assets/Themes/Light.xaml")
    Private _is_element_selected As Boolean
    Private _selected_element As Object
    Private _last_selected_app As Guid? = Nothing
    Private _shown As Boolean = False

    Private _app_count As Integer = 0


    Private _myapp As ICApp


    Public ReadOnly Property ThemeUri As Uri
        Get
            ' Computed from _theme on each read. No PropertyChanged is raised for ThemeUri, so
            ' bindings only see a theme switch when they re-read it.
            If _theme = ThemeEnum.Dark Then
                Return New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Assets/Themes/Dark.xaml")
            End If
            Return New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Assets/Themes/Light.xaml")
        End Get
    End Property


    Private ReadOnly Property JsonService As JsonService
        Get
            Return _json_service.Value
        End Get
    End Property


    Public ReadOnly Property ListOfUsers As List(Of String)
        Get
            ' A new list is built on each read. With no account the result is empty rather than
            ' Nothing, and changing Account raises no notification for this property.
            If Account Is Nothing Then Return New List(Of String)
            Return Account.Users.Select(Function(u As User) u.UserId).ToList
        End Get
    End Property


    Public ReadOnly Property UpdateService As UpdateService
        Get
            Return _update_service.Value
        End Get
    End Property


    Public ReadOnly Property CCService As TelvoliaService
        Get
            Return _cc_service.Value
        End Get
    End Property


    Public ReadOnly Property AppService As AppService
        Get
            Return _app_service.Value
        End Get
    End Property


    Public ReadOnly Property MappingService As MappingService
        Get
            Return _mapping_service.Value
        End Get
    End Property


    Public ReadOnly Property ReportService As ReportService
        Get
            Return _report_service.Value
        End Get
    End Property


    Public Property AppCount As Integer
        Get
            Return _app_count
        End Get
        Set(value As Integer)
            ' Unlike the other setters here, this one notifies only when the count actually
            ' changes, so assigning the same value twice notifies once.
            If _app_count <> value Then
                _app_count = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AppCount"))
            End If
        End Set
    End Property


    Public Property DesignMode As DesignModeEnum
        Get
            Return _design_mode
        End Get
        Set(value As DesignModeEnum)
            _design_mode = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DesignMode"))
        End Set
    End Property


    Public Property Mapping As Mapping
        Get
            Return _mapping
        End Get
        Set(value As Mapping)
            _mapping = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Mapping"))
            ' Order matters: listeners see the new Mapping before HandleMappedFormControls runs.
            ' Init receives whatever Account holds at this moment, which may be Nothing.
            HandleMappedFormControls()
            settingsMappingControl.Init(Account, _mapping)
        End Set
    End Property


    ''' <summary>
    ''' In data-list mapping mode the list drives Mapping: a list sets Mapping to its own mapping, and
    ''' Nothing clears Mapping. In other modes Mapping is left alone. The Mapping notification
    ''' fires before the DataList one.
    ''' </summary>
    Public Property DataList As DataList
        Get
            Return _datalist
        End Get
        Set(value As DataList)
            _datalist = value

            If DesignMode = DesignModeEnum.DataListMappingEditor AndAlso _datalist IsNot Nothing Then
                Mapping = _datalist.Mapping
            ElseIf DesignMode = DesignModeEnum.DataListMappingEditor Then
                Mapping = Nothing
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DataList"))
        End Set
    End Property

    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property


    Public Property IsBusy As Boolean
        Get
            Return _is_busy
        End Get
        Set(value As Boolean)
            _is_busy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property


    Public Property IsBusyContent As String
        Get
            Return _is_busy_content
        End Get
        Set(value As String)
            _is_busy_content = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusyContent"))
        End Set
    End Property


    Private Sub Busy(Optional text As String = "")
        ' Nothing, an empty text or whitespace-only text clears the busy state and leaves
        ' IsBusyContent as it was. For example, Busy() or Busy("  ") only sets IsBusy to False.
        If String.IsNullOrWhiteSpace(text) Then
            IsBusy = False
            Return
        End If

        ' The content is set before IsBusy, so the message is already in place when the IsBusy
        ' notification fires.
        IsBusyContent = text
        IsBusy = True
    End Sub


    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property


    Public Property TransformMapping As IMapping
        Get
            ' Built on first read with an empty Database and TaskMapping, without raising
            ' PropertyChanged. After Nothing is assigned, the next read creates a fresh instance.
            If _trans_mapping Is Nothing Then
                _trans_mapping = New Mapping
                _trans_mapping.Database = New Database
                _trans_mapping.TaskMapping = New TaskMapping
            End If
            Return _trans_mapping
        End Get
        Set(value As IMapping)
            _trans_mapping = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TransformMapping"))
        End Set
    End Property


    Public Property TransformApp As ICApp
        Get
            ' Until a copy is assigned, reads return a placeholder whose Id is Guid.Empty.
            If _trans_app Is Nothing Then
                _trans_app = New IxtaTo
                _trans_app.Name = "Transformer-Dummy"
                _trans_app.Id = Guid.Empty
            End If

            Return _trans_app
        End Get
        'Note: HACK HACK This is a hack so the transformer is "converted" to a copy rather than a referenced.
        'This solution ensures that the document in the user control is separated in its data object
        Set(value As ICApp)
            ' The copy is taken from App, not from value, so App and App.Layout must be set before
            ' assigning. HandleAppChange passes App itself, so in that call the two agree.
            Dim appCopy = New IxtaTo
            appCopy.Name = App.Name
            appCopy.Id = App.Id
            appCopy.Layout = New Layout
            appCopy.Layout.PredefinedDesign = App.Layout.PredefinedDesign


            ' Only page titles and form controls are copied. Each control goes through
            ' AddFormControlToCopy into the new page's Content, keeping the order of pages and
            ' controls.
            For Each sourcePage As DalnoFen.Interfaces.BriteNex.IPage In App.Pages
                Dim p = New DalnoFen.Models.BriteNex.Page
                p.Title = sourcePage.Title
                appCopy.Pages.Add(p)

                For Each fc As DalnoFen.Interfaces.BriteNex.IFormControl In sourcePage.Content
                    AddFormControlToCopy(fc, p.Content)
                Next
            Next

            appCopy.IsChanged = False
            appCopy.IsChanged = False

            _trans_app = appCopy
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TransformApp"))
        End Set
    End Property


    Public Sub New()
        InitializeComponent()

        colProperties.Width = New GridLength(0)
        colPreview.Width = New GridLength(0)

        ' Reading CCService here creates the TelvoliaService at construction time. Both the
        ' update and create events go to the same handler.
        AddHandler CCService.AppUpdated, AddressOf HandleAppChange
        AddHandler CCService.AppCreated, AddressOf HandleAppChange
        ' Busy messages from the service reach Busy through HandleBusy, so an empty message from
        ' the service clears the busy state.
        AddHandler CCService.Busy, AddressOf HandleBusy
    End Sub

    Private Sub HandleTheme()
        Try

            ' UISettings comes from the Windows Runtime; any exception while reading it or
            ' swapping dictionaries is caught and logged below.
            Dim viewSettings = New UISettings

            If viewSettings Is Nothing Then Return

            ' Dark is chosen only when the system background is exactly black (opaque, all
            ' channels 0); any other colour keeps the light defaults. Nothing here switches back
            ' to light.
            If viewSettings.GetColorValue(UIColorType.Background) = New Windows.UI.Color With {.A = 255} Then
                _theme = ThemeEnum.Dark
                _theme_uri = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Assets/Themes/Dark.xaml")

                ' The indexes are positional. The window's first merged dictionary and the
                ' application's second and third are treated as the theme slots, so reordering
                ' them in XAML changes what gets replaced. A missing slot throws and is logged.
                Resources.MergedDictionaries(0).Source = _theme_uri
                Application.Current.Resources.MergedDictionaries(1).Source = New Uri("pack://application:,,,/Fluent;component/Themes/Themes/Dark.Blue.xaml")
                Application.Current.Resources.MergedDictionaries(2).Source = _theme_uri

                ' Each child control has its own first merged dictionary, which is repointed here
                ' so it follows the dark theme as well.
                Me.publishControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.deleteControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.pListViewControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.pListViewControl2.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.newAppControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.newMappingControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.settingsControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.peListViewControl.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.configControlNew.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.peProperties.Resources.MergedDictionaries(0).Source = _theme_uri
                Me.settingsMappingControl.Resources.MergedDictionaries(0).Source = _theme_uri
            End If

        Catch ex As Exception
            _logger.Error("Exception while checking for dark mode", ex)
        End Try
    End Sub

    Private Sub ShowTextToast(title As String, message As String)
        Try


            ' The ToastText02 template has two text elements: the title goes into the first and
            ' the message into the second.
            Dim toastXml = ToastNotificationManager.GetTemplateContent(ToastTemplateType.ToastText02)
            Dim appId As String = "Business-App-Designer"


            Dim binding = toastXml.GetElementsByTagName("text")
            binding(0).AppendChild(toastXml.CreateTextNode(title))
            binding(1).AppendChild(toastXml.CreateTextNode(message))

            Dim toast = New ToastNotification(toastXml)
            ' The notifier is created under a fixed app id string. Any exception while building or
            ' showing the toast is swallowed, so callers never see it.
            Dim toastNotifier = ToastNotificationManager.CreateToastNotifier(appId)
            toastNotifier.Show(toast)
        Catch ex As Exception
            'suppress any errors
        End Try
    End Sub


    Private Sub HandleBusy(message As String)
        Busy(message)
    End Sub


    Private Sub HandleAppChange(id As Guid?)
        ' App.Id is compared with a nullable Guid. If id is Nothing the comparison yields Nothing,
        ' which If treats as False, so that event is ignored. Events for other app ids are ignored
        ' too.
        If App IsNot Nothing AndAlso App.Id = id Then

            MyApp = App
            ' TransformApp is rebuilt from App after each update or create event for it, so the
            ' separate copy follows App's current pages and controls.
            TransformApp = App
        End If
    End Sub

End Class

' Shows an available update and downloads it through UpdateService, exposing progress through
' bindable properties. The constructor wires the service's Complete and Progress events, and Init
' supplies the Update that both commands check. _running is set when the download starts and
' disables Load and Cancel until Complete is handled. On completion, a blank script closes the
' dialog with DialogResult False. Any other script leads into the catch branch, which logs and
' opens ManualUpdateDialog.
Imports System.Windows
Imports System.Windows.Input

Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports log4net

Imports System.ComponentModel

Public Class UpdateDialog
    Implements INotifyPropertyChanged
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(UpdateDialog))

    Private _update_service As UpdateService

    ''' <summary>
    ''' While this is True, neither the Load command nor the Cancel command can execute.
    ''' </summary>
    Private _running As Boolean = False

    ''' <summary>
    ''' Received and Total hold human-readable sizes from TelvoliaService.ReadableSize, not raw byte
    ''' counts.
    ''' </summary>
    Private _receivedBytes As String

    Public Property Received As String
        Get
            Return _receivedBytes
        End Get
        Set(value As String)
            _receivedBytes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Received"))
        End Set
    End Property

    Private _total As String

    Public Property Total As String
        Get
            Return _total
        End Get
        Set(value As String)
            _total = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Total"))
        End Set
    End Property


    Private _percent As Integer

    Public Property Percent As Integer
        Get
            Return _percent
        End Get
        Set(value As Integer)
            _percent = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Percent"))
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        _update_service = New UpdateService()
        AddHandler _update_service.Complete, AddressOf _updateService_Complete
        AddHandler _update_service.Progress, AddressOf _updateService_Progress
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Private _update As Update = Nothing

    Public Property Update As Update
        Get
            Return _update
        End Get
        Set(value As Update)
            _update = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Update"))
        End Set
    End Property

    ''' <summary>
    ''' Call this before the commands are queried, because both CanExecute handlers return False
    ''' while Update is Nothing.
    ''' </summary>
    Public Sub Init(update As Update)
        Me.Update = update
    End Sub

    Private Sub CommandBinding_CanExecute_Load(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Example: for an available update that is not yet downloading, Load is enabled. Once
        ' _running is True, Load is disabled.
        e.CanExecute = Me.Update IsNot Nothing AndAlso Me.Update.Available AndAlso Not _running
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_Load(sender As Object, e As ExecutedRoutedEventArgs)
        _running = True
        ' The result is not returned here. It arrives later through _updateService_Complete.
        _update_service.DownloadUpdate(True, Update.Download, "")
    End Sub

    Private Sub CommandBinding_CanExecute_Cancel(sender As Object, e As CanExecuteRoutedEventArgs)
        ' A required update cannot be cancelled, and no update can be cancelled while its download
        ' is running.
        e.CanExecute = Me.Update IsNot Nothing AndAlso Not Me.Update.Required AndAlso Not _running
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_Cancel(sender As Object, e As ExecutedRoutedEventArgs)
        ' Do not exit application as it wil be exited in App.xaml.vb Startup\DispatcherUnhandledException
        Me.Close()
        e.Handled = True
    End Sub

    Private Sub _updateService_Complete(updateScript As String)
        Try
            ' A non-blank script throws at once, so control passes to the catch branch below.
            If Not String.IsNullOrWhiteSpace(updateScript) Then
                Throw New Exception("xx")
            End If
            Me.DialogResult = False
            _running = False
            Me.Close()
        Catch e As Exception
            _logger.Error("Exception while starting update script", e)
            _running = False
            ' The manual dialog is modal, owned by this window and centred on it. This dialog
            ' stays open after the manual dialog returns.
            Dim updateDlg As ManualUpdateDialog = New ManualUpdateDialog() With {.Owner = Me, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            updateDlg.ShowDialog()
        End Try
    End Sub

    ''' <summary>
    ''' The percentage is passed through unchanged, while the byte counts are converted to readable
    ''' size strings for display.
    ''' </summary>
    Private Sub _updateService_Progress(percentage As Integer, received As Long, total As Long)
        Me.Percent = percentage
        Me.Total = TelvoliaService.ReadableSize(total)
        Me.Received = TelvoliaService.ReadableSize(received)
    End Sub
End Class

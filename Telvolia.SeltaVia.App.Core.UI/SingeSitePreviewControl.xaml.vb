' WPF control that previews the first page of a workflow app designer. For each form control on
' that page it adds a bold title bound to the control's HeaderTitle, optionally coloured by the
' layout's schema colour, then passes the control's children to a shared StandardPreviewHelper.
' The preview is rebuilt after Init and after each GroupsChanged event, in both cases queued on
' the dispatcher. Every rebuild re-sends the app and the icon and style resources to the helper
' before refilling pnlControls.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports DalnoFen.Interfaces.BriteNex
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Interfaces.Designer

Public Class SingeSitePreviewControl
    Implements INotifyPropertyChanged
    Private Shared _logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(SingeSitePreviewControl))

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Lazy creates the helper on first access, and that one instance is reused by every later
    ''' rebuild.
    ''' </summary>
    Private _preview_helper As New Lazy(Of StandardPreviewHelper)()
    Public ReadOnly Property PreviewHelper
        Get
            Return _preview_helper.Value
        End Get
    End Property

    Private WithEvents _app As WorkflowAppDesigner
    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(ByVal value As WorkflowAppDesigner)
            _app = value
            ' Raising the "App" notification lets bindings that read App refresh when a new
            ' designer is assigned.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property

    Public Sub Init(appDesigner As WorkflowAppDesigner)
        _logger.Debug("Init")
        Me.App = appDesigner
        ' Queuing ShowPreview defers the rebuild until after Init returns and runs it on the
        ' application's UI thread.
        Application.Current.Dispatcher.BeginInvoke(
            New Action(
                Sub()
                    ShowPreview()
                End Sub))
    End Sub

    Private Sub _app_GroupsChanged() Handles _app.GroupsChanged
        ' Each GroupsChanged queues a full rebuild rather than updating only the changed entries.
        Application.Current.Dispatcher.BeginInvoke(
            New Action(
                Sub()
                    ShowPreview()
                End Sub))
    End Sub

    Private Sub ShowPreview()
        PreviewHelper.App = Me.App
        ' FindResource throws if a key is not found, so each of these resource keys must resolve
        ' from this control.
        PreviewHelper.appbar_information_circle = FindResource("appbar_information_circle")
        PreviewHelper.appbar_page_file_pdf = FindResource("appbar_page_file_pdf")
        PreviewHelper.appbar_add_white = FindResource("appbar_add_white")
        PreviewHelper.ImageButtonStyle = FindResource("ImageButtonStyle")
        PreviewHelper.appbar_barcode = FindResource("appbar_barcode")
        PreviewHelper.appbar_camera = FindResource("appbar_camera")
        PreviewHelper.appbar_pages = FindResource("appbar_page_multiple")
        PreviewHelper.appbar_gps = FindResource("gps")
        PreviewHelper.appbar_library = FindResource("ic_photo")
        PreviewHelper.appbar_microphone_google = FindResource("appbar_microphone_google")
        PreviewHelper.appbar_map_gps = FindResource("appbar_map_gps")
        PreviewHelper.appbar_clock = FindResource("appbar_clock")

        ' Clearing first means a rebuild replaces entries instead of duplicating them; with no App
        ' or no pages the panel stays empty.
        pnlControls.Children.Clear()
        If Me.App IsNot Nothing Then
            If Me.App.Pages.Any Then
                ' Only the first page's content is previewed.
                For Each control As IFormControl In Me.App.Pages.First().Content
                    Dim exTitle As New TextBlock() With {.FontSize = 13, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 4, 0, 4)}
                    Dim titleBinding As New Binding("HeaderTitle")
                    titleBinding.Source = control
                    titleBinding.Mode = BindingMode.OneWay
                    exTitle.SetBinding(TextBlock.TextProperty, titleBinding)
                    If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaColor1)) Then ' damit verglichen werden kann
                        ' This binding has no Source, so its path resolves against the text
                        ' block's inherited DataContext.
                        exTitle.SetBinding(TextBlock.ForegroundProperty, New Binding("App.Layout.SchemaColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                    End If
                    pnlControls.Children.Add(exTitle)

                    PreviewHelper.AddControls(pnlControls, control.FormControls)
                Next
            End If
        End If
    End Sub
End Class

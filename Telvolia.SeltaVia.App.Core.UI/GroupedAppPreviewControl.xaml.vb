' Shows a preview of one group of form controls from a workflow app designer, with buttons to move
' backward or forward. Fill picks the group to show and then calls _app_GroupsChanged, which works
' out the titles of the neighbouring groups and rebuilds pnlControls through the shared
' StandardPreviewHelper. The same handler also runs whenever the app raises GroupsChanged. Init
' must set App before Fill runs, because both FillInternal and the handler read App.Pages. Every
' setter raises PropertyChanged so that XAML bindings update.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Types
Imports log4net

Public Class GroupedAppPreviewControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Shared _logger As ILog = log4net.LogManager.GetLogger(GetType(GroupedAppPreviewControl))

    ''' <summary>
    ''' The helper is created on first access to PreviewHelper and then reused for every rebuild, so
    ''' its resource fields are assigned again on each rebuild.
    ''' </summary>
    Private _preview_helper As New Lazy(Of StandardPreviewHelper)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Event ElementBackward()

    Public Event ElementFordward()

    ''' <summary>
    ''' WithEvents lets the Handles clause on _app_GroupsChanged follow whatever instance App holds,
    ''' so replacing App also moves the subscription.
    ''' </summary>
    WithEvents _app As WorkflowAppDesigner
    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property

    WithEvents _group As GroupFormControl
    Public Property Group As GroupFormControl
        Get
            Return _group
        End Get
        Set(value As GroupFormControl)
            _group = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Group"))
            ' GroupRequired is computed from Group, so bindings to it must also be told when Group
            ' changes.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GroupRequired"))
        End Set
    End Property

    WithEvents _element As FormControlDesigner
    Public Property Element As FormControlDesigner
        Get
            Return _element
        End Get
        Set(value As FormControlDesigner)
            _element = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Element"))
        End Set
    End Property

    Private _after_group As String
    Public Property AfterGroup As String
        Get
            Return _after_group
        End Get
        Set(value As String)
            _after_group = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AfterGroup"))
        End Set
    End Property

    Private _before_group As String
    Public Property BeforeGroup As String
        Get
            Return _before_group
        End Get
        Set(value As String)
            _before_group = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BeforeGroup"))
        End Set
    End Property

    Public ReadOnly Property PreviewHelper As StandardPreviewHelper
        Get
            Return _preview_helper.Value
        End Get
    End Property

    Public ReadOnly Property GroupRequired As Boolean
        Get
            If Group Is Nothing Then
                Return False
            End If
            ' Only the group's direct children are checked, so a Required control inside a nested
            ' group does not count.
            Return Group.FormControls.Where(Function(f) f.Required).Any
        End Get
    End Property

    Public Sub Init(app As WorkflowAppDesigner)
        _logger.Debug("Init")

        Me.App = app
    End Sub

    ''' <summary>
    ''' The back and forward buttons only raise events, and the owner of this control decides which
    ''' element to Fill next.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent ElementBackward()
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        RaiseEvent ElementFordward()
    End Sub

    ''' <summary>
    ''' Neighbour titles come from the first page only, and " *" is appended when that neighbour has
    ''' a required child. For groups [A, B, C] with Group = B, BeforeGroup becomes "A" and
    ''' AfterGroup becomes "C". If Group = A and B has a required child, AfterGroup becomes "B *".
    ''' If Group is not on the first page, IndexOf returns -1 and both titles become empty.
    ''' </summary>
    Private Sub _app_GroupsChanged() Handles _app.GroupsChanged
        Dim after_group As String = String.Empty
        Dim before_group As String = String.Empty

        If Group IsNot Nothing Then
            Dim groups As IList(Of IFormControl) = App.Pages.First.Content
            ' An empty first page clears Group and returns before the titles or the panel are
            ' updated.
            If groups.Count = 0 Then
                Group = Nothing
                Return
            End If

            Dim index As Integer = groups.IndexOf(Group)
            If index = 0 Then
                If groups.Count > 1 Then
                    after_group = groups(1).Title
                    If groups(1).FormControls.Where(Function(f) f.Required).Any Then
                        after_group += " *"
                    End If
                End If
            ElseIf index > 0 Then
                before_group = groups(index - 1).Title
                If groups(index - 1).FormControls.Where(Function(f) f.Required).Any Then
                    before_group += " *"
                End If
                If index < groups.Count - 1 Then
                    after_group = groups(index + 1).Title
                    If groups(index + 1).FormControls.Where(Function(f) f.Required).Any Then
                        after_group += " *"
                    End If
                End If
            End If
            AfterGroup = after_group
            BeforeGroup = before_group

            If Group IsNot Nothing Then
                ' The rebuild is queued on the UI dispatcher, and Group is read when the delegate
                ' runs, not when it is queued. FindResource throws if any of these keys cannot be
                ' found from this control.
                Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        pnlControls.Children.Clear()
                        Me.PreviewHelper.App = App
                        Me.PreviewHelper.appbar_information_circle = DirectCast(FindResource("appbar_information_circle"), Visual)
                        Me.PreviewHelper.appbar_page_file_pdf = DirectCast(FindResource("appbar_page_file_pdf"), Visual)
                        Me.PreviewHelper.appbar_add_white = DirectCast(FindResource("appbar_add_white"), Visual)
                        Me.PreviewHelper.ImageButtonStyle = DirectCast(FindResource("ImageButtonStyle"), Style)
                        Me.PreviewHelper.appbar_barcode = DirectCast(FindResource("appbar_barcode"), Visual)
                        Me.PreviewHelper.appbar_camera = DirectCast(FindResource("appbar_camera"), Visual)
                        Me.PreviewHelper.appbar_pages = DirectCast(FindResource("appbar_page_multiple"), Visual)
                        Me.PreviewHelper.appbar_gps = DirectCast(FindResource("gps"), Visual)
                        Me.PreviewHelper.appbar_library = DirectCast(FindResource("ic_photo"), Visual)
                        Me.PreviewHelper.appbar_map_gps = DirectCast(FindResource("appbar_map_gps"), Visual)
                        Me.PreviewHelper.appbar_microphone_google = DirectCast(FindResource("appbar_microphone_google"), Visual)
                        Me.PreviewHelper.appbar_clock = DirectCast(FindResource("appbar_clock"), Visual)
                        Me.PreviewHelper.AddControls(pnlControls, Group.FormControls)
                    End Sub)
            End If
        End If
    End Sub

    Public Sub Fill(element As FormControlDesigner)
        ' The work is queued on the application dispatcher, so calls made from any thread run in
        ' order on the UI thread.
        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                FillInternal(element)
            End Sub)
    End Sub

    Private Sub FillInternal(element As FormControlDesigner)
        pnlControls.Children.Clear()
        ' A group element becomes the shown Group and is then set to Nothing so that the search
        ' below is skipped. In that case the Element property keeps its previous value.
        If TypeOf (element) Is GroupFormControl Then
            Group = element
            element = Nothing
        Else
            Me.Element = element
        End If

        ' This searches every page for a group whose direct children contain the element. Exit For
        ' leaves only the inner loop, so a match on a later page overwrites an earlier one. If
        ' nothing matches, Group stays as it was.
        If element IsNot Nothing AndAlso Not element.Type = FormControlType.Group Then
            For Each page In App.Pages
                For Each control In page.Content
                    If control.FormControls.IndexOf(element) >= 0 Then
                        Group = control
                        Exit For
                    End If
                Next
            Next
        Else
            If Group Is Nothing Then
                ' First throws if Pages or the first page's Content is empty.
                Group = App.Pages.First.Content.First
            End If
        End If
        ' The handler is called directly to refresh the neighbour titles and queue the panel
        ' rebuild for the group that was just chosen.
        _app_GroupsChanged()
        If Group Is Nothing Then
            ' With no group, this leaves the panel empty, as the rebuild is only queued when Group
            ' is set.
            pnlControls.Children.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Nested groups are flattened recursively into the same panel. Text boxes and dates get input
    ''' controls, and any other type gets a Label that shows its type value.
    ''' </summary>
    Private Sub CreateControls(controls As IList(Of IFormControl))
        For Each control In controls
            Select Case control.Type
                Case FormControlType.Group
                    CreateControls(control.FormControls)
                Case FormControlType.Textbox
                    Dim ctl As New TextBox
                    pnlControls.Children.Add(ctl)
                Case FormControlType.DateTime
                    Dim ctl As New DatePicker
                    pnlControls.Children.Add(ctl)
                Case Else
                    Dim ctl As New Label
                    ctl.Content = control.Type
                    pnlControls.Children.Add(ctl)
            End Select
        Next
    End Sub

End Class

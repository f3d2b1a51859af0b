' Drives a form for starting a new workflow app: the host calls Init with the account's own apps,
' and the form fills a design list and a grouped template list from those apps and the account's
' template and demo apps. The user types a name, picks a design in cboTypes and optionally a
' source app in cboTemplate. Choosing a source copies its design into the form and may offer its
' title as the name. On the create command the name is checked through CheckName, the chosen
' source is cloned via AppService, and the result leaves through CreateApp.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DalnoFen
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services


Partial Public Class NewAppControl
    Implements INotifyPropertyChanged

    Public Event Cancel()
    Public Event CreateApp(app As WorkflowAppDesigner, transformer As Boolean)
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The handler reports through ok whether the name may be used; ok starts False in the create
    ''' handler, so without a handler that sets it True every create is refused.
    ''' </summary>
    Public Event CheckName(name As String, ByRef ok As Boolean)


    Private ReadOnly Property AppService As AppService
        Get
            Return _app_service.Value
        End Get
    End Property


    ''' <summary>
    ''' Lazy with no factory builds AppService through its parameterless constructor on first read;
    ''' only the create handler reads it, to clone a source app.
    ''' </summary>
    Private _app_service As New Lazy(Of AppService)

    ''' <summary>
    ''' Source lists kept by Init; the create and selection handlers look up the chosen entry's
    ''' AppId in one of them.
    ''' </summary>
    Private _apps As List(Of WorkflowAppDesigner)
    Private _demo_apps As List(Of WorkflowAppDesigner)
    Private _template_apps As List(Of WorkflowAppDesigner)


    ''' <summary>
    ''' Must run before the form is used, since it sets the source lists the handlers read. Each
    ''' call starts a fresh designer on the Standard design and rebuilds both lists, so calling it
    ''' again discards earlier input.
    ''' </summary>
    Public Sub Init(apps As List(Of WorkflowAppDesigner), ByRef account As Account)
        Me.Account = account
        App = New WorkflowAppDesigner(True)
        App.Layout.PredefinedDesign = Design.Standard

        AppTypes.Clear()
        AppTemplates.Clear()

        _apps = apps
        _demo_apps = Me.Account.DemoApps
        _template_apps = Me.Account.TemplateApps

        Dim msg As String

        ' Only Standard, Grouped and Profi get an entry, each with a localized title; any other
        ' enum value is skipped.
        For Each type As Design In System.Enum.GetValues(GetType(Design))
            msg = type.ToString()

            If type = Design.Standard Then
                msg = Core.Resources.Strings.ModeStdSelect
            ElseIf type = Design.Grouped Then
                msg = Core.Resources.Strings.ModeGrpSelect
            ElseIf type = Design.Profi Then
                msg = Core.Resources.Strings.ModeProfiSelect
            Else
                Continue For
            End If

            AppTypes.Add(New AppType() With {.Type = type, .Title = msg})
        Next

        ' Index 1 is the second entry added above. AppTypes holds only Std, Grp and Profi, in enum
        ' order. AppTypes is a plain list, so the combo is refreshed after refilling it.
        cboTypes.Items.Refresh()
        cboTypes.SelectedIndex = 1

        If apps.Any Then
            AppTemplates.Add(New AppTemplate() With {.IsSeparator = True, .Title = "--- Eigene Apps ---"})

            ' Own apps with no Id, or an empty one, are left out, since selection looks entries up
            ' by AppId.
            For Each app_designer In (From f In apps Where f.Id.HasValue = True AndAlso f.Id <> Guid.Empty)
                AppTemplates.Add(New AppTemplate() With {.AppId = app_designer.Id.Value, .Title = app_designer.Name})
            Next
        End If

        If _template_apps.Any Then
            ' A blank separator splits groups only when a group came before it.
            If apps.Any Then AppTemplates.Add(New AppTemplate() With {.IsSeparator = True, .Title = ""})

            AppTemplates.Add(New AppTemplate() With {.IsSeparator = True, .Title = "--- Branchen-Apps ---"})

            For Each app_designer In _template_apps
                AppTemplates.Add(New AppTemplate() With {.IsTemplateIxtaTo = True, .AppId = app_designer.Id.Value, .Title = app_designer.Name})
            Next
        End If

        If _demo_apps.Any Then
            ' Here any entry already in the list, own or template, earns a blank separator before
            ' the demo group.
            If AppTemplates.Any Then AppTemplates.Add(New AppTemplate() With {.IsSeparator = True, .Title = ""})

            AppTemplates.Add(New AppTemplate() With {.IsSeparator = True, .Title = "--- Beispiel-Apps ---"})

            For Each app_designer In _demo_apps
                AppTemplates.Add(New AppTemplate() With {.IsDemoIxtaTo = True, .AppId = app_designer.Id.Value, .Title = app_designer.Name})
            Next
        End If

        ' The blank entry at index 0 stands for no template; the handlers treat index 0 and -1
        ' alike as no choice. With no sources at all the list stays empty.
        If AppTemplates.Any Then AppTemplates.Insert(0, New AppTemplate())

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AppTemplates)))

        ' Clears the template choice, so TemplateSelected becomes True, which is announced next.
        cboTemplate.SelectedIndex = -1

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemplateSelected)))
    End Sub

    Public Sub FocusFirst()
        Me.txtAppName.Focus()
    End Sub

    Private _account As Account = Nothing
    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Account)))
        End Set
    End Property

    ''' <summary>
    ''' WithEvents keeps _app_PropertyChanged attached to whichever designer is assigned, including
    ''' a clone set by the create handler.
    ''' </summary>
    Private WithEvents _app As New WorkflowAppDesigner()
    Public Property App() As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(App)))
        End Set
    End Property


    Private _app_types As New List(Of AppType)
    Public Property AppTypes As List(Of AppType)
        Get
            Return _app_types
        End Get
        Set(value As List(Of AppType))
            _app_types = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AppTypes)))
        End Set
    End Property

    Private _app_templates As New ObservableCollection(Of AppTemplate)
    Public Property AppTemplates As ObservableCollection(Of AppTemplate)
        Get
            Return _app_templates
        End Get
        Set(value As ObservableCollection(Of AppTemplate))
            _app_templates = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(AppTemplates)))
        End Set
    End Property

    Private _use_transformer As Boolean = False
    Public Property [UseTransformer] As Boolean
        Get
            Return _use_transformer
        End Get
        Set(value As Boolean)
            ' Raises the notice only on a real change.
            If Not value = _use_transformer Then
                _use_transformer = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UseTransformer)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always Visible; nothing here hides the transformer option.
    ''' </summary>
    Public ReadOnly Property IsAppTransformerVisible As Visibility
        Get
            Return Visibility.Visible
        End Get
    End Property


    ''' <summary>
    ''' Bindings re-read this when ErrorBrush is announced; red while the name is blank, grey
    ''' otherwise, with a new brush built on each read.
    ''' </summary>
    Public ReadOnly Property ErrorBrush As Brush
        Get
            If IsInError Then
                Return New SolidColorBrush(Color.FromRgb(255, 0, 0))

            Else
                Return New SolidColorBrush(Color.FromRgb(108, 110, 112))

            End If
        End Get
    End Property

    Private _is_in_error As Boolean = False
    ''' <summary>
    ''' Returns whether App.Name is null, empty or whitespace; if reading it throws, the error is
    ''' swallowed and the result is False. The last result is cached in _is_in_error only to raise
    ''' ErrorBrush once per flip: a binding re-reading ErrorBrush after that notice finds the cache
    ''' equal and raises nothing more.
    ''' </summary>
    Public ReadOnly Property IsInError As Boolean
        Get
            Dim res As Boolean = False

            Try
                res = String.IsNullOrWhiteSpace(App.Name)

            Catch ex As Exception
            Finally
                If Not _is_in_error = res Then
                    _is_in_error = res

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ErrorBrush)))
                End If
            End Try

            Return res
        End Get
    End Property

    ''' <summary>
    ''' True when no real template is chosen: index -1 after Init, or the blank entry at 0. False
    ''' while the combo does not exist yet.
    ''' </summary>
    Public ReadOnly Property TemplateSelected As Boolean
        Get
            Return If(Me.cboTemplate Is Nothing, False, Me.cboTemplate.SelectedIndex <= 0)
        End Get
    End Property

    Private Sub CommandBinding_CanExecute_Create(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Same blank-name test as IsInError, so the create command stays disabled until a name is
        ' typed.
        e.CanExecute = Not String.IsNullOrWhiteSpace(App.Name)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Runs in order: name check, design from cboTypes, optional clone of the chosen source, a
    ''' default first page, then CreateApp. The order matters because cloning replaces App and its
    ''' design.
    ''' </summary>
    Private Sub CommandBinding_Executed_Create(sender As Object, e As ExecutedRoutedEventArgs)
        Dim ok As Boolean = False

        RaiseEvent CheckName(App.Name, ok)

        If Not ok Then
            MsgBox(Core.Resources.Strings.AppNameExists, vbCritical + vbOKOnly, Core.Resources.Strings.AppDesigner_Title & " / " & Core.Resources.Strings.NewApp_Popup_Caption)
            e.Handled = True

            Exit Sub
        End If

        ' The chosen design; a template chosen below sets its own design instead.
        If cboTypes.SelectedItem IsNot Nothing Then App.Layout.PredefinedDesign = CType(cboTypes.SelectedItem, AppType).Type

        ' Index 0 is the blank entry and -1 means nothing chosen; both skip cloning and keep the
        ' fresh designer.
        If Not Me.cboTemplate.SelectedIndex < 1 Then
            Dim sel_template As AppTemplate = Me.cboTemplate.SelectedItem

            If Not sel_template.IsSeparator Then

                ' Entries built from own apps carry neither flag, so they reach the last branch; a
                ' flagged entry whose list is empty also falls through to it.
                If sel_template.IsDemoIxtaTo AndAlso _demo_apps.Any Then
                    Dim demo_app = _demo_apps.Where(Function(f) f.Id = Me.cboTemplate.SelectedValue.AppId).FirstOrDefault()

                    If demo_app IsNot Nothing Then
                        ' The typed name is saved before the clone replaces App and put back
                        ' afterwards; the clone's XML version is set to 2.0 and the source's
                        ' design overrides the one taken from cboTypes.
                        Dim n = App.Name

                        App = AppService.CloneIxtaTo(demo_app)
                        App.XmlVersion = "2.0"
                        App.Name = n
                        App.Layout.PredefinedDesign = demo_app.Layout.PredefinedDesign

                    End If

                ElseIf sel_template.IsTemplateIxtaTo AndAlso _template_apps.Any Then
                    Dim template_app = _template_apps.Where(Function(f) f.Id = Me.cboTemplate.SelectedValue.AppId).FirstOrDefault()

                    If template_app IsNot Nothing Then
                        Dim n = App.Name

                        App = AppService.CloneIxtaTo(template_app)
                        App.XmlVersion = "2.0"
                        App.Name = n
                        App.Layout.PredefinedDesign = template_app.Layout.PredefinedDesign

                    End If

                ElseIf _apps.Any Then
                    Dim template_app = _apps.Where(Function(f) f.Id = Me.cboTemplate.SelectedValue.AppId).FirstOrDefault()

                    If template_app IsNot Nothing Then
                        Dim n = App.Name

                        App = AppService.CloneIxtaTo(template_app)
                        App.Name = n
                        App.XmlVersion = "2.0"
                        App.Layout.PredefinedDesign = template_app.Layout.PredefinedDesign

                    End If
                End If

                ' Runs for every non-separator choice, even when no source matched, so a clone
                ' does not keep its source's Id.
                App.Id = Guid.Empty
            End If
        End If

        ' Non-Profi apps without pages get one page holding one group form with a new Id; Profi
        ' apps and clones that already have pages are left as they are. Example: a Standard app
        ' from the blank entry ends up with exactly this one page.
        If Not App.Layout.PredefinedDesign = Design.Profi AndAlso Not App.Pages.Any() Then
            App.Pages.Add(New PageDesigner())
            App.Pages.First().Content.Add(New GroupFormControl With {.Id = Guid.NewGuid()})
        End If

        RaiseEvent CreateApp(App, Me.UseTransformer)

        e.Handled = True
    End Sub

    Private Sub Button_Click_Cancel(sender As Object, e As RoutedEventArgs)
        RaiseEvent Cancel()

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Any change inside App, such as typing the name, makes bindings re-read ErrorBrush, which
    ''' re-runs the blank-name test.
    ''' </summary>
    Private Sub _app_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _app.PropertyChanged
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ErrorBrush)))
    End Sub

    ''' <summary>
    ''' Previews a choice without cloning: it copies the source's design into App and cboTypes and
    ''' fills or offers the name. Cloning waits for the create command.
    ''' </summary>
    Private Sub cboTemplate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTemplate.SelectionChanged
        If Me.cboTemplate.SelectedIndex > 0 Then
            Dim sel_template As AppTemplate = Me.cboTemplate.SelectedItem

            If Not sel_template.IsSeparator Then

                If sel_template.IsDemoIxtaTo AndAlso _demo_apps.Any Then
                    Dim demo_app = _demo_apps.Where(Function(f) f.Id = Me.cboTemplate.SelectedValue.AppId).FirstOrDefault()

                    If demo_app IsNot Nothing Then
                        App.Layout.PredefinedDesign = demo_app.Layout.PredefinedDesign
                        ' The design's integer value is used directly as the cboTypes position;
                        ' with Standard, Grouped and Profi added in enum order, this lines up only
                        ' while their values are 0, 1 and 2.
                        cboTypes.SelectedIndex = CInt(App.Layout.PredefinedDesign)
                    End If

                ElseIf sel_template.IsTemplateIxtaTo AndAlso _template_apps.Any Then
                    Dim template_app = _template_apps.Where(Function(f) f.Id = Me.cboTemplate.SelectedValue.AppId).FirstOrDefault()

                    If template_app IsNot Nothing Then
                        App.Layout.PredefinedDesign = template_app.Layout.PredefinedDesign
                        cboTypes.SelectedIndex = CInt(App.Layout.PredefinedDesign)
                    End If

                ElseIf _apps.Any Then
                    Dim template_app = _apps.Where(Function(f) f.Id = Me.cboTemplate.SelectedValue.AppId).FirstOrDefault()

                    If template_app IsNot Nothing Then
                        App.Layout.PredefinedDesign = template_app.Layout.PredefinedDesign
                        cboTypes.SelectedIndex = CInt(App.Layout.PredefinedDesign)

                    End If
                End If

                ' A blank name takes the entry title; a different name is replaced only if the
                ' user agrees. Example: name " crm " against title "CRM" compares equal after
                ' trimming and lower-casing, so no question is asked.
                If String.IsNullOrWhiteSpace(App.Name) Then
                    App.Name = sel_template.Title

                ElseIf Not App.Name.Trim().ToLower() = sel_template.Title.Trim().ToLower() Then
                    If MsgBox("Möchten Sie den App-Namen in " & sel_template.Title & " ändern?", vbQuestion + vbYesNo, "Business-App-Designer / Neue App erstellen") = MsgBoxResult.Yes Then
                        App.Name = sel_template.Title
                    End If
                End If

            End If
        End If

        ' Raised even for separators and index 0, so bindings re-read TemplateSelected after every
        ' selection change.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TemplateSelected)))
    End Sub

    Private Sub txtAppName_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtAppName.GotFocus
        Me.txtAppName.SelectAll()
    End Sub

    ''' <summary>
    ''' Focuses the control, then the name box, and selects its text so typing replaces it.
    ''' </summary>
    Private Sub NewAppControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Focus()
        Me.txtAppName.Focus()
        Me.txtAppName.SelectAll()
    End Sub

    Private Sub NewAppControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Reselects the name each time the control is shown again, so a reshown control highlights
        ' whatever name it holds.
        If e.NewValue = True Then
            Me.txtAppName.SelectAll()
        End If
    End Sub
End Class

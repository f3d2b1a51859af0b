' Connects the designer window's child dialogs and routed commands to the login, config, delete,
' publish, preview and new-app controls. Handlers mostly open or close Xceed child windows and
' call Busy with a message at the start of long work and Busy("") when it ends. The New, Settings,
' Login and Cancel commands branch on DesignMode, so one command opens app, mapping or
' data-list-mapping dialogs depending on the mode. Closing the window asks about unsaved work and
' then writes the window layout and credentials to the "AppDesigner" settings. LoadLayout reads
' these settings back, lets command-line arguments override them, and applies them later through
' the dispatcher.
Imports System.ComponentModel
Imports Telvolia.SeltaVia.App.Core
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.UI
Imports Telvolia.SeltaVia.App.Core.Services
Imports DalnoFen

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
    Implements INotifyPropertyChanged


    '#### ShowControl #####
    Private Sub ShowPublishControl() Handles configControlNew.ShowPublish

        ' Validation runs on a BackgroundWorker.
        Dim worker As New BackgroundWorker
        Busy("App wird validiert")
        ' Both handlers are attached before RunWorkerAsync starts the worker, so the completion
        ' event cannot fire before OnPublishCompleted is subscribed.
        AddHandler worker.DoWork, AddressOf PublishApp
        ' OnPublishCompleted runs on the UI thread because the worker is started from it, so
        ' the message boxes and control calls inside can touch the window directly.
        AddHandler worker.RunWorkerCompleted, AddressOf OnPublishCompleted
        ' RunWorkerAsync returns at once and PublishApp runs on a thread-pool thread, so
        ' PublishApp itself must not touch window controls.
        worker.RunWorkerAsync()


    End Sub

    Private Sub ShowDeleteControl() Handles configControlNew.ShowDelete
        ' The delete control is reset each time before its window opens.
        deleteControl.Reset()
        deleteWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
    End Sub

    Private Sub loginControl_Login_Complete() Handles loginControl.Login_Complete
        ' Login_Start and Login_Complete bracket the login check with Busy, so the message shows
        ' only while the check runs.
        Busy("")
    End Sub

    Private Sub loginControl_Login_Start() Handles loginControl.Login_Start
        Busy("Anmeldung wird geprüft")
    End Sub


    '#### Commands ####

    Private Sub configControl_ShowSettings() Handles configControlNew.ShowSettings
        ' In design modes the settings targets come from the first form control of the first
        ' content element on the first page. In mapping modes only the mapping settings window
        ' opens. Any other mode does nothing.
        Select Case Me.DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                If App IsNot Nothing Then
                    Dim f As Model.FormControlDesigner = Nothing
                    ' Any is checked before each First, because First throws on an empty sequence.
                    ' If the app has no pages or the first page has no content, the targets are
                    ' cleared instead.
                    If App.Pages.Any AndAlso App.Pages.First.Content.Any Then
                        f = App.Pages.First.Content.First.FormControls.FirstOrDefault
                    End If
                    If f IsNot Nothing Then
                        ' Targets are computed on the form control first and then handed to the
                        ' settings control.
                        f.SetTargets(App, False, Nothing, False)
                        settingsControl.SetTargets(f.Targets)
                    Else
                        settingsControl.ClearTargets()
                    End If

                    ' The window opens even when no form control was found, but then its target
                    ' list is empty.
                    settingsWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
                End If


            Case DesignModeEnum.Mapping, DesignModeEnum.DataListMappingEditor
                If Mapping IsNot Nothing Then

                    settingsMappingWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
                End If
        End Select

    End Sub

    Private Sub configControl_ShowLogin() Handles configControlNew.ShowLogin
        ' The discard prompt appears only when the current app has unsaved changes. Answering No
        ' leaves before the login window opens.
        If App IsNot Nothing AndAlso App.HasUnsavedChanges Then
            If Xceed.Wpf.Toolkit.MessageBox.Show("Achtung! Sie haben ungespeicherte Änderungen. Möchten Sie alle Änderungen verwerfen und sich neu anmelden?", "Anmelden", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.No Then
                Exit Sub
            End If
        End If
        loginWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
        ' Without an account the login control gets a fresh Account. With one, its login fields
        ' are prefilled from the stored Domain and Password.
        If Account Is Nothing Then
            loginControl.Init(New Model.Account())
        End If
        If Account IsNot Nothing Then
            Account.DomainLogin = Account.Domain
            Account.PasswordLogin = Account.Password
        End If
        ' Focus is set on the window, then the control, then its first field, so typing goes
        ' straight into the first input.
        loginWindow.Focus()
        loginControl.Focus()
        loginControl.FocusFirst()
    End Sub


    'NEW
    Private Sub CommandBinding_CanExecute_New(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Select Case Me.DesignMode
            ' A negative Apps quota means no limit. Example: Apps = -1 is always allowed; Apps = 3
            ' with _app_count = 3 is not.
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                ' Allow with login
                e.CanExecute = Account IsNot Nothing AndAlso (_app_count < Account.Configuration.Apps Or Account.Configuration.Apps < 0)
            ' A new result mapping needs a saved app, meaning an Id that is set and not
            ' Guid.Empty.
            Case DesignModeEnum.Mapping
                ' Allow with login and app id
                e.CanExecute = Account IsNot Nothing AndAlso App IsNot Nothing AndAlso App.Id.HasValue AndAlso App.Id.Value <> Guid.Empty
            ' A data-list mapping can be created only while the current data list has none yet.
            Case DesignModeEnum.DataListMappingEditor
                ' Allow with login 
                e.CanExecute = Account IsNot Nothing AndAlso DataList IsNot Nothing AndAlso Not DataList.HasMapping
        End Select
        ' Marking the event handled stops the CanExecute query from routing further. Modes not
        ' listed keep the default CanExecute of False.
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_New(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Each mode opens its own creation dialog, matching the rules in
        ' CommandBinding_CanExecute_New.
        Select Case Me.DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                Call configControl_ShowNewApp()
            Case DesignModeEnum.Mapping
                Call configControl_ShowNewMapping()
            Case DesignModeEnum.DataListMappingEditor
                Call configControl_ShowNewDataListMapping()
        End Select

    End Sub

    'SETTINGS
    Private Sub CommandBinding_CanExecute_Settings(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' The data-list mapping editor, like Mapping mode, needs a current Mapping before settings
        ' can open.
        Select Case Me.DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                e.CanExecute = App IsNot Nothing
            Case DesignModeEnum.Mapping
                e.CanExecute = Mapping IsNot Nothing
            Case DesignModeEnum.DataListMappingEditor
                e.CanExecute = Mapping IsNot Nothing
        End Select
        e.Handled = True
    End Sub
    Private Sub CommandBinding_Executed_Settings(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Both branches call the same method, because configControl_ShowSettings does its own
        ' branching on DesignMode.
        Select Case Me.DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                Call configControl_ShowSettings()
            Case DesignModeEnum.Mapping, DesignModeEnum.DataListMappingEditor
                Call configControl_ShowSettings()
        End Select
        e.Handled = True
    End Sub
    'LOGIN
    Private Sub CommandBinding_CanExecute_Login(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Login is always available so the user can switch accounts at any time. The
        ' unsaved-changes check happens inside configControl_ShowLogin.
        e.CanExecute = True
        e.Handled = True
    End Sub
    Private Sub CommandBinding_Executed_Login(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        configControl_ShowLogin()
        e.Handled = True
    End Sub


    Private Sub configControl_ShowNewApp()
        ' The control receives a snapshot list of the apps currently loaded in the config control,
        ' together with the account.
        newAppControl.Init(configControlNew.Apps.ToList, Account)
        newAppWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
        newAppControl.FocusFirst()
    End Sub

    Private Sub configControl_ShowNewDataListMapping()
        If Account IsNot Nothing Then
            ' Data-list mappings belong to the account, so no app is passed and the current data
            ' list's name is used. When reached through the New command, CanExecute has already
            ' required DataList to be set.
            newMappingControl.Init(Account.DataListMappings.ToList, Account, Nothing, Types.MappingTypes.DataList, DataList.Name)
            newMappingWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
            newMappingControl.FocusFirst()
        End If
    End Sub

    Private Sub configControl_ShowNewMapping()
        If App IsNot Nothing Then
            ' Result mappings belong to the current app and start with an empty name.
            newMappingControl.Init(App.Mappings.ToList, Account, App, Types.MappingTypes.Result, "")
            newMappingWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
            newMappingControl.FocusFirst()
        End If
    End Sub
    Private Sub deleteControl_DeleteSuccess(ByVal app_id As Guid) Handles deleteControl.DeleteSuccess
        ' After a delete, the app is removed from the list, the dialog closes and the current
        ' app's mappings are cleared. The view then reloads with the deleted id, and the preview
        ' and selection are reset.
        configControlNew.RemoveAppById(app_id)
        deleteWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
        Me.App.Mappings.Clear()
        LoadView(Nothing, app_id)
        HandlePreviewVisibility()
        pListViewControl_ElementSelected(Nothing)
        ShowTextToast("App löschen", "Löschen erfolgreich.")
    End Sub

    Private Sub deleteControl_RecallSuccess() Handles deleteControl.RecallSuccess
        deleteWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
        ShowTextToast("App zurückziehen", "Zurückziehen erfolgreich.")
    End Sub


    Private Sub publishControl_PublishSuccess() Handles publishControl.PublishSuccess
        publishWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
        ShowTextToast("App publizieren", "Publizieren erfolgreich.")
    End Sub
    Private Sub publishControl_PublishStart() Handles publishControl.PublishStart
        Busy("App wird publiziert")
    End Sub

    Private Sub publishControl_PublishComplete() Handles publishControl.PublishComplete
        Busy("")
    End Sub

    Private Sub previewControl_ElementBackward() Handles previewControl.ElementBackward
        pListViewControl.ElementBackward()
    End Sub

    Private Sub previewControl_ElementFordward() Handles previewControl.ElementFordward
        pListViewControl.ElementForward()
    End Sub

    Private Sub previewControl3_ElementBackward() Handles previewControl3.ElementBackward
        ' The offsets -1 and +1 step one group back or forward in the grouped preview.
        SelectNeighbourGroup(-1)
    End Sub

    Private Sub previewControl3_ElementFordward() Handles previewControl3.ElementFordward
        SelectNeighbourGroup(1)
    End Sub

    ''' <summary>
    ''' The grouped preview's chevrons show the group before or after the shown one on page 1.
    ''' </summary>
    Private Sub SelectNeighbourGroup(offset As Integer)
        ' Example: with 4 groups and the shown group at index 3, offset +1 gives 4, which is not
        ' below Count, so nothing changes. A group that is not on the first page gives an index of
        ' -1 and is ignored.
        Dim groups As IList(Of Interfaces.BriteNex.IFormControl) = App.Pages.First.Content
        Dim index As Integer = groups.IndexOf(previewControl3.Group)
        If index >= 0 AndAlso index + offset >= 0 AndAlso index + offset < groups.Count Then
            pListViewControl_ElementSelected(groups(index + offset))
        End If
    End Sub

    Private Sub newAppControl_CreateApp(newApp As Model.WorkflowAppDesigner, transformer As Boolean) Handles newAppControl.CreateApp
        ' App is set first because every Init call below reads Me.App.
        Me.App = newApp
        peListViewControl.App = Me.App
        ' Standard and Grouped designs use the second list control and have no preview. Every
        ' other design uses the first list control plus the preview.
        Select Case Me.App.Layout.PredefinedDesign
            Case Types.Design.Standard
                pListViewControl2.Init(Me.App, Me.DesignMode)
            Case Types.Design.Grouped
                pListViewControl2.Init(Me.App, Me.DesignMode)
            Case Else
                pListViewControl.Init(Me.App, Me.DesignMode)
                previewControl.Init(Me.App)
        End Select

        ' The config control's drop-down height is limited to the current screen's working area,
        ' as computed by GetMaxDropHeight.
        Call configControlNew.Init(Me.App, GetMaxDropHeight(), False)

        deleteControl.Init(Account, Me.App)
        publishControl.Init(Account, Me.App)

        settingsControl.Init(Account, Me.App)
        settingsMappingControl.Init(Account, Mapping)

        ' The property panel starts with no selected element, for the new app and the account's
        ' data lists.
        peProperties.Fill(Nothing, Me.App, Account.DataLists, Account)

        newAppWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed


        ' A transformer app clears the view mode selection and switches DesignMode before showing
        ' the transformer design.
        If transformer Then
            configControlNew.DeSelectViewMode()
            Me.DesignMode = Core.Definitions.DesignModeEnum.Transformer
            configControlNew_ShowTransformerDesign()
        End If
    End Sub

    Private Function GetMaxDropHeight() As Double
        Dim helper As New System.Windows.Interop.WindowInteropHelper(Me)
        ' The height is taken from the working area of the monitor that holds the window, minus
        ' 150. Example: a working area of 1040 gives 890.
        Return System.Windows.Forms.Screen.FromHandle(helper.Handle).WorkingArea.Height - 150
    End Function

    Private Sub newAppControl_Cancel() Handles newAppControl.Cancel
        newAppWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed

    End Sub

    Private Sub _app_GroupsChanged() Handles _app.GroupsChanged
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The three checks are independent. Answering No to any of them sets Cancel, but the later
        ' prompts still appear and SaveLayout runs even when closing is cancelled.
        If configControlNew.Apps.Where(Function(f) f.HasUnsavedChanges).Any Then
            If MsgBox("Sie haben ungespeicherte Apps. Fortfahren ohne zu speichern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Core.Resources.Strings.AppDesigner_Title) = MsgBoxResult.No Then
                e.Cancel = True
            End If
        End If
        ' An app counts as having unsaved mappings if any one of its mappings reports IsChanged.
        If configControlNew.Apps.Where(Function(f) f.Mappings.Where(Function(m) m.IsChanged).Any).Any Then
            If MsgBox("Sie haben ungespeicherte Mappings. Fortfahren ohne zu speichern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Core.Resources.Strings.AppDesigner_Title) = MsgBoxResult.No Then
                e.Cancel = True
            End If
        End If
        If Account IsNot Nothing AndAlso Account.DataListMappings.Where(Function(f) f.IsChanged).Any Then
            If MsgBox("Sie haben ungespeicherte Listen-Mappings. Fortfahren ohne zu speichern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Core.Resources.Strings.AppDesigner_Title) = MsgBoxResult.No Then
                e.Cancel = True
            End If
        End If
        SaveLayout()
    End Sub

    Private Sub SaveLayout()
        Busy("Saving layout...")
        Try
            ' Existing settings are loaded first, so fields this method does not set keep their
            ' stored values.
            Dim appSettings As Model.Settings = Core.Services.SettingsService.LoadSettings("AppDesigner")
            ' Credentials are written only when the account asks to save them. Otherwise both are
            ' blanked, so no older login stays in the settings.
            If Account IsNot Nothing AndAlso Account.SaveCredentials Then
                appSettings.Domain = Account.Domain
                appSettings.Password = Account.Password
            Else
                appSettings.Domain = ""
                appSettings.Password = ""
            End If

            ' save layout
            With appSettings.Layout
                .Top = CInt(Me.Top)
                .Left = CInt(Me.Left)
                .Height = CInt(Me.Height)
                .Width = CInt(Me.Width)
                ' Top, Left, Height and Width are rounded by CInt, and the maximized and minimized
                ' flags are stored separately from them.
                .IsMaximized = (Me.WindowState = System.Windows.WindowState.Maximized)
                .IsMinimized = (Me.WindowState = System.Windows.WindowState.Minimized)
            End With

            If Account IsNot Nothing Then
                appSettings.ShowElementDescription = Account.ShowElementDescription
                appSettings.ShowPreview = Account.ShowPreview
                appSettings.PreviewLayout = Account.PreviewLayout

                ' The last selected app is stored per domain: the entry is updated when an app is
                ' open, removed when none is, and added when the domain has no entry yet.
                If Not String.IsNullOrWhiteSpace(Account.Domain) Then
                    Dim selectedApp As Model.LastSelectedApp = appSettings.LastSelectedApp.Where(Function(f) f.Domain = Account.Domain).FirstOrDefault
                    If selectedApp IsNot Nothing Then
                        If App IsNot Nothing Then
                            selectedApp.AppId = App.Id
                        Else
                            appSettings.LastSelectedApp.Remove(selectedApp)
                        End If
                    ElseIf App IsNot Nothing Then
                        appSettings.LastSelectedApp.Add(New Model.LastSelectedApp() With {.Domain = Account.Domain, .AppId = App.Id})
                    End If
                End If
            End If
            Core.Services.SettingsService.SaveSettings(appSettings, "AppDesigner")


        Catch ex As Exception
            ' Any failure while saving is only logged, so closing never fails because of it.
            ' Finally always calls Busy("").
            _logger.Warn("Exception", ex)
        Finally
            Busy("")
        End Try
    End Sub


    Private Sub LoadLayout()
        Try
            _logger.Debug("Loading layout")
            Busy(Core.Resources.Strings.AppDesigner_Title + " wird geladen")
            'Load Settings
            Dim appSettings As Model.Settings = Core.Services.SettingsService.LoadSettings("AppDesigner")

            Try
                ' Any argument containing "user=" or "password=" (case-insensitive) overrides the
                ' stored value with the text after the first "=". Example: "User=demo" gives the
                ' domain "demo".
                Dim liststr As List(Of String) = Environment.GetCommandLineArgs.ToList()
                Dim strUserID As String = liststr.Where(Function(f) f.ToLower.Contains("user=")).FirstOrDefault
                Dim strPassword As String = liststr.Where(Function(f) f.ToLower.Contains("password=")).FirstOrDefault
                If Not String.IsNullOrWhiteSpace(strPassword) Then
                    appSettings.Password = strPassword.Substring(strPassword.IndexOf("=") + 1)
                End If
                If Not String.IsNullOrWhiteSpace(strUserID) Then
                    appSettings.Domain = strUserID.Substring(strUserID.IndexOf("=") + 1)
                    ' A user given without a password blanks the stored password, so it does not
                    ' pair with the new domain.
                    If String.IsNullOrWhiteSpace(strPassword) Then
                        appSettings.Password = ""
                    End If
                End If
            Catch
            End Try
            ' A stored or passed domain creates an account with SaveCredentials on, and the
            ' domain's last selected app is remembered in _last_selected_app.
            If Not String.IsNullOrWhiteSpace(appSettings.Domain) Then
                Account = New Model.Account() With {
                    .Domain = appSettings.Domain,
                    .SaveCredentials = True,
                    .Password = appSettings.Password
                }
                Dim selectedApp As Model.LastSelectedApp = appSettings.LastSelectedApp.Where(Function(f) f.Domain = Account.Domain).FirstOrDefault
                If selectedApp IsNot Nothing Then
                    _last_selected_app = selectedApp.AppId
                End If

            End If

            Dim layout As New LayoutState With {.Settings = appSettings, .Owner = Me}
            ' BeginInvoke queues the work on the dispatcher, so the account settings and window
            ' layout are applied after the current work finishes, not inside this call.
            System.Windows.Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf layout.ApplyAccountSettings))

            ' load layout
            If appSettings.Layout Is Nothing Then
                ' Without a stored layout only the account settings are queued. Exit Sub still
                ' runs the Finally block, so Busy("") is called.
                Exit Sub
            End If
            System.Windows.Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf layout.RestoreWindowLayout))
        Catch ex As Exception
            _logger.Warn("Exception", ex)
        Finally
            Busy("")
        End Try
    End Sub

    Private Sub loginControl_Close() Handles loginControl.Close
        loginWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed

    End Sub

    Private Sub CommandBinding_CanExecute_Cancel(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Cancel is enabled only while at least one ChildWindow that sits directly in mainGrid is
        ' open.
        e.CanExecute = mainGrid.Children.OfType(Of Xceed.Wpf.Toolkit.ChildWindow).Where(Function(f) f.WindowState = Xceed.Wpf.Toolkit.WindowState.Open).Any
        e.Handled = True
    End Sub
End Class

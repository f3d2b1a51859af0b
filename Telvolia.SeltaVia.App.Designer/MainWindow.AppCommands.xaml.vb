' Manages the main window's app-level work: login, loading or switching the edited workflow app,
' adding elements and groups, choosing which preview is shown, and saving either the app or a
' mapping. State is shared through the window's Account, App, Mapping, DataList and DesignMode;
' most handlers update these and then call Init on the child controls so they all work on the same
' objects. A successful login clears the app and mapping and calls InitAll, which either shows the
' login control or loads the account on a BackgroundWorker. Saving does its validation and server
' calls on a BackgroundWorker. UI updates are posted through the dispatcher or made in
' RunWorkerCompleted, which clears the busy indicator and reports the result.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Xml.Serialization
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Resources
Imports Telvolia.SeltaVia.App.Core.UI


Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Picks the single preview that matches the app's design. All three are collapsed first, so at
    ''' most one ends up visible, and none when no app is loaded. For example, Standard shows
    ''' previewControl2, Grouped shows previewControl3, and Profi or any other design shows
    ''' previewControl. The work is posted to the dispatcher, so callers need not be on the UI
    ''' thread.
    ''' </summary>
    Private Sub HandlePreviewVisibility()
        Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                  _logger.Debug("checking visibility")

                                                                  Me.previewControl.Visibility = Visibility.Collapsed
                                                                  Me.previewControl2.Visibility = Visibility.Collapsed
                                                                  Me.previewControl3.Visibility = Visibility.Collapsed
                                                                  If Me.App IsNot Nothing Then
                                                                      Select Case Me.App.Layout.PredefinedDesign
                                                                          Case DalnoFen.Types.Design.Standard
                                                                              Me.previewControl2.Visibility = Visibility.Visible
                                                                          Case DalnoFen.Types.Design.Grouped
                                                                              Me.previewControl3.Visibility = Visibility.Visible
                                                                          Case Else
                                                                              Me.previewControl.Visibility = Visibility.Visible
                                                                      End Select
                                                                  End If


                                                              End Sub))

    End Sub

    Private Sub CreateSampleData()
        peListViewControl.CreateElements()
    End Sub

    ''' <summary>
    ''' Stores the app on the window and passes it to the child controls. Unlike
    ''' configControl_AppSelected, this always uses pListViewControl and previewControl, whatever
    ''' the app's design.
    ''' </summary>
    Private Sub LoadView(ByRef app As WorkflowAppDesigner, old_app_id As Guid)

        Me.App = app

        peListViewControl.App = Me.App
        pListViewControl.Init(Me.App, Me.DesignMode)

        deleteControl.Init(Me.Account, Me.App)

        publishControl.Init(Me.Account, Me.App)

        settingsControl.Init(Me.Account, Me.App)

        ' The mapping settings control gets the window's current Mapping, which is kept separately
        ' from the app.
        settingsMappingControl.Init(Me.Account, Mapping)

        previewControl.Init(Me.App)
    End Sub

    Private Sub peListViewControl_AddElement(element As FormControlDesigner) Handles peListViewControl.AddElement
        ' Single elements can be added only in the Profi design.
        If (Me.App IsNot Nothing AndAlso Me.App.Layout.PredefinedDesign = DalnoFen.Types.Design.Profi) Then
            ' The timestamp and a unique input field name are set before pListViewControl receives
            ' the element, so the list gets it with these already set.
            element.LogTimestamp = Me.App.LogTimestamp
            AppService.SetUniqueInputFieldName(Me.App, element)
            pListViewControl.AddElement(element)
        End If
    End Sub
    Private Sub peListViewControl_AddGroup() Handles peListViewControl.AddGroup
        ' Groups are added only in the non-Profi designs, always to the first page. First()
        ' throws if the app has no pages.
        If (Me.App IsNot Nothing AndAlso Me.App.Layout.PredefinedDesign <> DalnoFen.Types.Design.Profi) Then
            ' The new group gets a fresh Guid and is appended at the end of the first page's
            ' content.
            Dim form_controls = Me.App.Pages.First().Content
            Dim group = New GroupFormControl()
            group.Id = Guid.NewGuid
            form_controls.Add(group)
        End If
    End Sub
    ''' <summary>
    ''' Handles both list controls. It records the raw selection, and the flag follows it: Nothing
    ''' clears both.
    ''' </summary>
    Private Sub pListViewControl_ElementSelectedUI(element As Object) Handles pListViewControl.ElementSelectedUI, pListViewControl2.ElementSelectedUI
        _is_element_selected = (element IsNot Nothing)
        _selected_element = element
    End Sub
    ''' <summary>
    ''' Fill runs even when element is Nothing, which resets the properties panel. The properties
    ''' column is 300 wide only when an element is selected, an app is loaded and the window is in
    ''' Design mode. Otherwise the width is 0, which hides the column, and the preview control is
    ''' switched off.
    ''' </summary>
    Private Sub pListViewControl_ElementSelected(element As FormControlDesigner) Handles pListViewControl.ElementSelected, pListViewControl2.ElementSelected

        Me.peProperties.Fill(element, Me.App, Me.Account.DataLists, Me.Account)
        If (element IsNot Nothing) AndAlso (Me.App IsNot Nothing) AndAlso (Me.DesignMode = DesignModeEnum.Design) Then
            Me.colProperties.Width = New GridLength(300)
            HandlePreviewControl(True)

            ' All / Default
            Select Case Me.App.Layout.PredefinedDesign
                ' Only Grouped sends the element to previewControl3. Every other design, Standard
                ' included, fills previewControl.
                Case DalnoFen.Types.Design.Grouped
                    Me.previewControl3.Fill(element)
                Case Else
                    Me.previewControl.Fill(element)
            End Select
        Else
            Me.colProperties.Width = New GridLength(0)
            HandlePreviewControl(False)
        End If
    End Sub

    ''' <summary>
    ''' Switches the window to the newly logged-in account. The database service is cleared for this
    ''' account's full user name, and App and Mapping are reset so nothing from a previous session
    ''' stays loaded.
    ''' </summary>
    Private Sub loginControl_LoginSuccess(acc As Account, users As List(Of User)) Handles loginControl.LoginSuccess

        CCService.DatabaseService.Clear(CStr(acc.FullUsername))

        Me.Account = acc
        Me.App = Nothing
        Me.Mapping = Nothing

        Me.peListViewControl.App = Me.App

        ' The user list is cleared before it is refilled, so repeated logins do not pile up
        ' duplicates. Users are added in ascending Id order, and an empty or Nothing list leaves
        ' the account with no users.
        Me.Account.Users.Clear()

        If users IsNot Nothing AndAlso users.Any Then
            For Each user In users.OrderBy(Function(f) f.Id)
                Me.Account.Users.Add(user)
            Next
        End If

        Me.loginWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed

        ' InitAll(False) starts the account load on a background worker, so the App check below
        ' runs as soon as InitAll returns, whether or not that load has finished.
        Me.InitAll(False)

        ' no app created
        If Me.App Is Nothing Then
            ' An index of -1 leaves no content tab selected.
            Me.tabContent.SelectedIndex = -1
        Else
            'App selected
            peListViewControl.App = Me.App

            publishControl.Init(Me.Account, Me.App)
        End If

        ' Called here with App still Nothing, so all three previews end up collapsed.
        HandlePreviewVisibility()

        ' Formbuilder um alte Elementsidebar zu unselecten
        pListViewControl_ElementSelected(Nothing)

        'save credentials
        If acc.SaveCredentials Then
            ' The layout is saved only when the user asked for the credentials to be kept.
            SaveLayout()
        End If
    End Sub


    ''' <summary>
    ''' With no account, the login control is shown through the dispatcher. Otherwise the account is
    ''' loaded on a BackgroundWorker, and the login flag is passed through as
    ''' AccountLoader.RequiresLogin.
    ''' </summary>
    Private Sub InitAll(login As Boolean)
        _logger.DebugFormat("Checking for account => {0}", Me.Account)

        If Me.Account Is Nothing Then
            '1 - log in
            Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf ShowLoginControl))
        Else
            '2 - publish or mapping - publish
            '3 - mapping or editing depends on template
            Dim worker = New BackgroundWorker()

            ' The load runs in Design mode, on login, when no app is loaded, or when a mapping is
            ' open. It then forces Design mode. For example, Mapping mode with a Mapping set
            ' reloads and switches to Design. Transformer mode with an app, no mapping and login
            ' False loads nothing.
            AddHandler worker.DoWork, Sub(ss, ee)
                                          'for login or config reload reload cloud app 
                                          If DesignMode = DesignModeEnum.Design OrElse login OrElse Me.App Is Nothing OrElse Mapping IsNot Nothing Then

                                              DesignMode = DesignModeEnum.Design

                                              Dim loader As New AccountLoader(Nothing) With {.RequiresLogin = login, .Window = Me}
                                              loader.LoadAccount()
                                          End If

                                      End Sub
            ' CheckTestMode runs when the worker completes, whether or not the loader ran and also
            ' when DoWork threw.
            AddHandler worker.RunWorkerCompleted, AddressOf CheckTestMode

            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Handles both the selection of an app and a change of its layout, so switching the design
    ''' re-runs Init for the controls of the new design.
    ''' </summary>
    Private Sub configControl_AppSelected(app As WorkflowAppDesigner) Handles configControlNew.AppSelected, settingsControl.AppLayoutChanged
        If (app IsNot Nothing) Then
            ' The unsaved-changes flag is read before any Init or notify call, because
            ' ResetUnsavedChanges below clears it. It is then restored, so an app that arrived
            ' with changes stays marked as changed. Changes raised only by this set-up are
            ' discarded.
            Dim hasUnsavedChanges = app.HasUnsavedChanges

            Me.App = app
            app.OnAppSelected()
            peListViewControl.App = Me.App
            HandlePreviewVisibility()

            ' Standard and Grouped share pListViewControl2 and differ only in the preview.
            ' Every other design uses pListViewControl and previewControl.
            Select Case Me.App.Layout.PredefinedDesign
                Case DalnoFen.Types.Design.Standard
                    pListViewControl2.Init(Me.App, Me.DesignMode)
                    previewControl2.Init(Me.App)
                Case DalnoFen.Types.Design.Grouped
                    pListViewControl2.Init(Me.App, Me.DesignMode)
                    previewControl3.Init(Me.App)
                Case Else
                    pListViewControl.Init(Me.App, Me.DesignMode)
                    previewControl.Init(Me.App)
            End Select
            deleteControl.Init(Me.Account, Me.App)
            publishControl.Init(Me.Account, Me.App)
            settingsControl.Init(Me.Account, Me.App)


            settingsMappingControl.Init(Me.Account, Mapping)


            ' Notify pages content inputname changed
            Me.App.ControlInputFieldNameChanged(Nothing)

            ' Reset Workflow apps unsaved changes
            Me.App.ResetUnsavedChanges()

            If hasUnsavedChanges Then
                Me.App.HasUnsavedChanges = True
            End If

            ' MyApp and TransformApp are given the same reference as App.
            MyApp = Me.App
            TransformApp = Me.App
        End If
    End Sub

    ''' <summary>
    ''' Copies the eleven colour values from the scheme into the app's layout. Me.App must be set. A
    ''' scheme is skipped only when its Id has a value equal to Guid.Empty; a scheme with no Id at
    ''' all is still applied.
    ''' </summary>
    Private Sub HandleColorScheme(color As ColorScheme)
        If (color IsNot Nothing) Then
            ' Only set color scheme when its available
            If (Not color.Id.HasValue OrElse color.Id.Value <> Guid.Empty) Then
                Me.App.Layout.SchemaColor1 = color.SchemaColor1
                Me.App.Layout.SchemaColor2 = color.SchemaColor2
                Me.App.Layout.SchemaColor3 = color.SchemaColor3
                Me.App.Layout.SchemaFontColor1 = color.SchemaFontColor1
                Me.App.Layout.SchemaFontColor2 = color.SchemaFontColor2
                Me.App.Layout.SchemaFontColor3 = color.SchemaFontColor3
                Me.App.Layout.ValidationColorSuccess = color.ValidationColorSuccess
                Me.App.Layout.ValidationColorFail = color.ValidationColorFail
                Me.App.Layout.NavigationFontColor = color.NavigationFontColor
                Me.App.Layout.ErrorColor = color.ErrorColor
                Me.App.Layout.StandardColorVariation = color.StandardColorVariation
            End If
        End If
    End Sub

    ''' <summary>
    ''' The data-list command needs a logged-in account. Setting Handled stops the query from
    ''' routing further.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_DataLists(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.Account IsNot Nothing
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the options dialog for the account as a modal window centred on this one. The dialog's
    ''' first merged resource dictionary is pointed at the window's theme URI, so the dialog must
    ''' have at least one merged dictionary.
    ''' </summary>
    Private Sub CommandBinding_Executed_DataLists(sender As Object, e As ExecutedRoutedEventArgs)
        Dim options As New OptionsAdminDialog()
        options.Init(Me.Account)
        CType(options.Resources.MergedDictionaries(0), ResourceDictionary).Source = _theme_uri
        options.Owner = Window.GetWindow(Me)
        options.WindowStartupLocation = WindowStartupLocation.CenterOwner
        options.ShowDialog()

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Enabled only while an account is logged in.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_Users(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.Account IsNot Nothing
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Passes the portal's user overview address to explorer.exe, so the shell opens it in the
    ''' system's default handler for web addresses.
    ''' </summary>
    Private Sub CommandBinding_Executed_Users(sender As Object, e As ExecutedRoutedEventArgs)
        System.Diagnostics.Process.Start("explorer.exe", "https://portal.appvendor.example/User/Overview")
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Enabled only while an account is logged in.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_Account(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.Account IsNot Nothing
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Passes the portal's account overview address to explorer.exe, in the same way as the Users
    ''' command.
    ''' </summary>
    Private Sub CommandBinding_Executed_Account(sender As Object, e As ExecutedRoutedEventArgs)
        System.Diagnostics.Process.Start("explorer.exe", "https://portal.appvendor.example/Account/Overview")
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Save is enabled according to the mode. Design and Transformer need an app that reports
    ''' CanSave. Mapping mode needs an app and a changed mapping whose AppId differs from the fixed
    ''' GUID that a successful app save later replaces. Any other mode leaves CanExecute at its
    ''' default of False.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_Save(sender As Object, e As CanExecuteRoutedEventArgs)
        Select Case Me.DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                e.CanExecute = (Me.App IsNot Nothing AndAlso Me.App.CanSave)
            Case DesignModeEnum.Mapping
                e.CanExecute = (Me.App IsNot Nothing _
                                AndAlso Mapping IsNot Nothing _
                                AndAlso Mapping.IsChanged _
                                AndAlso Mapping.AppId <> Guid.Parse("99999999-9999-9999-9999-999999999999"))
            Case DesignModeEnum.DataListMappingEditor
                ' The data-list mapping needs a data list rather than an app.
                e.CanExecute = (DataList IsNot Nothing _
                                AndAlso Mapping IsNot Nothing _
                                AndAlso Mapping.IsChanged)
        End Select
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Saves according to the design mode. Both branches run the work on a BackgroundWorker and
    ''' show the outcome in RunWorkerCompleted, which runs back on the UI thread.
    ''' </summary>
    Private Sub CommandBinding_Executed_Save(sender As Object, e As ExecutedRoutedEventArgs)
        Select Case Me.DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                ' GetValueOrDefault turns a missing Id into Guid.Empty. An app with no Id or an
                ' empty Id is saved as new (IsNewApp True, CloneRequested False). Any other Id
                ' gives IsNewApp False and CloneRequested True.
                Dim IsNewApp As Boolean = True
                Dim CloneRequested As Boolean = False
                If Me.App.Id.GetValueOrDefault <> Guid.Empty Then
                    IsNewApp = False
                    CloneRequested = True
                End If
                ' Busy with a message shows the busy indicator. The call with no arguments in the
                ' completion handler clears it.
                Busy("App wird validiert")
                Dim worker = New BackgroundWorker
                Dim save As New AppSaver(Nothing) With {.Owner = Me, .IsNewApp = IsNewApp, .CloneRequested = CloneRequested}
                AddHandler worker.DoWork, Sub(ss, ee)
                                              'App validieren und prüfen ob apps überschrieben werden
                                              _logger.DebugFormat("saving app: {0}", Me.App)
                                              ' OnSaveDoWork leaves the save result in ee.Result.
                                              ' DoWork runs on a background thread, so ReloadApp
                                              ' only posts the reload of the returned app to the
                                              ' dispatcher.
                                              save.OnSaveDoWork(ss, ee)
                                              If ee.Result IsNot Nothing Then ReloadApp(Me.App, ee.Result)
                                          End Sub

                ' An exception from DoWork arrives here as ee.Error and is shown as a message.
                ' Otherwise the Result tells whether the server accepted the save.
                AddHandler worker.RunWorkerCompleted, Sub(ss, ee)

                                                          Busy()
                                                          If ee.Error IsNot Nothing Then
                                                              'error on check app
                                                              MsgBox(ee.Error.Message, MsgBoxStyle.Critical, $"{Strings.AppDesigner_Title} - Speichern fehlgeschlagen")
                                                          ElseIf ee.Result IsNot Nothing Then
                                                              Dim check = CType(ee.Result, Result)
                                                              If (Not check.Success) Then
                                                                  'error on save app                                                                  
                                                                  MsgBox(check.ErrorString, MsgBoxStyle.Critical, $"{Strings.AppDesigner_Title} - Speichern fehlgeschlagen")
                                                                  Exit Sub
                                                              ElseIf (check.Success) Then
                                                                  'app saved                                                                
                                                                  Me.App.ResetUnsavedChanges()
                                                                  ' Makes WPF ask CanExecute again, so Save is
                                                                  ' disabled once the unsaved changes have been reset.
                                                                  CommandManager.InvalidateRequerySuggested()
                                                                  ShowTextToast("App speichern", "App wurde erfolgreich im Portal gespeichert.")

                                                                  Try
                                                                      ' set new appid
                                                                      For Each m In Me.App.Mappings.Where(Function(f) f.AppId = Guid.Parse("99999999-9999-9999-9999-999999999999"))
                                                                          ' Mappings on this app that still carry the fixed
                                                                          ' GUID get the Id just returned for the app, which
                                                                          ' also lets them pass the Mapping-mode Save check.
                                                                          m.AppId = Me.App.Id.Value
                                                                      Next
                                                                  Catch ex As Exception

                                                                  End Try
                                                              End If
                                                              check = Nothing

                                                          End If
                                                      End Sub

                worker.RunWorkerAsync()

            Case DesignModeEnum.Mapping, DesignModeEnum.DataListMappingEditor
                ' Accounts whose configuration has no PRIS get a modal notice first. The save goes
                ' ahead once the notice is closed.
                If Account IsNot Nothing AndAlso Not Account.Configuration.HasPRIS() Then
                    Dim dialog As Window = New NoPrisNotice()
                    dialog.Owner = Me
                    dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    dialog.ShowDialog()
                End If

                Busy("Mapping wird validiert")

                Dim worker = New BackgroundWorker
                AddHandler worker.DoWork, Sub(ss, ee)
                                              ' The argument is the window's Mapping, passed in at
                                              ' RunWorkerAsync, so mapping_cloud and Mapping refer
                                              ' to the same object. The edits made below in either
                                              ' name end up in the saved mapping.
                                              Dim mapping_cloud As DalnoFen.Interfaces.Pris.IMapping = CType(ee.Argument, DalnoFen.Interfaces.Pris.IMapping)

                                              ' The race check against the server runs only for a
                                              ' mapping that already has a non-empty Id.
                                              Dim hasServerId As Boolean = (mapping_cloud.Id.HasValue AndAlso mapping_cloud.Id <> Guid.Empty)
                                              ' The warning appears only when validation is
                                              ' enabled and the mapping did not pass it. Answering
                                              ' No leaves ee.Result Nothing, so the completion
                                              ' handler only clears the busy indicator.
                                              If mapping_cloud.IsValidatedEnabled AndAlso Not mapping_cloud.IsValidated Then
                                                  Dim messagebuilder As New Text.StringBuilder()
                                                  messagebuilder.AppendLine("Achtung : Die Mapping-Definition ist unvollständig bzw. fehlerhaft. Das kann beim Verarbeiten des Mappings zu unerwünschten Effekten führen." & ChrW(&H200B))
                                                  messagebuilder.AppendLine("Bitte überprüfen Sie alle Mapping-Bestandteile, die mit einem Ausrufezeichen versehen sind. Der Grund der Beanstandung wird eingeblendet, wenn Sie mit dem Mauszeiger über dem Ausrufezeichen verweilen." & ChrW(&H200B))
                                                  messagebuilder.AppendLine("Möchten Sie trotzdem fortfahren?")
                                                  If MsgBox(messagebuilder.ToString(), MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, Strings.AppDesigner_Title & " - Speichern") = MsgBoxResult.No Then
                                                      Exit Sub
                                                  End If
                                              End If

                                              If hasServerId Then
                                                  Busy(Strings.Busy_CheckUpdate)
                                                  ' A failed check is thrown and reaches the
                                                  ' completion handler as ee.Error.
                                                  Dim check = MappingService.HasMappingRaceCondition(Account, CType(mapping_cloud, DalnoFen.Models.Pris.Mapping))
                                                  If Not check.Success Then
                                                      Throw New Exception(check.ErrorString)
                                                  End If

                                                  ' Here the server copy changed after the local one.
                                                  ' Yes falls through and overwrites it. No loads the
                                                  ' server copy through ReloadMapping and ends without
                                                  ' saving, and Cancel ends without saving. Both of
                                                  ' these leave ee.Result Nothing.
                                                  If check.MappingChanged Then
                                                      'mapping in cloud is newer than this
                                                      Dim req = MsgBox($"Das Mapping in der Cloud ist neuer als dieses.{vbNewLine}Lokaler Zeitstempel: {mapping_cloud.ModifiedAt.ToString("dd.MM.yyyy HH:mm:ss")}{vbNewLine}Server Zeitstempel: {check.MappingChangedAt.ToString("dd.MM.yyyy HH:mm:ss")}{vbNewLine}{vbNewLine}JA = Überschreiben{vbNewLine}NEIN = Neues Mapping laden - Ihre Änderungen gehen verloren!{vbNewLine}Abbruch = Abbrechen", MsgBoxStyle.YesNoCancel, Strings.AppDesigner_Title)

                                                      If req = MsgBoxResult.No Then
                                                          'Neues Mapping laden
                                                          Busy("Mapping wird aktualisiert")
                                                          ReloadMapping(mapping_cloud, check)
                                                          Exit Sub
                                                      ElseIf req = MsgBoxResult.Cancel Then
                                                          Exit Sub
                                                      End If
                                                  End If
                                              End If

                                              ' In Mapping mode the mapping always takes the
                                              ' current app's name, but takes its XmlVersion and
                                              ' AppVersion only where those are blank. In
                                              ' data-list mapping mode there is no app, so the name is
                                              ' cleared and blank versions default to "2.0" and
                                              ' "1.0".
                                              If DesignMode = DesignModeEnum.Mapping Then

                                                  If (Mapping.AppName <> App.Name) Then
                                                      'App Name setzen
                                                      Mapping.AppName = App.Name
                                                  End If
                                                  If (String.IsNullOrWhiteSpace(Mapping.XmlVersion)) Then
                                                      Mapping.XmlVersion = App.XmlVersion
                                                  End If
                                                  If (String.IsNullOrWhiteSpace(Mapping.AppVersion)) Then
                                                      Mapping.AppVersion = App.AppVersion
                                                  End If
                                              Else
                                                  If (Not String.IsNullOrWhiteSpace(mapping_cloud.AppName)) Then
                                                      'App Name setzen
                                                      mapping_cloud.AppName = String.Empty
                                                  End If
                                                  If (String.IsNullOrWhiteSpace(mapping_cloud.XmlVersion)) Then
                                                      mapping_cloud.XmlVersion = "2.0"
                                                  End If
                                                  If (String.IsNullOrWhiteSpace(mapping_cloud.AppVersion)) Then
                                                      mapping_cloud.AppVersion = "1.0"
                                                  End If
                                              End If

                                              ' The save result goes into ee.Result for the
                                              ' completion handler.
                                              ee.Result = MappingService.SaveMapping(Account, CType(mapping_cloud, DalnoFen.Models.Pris.Mapping))
                                              Busy("Mapping wird gespeichert")
                                          End Sub

                ' On success the mapping's IsChanged flag is cleared and the commands are queried
                ' again. Mapping-mode Save requires IsChanged, so the button is disabled until the
                ' next edit.
                AddHandler worker.RunWorkerCompleted, Sub(ss, ee)

                                                          Busy()
                                                          If ee.Error IsNot Nothing Then
                                                              'error on check app
                                                              MsgBox(ee.Error.Message, MsgBoxStyle.Critical, $"{Strings.AppDesigner_Title} - Speichern fehlgeschlagen")

                                                          ElseIf ee.Result IsNot Nothing Then
                                                              Dim check = CType(ee.Result, Result)
                                                              If (Not check.Success) Then
                                                                  'error on save app
                                                                  MsgBox(check.ErrorString, MsgBoxStyle.Critical, $"{Strings.AppDesigner_Title} - Speichern fehlgeschlagen")
                                                                  Exit Sub
                                                              ElseIf (check.Success) Then
                                                                  'app saved
                                                                  Me.Mapping.IsChanged = False
                                                                  CommandManager.InvalidateRequerySuggested()
                                                                  ShowTextToast("Mapping speichern", "Mapping wurde erfolgreich im Portal gespeichert.")
                                                              End If
                                                              check = Nothing
                                                          End If
                                                      End Sub

                ' The current Mapping is passed to DoWork as its argument.
                worker.RunWorkerAsync(Mapping)
        End Select


        e.Handled = True
    End Sub

    ''' <summary>
    ''' Takes the first app in the server result, or does nothing if there is none. It is called
    ''' from a worker thread, so the reload is posted to the dispatcher. The server JSON and its
    ''' timestamps and key are loaded into Me.App, which is then compiled, selected again and handed
    ''' back to the element and page list controls.
    ''' </summary>
    Public Sub ReloadApp(ByRef app As WorkflowAppDesigner, check As Result)
        Dim serverApp = check.Apps.FirstOrDefault()
        If (serverApp IsNot Nothing) Then
            Application.Current.Dispatcher.BeginInvoke(New Action(
                                                     Sub()
                                                         Me.App.SetAppJson(serverApp.GetAppJson(), True, serverApp.ModifiedAt, serverApp.PublicKey, serverApp.CreatedAt)
                                                         Me.App.Compile()

                                                         Me.App.OnAppSelected()
                                                         Me.peListViewControl.App = Me.App
                                                         Me.pListViewControl.Init(Me.App, Me.DesignMode)

                                                     End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Takes the first mapping in the server result, or does nothing if there is none. On the
    ''' dispatcher it copies the server's JSON, settings and timestamps into the existing Me.Mapping
    ''' object, then runs Init on the settings control again with that object.
    ''' </summary>
    Public Sub ReloadMapping(ByRef mapping As DalnoFen.Interfaces.Pris.IMapping, check As Result)
        Dim serverMapping = check.Mappings.FirstOrDefault()
        If (serverMapping IsNot Nothing) Then
            Application.Current.Dispatcher.BeginInvoke(New Action(
                                                     Sub()
                                                         'FromJson
                                                         Me.Mapping.MappingJson = serverMapping.MappingJson
                                                         Me.Mapping.MappingSettingsBase64 = serverMapping.MappingSettingsBase64
                                                         Me.Mapping.CreatedAt = serverMapping.CreatedAt
                                                         Me.Mapping.ModifiedAt = serverMapping.ModifiedAt

                                                         Me.settingsMappingControl.Init(Account, Me.Mapping)
                                                         ' The editor keeps the same object, so it is told to load it again.
                                                         Me.mappingControl.SetMappingObject((Me.Mapping), Me.mappingControl.CCAccountUserNames)
                                                     End Sub))
        End If
    End Sub

End Class

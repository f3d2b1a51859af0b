' Runs the designer window's startup sequence and its background jobs: the update check and
' control setup, loading apps with their reports, mappings, data lists and user groups, and
' publishing or saving an app after checking the server for a newer copy. Each DoWork handler
' (LoadApps, PublishApp, AppSaver.OnSaveDoWork) passes a Result, a Boolean or Nothing through
' e.Result, and its completion handler reads that value to show errors and clear the busy text.
' Work that must run on the dispatcher is queued with BeginInvoke through UiCallback. The small
' nested classes pair some state with Owner so that a parameterless method can be queued later.
#Region " Imports "
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Services.TelvoliaService
Imports Telvolia.SeltaVia.App.Core.UI
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit
Imports Fluent
Imports Telvolia.SeltaVia.App.Core.UI.Common
Imports System.Windows
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports DalnoFen.Models.Pris
Imports System.Text
Imports DalnoFen.Interfaces.BriteNex
Imports Telvolia.SeltaVia.App.Designer.UIExtensions
Imports System.Windows.Input
Imports ELang = Telvolia.SeltaVia.App.Core.Resources.Strings
Imports MRes = DalnoFen.Resources.Strings

#End Region

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region " Variables "

#End Region

#Region " Init "

    ''' <summary>
    ''' Order matters: the update check runs first, and its dialog is only queued. Then every
    ''' control gets its Init call, sample data creation is queued, preview visibility is applied
    ''' and InitAll(True) runs.
    ''' </summary>
    Private Sub InitializeStages()
        Dim presenter As New UpdateDialogPresenter()
        presenter.Window = Me
        Busy("Initialisiere Stage 2 - Prüfe auf Aktualisierung")
        ' The installed assembly version is compared under the product key "AppDesigner". The
        ' update dialog is queued only when Available is set.
        presenter.UpdateInfo = UpdateService.IsUpdateAvailable(My.Application.Info.Version.ToString(), "AppDesigner")
        If presenter.UpdateInfo.Available Then
            Application.Current.Dispatcher.BeginInvoke(New UiCallback(AddressOf presenter.ShowUpdateDialog))
        End If
        Busy("Initialisiere Stage 3 - UI bereitstellen")
        LoadLayout()
        _logger.Debug("Init loginControl")
        loginControl.Init(Account)
        _logger.Debug("Init configControl")
        ' The config control starts with an empty app list. OnLoadAppsCompleted calls Init again
        ' with the loaded apps.
        configControlNew.Init(Account, Me.App, New List(Of WorkflowAppDesigner)(), Nothing)
        _logger.Debug("Init deleteControl")
        deleteControl.Init(Account, Me.App)
        _logger.Debug("Init publishControl")
        publishControl.Init(Account, Me.App)
        _logger.Debug("Init settingsControl")
        settingsControl.Init(Account, Me.App)
        _logger.Debug("Init mappingSettingsControl")
        settingsMappingControl.Init(Account, Mapping)
        _logger.Debug("Init previewControl")
        previewControl.Init(Me.App)
        _logger.Debug("Init previewControl2")
        previewControl2.Init(Me.App)
        _logger.Debug("Init previewControl3")
        previewControl3.Init(Me.App)
        Busy("Initialisiere Stage 3 - UI bereitstellen")
        ' Sample data creation is queued on the dispatcher instead of being called inline, so it
        ' runs when the dispatcher's queue reaches it.
        Application.Current.Dispatcher.BeginInvoke(New UiCallback(AddressOf RunCreateSampleData))
        HandlePreviewVisibility()
        _logger.Debug("InitAll(true)")
        InitAll(True)
    End Sub

    ''' <summary>
    ''' Wrapper whose parameterless signature fits UiCallback, so that CreateSampleData can be
    ''' queued.
    ''' </summary>
    Private Sub RunCreateSampleData()
        _logger.Debug("CreateSampleData")
        CreateSampleData()
    End Sub

    Private Sub ShowLoginControl()
        _logger.DebugFormat("show login control")
        ' An empty text is passed to Busy wherever work ends, as in the completion handlers.
        Busy("")
        configControl_ShowLogin()
    End Sub

    Private Sub CheckTestMode()
        Busy("")
        ' Account may be Nothing here. The test-mode dialog is queued only for a test package.
        If Account IsNot Nothing AndAlso Account.Configuration.IsTestPackage Then
            Application.Current.Dispatcher.BeginInvoke(New UiCallback(AddressOf ShowTestModeDialog))
        End If
    End Sub

    Private Sub ShowTestModeDialog()
        ' The dialog is modal, owned by the main window and centred on it.
        Dim testWindow As New TestModeWindow() With {.Owner = Me, .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner}
        testWindow.Init(Account)
        testWindow.ShowDialog()
    End Sub

#End Region

#Region " GeneralEventHandler "

    ''' <summary>
    ''' Either confirmation prompt can stop the load by setting e.Cancel, which OnLoadAppsCompleted
    ''' handles as Cancelled. After that, apps are loaded first. The mapping, data-list and group
    ''' steps each sit in their own Try, so a failure there is logged and the load still completes.
    ''' </summary>
    Private Sub LoadApps(sender As Object, e As DoWorkEventArgs)
        If configControlNew.Apps.Where(Function(f) f.HasUnsavedChanges).Any() AndAlso MsgBox("Sie haben ungespeicherte Apps. Wenn Sie fortfahren werden alle Änderungen verworfen.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, ELang.AppDesigner_Title) = MsgBoxResult.Cancel Then
            e.Cancel = True
            Return
        End If
        If configControlNew.Apps.Where(Function(f) f.Mappings.Where(Function(m) m.IsChanged).Any()).Any() AndAlso MsgBox("Sie haben ungespeicherte Mappings. Wenn Sie fortfahren werden alle Änderungen verworfen.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, ELang.AppDesigner_Title) = MsgBoxResult.Cancel Then
            e.Cancel = True
            Return
        End If
        Busy("Apps werden geladen")
        ' e.Result is typed Object, so the later reads of e.Result.Apps are late-bound on the
        ' Result returned by GetApps.
        e.Result = CCService.GetApps(Account)
        If CType(e.Result.Apps, List(Of WorkflowAppDesigner)).Any() Then
            Busy("Reports werden geladen")
            ReportService.LoadReports(Account, e.Result.Apps)
        End If
        Try
            ' Passing Nothing to the copy constructor leaves all three list fields empty. They are
            ' filled below, and then MergeDataLists is queued on the dispatcher with Owner set.
            Dim merger As New DataListMerger(Nothing)
            merger.Owner = Me
            Busy("Mappings werden geladen")
            MappingService.LoadMappings(Account, e.Result.Apps)
            Busy("Wertelisten werden geladen")
            merger.DataLists = CCService.GetDataLists(Account)
            Busy("Standard-Wertelisten werden geladen")
            ' The same call is made twice: the last argument is False for the standard data lists
            ' and True for the industry packages.
            merger.StandardDataLists = CCService.GetSpecialPackages(Account, SpecialPackagesTypeEnum.DataLists, False)
            Busy("Branchen-Wertelisten werden geladen")
            merger.IndustryPackages = CCService.GetSpecialPackages(Account, SpecialPackagesTypeEnum.DataLists, True)
            Application.Current.Dispatcher.BeginInvoke(New UiCallback(AddressOf merger.MergeDataLists))
        Catch ex As Exception
            _logger.Error("Exception while refreshing datalists", ex)
        End Try
        Try
            Busy("Benutzergruppen werden geladen")
            Dim groupsResult As Result = CCService.GetGroups(Account)
            ' Groups are replaced only when the call succeeds and returns a list. A successful
            ' empty list clears the account's groups. A failure leaves them unchanged and logs the
            ' error text.
            If groupsResult.Success AndAlso groupsResult.Groups IsNot Nothing Then
                Account.Groups.Clear()
                If groupsResult.Groups.Any() Then
                    Account.Groups = groupsResult.Groups
                End If
            Else
                _logger.Error("Error while loading groups: " & groupsResult.ErrorString)
            End If
        Catch ex As Exception
            _logger.Error("Exception while loading groups", ex)
        End Try
        HandleAppCount(e.Result.Apps.Count)
    End Sub

    Private Sub OnLoadAppsCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' Cancelled and Error are checked before e.Result is read, because BackgroundWorker
        ' throws when Result is read in either state.
        If e.Cancelled Then
            Busy("")
            Return
        End If
        If e.Error IsNot Nothing Then
            MsgBox("Fehler beim Aktualisieren der Liste." & vbCrLf & e.Error.Message, MsgBoxStyle.Critical, ELang.AppDesigner_Title)
            Busy("")
            Return
        End If
        ' This point is reached only without cancel or error, so the Result from GetApps can be
        ' read safely.
        Dim loadResult As Result = DirectCast(e.Result, Result)
        If Not loadResult.Success Then
            MsgBox("Fehler beim Aktualisieren der Liste." & vbCrLf & loadResult.ErrorString, MsgBoxStyle.Critical, ELang.AppDesigner_Title)
            Busy("")
            Return
        End If
        ' The config control is re-initialised with the loaded apps, replacing the empty list it
        ' got at startup.
        configControlNew.Init(Account, Me.App, loadResult.Apps, Nothing)
        Busy("")
    End Sub

#End Region

#Region " Main Menu "

    ''' <summary>
    ''' e.Result ends as one of three values. It is False when the user stops or the app is
    ''' reloaded. It is the Result of SaveApp for a new app or a changed existing app. It stays
    ''' Nothing for an unchanged existing app. OnPublishCompleted opens the publish window for every
    ''' case except False.
    ''' </summary>
    Private Sub PublishApp(sender As Object, e As DoWorkEventArgs)
        If AppService.AppHasErrors(Me.App) Then
            Dim sb As New StringBuilder()
            sb.AppendLine("Achtung: Die Definitionen einiger Bausteine sind unvollständig bzw. fehlerhaft. Das kann bei den Benutzern der App zu unerwünschten Effekten führen.")
            sb.AppendLine("Bitte überprüfen Sie alle Bausteine, die mit einem Ausrufezeichen versehen sind. Der Grund der Beanstandung wird eingeblendet, wenn Sie mit dem Mauszeiger über dem Ausrufezeichen verweilen.")
            sb.AppendLine("Möchten Sie trotzdem fortfahren?")
            If MsgBox(sb.ToString(), MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, ELang.AppDesigner_Title & " - Publizieren") = MsgBoxResult.No Then
                e.Result = False
                Return
            End If
        End If
        AppService.ValidateApp(Me.App)
        Dim isNewApp As Boolean = False
        ' An app counts as new when its Id has no value or equals Guid.Empty.
        If Not Me.App.Id.HasValue OrElse Me.App.Id = Guid.Empty Then
            isNewApp = True
        End If
        ' The server is checked for a newer version only for existing apps with unsaved
        ' changes. An existing app without changes is not saved, and e.Result stays Nothing.
        If Me.App.HasUnsavedChanges AndAlso Not isNewApp Then
            Busy(ELang.Busy_CheckUpdate)
            Dim raceResult As Result = CCService.HasAppRaceCondition(Account, Me.App)
            If Not raceResult.Success Then
                ' Thrown here, this reaches OnPublishCompleted as e.Error.
                Throw New Exception(raceResult.ErrorString)
            End If
            If raceResult.AppChanged Then
                ' Yes falls through to the save and overwrites the server copy. No reloads the
                ' server version, discarding local changes. Cancel stops without saving.
                Dim answer As MsgBoxResult = MsgBox("Die App in der Cloud ist neuer als diese." & vbCrLf & "JA = Überschreiben" & vbCrLf & "NEIN = Neue App laden - Ihre Änderungen gehen verloren!" & vbCrLf & "Abbruch = Abbrechen", MsgBoxStyle.YesNoCancel)
                If answer = MsgBoxResult.No Then
                    Busy("App wird aktualisiert")
                    ReloadApp(Me.App, raceResult)
                    e.Result = False
                    Return
                End If
                If answer = MsgBoxResult.Cancel Then
                    e.Result = False
                    Return
                End If
            End If
            Busy("App wird gespeichert")
            e.Result = CCService.SaveApp(Account, Me.App, False)
            ' The default report is handled right after SaveApp; the returned Result is not
            ' checked first.
            ReportService.HandleDefaultReport(Account, Me.App, False)
            Return
        End If
        If isNewApp Then
            Busy("App wird gespeichert")
            e.Result = CCService.SaveApp(Account, Me.App, True)
            ReportService.HandleDefaultReport(Account, Me.App, True)
        End If
    End Sub

    ''' <summary>
    ''' Trace: an error shows its message. A failed Result shows its ErrorString and returns. A
    ''' successful Result clears the unsaved flags, then the publish window opens. Nothing skips
    ''' straight to opening the window. A Boolean (always False here) opens nothing.
    ''' </summary>
    Private Sub OnPublishCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Busy("")
        If e.Error IsNot Nothing Then
            MsgBox(e.Error.Message, MsgBoxStyle.Critical, ELang.AppDesigner_Title & " - Publizieren fehlgeschlagen")
            Return
        End If
        If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Result Then
            With DirectCast(e.Result, Result)
                If Not .Success Then
                    MsgBox(.ErrorString, MsgBoxStyle.Critical, ELang.AppDesigner_Title & " - Publizieren fehlgeschlagen")
                    Return
                End If
                If .Success Then
                    Me.App.ResetUnsavedChanges()
                    ' Makes WPF re-query CanExecute on commands, so controls that depend on
                    ' unsaved changes update at once.
                    CommandManager.InvalidateRequerySuggested()
                End If
            End With
        End If
        If Not TypeOf e.Result Is Boolean Then
            publishControl.Reset()
            publishWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Open
        End If
    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' Holds the options for one save run. The copy constructor copies both flags but not Owner,
    ''' which must be set before OnSaveDoWork runs.
    ''' </summary>
    Friend NotInheritable Class AppSaver
        Public CloneRequested As Boolean
        Public IsNewApp As Boolean
        Public Owner As MainWindow

        Public Sub New(other As AppSaver)
            If other IsNot Nothing Then
                CloneRequested = other.CloneRequested
                IsNewApp = other.IsNewApp
            End If
        End Sub

        ''' <summary>
        ''' The steps run in order: warn about faulty elements, clone if requested, check existing
        ''' apps for a newer server copy, save, then list a clone. Declining the warning returns
        ''' with e.Result left as Nothing.
        ''' </summary>
        Friend Sub OnSaveDoWork(sender As Object, e As DoWorkEventArgs)
            If Global.Telvolia.SeltaVia.App.Core.Services.AppService.AppHasErrors(Owner.App) Then
                Dim sb As New StringBuilder()
                sb.AppendLine("Achtung : Die Definitionen einiger Bausteine sind unvollständig bzw. fehlerhaft. Das kann bei den Benutzern der App zu unerwünschten Effekten führen.")
                sb.AppendLine("Bitte überprüfen Sie alle Bausteine, die mit einem Ausrufezeichen versehen sind. Der Grund der Beanstandung wird eingeblendet, wenn Sie mit dem Mauszeiger über dem Ausrufezeichen verweilen.")
                sb.AppendLine("Möchten Sie trotzdem fortfahren?")
                If MsgBox(sb.ToString(), MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, ELang.AppDesigner_Title & " - Speichern") = MsgBoxResult.No Then
                    Return
                End If
            End If
            Global.Telvolia.SeltaVia.App.Core.Services.AppService.ValidateApp(Owner.App)
            ' A clone is made only for a requested clone of a new app, and its name gets a suffix.
            ' For example, "Demo" becomes "Demo 1", because the first pass already differs from
            ' the current name and ends the loop.
            If CloneRequested AndAlso IsNewApp Then
                Owner.App = Owner.AppService.CloneIxtaTo(Owner.App)
                Dim newName As String = Owner.App.Name
                Dim counter As Integer = 1
                While newName = Owner.App.Name
                    newName = Owner.App.Name & " " & counter.ToString()
                End While
                Owner.App.Name = newName
            End If
            If Not IsNewApp Then
                Owner.Busy(ELang.Busy_CheckUpdate)
                Dim raceResult As Result = Owner.CCService.HasAppRaceCondition(Owner.Account, Owner.App)
                If Not raceResult.Success Then
                    ' Thrown inside DoWork, this reaches the completion handler as e.Error.
                    Throw New Exception(raceResult.ErrorString)
                End If
                If raceResult.AppChanged Then
                    ' Unlike the publish prompt, this one shows both timestamps in dd.MM.yyyy
                    ' HH:mm:ss format, so the user can compare them.
                    Dim answer As MsgBoxResult = MsgBox("Die App in der Cloud ist neuer als diese." & vbCrLf & "Lokaler Zeitstempel: " & Owner.App.ModifiedAt.ToString("dd.MM.yyyy HH:mm:ss") & vbCrLf & "Server Zeitstempel: " & raceResult.AppChangedAt.ToString("dd.MM.yyyy HH:mm:ss") & vbCrLf & vbCrLf & "JA = Überschreiben" & vbCrLf & "NEIN = Neue App laden - Ihre Änderungen gehen verloren!" & vbCrLf & "Abbruch = Abbrechen", MsgBoxStyle.YesNoCancel, ELang.AppDesigner_Title)
                    If answer = MsgBoxResult.No Then
                        Owner.Busy("App wird aktualisiert")
                        Owner.ReloadApp(Owner.App, raceResult)
                        ' Returning without a result leaves e.Result as Nothing.
                        Return
                    End If
                    If answer = MsgBoxResult.Cancel Then
                        Return
                    End If
                End If
            End If
            Owner.Busy("App wird gespeichert")
            ' IsNewApp is passed to SaveApp and HandleDefaultReport as the create flag, as
            ' PublishApp passes True only for new apps.
            e.Result = Owner.CCService.SaveApp(Owner.Account, Owner.App, IsNewApp)
            Owner.ReportService.HandleDefaultReport(Owner.Account, Owner.App, IsNewApp)
            If CloneRequested AndAlso IsNewApp Then
                ' The clone is added to the config control's list only after SaveApp has returned.
                Owner.configControlNew.AddApp(Owner.App)
            End If
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Pairs a new app with the window so CreateNewApp can be called without arguments. Clearing
    ''' unsaved changes afterwards keeps the fresh app from triggering LoadApps' discard prompt.
    ''' </summary>
    Friend NotInheritable Class NewAppCreator
        Public NewApp As WorkflowAppDesigner
        Public Owner As MainWindow

        Friend Sub CreateNewApp()
            Owner.newAppControl_CreateApp(NewApp, False)
            NewApp.ResetUnsavedChanges()
        End Sub
    End Class

    ''' <summary>
    ''' The same pattern for mappings. Setting IsChanged to False keeps the new mapping out of
    ''' LoadApps' unsaved-mappings check.
    ''' </summary>
    Friend NotInheritable Class NewMappingCreator
        Public NewMapping As Mapping
        Public Owner As MainWindow

        Friend Sub CreateNewMapping()
            Owner.newMappingControl_CreateMapping(NewMapping)
            NewMapping.IsChanged = False
        End Sub
    End Class

    ''' <summary>
    ''' Settings and Owner must both be set before any member is called.
    ''' </summary>
    Friend NotInheritable Class LayoutState
        Public Settings As Settings
        Public Owner As MainWindow

        ''' <summary>
        ''' Predicate that matches a LastSelectedApp to the domain stored in Settings.
        ''' </summary>
        Friend Function IsSameDomain(f As LastSelectedApp) As Boolean
            Return f.Domain = Settings.Domain
        End Function

        ''' <summary>
        ''' Each assignment is guarded against a missing Account. An exception is logged as a
        ''' warning, not rethrown, and the remaining assignments are skipped.
        ''' </summary>
        Friend Sub ApplyAccountSettings()
            Try
                If Owner.Account IsNot Nothing Then
                    Owner.Account.ShowElementDescription = Settings.ShowElementDescription
                End If
                If Owner.Account IsNot Nothing Then
                    Owner.Account.ShowPreview = Settings.ShowPreview
                End If
                If Owner.Account IsNot Nothing Then
                    Owner.Account.PreviewLayout = Settings.PreviewLayout
                End If
            Catch ex As Exception
                MainWindow._logger.Warn("Exception", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Maximized takes precedence over Minimized. Position and size are restored only for the
        ''' normal state.
        ''' </summary>
        Friend Sub RestoreWindowLayout()
            With Settings.Layout
                If .IsMaximized Then
                    Owner.WindowState = System.Windows.WindowState.Maximized
                ElseIf .IsMinimized Then
                    Owner.WindowState = System.Windows.WindowState.Minimized
                Else
                    Owner.Top = .Top
                    Owner.Left = .Left
                    Owner.Height = .Height
                    Owner.Width = .Width
                End If
            End With
        End Sub
    End Class

    Partial Friend NotInheritable Class DataListMerger
        ''' <summary>
        ''' These three fields hold the Results of GetDataLists and the two GetSpecialPackages calls
        ''' in LoadApps.
        ''' </summary>
        Public DataLists As Result
        Public StandardDataLists As Result
        Public IndustryPackages As Result
        Public Owner As MainWindow

        ''' <summary>
        ''' Copies the three list results but not Owner, which the caller sets separately.
        ''' </summary>
        Public Sub New(other As DataListMerger)
            If other IsNot Nothing Then
                DataLists = other.DataLists
                StandardDataLists = other.StandardDataLists
                IndustryPackages = other.IndustryPackages
            End If
        End Sub
    End Class

End Class

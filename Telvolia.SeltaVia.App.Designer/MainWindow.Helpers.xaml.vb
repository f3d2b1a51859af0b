' Nested helper classes of MainWindow keep their inputs in public fields and each exposes a method
' shaped like a predicate or action, so an instance can be set up and then handed on as a
' delegate. The matcher classes compare a candidate's Name or Id with a target, and the field they
' read must be set before the method runs. AccountLoader drives a full account refresh: it
' optionally logs in, fetches contract data, apps, mappings, groups, reports, data lists, color
' schemes and special packages through the window's services, and reports each step through
' Window.Busy. Collection updates are queued onto the UI dispatcher, where DataListMerger rebuilds
' the account's data lists from three fetched results. UpdateDialogPresenter shows a modal update
' dialog and may close the window.
Imports System.ComponentModel
Imports System.Windows
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.UI
Imports DalnoFen.Models.Pris
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Interfaces.BriteNex

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Partial Friend NotInheritable Class DataListMerger

        ''' <summary>
        ''' Rebuilds Account.DataLists in a fixed order: the account's own lists, then
        ''' StandardDataLists, then IndustryPackages. Only the account's own lists get a mapping
        ''' attached, and duplicates across the three sources are kept.
        ''' </summary>
        Friend Sub MergeDataLists()
            ' Clearing first means a repeated merge replaces the list instead of appending to it
            ' again.
            Owner.Account.DataLists.Clear()
            If DataLists.DataLists.Any Then
                For Each item In DataLists.DataLists
                    ' Any Mapping already on the item is overwritten, either with the first
                    ' account mapping whose DataListMapping.DataListId equals the item's Id or
                    ' with Nothing when none matches.
                    item.Mapping = Owner.Account.DataListMappings.Where(Function(f) f.DataListMapping.DataListId = item.Id).FirstOrDefault
                    Owner.Account.DataLists.Add(item)
                Next
            End If

            ' Standard lists keep whatever Mapping they already carry.
            If StandardDataLists.DataLists.Any Then
                For Each item In StandardDataLists.DataLists
                    Owner.Account.DataLists.Add(item)
                Next
            End If

            If IndustryPackages.DataLists.Any Then
                For Each item In IndustryPackages.DataLists
                    Owner.Account.DataLists.Add(item)
                Next
            End If
        End Sub
    End Class

    Friend NotInheritable Class AppNameMatcher
        Public TargetApp As WorkflowAppDesigner

        ''' <summary>
        ''' Copies only TargetApp. Passing Nothing gives an empty matcher, and MatchesName then
        ''' needs TargetApp to be set before it is called.
        ''' </summary>
        Public Sub New(other As AppNameMatcher)
            If other IsNot Nothing Then
                TargetApp = other.TargetApp
            End If
        End Sub

        ''' <summary>
        ''' Throws if TargetApp was never set, for example after New(Nothing).
        ''' </summary>
        Friend Function MatchesName(f As WorkflowAppDesigner) As Boolean
            Return f.Name = TargetApp.Name
        End Function
    End Class

    Friend NotInheritable Class MappingAppMatcher
        Public TargetMapping As Mapping
        Public Window As MainWindow

        ''' <summary>
        ''' Copies only TargetMapping; Window must be set separately before MatchesAppMapping is
        ''' called.
        ''' </summary>
        Public Sub New(other As MappingAppMatcher)
            If other IsNot Nothing Then
                TargetMapping = other.TargetMapping
            End If
        End Sub

        ''' <summary>
        ''' Both conditions must hold: a mapping named "Orders" for app 7 matches only while
        ''' Window.App.Id is 7. Window.App.Id must hold a value, because .Value is read directly.
        ''' </summary>
        Friend Function MatchesAppMapping(f As Mapping) As Boolean
            Return f.Name = TargetMapping.Name AndAlso f.AppId = Window.App.Id.Value
        End Function
    End Class

    Friend NotInheritable Class MappingNameMatcher
        Public Source As IMapping

        ''' <summary>
        ''' Same test as MatchesMappingName; both match on Name only and ignore Id and AppId.
        ''' </summary>
        Friend Function MatchesSourceName(f As Mapping) As Boolean
            Return f.Name = Source.Name
        End Function

        Friend Function MatchesMappingName(f As Mapping) As Boolean
            Return f.Name = Source.Name
        End Function
    End Class

    Friend NotInheritable Class UpdateDialogPresenter
        Public UpdateInfo As Update
        Public Window As MainWindow

        Friend Sub ShowUpdateDialog()
            ' The window's busy state is updated before the modal dialog opens.
            Window.Busy("")
            _logger.Debug("Update dialog")
            Dim dialog As New UpdateDialog()
            dialog.Init(UpdateInfo)
            dialog.Owner = Window
            dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            ' ShowDialog blocks until the dialog closes, so DialogResult is final on the next
            ' line.
            dialog.ShowDialog()
            ' DialogResult is a nullable Boolean; when it is Nothing or False the window stays
            ' open, and only True closes it.
            If dialog.DialogResult Then
                Window.Close()
            End If
        End Sub
    End Class

    Friend NotInheritable Class FormControlMappingFilter
        Public SourceName As String

        Friend Function MatchesMapItem(f As IMapItem) As Boolean
            ' A map item passes when its SourceName matches and it has either both Table and Field
            ' filled or a Value filled. Table "T", Field "", Value "x" passes; Table "T", Field
            ' "", Value " " fails because whitespace counts as empty.
            Return f.SourceName = SourceName AndAlso ((Not String.IsNullOrWhiteSpace(f.Table) AndAlso Not String.IsNullOrWhiteSpace(f.Field)) Or Not String.IsNullOrWhiteSpace(f.Value))
        End Function
    End Class

    Friend NotInheritable Class FormControlIdMatcher
        Public Target As IFormControl
        Public Predicate As Func(Of IFormControl, Boolean)

        Public Sub New(other As FormControlIdMatcher)
            If other IsNot Nothing Then
                Target = other.Target
            End If
        End Sub

        ''' <summary>
        ''' Compares only Ids, so a different control instance with the same Id still matches;
        ''' Target must be set.
        ''' </summary>
        Friend Function MatchesControlId(control As IFormControl) As Boolean
            Return control.Id = Target.Id
        End Function
    End Class

    Friend NotInheritable Class DeletedControlMatcher
        Public Target As IFormControl

        Public Sub New(other As DeletedControlMatcher)
            If other IsNot Nothing Then
                Target = other.Target
            End If
        End Sub

        ''' <summary>
        ''' Same Id comparison as FormControlIdMatcher.MatchesControlId.
        ''' </summary>
        Friend Function IsSameControl(f As IFormControl) As Boolean
            Return f.Id = Target.Id
        End Function
    End Class

    Friend NotInheritable Class MappingIdMatcher
        Public TargetMapping As Mapping

        ''' <summary>
        ''' TargetMapping must be set; only Id is compared, not Name or AppId.
        ''' </summary>
        Friend Function HasSameId(f As Mapping) As Boolean
            Return f.Id = TargetMapping.Id
        End Function
    End Class

    Friend NotInheritable Class AccountLoader
        Public RequiresLogin As Boolean
        Public Window As MainWindow

        ''' <summary>
        ''' Only RequiresLogin is copied; Window must be assigned afterwards or LoadAccount fails on
        ''' its first use.
        ''' </summary>
        Public Sub New(other As AccountLoader)
            If other IsNot Nothing Then
                RequiresLogin = other.RequiresLogin
            End If
        End Sub

        ''' <summary>
        ''' BackgroundWorker raises DoWork on a worker thread, which is why LoadAccount sends its
        ''' collection changes through the dispatcher instead of changing them directly.
        ''' </summary>
        Friend Sub OnWorkerDoWork(sender As Object, e As DoWorkEventArgs)
            LoadAccount()
        End Sub

        Friend Sub LoadAccount()

            _logger.Debug("account found")

            If RequiresLogin Then
                Window.Busy("Anmeldung wird ausgeführt")

                Dim _analysis As Result

                ' Login returns a Result that carries Success, ErrorString and the account's
                ' Users.
                _analysis = Window.CCService.Login(Window.Account, True)

                ' On failure nothing else is loaded: the message box is shown, the login control
                ' is queued on the UI thread and the method returns early.
                If _analysis.Success = False Then
                    Call MsgBox("Anmeldung nicht möglich. " & _analysis.ErrorString, vbCritical, "Anmeldung")
                    Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf Window.ShowLoginControl))
                    Exit Sub
                End If

                ' The user list is replaced asynchronously on the UI thread and sorted by Id.
                ' BeginInvoke does not wait, so the loading steps below can start before this has
                ' run.
                Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                               If Window.Account.Users.Any Then
                                                                   Window.Account.Users.Clear()
                                                               End If

                                                               For Each user In _analysis.Users.OrderBy(Function(f) f.Id)
                                                                   Window.Account.Users.Add(user)
                                                               Next
                                                           End Sub))
            End If

            Window.Busy("Vertragsdaten werden geladen")

            Window.CCService.LoadContractInfo(Window.Account)

            Window.Busy("Apps werden geladen")

            Dim _analysis_apps As Result = Window.CCService.GetApps(Window.Account)

            Window.Busy("Mappings werden geladen")

            ' Mappings are loaded for the apps just fetched, so this call must come after GetApps.
            Window.MappingService.LoadMappings(Window.Account, _analysis_apps.Apps)

            Window.Busy("Gruppen werden geladen")

            Dim _analysis_groups As Result = Window.CCService.GetGroups(Window.Account)

            Window.Busy("Reports werden geladen")

            ' Reports are skipped when the account has no apps.
            If _analysis_apps.Apps.Any Then
                Window.ReportService.LoadReports(Window.Account, _analysis_apps.Apps)
            End If

            Window.Busy("Wertelisten werden geladen")

            Dim _analysis_datalists As Result = Window.CCService.GetDataLists(Window.Account)

            Window.Busy("Farbschematas werden geladen")

            Dim _analysis_colorscheme As Result = Window.CCService.GetColorSchemes(Window.Account)

            Window.Busy("Beispiel-Apps werden geladen")

            ' The flag and type pick the package set: App with False gives demo apps, DataLists
            ' with False gives standard lists, and the True calls give the industry apps and
            ' lists, as their later use shows.
            Dim _analysis_demo As Result = Window.CCService.GetSpecialPackages(Window.Account, SpecialPackagesTypeEnum.App, False)

            Window.Busy("Standard-Wertelisten werden geladen")

            Dim _analysis_base_datalist As Result = Window.CCService.GetSpecialPackages(Window.Account, SpecialPackagesTypeEnum.DataLists, False)

            Window.Busy("Branchen-Apps werden geladen")

            Dim _analysis_template As Result = Window.CCService.GetSpecialPackages(Window.Account, SpecialPackagesTypeEnum.App, True)

            Window.Busy("Branchen-Wertelisten werden geladen")

            Dim _analysis_base_datalist_template As Result = Window.CCService.GetSpecialPackages(Window.Account, SpecialPackagesTypeEnum.DataLists, True)

            ' If no groups come back, the account keeps the cleared empty collection; otherwise
            ' the collection is replaced by the result's own Groups object.
            Window.Account.Groups.Clear()

            If _analysis_groups.Groups.Any Then
                Window.Account.Groups = _analysis_groups.Groups
            End If

            ' The merger holds the three data-list results so that the dispatcher lambda can merge
            ' them later.
            Dim merger As New DataListMerger(Nothing) With {.Owner = Window, .DataLists = _analysis_datalists, .StandardDataLists = _analysis_base_datalist, .IndustryPackages = _analysis_base_datalist_template}
            Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                           merger.MergeDataLists()

                                                           'remove the custom colorschemes before adding the ones from the server
                                                           If Window.Account.ColorSchemes.Any Then
                                                               ' Matches are copied to a separate list first,
                                                               ' because removing items while the Where query is
                                                               ' still enumerating the same collection would break
                                                               ' the enumeration.
                                                               Dim _item_tmp = New List(Of ColorScheme)
                                                               For Each item In Window.Account.ColorSchemes.Where(Function(f) f.IsCustomScheme)
                                                                   _item_tmp.Add(item)
                                                               Next
                                                               For Each item In _item_tmp
                                                                   Window.Account.ColorSchemes.Remove(item)
                                                               Next
                                                           End If

                                                           ' Server schemes are appended after the custom ones
                                                           ' are removed; unlike the demo and template apps,
                                                           ' this step does not check Success.
                                                           For Each item In _analysis_colorscheme.ColorSchemes
                                                               Window.Account.ColorSchemes.Add(item)
                                                           Next

                                                           ' The demo and template lists are always cleared but
                                                           ' refilled only when their call succeeded and
                                                           ' returned apps, so a failed call leaves them empty.
                                                           Window.Account.DemoApps.Clear()
                                                           If _analysis_demo.Success AndAlso _analysis_demo.Apps.Any Then
                                                               For Each item In _analysis_demo.Apps
                                                                   Window.Account.DemoApps.Add(item)
                                                               Next
                                                           End If

                                                           Window.Account.TemplateApps.Clear()
                                                           If _analysis_template.Success AndAlso _analysis_template.Apps.Any Then
                                                               For Each item In _analysis_template.Apps
                                                                   Window.Account.TemplateApps.Add(item)
                                                               Next
                                                           End If

                                                       End Sub))

            Window.Busy("UI wird aktualisiert")

            ' This runs on the worker thread right after the merge is queued, so Init may see the
            ' account before the queued data-list and color-scheme updates have run.
            Window.configControlNew.Init(Window.Account, Nothing, _analysis_apps.Apps, Window._last_selected_app)

            ' The remembered selection is passed to Init once and then cleared, so later reloads
            ' do not restore it again.
            Window._last_selected_app = Nothing

            ' Receives the number of apps returned by GetApps.
            Window.HandleAppCount(_analysis_apps.Apps.Count)
        End Sub
    End Class
End Class

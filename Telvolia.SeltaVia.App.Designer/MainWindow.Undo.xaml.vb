' Wires the main window's cancel, refresh, undo and load commands, with each CanExecute handler
' choosing availability from the current DesignMode. Undo asks for confirmation and then,
' depending on the mode, reloads either the selected mapping or the whole app from its service on
' a BackgroundWorker. The completion handler swaps the reloaded object into the list it came from,
' keeping its position. Each background operation sets a Busy message first, and calling Busy with
' an empty string ends it on every completion path.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Resources
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.UI
Imports DalnoFen.Interfaces
Imports DalnoFen.Models.Pris
Imports Microsoft.VisualBasic.ApplicationServices
Imports Xceed.Wpf.Toolkit

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Closes the first open ChildWindow in mainGrid. Handled is set only when one was found, so
    ''' with no open child window the Cancel command keeps routing.
    ''' </summary>
    Private Sub CommandBinding_Executed_Cancel(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim window = Me.mainGrid.Children.OfType(Of ChildWindow).FirstOrDefault(Function(f) f.WindowState = Xceed.Wpf.Toolkit.WindowState.Open)
        If window IsNot Nothing Then
            window.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
            e.Handled = True

        End If

    End Sub
    Private Sub CommandBinding_CanExecute_Refresh(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        ' Refresh needs only a signed-in account, whatever the design mode.
        e.CanExecute = Account IsNot Nothing
        e.Handled = True

    End Sub

    Private Sub CommandBinding_CanExecute_Undo(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        ' Undo needs a non-empty Id, because an object never stored on the server has nothing to
        ' reload. Modes not listed leave CanExecute at its default of False.
        Select Case DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                e.CanExecute = App IsNot Nothing AndAlso App.HasUnsavedChanges AndAlso App.Id.HasValue AndAlso App.Id.Value <> Guid.Empty

            Case DesignModeEnum.Mapping
                e.CanExecute = App IsNot Nothing AndAlso Mapping IsNot Nothing AndAlso Mapping.Id.HasValue AndAlso Mapping.Id.Value <> Guid.Empty AndAlso Mapping.IsChanged

        End Select

        e.Handled = True

    End Sub

    ''' <summary>
    ''' LoadApps runs on the worker thread, and OnLoadAppsCompleted receives its result once the
    ''' work finishes.
    ''' </summary>
    Private Sub CommandBinding_Executed_Refresh(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim bw As New BackgroundWorker

        Me.Busy("Listen werden abgerufen")

        AddHandler bw.DoWork, AddressOf LoadApps
        AddHandler bw.RunWorkerCompleted, AddressOf OnLoadAppsCompleted
        bw.RunWorkerAsync()

        e.Handled = True

    End Sub
    Private Sub CommandBinding_Executed_Undo(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Answering No returns before any state changes or service call.
        Select Case MsgBox("Möchten Sie die Änderungen wirklich verwerfen?",
                               MsgBoxStyle.Question Or MsgBoxStyle.YesNo,
                               Strings.AppDesigner_Title)
            Case MsgBoxResult.No
                Return

        End Select

        ' Mapping mode resets only the current mapping, while every other mode reloads the entire
        ' app, including its mappings and reports.
        If DesignMode = DesignModeEnum.Mapping Then
            HandleMappingUndo()

        Else
            HandleAppUndo()
            e.Handled = True

        End If

    End Sub

    Private Sub HandleMappingUndo()
        Me.Busy(Strings.Busy_LoadingCurrentMapping)

        Dim b As New BackgroundWorker

        AddHandler b.DoWork, Sub(s1, e1)
                                 ' Runs on the worker thread and reads Me.Mapping.Id directly. It
                                 ' takes the first mapping in the response, or Nothing if the
                                 ' server returned none.
                                 e1.Result = MappingService.GetMappingById(Account, Me.Mapping.Id.Value).Mappings.FirstOrDefault

                             End Sub

        ' Because the worker is started from the UI thread, this handler runs back on that thread,
        ' so App.Mappings and the bound properties can be changed here.
        AddHandler b.RunWorkerCompleted, Sub(s2, e2)
                                             Me.Busy("Mapping wird zurückgesetzt")

                                             ' On a service error the local mapping is left
                                             ' untouched, and the busy indicator is cleared before
                                             ' returning.
                                             If e2.Error IsNot Nothing Then
                                                 MsgBox($"Fehler beim Zurücksetzen des Mappings.{vbNewLine}{e2.Error.Message}",
                                                        MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly,
                                                        Strings.AppDesigner_Title)

                                                 Me.Busy("")

                                                 Return

                                             End If

                                             Try
                                                 Dim loadedMapping = CType(e2.Result, DalnoFen.Models.Pris.Mapping)
                                                 ' A missing result is treated as the mapping no
                                                 ' longer existing on the server, so it is removed
                                                 ' from the app and deselected.
                                                 If loadedMapping Is Nothing Then
                                                     App.Mappings.Remove(Me.Mapping)
                                                     Me.Mapping = Nothing

                                                 Else
                                                     ' The entry is found by Id and replaced at the same
                                                     ' index, so list order is kept. For example, a
                                                     ' mapping at position 2 gets its reloaded copy at
                                                     ' position 2. If no entry matches, IndexOf returns
                                                     ' -1, the indexed assignment throws, and the Catch
                                                     ' below reports it.
                                                     Dim dest = App.Mappings.Where(Function(f) f.Id = Me.Mapping.Id).FirstOrDefault
                                                     Dim index = App.Mappings.IndexOf(dest)

                                                     dest = loadedMapping
                                                     App.Mappings(index) = loadedMapping
                                                     Me.Mapping = loadedMapping

                                                 End If

                                             Catch ex As Exception
                                                 MsgBox($"Fehler beim Zurücksetzen des Mappings.{vbNewLine}{ex.Message}",
                                                        MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly,
                                                        Strings.AppDesigner_Title)

                                             End Try


                                             Me.Busy("")

                                         End Sub

        b.RunWorkerAsync(Me.Mapping)

    End Sub
    Private Sub HandleAppUndo()
        Me.Busy(Strings.Busy_LoadingCurrentApp)

        Dim b As New BackgroundWorker

        AddHandler b.DoWork, Sub(s1, e1)
                                 Dim appArg = CType(e1.Argument, WorkflowAppDesigner)

                                 ' Uses the app passed to RunWorkerAsync and returns the first app
                                 ' in the response, or Nothing if there is none.
                                 e1.Result = CCService.GetAppById(Account, appArg.Id.Value).Apps.FirstOrDefault
                             End Sub

        AddHandler b.RunWorkerCompleted, Sub(s2, e2)
                                             Me.Busy("App wird zurückgesetzt")

                                             If e2.Error IsNot Nothing Then
                                                 MsgBox($"Fehler beim Zurücksetzen der App.{vbNewLine}{e2.Error.Message}",
                                                        MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly,
                                                        Strings.AppDesigner_Title)

                                                 Me.Busy("")

                                                 Return

                                             End If

                                             Try
                                                 Dim loadedApp = CType(e2.Result, WorkflowAppDesigner)
                                                 ' The app is treated as deleted on the server, so it
                                                 ' is removed from configControlNew's list and
                                                 ' cleared. This branch clears Busy and returns
                                                 ' early.
                                                 If loadedApp Is Nothing Then
                                                     configControlNew.Apps.Remove(Me.App)
                                                     Me.App = Nothing
                                                     Me.Busy("")
                                                     Return

                                                 Else
                                                     ' Replaces the app at its original index.
                                                     ' configControlNew is then pointed at the reloaded
                                                     ' app, both through its App property and through
                                                     ' SetApp with the same index.
                                                     Dim dest = configControlNew.Apps.Where(Function(f) f.Id = Me.App.Id).FirstOrDefault
                                                     Dim index = configControlNew.Apps.IndexOf(dest)

                                                     dest = loadedApp
                                                     configControlNew.Apps(index) = loadedApp
                                                     Me.App = loadedApp
                                                     configControlNew.App = loadedApp
                                                     configControlNew.SetApp(index)

                                                     'Mappings
                                                     Me.Busy("Mappings werden geladen")
                                                     ' Passing a one-element list means only the reloaded
                                                     ' app's mappings and reports are fetched. These
                                                     ' calls run synchronously on the UI thread inside
                                                     ' this handler.
                                                     MappingService.LoadMappings(Account, New List(Of WorkflowAppDesigner)({loadedApp}))

                                                     ' BeginInvoke queues the combo box refresh, so it
                                                     ' runs only after this handler finishes, which is
                                                     ' after the reports have loaded.
                                                     Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                                                    Me.configControlNew.SetMappingsInComboBox()
                                                                                                End Sub)

                                                     'Reports
                                                     Me.Busy("Reports werden geladen")
                                                     ReportService.LoadReports(Account, New List(Of WorkflowAppDesigner)({loadedApp}))

                                                 End If

                                             Catch ex As Exception
                                                 MsgBox($"Fehler beim Zurücksetzen der App.{vbNewLine}{ex.Message}",
                                                        MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly,
                                                        Strings.AppDesigner_Title)

                                             End Try

                                             ' Reached both after a successful reload and after a
                                             ' caught exception, so the busy indicator never stays
                                             ' up on those paths.
                                             Me.Busy("")

                                         End Sub

        b.RunWorkerAsync(Me.App)

    End Sub

    Private Sub CommandBinding_CanExecute_Load(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        Select Case DesignMode
            Case DesignModeEnum.Design, DesignModeEnum.Transformer
                ' Loading another app is allowed while the loaded count is below the account's
                ' configured app limit, and a negative limit means unlimited. For example, with a
                ' limit of 5 and 5 apps loaded it is disabled, but with a limit of -1 it stays
                ' enabled.
                e.CanExecute = Account IsNot Nothing AndAlso (_app_count < Account.Configuration.Apps Or Account.Configuration.Apps < 0)

            Case DesignModeEnum.Mapping
                ' In mapping mode, loading needs an app that the mapping can belong to.
                e.CanExecute = Account IsNot Nothing AndAlso App IsNot Nothing

            Case DesignModeEnum.DataListMappingEditor
                ' The data-list mapping needs only a data list, not an account or app.
                e.CanExecute = DataList IsNot Nothing

        End Select

        e.Handled = True

    End Sub

End Class

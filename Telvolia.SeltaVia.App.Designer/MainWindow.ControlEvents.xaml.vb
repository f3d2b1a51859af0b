' Handles the main designer window's commands and the events raised by its child controls and
' dialogs. The save command writes the app or the current mapping to a user-chosen JSON file,
' depending on DesignMode. Other handlers switch the grid column widths between the design,
' mapping and resource views, and route element delete and duplicate to the list control that
' matches the app's predefined design. MyApp holds a reduced deep copy of App built by the
' recursive AddFormControlToCopy, and any change to the mapping refreshes the IsMapped flags of
' the form controls. The handlers share the window state App, Mapping, DataList, Account,
' DesignMode, _selected_element and _is_element_selected.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.UI
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Pris
Imports DalnoFen.Models.BriteNex
Imports DalnoFen.Types
Imports Forms = System.Windows.Forms

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Local save: DesignMode decides what is serialized and how the file name is suggested, and
    ''' modes not listed in the Select write nothing. Every exception, including the thrown
    ''' empty-file-name exception, goes to the Catch and is reported as a message, never passed on.
    ''' </summary>
    Private Sub CommandBinding_Executed_Local(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Select Case DesignMode
                Case DesignModeEnum.Design, DesignModeEnum.Transformer
                    ' Mutates App itself, not just the output. When it has no resources, the
                    ' default icon and logo are added under the keys "Resource.Icon" and
                    ' "Resource.Logo" before serialization, so the saved file carries them.
                    If Not App.Resources.Any Then
                        App.Resources.Add(New ResourceJson() With {.FileFormat = FileFormatEnum.png.ToString(), .Key = "Resource.Icon", .Value = Global.Telvolia.SeltaVia.App.Core.Model.Resources.GetDefaultIcon()})
                        App.Resources.Add(New ResourceJson() With {.FileFormat = FileFormatEnum.png.ToString(), .Key = "Resource.Logo", .Value = Global.Telvolia.SeltaVia.App.Core.Model.Resources.GetDefaultLogo()})
                    End If

                    Using saveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
                        saveFileDialog1.Filter = "App-Datei (*.json)|*.json"
                        saveFileDialog1.DefaultExt = ".json"
                        saveFileDialog1.AddExtension = True

                        ' The suggested name comes from App.Name and is then cleaned below. For
                        ' example, an app named "Sales: Q1" loses the colon and becomes "Sales Q1"
                        ' before the extension.
                        saveFileDialog1.FileName = $"{App.Name}.{saveFileDialog1.DefaultExt}"

                        ' Strips every character that Path.GetInvalidFileNameChars reports, so the
                        ' preset name in the dialog is a valid file name.
                        For Each c As Char In Path.GetInvalidFileNameChars()
                            saveFileDialog1.FileName = saveFileDialog1.FileName.Replace(c, "")
                        Next

                        If saveFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
                            ' The unsaved-changes flag is captured before AppService.ToJson and
                            ' put back if serialization changed it. Writing a local copy therefore
                            ' leaves the app's dirty state as it was.
                            Dim changeFlag As Boolean = App.HasUnsavedChanges
                            Dim jsonString As String = AppService.ToJson(App)
                            If App.HasUnsavedChanges <> changeFlag Then
                                App.HasUnsavedChanges = changeFlag
                            End If

                            ' Checked only after the dialog returned OK. The thrown exception ends
                            ' up in the Catch below as an error message.
                            If String.IsNullOrWhiteSpace(saveFileDialog1.FileName) Then Throw New Exception("Kein Dateiname angegeben!")
                            File.WriteAllText(saveFileDialog1.FileName, jsonString)
                            ShowTextToast("App lokal speichern", $"App-Datei erfolgreich unter ""{saveFileDialog1.FileName}"" gespeichert.")
                        End If

                    End Using
                Case DesignModeEnum.Mapping
                    Using saveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
                        saveFileDialog1.Filter = "Mapping-Datei (*.json)|*.json"
                        saveFileDialog1.DefaultExt = ".json"
                        saveFileDialog1.AddExtension = True

                        ' The mapping file name joins App.Name and Mapping.Name with a space and
                        ' is cleaned of invalid characters like the app file name.
                        saveFileDialog1.FileName = $"{App.Name} {Mapping.Name}.{saveFileDialog1.DefaultExt}"

                        For Each c As Char In Path.GetInvalidFileNameChars()
                            saveFileDialog1.FileName = saveFileDialog1.FileName.Replace(c, "")
                        Next
                        If saveFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
                            If String.IsNullOrWhiteSpace(saveFileDialog1.FileName) Then Throw New Exception("Kein Dateiname angegeben!")
                            ' Same preservation as for the app: Mapping.IsChanged is restored if
                            ' MappingService.ToJson altered it, so saving a file copy does not
                            ' clear or set the change marker.
                            Dim changeFlag As Boolean = Mapping.IsChanged
                            Dim jsonString As String = MappingService.ToJson(Mapping)
                            If Mapping.IsChanged <> changeFlag Then
                                Mapping.IsChanged = changeFlag
                            End If
                            File.WriteAllText(saveFileDialog1.FileName, jsonString)
                            ShowTextToast("Mapping lokal speichern", $"Mapping-Datei erfolgreich unter ""{saveFileDialog1.FileName}"" gespeichert.")
                        End If
                    End Using
                ' Data-list mapping mode writes the same Mapping object as mapping mode. Only the suggested
                ' file name differs, and it is taken from DataList.Name.
                Case DesignModeEnum.DataListMappingEditor
                    Using saveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
                        saveFileDialog1.Filter = "Mapping-Datei (*.json)|*.json"
                        saveFileDialog1.DefaultExt = ".json"
                        saveFileDialog1.AddExtension = True

                        saveFileDialog1.FileName = $"{DataList.Name} Listen-Mapping.{saveFileDialog1.DefaultExt}"

                        For Each c As Char In Path.GetInvalidFileNameChars()
                            saveFileDialog1.FileName = saveFileDialog1.FileName.Replace(c, "")
                        Next
                        If saveFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
                            If String.IsNullOrWhiteSpace(saveFileDialog1.FileName) Then Throw New Exception("Kein Dateiname angegeben!")

                            Dim changeFlag As Boolean = Mapping.IsChanged
                            Dim jsonString As String = MappingService.ToJson(Mapping)
                            If Mapping.IsChanged <> changeFlag Then
                                Mapping.IsChanged = changeFlag
                            End If

                            File.WriteAllText(saveFileDialog1.FileName, jsonString)
                            ShowTextToast("Mapping lokal speichern", $"Mapping-Datei erfolgreich unter ""{saveFileDialog1.FileName}"" gespeichert.")
                        End If

                    End Using


            End Select

        Catch ex As Exception
            ' The German message combines a fixed prefix with the exception text. Nothing is
            ' rethrown.
            Xceed.Wpf.Toolkit.MessageBox.Show($"Fehler beim Speichern der Datei.{vbCrLf}{ex.Message}", "Lokal speichern", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Set outside the Try, so the command counts as handled even after a failed save.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Title-bar mouse handler; only the left button is acted on. DragMove is only valid while the
    ''' left button is down, which is why it sits inside that check.
    ''' </summary>
    Private Sub StackPanel_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            ' A double or triple click toggles Application.Current.MainWindow between Maximized
            ' and Normal. Any state other than Normal, including Minimized, goes to Normal.
            If e.ClickCount >= 2 Then
                If Application.Current.MainWindow.WindowState = WindowState.Normal Then
                    Application.Current.MainWindow.WindowState = WindowState.Maximized
                Else
                    Application.Current.MainWindow.WindowState = WindowState.Normal
                End If
                e.Handled = True
            Else
                DragMove()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the selection is cleared (SelectedIndex -1), a fallback tab is chosen: the last tab
    ''' without an Account, otherwise the second to last. With 5 tabs that is index 4 or 3. sender
    ''' is typed Object, so SelectedIndex and Items are resolved by late binding.
    ''' </summary>
    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If sender.SelectedIndex = -1 Then
            If Account Is Nothing Then
                sender.SelectedIndex = sender.Items.Count - 1
            Else
                sender.SelectedIndex = sender.Items.Count - 2
            End If
        End If
    End Sub

    ''' <summary>
    ''' Relays the configuration control's busy message to the window's Busy indicator.
    ''' </summary>
    Private Sub configControl_Busy(message As String) Handles configControlNew.Busy
        Busy(message)
    End Sub

    Private Sub settingsControl_CloseConfigWindow() Handles settingsControl.CloseConfigWindow
        settingsWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
    End Sub

    ''' <summary>
    ''' Stores the app count reported by the configuration control.
    ''' </summary>
    Private Sub HandleAppCount(count As Integer) Handles configControlNew.AppCount
        AppCount = count
    End Sub

    ''' <summary>
    ''' The new-app dialog asks whether a name is acceptable. The answer comes from
    ''' configControlNew.CheckName and goes back through the ByRef ok.
    ''' </summary>
    Private Sub newAppControl_CheckName(name As String, ByRef ok As Boolean) Handles newAppControl.CheckName
        ok = configControlNew.CheckName(name)
    End Sub

    Private Sub settingsControl_ColorSchemeSelected(color As ColorScheme) Handles settingsControl.ColorSchemeSelected
        HandleColorScheme(color)
    End Sub

    ''' <summary>
    ''' Turns the current app layout into a new custom colour scheme titled with App.Name. It copies
    ''' the three schema colours and three font colours, stores the scheme on the account, links the
    ''' app to it and shows it in the settings control.
    ''' </summary>
    Private Sub settingsControl_SaveColorScheme() Handles settingsControl.SaveColorScheme
        Dim color As ColorScheme = Nothing

        ' The new scheme is added to Account.ColorSchemes before it is saved. An Id that is
        ' Nothing or Guid.Empty tells SaveColorScheme that the scheme is new.
        color = New ColorSchemeCustom
        color.Title = App.Name

        Account.ColorSchemes.Add(color)

        color.SchemaColor1 = App.Layout.SchemaColor1
        color.SchemaColor2 = App.Layout.SchemaColor2
        color.SchemaColor3 = App.Layout.SchemaColor3

        color.SchemaFontColor1 = App.Layout.SchemaFontColor1
        color.SchemaFontColor2 = App.Layout.SchemaFontColor2
        color.SchemaFontColor3 = App.Layout.SchemaFontColor3

        CCService.SaveColorScheme(Account, color, If(color.Id = Guid.Empty, True))
        ' Read after SaveColorScheme, so the app points to whatever Id the scheme holds once
        ' saved.
        App.SchemaColorId = color.Id

        settingsControl.ColorScheme = color
    End Sub
    Private Sub loginWindow_CloseButtonClicked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles loginWindow.CloseButtonClicked

    End Sub
    Private Sub configControl_Close() Handles configControlNew.Close
        Close()
    End Sub

    ''' <summary>
    ''' A change to the account's preview configuration re-evaluates whether the preview column is
    ''' shown.
    ''' </summary>
    Private Sub _account_PreviewConfigurationChanged() Handles _account.PreviewConfigurationChanged
        HandlePreviewControl(True)
    End Sub

    ''' <summary>
    ''' The preview column gets 5* only when show is True, an Account exists with ShowPreview set,
    ''' and the property editor has an element. If any condition fails it collapses to 0, for
    ''' example when ShowPreview is True but nothing is selected.
    ''' </summary>
    Private Sub HandlePreviewControl(show As Boolean)
        If Account Is Nothing OrElse Not show OrElse Not Account.ShowPreview OrElse peProperties.Element Is Nothing Then
            colPreview.Width = New GridLength(0)
        Else
            colPreview.Width = New GridLength(5, GridUnitType.Star)
        End If
    End Sub

    ''' <summary>
    ''' The About box is modal, owned by this window and centred on it. Init receives the executing
    ''' assembly, the assemblies that define the mapping GUI control and the transformer control,
    ''' and the current theme.
    ''' </summary>
    Private Sub configControl_ShowAbout() Handles configControlNew.ShowAbout
        Dim aboutbox As New AboutBoxWindow With {.Owner = Window.GetWindow(Me)}
        Dim mapGuiAssembly As Reflection.Assembly = Reflection.Assembly.GetAssembly(GetType(MappingGUI_UserControl.MapGUI_UserControl))
        Dim transformerAssembly As Reflection.Assembly = Reflection.Assembly.GetAssembly(GetType(DalnoFen.AppTransformer.Usercontrol.Control))

        aboutbox.WindowStartupLocation = WindowStartupLocation.CenterOwner
        aboutbox.Init(System.Reflection.Assembly.GetExecutingAssembly, mapGuiAssembly, transformerAssembly, _theme)
        aboutbox.ShowDialog()
    End Sub

    ''' <summary>
    ''' A refill request from the property editor reuses the element-selected handler of the list
    ''' view with the given element.
    ''' </summary>
    Private Sub peProperties_ReFillPreview(element As FormControlDesigner) Handles peProperties.ReFillPreview
        pListViewControl_ElementSelected(element)
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the lambda on the UI dispatcher, so the Busy call and the one-second
    ''' Sleep both run on the UI thread after the current work is done.
    ''' </summary>
    Private Sub SetTitle()
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       Busy("Initialisiere Stage2")
                                                       System.Threading.Thread.Sleep(1000)
                                                   End Sub)
    End Sub

    ''' <summary>
    ''' Runs once per window because of the _shown guard. InitializeStages runs on a
    ''' BackgroundWorker thread, so it cannot touch WPF elements directly, while the window stays
    ''' responsive and shows the busy text.
    ''' </summary>
    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles MyBase.ContentRendered
        If Not _shown Then
            _shown = True
            Dim worker As New BackgroundWorker()

            AddHandler worker.DoWork, Sub(s, f)
                                          InitializeStages()
                                      End Sub

            AddHandler worker.RunWorkerCompleted, Sub(s, f)
                                                      ' An exception from InitializeStages arrives here as
                                                      ' f.Error instead of tearing down the thread. The
                                                      ' worker was created on the UI thread, so this
                                                      ' completion handler can show the message box.
                                                      If f.Error IsNot Nothing Then
                                                          Xceed.Wpf.Toolkit.MessageBox.Show($"Fehler beim Initialisieren.{vbCrLf}{f.Error.Message}", "Initialisierung", MessageBoxButton.OK, MessageBoxImage.Error)
                                                      End If
                                                  End Sub

            ' Set before RunWorkerAsync so the busy text is visible before the background work
            ' starts.
            Busy("Initialisiere Stage 1")

            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Delete is enabled only with a loaded App and a selected element. The CommandManager
    ''' re-queries this, and SizeChanged below forces a requery.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_ElementDelete(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = App IsNot Nothing AndAlso _is_element_selected
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_ElementDelete(sender As Object, e As ExecutedRoutedEventArgs)
        ' The list control to use depends on the app's predefined design. Standard and
        ' Grouped use pListViewControl2, and Profi uses pListViewControl.
        Select Case App.Layout.PredefinedDesign
            Case DalnoFen.Types.Design.Standard, DalnoFen.Types.Design.Grouped
                pListViewControl2.RemoveElementUI(_selected_element)
            Case DalnoFen.Types.Design.Profi
                ' In Profi, if the command came from a page, that page replaces the selected
                ' element, so the page itself is removed. Duplicate does not apply this override.
                If e.OriginalSource.DataContext IsNot Nothing And TypeOf e.OriginalSource.DataContext Is IPage Then
                    _selected_element = e.OriginalSource.DataContext
                End If
                pListViewControl.RemoveElementUI(_selected_element)
            ' Designs other than Standard, Grouped and Profi show a German notice and remove
            ' nothing.
            Case Else
                MsgBox("Diese Aktion ist nicht definiert. Bitte wenden Sie sich an den Hersteller.")
        End Select
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same condition as delete, so both commands enable and disable together.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_ElementDuplicate(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = App IsNot Nothing AndAlso _is_element_selected
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Duplicate uses the same list control per design as delete.
    ''' </summary>
    Private Sub CommandBinding_Executed_ElementDuplicate(sender As Object, e As ExecutedRoutedEventArgs)
        Select Case App.Layout.PredefinedDesign
            Case DalnoFen.Types.Design.Standard, DalnoFen.Types.Design.Grouped
                pListViewControl2.DuplicateElementUI(_selected_element)
            Case DalnoFen.Types.Design.Profi
                pListViewControl.DuplicateElementUI(_selected_element)
            ' Unknown designs duplicate nothing.
            Case Else
                MsgBox("not defined")
        End Select

        e.Handled = True
    End Sub

    ''' <summary>
    ''' The settings control gets to run its closing logic. e is not touched, so the window closes
    ''' as requested.
    ''' </summary>
    Private Sub settingsWindow_Closing(sender As Object, e As CancelEventArgs) Handles settingsWindow.Closing
        settingsControl.Closing()
    End Sub

    Private Sub settingsControl_Busy(message As String) Handles settingsControl.Busy
        Busy(message)
    End Sub

    ''' <summary>
    ''' Design view: the form control palette is fixed at 220 px, the main area takes 5*, and the
    ''' mapping and transformer columns collapse. The properties column is opened to 300 px only
    ''' when an element is selected; otherwise its current width stays. Preview visibility is then
    ''' recomputed.
    ''' </summary>
    Private Sub configControl_ShowIxtaToDesign() Handles configControlNew.ShowIxtaToDesign
        colFormControls.Width = New GridLength(220)
        colMain.Width = New GridLength(5, GridUnitType.Star)
        colMain.MinWidth = 0
        colMapping.Width = New GridLength(0, GridUnitType.Pixel)
        colTransformer.Width = New GridLength(0, GridUnitType.Pixel)
        If App IsNot Nothing AndAlso _is_element_selected Then
            colProperties.Width = New GridLength(300, GridUnitType.Pixel)
        End If
        HandlePreviewControl(True)
    End Sub

    ''' <summary>
    ''' Mapping view: the palette, properties and preview collapse, and main and mapping share the
    ''' width 2:8. At 1000 px the split would give main 200 px, so its MinWidth of 300 applies
    ''' instead.
    ''' </summary>
    Private Sub configControl_ShowMappingDesign() Handles configControlNew.ShowMappingDesign
        colFormControls.Width = New GridLength(0, GridUnitType.Pixel)
        colMain.Width = New GridLength(2, GridUnitType.Star)
        colMain.MinWidth = 300
        colMapping.Width = New GridLength(8, GridUnitType.Star)
        colTransformer.Width = New GridLength(0, GridUnitType.Pixel)
        colProperties.Width = New GridLength(0, GridUnitType.Pixel)
        colPreview.Width = New GridLength(0, GridUnitType.Pixel)

        ' Shown only when an account is loaded and its configuration has no PRIS. Without an
        ' account no notice appears. The notice is modal and centred on this window.
        If Account IsNot Nothing AndAlso Not Account.Configuration.HasPRIS Then
            Dim noprisnotice As System.Windows.Window
            noprisnotice = New NoPrisNotice()
            noprisnotice.Owner = Me
            noprisnotice.WindowStartupLocation = WindowStartupLocation.CenterOwner
            noprisnotice.ShowDialog()
        End If

    End Sub

    ''' <summary>
    ''' Recursively deep-copies a form control into cp. A new FormControl with the same Type and Id
    ''' receives the scalar properties, a new Value object per value, and copies of its children. A
    ''' control with two children, one of which has its own child, yields four new objects. Each
    ''' control is added to cp after its children are filled. cp itself is never reassigned, only
    ''' added to.
    ''' </summary>
    Private Sub AddFormControlToCopy(c As IFormControl, ByRef cp As IList(Of IFormControl))
        Dim fc As New FormControl(c.Type) With {.Id = c.Id}
        fc.Title = c.Title
        fc.Label = c.Label
        fc.BeforeText = c.BeforeText
        fc.AfterText = c.AfterText
        fc.InputFieldName = c.InputFieldName
        fc.TextMode = c.TextMode
        fc.Mode = c.Mode
        fc.Maximum = c.Maximum
        fc.MaximumDouble = c.MaximumDouble
        fc.Minimum = c.Minimum
        fc.MinimumDouble = c.MinimumDouble
        If c.Values.Any Then
            For Each value In c.Values
                fc.Values.Add(New DalnoFen.Models.BriteNex.Value() With {.Content = value.Content, .[Goto] = value.[Goto], .IsDefault = value.IsDefault, .Target = value.Target, .Text = value.Text})
            Next
        End If

        For Each fcc In c.FormControls
            Dim elem As IFormControl = fcc
            AddFormControlToCopy(elem, fc.FormControls)
        Next
        cp.Add(fc)
    End Sub

    ''' <summary>
    ''' The getter returns the cached copy. Assigning the property rebuilds _myapp from the current
    ''' App and does not read the assigned value.
    ''' </summary>
    Public Property MyApp As DalnoFen.Interfaces.BriteNex.ICApp
        Get
            Return _myapp
        End Get
        Set(value As DalnoFen.Interfaces.BriteNex.ICApp)
            ' The copy keeps only the app's Name, Id and PredefinedDesign, and per page its Title
            ' and form control tree. Resources and the other layout settings are left out.
            Dim newApp As New IxtaTo()
            newApp.Name = App.Name
            newApp.Id = App.Id
            newApp.Layout = New DalnoFen.Models.BriteNex.Layout()
            newApp.Layout.PredefinedDesign = App.Layout.PredefinedDesign
            For Each p In App.Pages
                Dim page As New DalnoFen.Models.BriteNex.Page()
                page.Title = p.Title
                newApp.Pages.Add(page)

                For Each c In p.Content
                    Dim fc As IFormControl = c
                    AddFormControlToCopy(fc, page.Content)

                Next

            Next


            ' Cleared after the copy is filled, so the new copy starts out unchanged whatever the
            ' additions did to the flag.
            newApp.IsChanged = False
            _myapp = newApp

            ' Bindings to both MyApp and ListOfUsers are told to re-read after the rebuild.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(("MyApp")))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(("ListOfUsers")))

        End Set

    End Property

    ''' <summary>
    ''' Closes the new-mapping window by setting its toolkit WindowState to Closed.
    ''' </summary>
    Private Sub newMappingControl_Cancel() Handles newMappingControl.Cancel
        newMappingWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
    End Sub

    Private Sub newMappingControl_CheckName(name As String, ByRef ok As Boolean) Handles newMappingControl.CheckName
        ok = configControlNew.CheckMappingName(name)
    End Sub

    ''' <summary>
    ''' The new mapping gets its AppId and AppName from the loaded App, if any. It is handed to the
    ''' configuration control with True before the dialog closes.
    ''' </summary>
    Private Sub newMappingControl_CreateMapping(mapping As DalnoFen.Models.Pris.Mapping) Handles newMappingControl.CreateMapping
        If App IsNot Nothing Then
            mapping.AppId = App.Id.Value
            mapping.AppName = App.Name
        End If
        If DesignMode = DesignModeEnum.DataListMappingEditor Then
            ' In data-list mapping mode the new mapping is tied to the current data list.
            mapping.DataListMapping.DataListId = DataList.Id
        End If
        configControlNew.AddMapping(mapping, True)
        newMappingWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
    End Sub

    ''' <summary>
    ''' Any property change on the current mapping recomputes the IsMapped flags.
    ''' </summary>
    Private Sub _mapping_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _mapping.PropertyChanged

        HandleMappedFormControls()

    End Sub
    ''' <summary>
    ''' Walks each page's controls and sets IsMapped on their child controls, one level deeper for
    ''' Repeat children. The top-level controls in p.Content are not flagged themselves. Each child
    ''' must be castable to both FormControlDesigner and FormControlJson, or CType throws.
    ''' </summary>
    Private Sub HandleMappedFormControls()

        If App IsNot Nothing Then
            For Each p In App.Pages
                For Each fc In p.Content
                    For Each fcc In fc.FormControls
                        CType(fcc, FormControlDesigner).IsMapped = HasFormControlMapping(CType(fcc, FormControlJson).InputFieldName)
                        If CType(fcc, FormControlJson).Type = FormControlType.Repeat Then
                            For Each faq In CType(fcc, FormControlJson).FormControls
                                CType(faq, FormControlDesigner).IsMapped = HasFormControlMapping(CType(faq, FormControlJson).InputFieldName)
                            Next
                        End If
                    Next

                Next
            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns False when there is no Mapping, the name is blank or there are no map items.
    ''' Otherwise it matches case-insensitively, so "email" matches a SourceName of "EMail". Items
    ''' with a null SourceName never match a non-blank name.
    ''' </summary>
    Private Function HasFormControlMapping(input_field_name As String) As Boolean
        If Mapping Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(input_field_name) Then Return False
        If Not Mapping.MapItems.Any Then Return False

        Return Mapping.MapItems.Where(Function(m) m.SourceName?.ToUpper = input_field_name.ToUpper).Any
    End Function

    Private Sub _app_HasChanged() Handles _app.HasChanged
    End Sub

    ''' <summary>
    ''' Resizing forces a CommandManager requery, so CanExecute handlers such as delete and
    ''' duplicate are re-evaluated.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged
        CommandManager.InvalidateRequerySuggested()
    End Sub

    ''' <summary>
    ''' Closes the mapping settings window through its toolkit WindowState.
    ''' </summary>
    Private Sub settingsMappingControl_CloseConfigWindow() Handles settingsMappingControl.CloseConfigWindow
        settingsMappingWindow.WindowState = Xceed.Wpf.Toolkit.WindowState.Closed
    End Sub

    ''' <summary>
    ''' Resource view: the mapping column takes the whole width (100*) and every other column
    ''' collapses. The same PRIS notice as in the mapping view follows.
    ''' </summary>
    Private Sub configControl_ShowResourceDesign() Handles configControlNew.ShowResourceDesign
        colFormControls.Width = New GridLength(0, GridUnitType.Pixel)
        colMain.Width = New GridLength(0, GridUnitType.Pixel)
        colMain.MinWidth = 0
        colMapping.Width = New GridLength(100, GridUnitType.Star)
        colTransformer.Width = New GridLength(0, GridUnitType.Pixel)
        colProperties.Width = New GridLength(0, GridUnitType.Pixel)
        colPreview.Width = New GridLength(0, GridUnitType.Pixel)

        If Account IsNot Nothing AndAlso Not Account.Configuration.HasPRIS Then
            Dim noprisnotice As System.Windows.Window
            noprisnotice = New NoPrisNotice()
            noprisnotice.Owner = Me
            noprisnotice.WindowStartupLocation = WindowStartupLocation.CenterOwner
            noprisnotice.ShowDialog()
        End If
    End Sub

End Class

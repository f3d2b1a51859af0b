' A WPF user control that shows one group of form controls in a list and lets the user select,
' remove, rename, copy, cut and paste its elements, and copy, cut, paste or delete the whole
' group. The host feeds it through the bound dependency properties and edits made here land either
' in the bound collections directly or in raised events such as DeleteGroup, GroupSelected and
' ElementSelected that the host acts on. Clipboard transfer goes through JSON: AppService turns a
' control into text and JsonService reads it back, after which HandlePastedItem gives the copy
' fresh ids and unique field names before it is inserted. The theme and the workflow app are read
' late-bound from the main window's DataContext, so that window must be set up before this control
' is built or pasted into.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Models.BriteNex
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Resources
Imports Telvolia.SeltaVia.App.Core.Services

Public Class GroupBoxWithListView
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' RemoveElement sends a synthetic left-button release through this call after every removal
    ''' attempt, including those started from a mouse-down handler.
    ''' </summary>
    Private Declare Sub mouse_event Lib "user32.dll" (ByVal dwFlags As UInteger, dx As UInteger,
                                                  dy As UInteger, dwData As UInteger, dwExtraInfo As Integer)
    ''' <summary>
    ''' Flag value for a left-button release as defined by the Win32 mouse_event API.
    ''' </summary>
    Private Const MOUSEEVENTF_LEFTUP As Integer = &H4
    ''' <summary>
    ''' Backing store for the App wrapper below; it has no default, so App reads Nothing until the
    ''' host binds or sets it.
    ''' </summary>
    Public Shared ReadOnly appProperty As DependencyProperty = DependencyProperty.Register("App", GetType(ICApp), GetType(GroupBoxWithListView),
                                                       New FrameworkPropertyMetadata())

    Public Shared ReadOnly groupElementsProperty As DependencyProperty =
        DependencyProperty.Register("GroupElements", GetType(ObservableCollection(Of IFormControl)), GetType(GroupBoxWithListView),
                                    New FrameworkPropertyMetadata())

    ''' <summary>
    ''' Defaults to Guid.Empty; the group events send it on as its string form.
    ''' </summary>
    Public Shared ReadOnly groupIdProperty As DependencyProperty = DependencyProperty.Register("GroupId", GetType(Guid),
        GetType(GroupBoxWithListView), New FrameworkPropertyMetadata(Guid.Empty))

    Public Shared ReadOnly groupNameProperty As DependencyProperty =
        DependencyProperty.Register(
            "GroupName", GetType(String), GetType(GroupBoxWithListView), New FrameworkPropertyMetadata(String.Empty))

    Public Shared ReadOnly groupProperty As DependencyProperty =
        DependencyProperty.Register("Group", GetType(IFormControl), GetType(GroupBoxWithListView),
                                    New FrameworkPropertyMetadata())

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Replaces the source of the first merged dictionary declared in the XAML with the main
        ' window's ThemeUri, so the constructor throws if that dictionary or the main window's
        ' DataContext is missing.
        Resources.MergedDictionaries(0).Source = Application.Current.MainWindow.DataContext.ThemeUri
    End Sub

    ''' <summary>
    ''' Re-entry guard for lvRepeat_SelectionChanged: unselecting the other lists there raises
    ''' SelectionChanged on them, and this flag makes those nested calls return at once.
    ''' </summary>
    Private _ignore_change As Boolean = False

    ''' <summary>
    ''' Created on first use, one instance per control.
    ''' </summary>
    Private ReadOnly _json_service As Lazy(Of JsonService) = New Lazy(Of JsonService)

    Private ReadOnly Property JsonService As JsonService
        Get
            Return _json_service.Value
        End Get
    End Property

    Private ReadOnly _app_service As Lazy(Of AppService) = New Lazy(Of AppService)
    Public ReadOnly Property AppService As AppService
        Get
            Return _app_service.Value
        End Get
    End Property

    Public Property App As WorkflowAppDesigner
        Get
            Return GetValue(appProperty)
        End Get
        Set(ByVal value As WorkflowAppDesigner)
            SetValue(appProperty, value)
        End Set
    End Property

    Public Property GroupElements As ObservableCollection(Of IFormControl)
        Get
            Return GetValue(groupElementsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of IFormControl))
            SetValue(groupElementsProperty, value)
        End Set
    End Property

    Public Property GroupId As Guid
        Get
            Return GetValue(groupIdProperty)
        End Get
        Set(ByVal value As Guid)
            SetValue(groupIdProperty, value)
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return GetValue(groupNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(groupNameProperty, value)
        End Set
    End Property

    Public Property Group As IFormControl
        Get
            Return GetValue(groupProperty)
        End Get
        Set(ByVal value As IFormControl)
            SetValue(groupProperty, value)
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Both group events carry the id as GroupId.ToString rather than as a Guid.
    ''' </summary>
    Public Event DeleteGroup(ByVal group_id As String)

    Public Event GroupSelected(ByVal group_id As String)

    Public Event AddGroup(ByVal group As FormControlDesigner, ByVal group_id As String)
    Public Event ElementSelected(ByVal element As IFormControl)
    Public Event ElementRemove(ByVal element As IFormControl)
    Public Event Pages_Changed()

    Public Sub SelectFirstElement()
        mainListView.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Only the Delete key removes; the element is taken from the sender's DataContext.
    ''' </summary>
    Private Sub RemovePageElementFromPage(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Delete Then Return

        RemoveElement(sender, sender.DataContext)
    End Sub

    Private Sub WatermarkTextBox_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Clearing first forces a selection change even when the clicked element is already
        ' selected, so the selection handlers run again.
        Dim context = sender.DataContext
        mainListView.SelectedItem = Nothing
        mainListView.SelectedItem = context
    End Sub

    Private Sub Button_Click_Delete(sender As Object, e As RoutedEventArgs)
        If Xceed.Wpf.Toolkit.MessageBox.Show("Möchten Sie die Gruppe wirklich löschen?", "Gruppe löschen", MessageBoxButton.YesNo,
                           MessageBoxImage.Question) = MessageBoxResult.Yes Then RaiseEvent DeleteGroup(GroupId.ToString)
    End Sub

    ''' <summary>
    ''' Clearing the selection before the item's own mouse handling means the press that follows
    ''' selects it anew and raises a change even for the already selected item.
    ''' </summary>
    Private Sub ListViewItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If TypeOf sender Is ListViewItem Then
            mainListView.SelectedItem = Nothing
        End If
    End Sub
    Private Sub Button_Click_DeleteElement(sender As Object, e As RoutedEventArgs)
        RemoveElement(sender, sender.DataContext)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Marking the preview event handled keeps the button and the list item underneath from
    ''' processing the same press.
    ''' </summary>
    Private Sub Button_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        RemoveElement(sender, sender.DataContext)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Selects the element first only to read its position, removes it, then puts the selection
    ''' back at that position or at 0 when it now lies past the end. With three elements, deleting
    ''' index 1 leaves two and 1 is still valid, so the next element becomes selected; deleting
    ''' index 2 leaves two, 2 is past the end, so index 0 is selected.
    ''' </summary>
    Private Sub RemoveElement(sender As Object, element As IFormControl)
        Try
            mainListView.SelectedItem = element

            Dim indexPreDelete = mainListView.SelectedIndex

            ' An element not found at top level is removed from the children of every Repeat
            ' element instead.
            SyncLock GroupElements

                If Not GroupElements.Remove(element) Then
                    For Each parentFormControl In GroupElements.Where(Function(f) f.Type = FormControlType.Repeat)
                        parentFormControl.FormControls.Remove(element)
                    Next
                End If
            End SyncLock

            ' After the last element is gone the selection is left as it is.
            If Not GroupElements.Any() Then
                Return
            End If

            If indexPreDelete <= GroupElements.Count - 1 Then
                mainListView.SelectedIndex = indexPreDelete
            Else
                mainListView.SelectedIndex = 0
            End If

        Catch ex As Exception
        Finally
            ' Runs on the early Return and after a swallowed exception too.
            Call mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)

        End Try
    End Sub

    ''' <summary>
    ''' The Focus flag set here tells LostFocus that this element was being edited, so only those
    ''' edits get a name check.
    ''' </summary>
    Private Sub wmTextbox_GotFocus(sender As Object, e As RoutedEventArgs)
        CType(sender.DataContext, FormControlDesigner).Focus = True
    End Sub

    Private Sub wmTextbox_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim ctrl As FormControlDesigner = sender.DataContext
            ' A blank name or an element that never got focus here is left unchanged apart from
            ' clearing the flag.
            If Not ctrl.Focus OrElse String.IsNullOrWhiteSpace(ctrl.InputFieldName) Then
                ctrl.Focus = False
                Return
            End If
            ' The suffix is always appended to the name as typed, never to an already suffixed
            ' name: if "street" and "street_1" are taken, the loop tries "street_1", then
            ' "street_2", and stops at the first free one.
            Dim index = 1
            Dim save_name = ctrl.InputFieldName
            Do While Not Me.IsUniqueInputFieldName(ctrl)
                ctrl.InputFieldName = $"{save_name}_{index.ToString}"
                index += 1
            Loop
            ctrl.Focus = False
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Looks only at the first page: for each of its content entries it compares the controls one
    ''' level below, skipping the element itself by Id, and reports a clash on the first equal
    ''' InputFieldName.
    ''' </summary>
    Private Function IsUniqueInputFieldName(ByVal element As IFormControl) As Boolean
        For Each page As IFormControl In DirectCast(Application.Current.MainWindow.DataContext.App, WorkflowAppDesigner).Pages.First().Content
            For Each childControl As IFormControl In page.FormControls
                If childControl.Id <> element.Id Then
                    If childControl.InputFieldName = element.InputFieldName Then
                        Return False
                    End If
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Shared SelectionChanged handler that keeps a single selection across all group lists: it
    ''' gathers every visual descendant of the enclosing mainListBox, unselects each ListView among
    ''' them, then reselects the newly added item in the sender and reports it through
    ''' ElementSelected.
    ''' </summary>
    Private Sub lvRepeat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me._ignore_change Then Return

        Dim list As List(Of Object) = New List(Of Object)
        ' When no mainListBox ancestor exists, GetChildren gets Nothing, the list stays empty and
        ' nothing is unselected.
        GetChildren(FindParent(Me), list)
        ' Set the flag to true before unselecting
        Me._ignore_change = True
        Try
            For Each lv As ListView In list.OfType(Of ListView)
                lv.UnselectAll()
            Next

            If e.AddedItems.Count > 0 Then
                ' Needed because UnselectAll above also cleared the sender.
                CType(sender, ListView).SelectedItem = e.AddedItems(0)

                If TypeOf e.AddedItems(0) Is FormControlDesigner Then
                    RaiseEvent ElementSelected(e.AddedItems(0))
                Else
                    ' Any item that is not a FormControlDesigner is taken as an IPage. The first
                    ' control of its first content entry is reported, or Nothing when the page
                    ' has none.
                    RaiseEvent ElementSelected(DirectCast(e.AddedItems(0), IPage).Content.FirstOrDefault?.FormControls.FirstOrDefault)
                End If
            Else
                ' A pure deselection is reported as Nothing.
                RaiseEvent ElementSelected(Nothing)
            End If
        Finally
            ' Set the flag back to false
            Me._ignore_change = False
        End Try
        ' SelectionChanged bubbles, so marking it handled keeps the enclosing list box from
        ' reacting to this change.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Walks up the visual tree one parent at a time, passing over list boxes with any other name,
    ''' and returns Nothing once the root is passed.
    ''' </summary>
    Private Function FindParent(child As DependencyObject) As DependencyObject

        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)

        If parentObject Is Nothing Then
            Return Nothing
        ElseIf TypeOf parentObject Is ListBox Then
            If CType(parentObject, ListBox).Name = "mainListBox" Then
                Return parentObject
            Else
                Return FindParent(parentObject)
            End If
        End If

        Return FindParent(parentObject)
    End Function

    ''' <summary>
    ''' Depth-first, adding each child before its own descendants, so the list holds the whole
    ''' subtree below obj.
    ''' </summary>
    Private Sub GetChildren(obj As Object, childs As List(Of Object))
        If obj Is Nothing Then Return

        For i = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            childs.Add(child)
            GetChildren(child, childs)
        Next
    End Sub

    ''' <summary>
    ''' Copy, Paste and Cut are enabled only for a ListView with a selected item.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_Copy(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf sender Is ListView AndAlso CType(sender, ListView).SelectedIndex >= 0
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_Copy(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim l As ListView = Nothing
            ' The command arrives either from the ListView itself or from a MenuItem whose
            ' CommandParameter carries the ListView.
            If TypeOf sender Is ListView Then
                l = DirectCast(sender, ListView)
            ElseIf TypeOf sender Is MenuItem Then
                l = DirectCast(e.Parameter, ListView)
            Else
                Return
            End If
            If l Is Nothing OrElse l.SelectedItem Is Nothing Then Return
            System.Windows.Forms.Clipboard.SetText(AppService.FormControlToJson(l.SelectedItem))
            e.Handled = True
        Catch ex As Exception
            MsgBox("Fehler beim Kopieren des gewähltes Bausteins.", MsgBoxStyle.Critical, Strings.AppDesigner_Title)
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute_Paste(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf sender Is ListView AndAlso CType(sender, ListView).SelectedIndex >= 0
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Pastes the clipboard control right after the selected entry: with index 2 selected it is
    ''' inserted at 3. Empty text, an unreadable control, a Group, and a Repeat aimed at lvRepeat
    ''' are dropped without notice.
    ''' </summary>
    Private Sub CommandBinding_Executed_Paste(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim l As ListView = Nothing
            If TypeOf sender Is ListView Then
                l = DirectCast(sender, ListView)
            ElseIf TypeOf sender Is MenuItem Then
                l = DirectCast(e.Parameter, ListView)
            Else
                ' Exit Try leaves the Try block and still reaches e.Handled below, whereas the
                ' Return branches leave the event unhandled.
                Exit Try
            End If
            If l Is Nothing Then Return
            Dim jsonString As String = System.Windows.Forms.Clipboard.GetText()
            If jsonString Is Nothing OrElse String.IsNullOrWhiteSpace(jsonString) Then Return
            Dim pastedControl As FormControlDesigner = JsonService.Deserialize(Of FormControlDesigner)(jsonString)
            If pastedControl Is Nothing OrElse pastedControl.Type = FormControlType.Group Then Return
            If pastedControl.Type = FormControlType.Repeat AndAlso l.Name = "lvRepeat" Then Return
            HandlePastedItem(pastedControl)
            ' On the page list the control cannot stand alone, so it is wrapped in a new group
            ' inside a new page.
            If l.Name = "lvPage" Then
                Dim newPage As PageDesigner = New PageDesigner()
                Dim newGroup As GroupFormControl = New GroupFormControl With {.Id = Guid.NewGuid()}
                newGroup.FormControls.Add(pastedControl)
                newPage.Content.Add(newGroup)
                DirectCast(l.ItemsSource, ObservableCollection(Of IPage)).Insert(l.SelectedIndex + 1, newPage)
            ElseIf l.Name = "lvRepeat" OrElse l.Name = "mainListView" Then
                DirectCast(l.ItemsSource, ObservableCollection(Of IFormControl)).Insert(l.SelectedIndex + 1, pastedControl)
            Else
                MsgBox("invalid target type")
            End If
        Catch ex As Exception
        End Try
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Prepares a deserialized copy for insertion: it gets a new Id, CreatedAt and Values ids,
    ''' content handling through AppService, and unique input field names checked against the whole
    ''' workflow app. Children of a Repeat get the same treatment; for a Group each child and each
    ''' Repeat grandchild is treated too, with a temporary group of related controls passed to
    ''' AppService as context.
    ''' </summary>
    Private Sub HandlePastedItem(item As FormControlDesigner)

        item.Id = Guid.NewGuid()
        item.CreatedAt = DateTime.Now

        If AppService.IsElementWithContent(item) AndAlso item.Values.Any Then AppService.HandleElementWithContent(item)

        If item.Values.Any Then
            item.Values.ToList.ForEach(Sub(f) f.Id = Guid.NewGuid())
        End If

        ' Late-bound read of the designer app, used by every uniqueness check below.
        Dim workflowApp As WorkflowAppDesigner = Application.Current.MainWindow.DataContext.App

        If item.Type = FormControlType.Repeat Then
            For Each childControl As IFormControl In item.FormControls

                childControl.Id = Guid.NewGuid()

                If Not AppService.IsUniqueFieldName(workflowApp, childControl) Then
                    AppService.SetUniqueInputFieldName(workflowApp, childControl, childControl, Nothing)
                End If

                If AppService.IsElementWithContent(childControl) AndAlso childControl.Values.Any Then
                    AppService.HandleElementWithContent(childControl)
                End If

                If Not childControl.Values.Any Then Continue For
                childControl.Values.ToList.ForEach(Sub(f)
                                                      f.Id = Guid.NewGuid()
                                                  End Sub)
            Next
        End If
        If item.Type = FormControlType.Group Then
            For Each childControl As IFormControl In item.FormControls

                ' Temporary group holding the pasted item, the current child and all of the item's
                ' children plus their Repeat children, passed as the scope argument for the
                ' child's and grandchildren's renaming.
                Dim subFormControl As FormControl = New FormControl(FormControlType.Group)
                subFormControl.FormControls.Add(item)
                subFormControl.FormControls.Add(childControl)
                For Each c In item.FormControls
                    subFormControl.FormControls.Add(c)
                    If c.Type = FormControlType.Repeat Then
                        For Each fs In c.FormControls
                            subFormControl.FormControls.Add(fs)
                        Next
                    End If
                Next

                childControl.Id = Guid.NewGuid()
                If Not AppService.IsUniqueFieldName(workflowApp, childControl) Then
                    AppService.SetUniqueInputFieldName(workflowApp, childControl, subFormControl, Nothing)
                End If
                If AppService.IsElementWithContent(childControl) AndAlso childControl.Values.Any Then
                    AppService.HandleElementWithContent(childControl)
                End If
                ' A child without values skips only the value handling, not the Repeat
                ' handling below.
                If childControl.Values.Any Then
                    childControl.Values.ToList.ForEach(Sub(f)
                                                          f.Id = Guid.NewGuid()
                                                      End Sub)
                End If

                If childControl.Type = FormControlType.Repeat Then
                    For Each frmCtrl As IFormControl In childControl.FormControls
                        frmCtrl.Id = Guid.NewGuid()
                        If Not AppService.IsUniqueFieldName(workflowApp, frmCtrl) Then
                            AppService.SetUniqueInputFieldName(workflowApp, frmCtrl, frmCtrl, subFormControl)
                        End If

                        If AppService.IsElementWithContent(frmCtrl) AndAlso frmCtrl.Values.Any Then
                            AppService.HandleElementWithContent(frmCtrl)
                        End If

                        If Not frmCtrl.Values.Any Then Continue For
                        frmCtrl.Values.ToList.ForEach(Sub(f)
                                                          f.Id = Guid.NewGuid()
                                                      End Sub)
                    Next
                End If
            Next
        End If
        ' The item's own name is checked last, after its children have been renamed.
        If Not AppService.IsUniqueFieldName(workflowApp, item) Then
            AppService.SetUniqueInputFieldName(workflowApp, item, item, Nothing)
        End If
    End Sub

    Private Sub CommandBinding_CanExecute_Cut(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = TypeOf sender Is ListView AndAlso CType(sender, ListView).SelectedIndex >= 0
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same sender handling as Copy; the selected entry is removed only after its JSON is on the
    ''' clipboard, so a failed copy leaves the list unchanged.
    ''' </summary>
    Private Sub CommandBinding_Executed_Cut(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim l As ListView = Nothing
            If TypeOf sender Is ListView Then
                l = DirectCast(sender, ListView)
            ElseIf TypeOf sender Is MenuItem Then
                l = DirectCast(e.Parameter, ListView)
            Else
                Return
            End If
            If l Is Nothing OrElse l.SelectedItem Is Nothing Then Return
            Clipboard.SetText(AppService.FormControlToJson(l.SelectedItem))
            DirectCast(l.ItemsSource, ObservableCollection(Of IFormControl)).Remove(l.SelectedItem)
            e.Handled = True
        Catch ex As Exception
            MsgBox("Fehler beim Ausschneiden des gewähltes Bausteins.", MsgBoxStyle.Critical, Strings.AppDesigner_Title)
        End Try
    End Sub

    ''' <summary>
    ''' Any mouse button press on the group box reports this group as selected.
    ''' </summary>
    Private Sub GroupBox_MouseDown(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent GroupSelected(GroupId.ToString)
    End Sub

    Private Sub MenuItem_Click_CopyGroup(sender As Object, e As RoutedEventArgs)
        Try
            ' Serializes the bound Group object itself, not only the listed elements.
            System.Windows.Forms.Clipboard.SetText(AppService.FormControlToJson(Group))
        Catch ex As Exception
            MsgBox("Fehler beim Kopieren in die Zwischenablage!", MsgBoxStyle.Critical, Strings.AppDesigner_Title)
        End Try
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Accepts only a Group from the clipboard; any other control is ignored without a message. A
    ''' missing or unreadable clipboard control ends in the error message through the exception.
    ''' </summary>
    Private Sub MenuItem_Click_PasteGroup(sender As Object, e As RoutedEventArgs)
        Try
            Dim jsonString As String = Clipboard.GetText()
            If jsonString Is Nothing OrElse String.IsNullOrWhiteSpace(jsonString) Then Return
            Dim pastedGroup As FormControlDesigner = JsonService.Deserialize(Of FormControlDesigner)(jsonString)
            Dim workflowApp As WorkflowAppDesigner = Application.Current.MainWindow.DataContext.App
            If pastedGroup.Type = FormControlType.Group Then
                HandlePastedItem(pastedGroup)

                ' first page
                Dim idx As Integer = workflowApp.Pages.First.Content.IndexOf(Group)
                workflowApp.Pages.First.Content.Insert(idx + 1, pastedGroup)
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Einfügen der Gruppe!", MsgBoxStyle.Critical, Strings.AppDesigner_Title)
        End Try
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Deletion is requested only after the copy succeeded, so an exception while copying leaves
    ''' the group in place.
    ''' </summary>
    Private Sub MenuItem_Click_CutGroup(sender As Object, e As RoutedEventArgs)
        Try
            Clipboard.SetText(AppService.FormControlToJson(Group))
            RaiseEvent DeleteGroup(GroupId.ToString)
        Catch ex As Exception
            MsgBox("Fehler beim Ausschneiden!", MsgBoxStyle.Critical, Strings.AppDesigner_Title)
        End Try
        e.Handled = True
    End Sub

End Class

' A list view shows the form controls of a group of pages, and this code handles selecting them,
' deleting them, deleting the group and naming their input fields. Selection changes in the list
' raise ElementSelected2, so the host learns which element is active. Deleting an element searches
' the pages in GroupElements for the designer that holds it, removes the element from that
' designer and then restores the list selection. When a field-name box loses focus, its name is
' made unique against the first page of the main window's app, but only if that box had first
' received focus.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Interfaces
Imports Xceed.Wpf.Toolkit

Public Class GroupBoxWithListViewProfi
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' RemoveElement locks on and iterates this collection, so GroupElements must be set before any
    ''' element is deleted.
    ''' </summary>
    Public Shared ReadOnly groupElementsProperty As DependencyProperty = DependencyProperty.Register("GroupElements", GetType(ObservableCollection(Of BriteNex.IPage)), GetType(GroupBoxWithListViewProfi), New FrameworkPropertyMetadata(Nothing))


    Public Shared ReadOnly groupIdProperty As DependencyProperty = DependencyProperty.Register("GroupId", GetType(String), GetType(GroupBoxWithListViewProfi), New FrameworkPropertyMetadata(String.Empty))


    Public Shared ReadOnly groupNameProperty As DependencyProperty = DependencyProperty.Register("GroupName", GetType(String), GetType(GroupBoxWithListViewProfi), New FrameworkPropertyMetadata(String.Empty))


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event DeleteGroup(group_id As String)
    Public Event ElementSelected2(element As BriteNex.IFormControl)

    Public Event ElementRemove2(element As BriteNex.IFormControl)

    Public Event Pages_Changed()
    Public Sub New()


        InitializeComponent()


    End Sub
    Public Property GroupElements As ObservableCollection(Of BriteNex.IPage)

        Get
            Return GetValue(groupElementsProperty)
        End Get
        Set(value As ObservableCollection(Of BriteNex.IPage))
            SetValue(groupElementsProperty, value)
        End Set

    End Property

    Public Property GroupId As String

        Get
            Return GetValue(groupIdProperty)
        End Get
        Set(value As String)
            SetValue(groupIdProperty, value)
        End Set

    End Property

    Public Property GroupName As String
        Get
            Return GetValue(groupNameProperty)
        End Get
        Set(value As String)
            SetValue(groupNameProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' If the list has items, selecting index 0 raises SelectionChanged, so ElementSelected2
    ''' reports the first element.
    ''' </summary>
    Public Sub SelectFirstElement()

        Me.mainListView.SelectedIndex = 0

    End Sub

    Private Sub RemovePageElementFromPage(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Delete Then
            RemoveElement(sender.DataContext)

        End If

    End Sub

    Private Sub WatermarkTextBox_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        ' The item comes from the sender's DataContext because the text box sits inside that row's
        ' template.
        Dim el = sender.DataContext

        ' Clearing the selection first means the row always gets selected anew, even if it was
        ' already selected. This raises ElementSelected2 twice, first with Nothing and then with
        ' the row's element.
        mainListView.SelectedItem = Nothing
        mainListView.SelectedItem = el

    End Sub

    Private Sub Button_Click_Delete(sender As Object, e As RoutedEventArgs)
        If Xceed.Wpf.Toolkit.MessageBox.Show("Möchten Sie die Gruppe wirklich löschen?", "Gruppe löschen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            RaiseEvent DeleteGroup(GroupId)
        End If
    End Sub

    ''' <summary>
    ''' While this is True, selection changes raise no ElementSelected2.
    ''' </summary>
    Private _ignore_change As Boolean = False

    Private Sub mainListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles mainListView.SelectionChanged

        If _ignore_change = False Then
            If e.AddedItems.Count > 0 Then
                ' Only the first added item is reported, even if several rows were added at once.
                RaiseEvent ElementSelected2(e.AddedItems(0))
            Else
                RaiseEvent ElementSelected2(Nothing)
            End If
        End If

    End Sub

    Private Sub ListViewItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        If TypeOf sender Is ListViewItem Then
            ' Clearing the selection on the row before the click arrives makes the click select
            ' the row again, so ElementSelected2 fires even for the current row.
            Me.mainListView.SelectedItem = Nothing

        End If

    End Sub

    Private Sub Button_Click_DeleteElement(sender As Object, e As RoutedEventArgs)
        RemoveElement(sender.DataContext)

        ' The event is marked handled so the click does not also reach the list row underneath.
        e.Handled = True

    End Sub

    Private Sub Button_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        RemoveElement(sender.DataContext)

        e.Handled = True

    End Sub

    Private Sub RemoveElement(element As BriteNex.IFormControl)
        ' The element is selected first so that its index can be read and restored after removal.
        Me.mainListView.SelectedItem = element

        Dim selected_index = Me.mainListView.SelectedIndex


        Dim parent_form_control As FormControlDesigner = Nothing

        SyncLock Me.GroupElements
            For Each p In Me.GroupElements

                For Each fc In p.Content

                    ' A designer is matched by comparing element Ids, and the inner loop stops at
                    ' the first designer on a page that matches.
                    If fc.FormControls.Where(Function(f) f.Id = element.Id).FirstOrDefault IsNot Nothing Then
                        parent_form_control = fc
                        Exit For

                    End If

                Next


            Next

            If parent_form_control IsNot Nothing Then
                CType(parent_form_control, FormControlDesigner).FormControls.Remove(element)
            End If

        End SyncLock


        ' The selection is restored only while the group still has pages.
        If Me.GroupElements.Any Then
            ' Restores the old index if it is still in range; otherwise falls back to 0. For
            ' example, index 3 with 2 list rows selects 0.
            If selected_index <= Me.mainListView.Items.Count - 1 Then
                Me.mainListView.SelectedIndex = selected_index
            Else
                Me.mainListView.SelectedIndex = 0
            End If
        End If


        ' This sends a system left-button-up with no movement, at the current cursor position. It
        ' ends the press that led to the deletion, because the matching button-down event was
        ' marked handled.
        mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)


    End Sub

    <DllImport("user32.dll")>
    Private Shared Sub mouse_event(
    ByVal dwFlags As UInt32,
    ByVal dx As UInt32,
    ByVal dy As UInt32,
    ByVal dwData As UInt32,
    ByVal dwExtraInfo As Int32)
    End Sub
    ''' <summary>
    ''' This is the Win32 flag value that mouse_event uses for a left button release.
    ''' </summary>
    Private Const MOUSEEVENTF_LEFTUP As Integer = &H4

    Private Sub wmTextbox_GotFocus(sender As Object, e As RoutedEventArgs)

        ' The Focus flag records that editing started in this box, and wmTextbox_LostFocus renames
        ' only when this flag is set.
        CType(sender.DataContext, FormControlDesigner).Focus = True


    End Sub

    Private Sub wmTextbox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim fc As FormControlDesigner = sender.DataContext

        If fc.Focus = True Then
            If Not String.IsNullOrWhiteSpace(fc.InputFieldName) Then
                Dim unique As Integer = 1
                Dim name = fc.InputFieldName
                ' Suffixes are built from the name as it was before the loop, so a clashing "plz"
                ' tries "plz_1", then "plz_2", until no other control uses the name.
                Do Until IsUniqueInputFieldName(fc)

                    fc.InputFieldName = name & "_" & unique.ToString
                    unique += 1

                Loop
            End If
        End If

        ' The flag is reset in every case, so a later blur without a new GotFocus renames nothing.
        fc.Focus = False
    End Sub

    Private Function IsUniqueInputFieldName(element As BriteNex.IFormControl) As Boolean
        Dim app As WorkflowAppDesigner = Application.Current.MainWindow.DataContext.App
        ' Only the first page of the app taken from the main window's DataContext is searched.
        ' Every form control on it with a different Id counts as a clash.
        For Each p In app.Pages.First.Content
            For Each f In p.FormControls
                If f.Id <> element.Id AndAlso f.InputFieldName = element.InputFieldName Then
                    Return False
                End If
            Next


        Next
        Return True
    End Function
End Class

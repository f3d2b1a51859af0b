' A WPF dialog for editing the option values of a form element, or of a global value list, in a
' data grid. Init must run before the dialog is shown. It points the filtered Options view at the
' caller's collection, picks which columns are visible, extends the title and fills the data-list
' picker. Grid edits, adds, deletes, imports and list loads all change that collection directly,
' so the caller sees every change. The Load command copies a chosen data list into the collection
' and can link the element to a mapped list, which locks the dialog. The Save command copies the
' visible options into a named data list and persists it through TelvoliaService on a
' BackgroundWorker, with IsBusy and BusyContent reporting progress.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.UserControls
Imports DalnoFen
Imports DalnoFen.Interfaces.BriteNex
Imports log4net

Public Class OptionsDialog
    Implements INotifyPropertyChanged
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(VisibilityConditionWindow))
    ''' <summary>
    ''' Lazy defers building the service until TelvoliaService is first read, which only happens
    ''' inside the Save command's background work.
    ''' </summary>
    Private _telvolia_service As New Lazy(Of TelvoliaService)()
    ''' <summary>
    ''' The label wins over InputFieldName, and whitespace counts as empty. For example, Label "  "
    ''' with InputFieldName "Color" gives the caption plus " - Color". With no Element, or with both
    ''' names blank, the result is the caption alone. The Element setter raises the change for this
    ''' property.
    ''' </summary>
    Public ReadOnly Property WindowTitle As String
        Get
            Dim name As String = ""
            If Element IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(Element.Label) Then name = Element.Label
                If String.IsNullOrWhiteSpace(name) Then name = Element.InputFieldName
            End If
            Return Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_Caption & IIf(String.IsNullOrWhiteSpace(name), "", " - " & name)
        End Get
    End Property
    ''' <summary>
    ''' When set, at most one option may have IsDefault. OnChecked, CheckBox_Click and the Load
    ''' command each enforce this.
    ''' </summary>
    Private _single_default As Boolean = False
    ''' <summary>
    ''' When set, Content is trimmed through AdjustValue during loading and when the cell loses
    ''' focus.
    ''' </summary>
    Private _adjust_value As Boolean = False
    Public ReadOnly Property TelvoliaService As TelvoliaService
        Get
            Return _telvolia_service.Value
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _is_busy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _is_busy
        End Get
        Set(value As Boolean)
            _is_busy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property
    Private _busy_content As String
    Public Property BusyContent As String
        Get
            Return _busy_content
        End Get
        Set(value As String)
            _busy_content = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyContent"))
        End Set
    End Property
    ''' <summary>
    ''' This is the caller's collection as passed to Init. Adding, deleting, loading and importing
    ''' all work on it directly, while Options is only a filtered view over it.
    ''' </summary>
    Private _options_lists As ObservableCollection(Of IValue)
    Private _options As ListCollectionView
    Public Property Options As ListCollectionView
        Get
            Return _options
        End Get
        Set(value As ListCollectionView)
            _options = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Options"))
        End Set
    End Property
    ''' <summary>
    ''' Nothing raises this automatically because it depends on Account's lists. Init and the Show
    ''' command raise its change by hand.
    ''' </summary>
    Public ReadOnly Property EnableDataListCombo As Boolean
        Get
            If Account Is Nothing OrElse Account.DataLists Is Nothing Then Return False
            Return Account.DataLists.Any()
        End Get
    End Property
    Private _targets As System.Collections.Generic.Dictionary(Of String, Model.Target)
    Public Property Targets As System.Collections.Generic.Dictionary(Of String, Model.Target)
        Get
            Return _targets
        End Get
        Set(value As System.Collections.Generic.Dictionary(Of String, Model.Target))
            _targets = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Targets"))
        End Set
    End Property
    Private _data_list As Model.DataList = Nothing
    ''' <summary>
    ''' This is the target given to Init. Empty means no filtering. New rows and loaded rows take it
    ''' as their Target.
    ''' </summary>
    Private _filter_target As String = ""
    Public Property DataList As Model.DataList
        Get
            Return _data_list
        End Get
        Set(value As Model.DataList)
            _data_list = value
            If _data_list IsNot Nothing AndAlso _data_list.HasMapping AndAlso String.IsNullOrWhiteSpace(_filter_target) Then
                btnLoad.Content = Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_LoadMapped
            Else
                btnLoad.Content = Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_Load
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DataList"))
        End Set
    End Property
    Private _data_lists As New ObservableCollection(Of Model.DataList)
    Public Property DataLists As ObservableCollection(Of Model.DataList)
        Get
            Return _data_lists
        End Get
        Set(value As ObservableCollection(Of Model.DataList))
            _data_lists = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DataLists"))
        End Set
    End Property

    Private _account As Telvolia.SeltaVia.App.Core.Model.Account = Nothing
    Public Property Account As Telvolia.SeltaVia.App.Core.Model.Account
        Get
            Return _account
        End Get
        Set(value As Model.Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property
    Private _readonly As Boolean = False
    Public Property IsReadOnlyMode As Boolean
        Get
            Return _readonly
        End Get
        Set(value As Boolean)
            _readonly = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsReadOnlyMode"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("InvIsReadOnlyMode"))
        End Set
    End Property
    Public ReadOnly Property InvIsReadOnlyMode() As Boolean
        Get
            Return Not _readonly
        End Get
    End Property

    Private _element As IFormControl
    Public Property Element As IFormControl
        Get
            Return _element
        End Get
        Set(value As IFormControl)
            _element = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Element"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowTitle"))
        End Set
    End Property
    ''' <summary>
    ''' Images are allowed for a global list (no element, admin mode) or for a VisualResponse
    ''' element. This flag drives ImageColumn and both image commands.
    ''' </summary>
    Private _enable_images As Boolean = False
    ''' <summary>
    ''' Account must be non-null, because its DataLists are read unconditionally. Element is
    ''' assigned first so the image flag and WindowTitle can see it. The filter target is stored
    ''' before the view's Filter is attached, because the filter reads it. The read-only flag set
    ''' here can be overridden further down when the element is linked to a mapped list.
    ''' </summary>
    Public Sub Init(account As Account, ByRef options As ObservableCollection(Of IValue), targets As Dictionary(Of String, Target), data_lists As List(Of Model.DataList), admin_mode As Boolean, single_default As Boolean, show_target As Boolean, adjust_value As Boolean, target As String, show_default As Boolean, name As String, read_only As Boolean, Optional ByRef element As IFormControl = Nothing)
        Me.Element = element
        _enable_images = (element Is Nothing AndAlso admin_mode) OrElse (element IsNot Nothing AndAlso element.Type = Types.FormControlType.VisualResponse)
        If _enable_images Then
            Me.ImageColumn.Visibility = Visibility.Visible
        Else
            Me.ImageColumn.Visibility = Visibility.Collapsed
        End If
        _filter_target = target
        _options_lists = options
        ' GetDefaultView returns the collection's shared default view, so the Filter set on it
        ' applies wherever that default view is bound.
        Me.Options = CollectionViewSource.GetDefaultView(_options_lists)
        Me.Options.Filter = AddressOf OptionsFilter

        IsReadOnlyMode = read_only
        Me.Targets = targets
        Me.Account = account
        _single_default = single_default
        _adjust_value = adjust_value
        TargetColumn.Visibility = Visibility.Visible
        StdColumn.Visibility = Visibility.Visible
        If Not show_default Then
            StdColumn.Visibility = Visibility.Collapsed
        End If
        ' The title is appended to, not replaced. The name comes first, then the admin prefix,
        ' then the target suffix. For example, with a XAML title "X", name "A", admin mode and
        ' target "Columns", the result is "Globale X - A / Spaltenüberschriften". A target other
        ' than "Columns" or "Rows" adds nothing.
        If Not String.IsNullOrWhiteSpace(name) Then Title = Title & " - " & name
        If admin_mode Then Title = "Globale " & Title
        If Not String.IsNullOrWhiteSpace(target) Then
            If target = "Columns" Then
                Title = Title & " / Spaltenüberschriften"
            ElseIf target = "Rows" Then
                Title = Title & " / Zeilenüberschriften"
            End If
        End If
        DataLists.Clear()
        If read_only Then
            colEdit.Visibility = Visibility.Collapsed
        Else
            colEdit.Visibility = Visibility.Visible
        End If
        dgOptions.IsReadOnly = read_only
        ' In admin mode the picker lists only the account's own lists, sorted by name. The picker
        ' and the target column are hidden, and the load button appears only when the dialog is
        ' editable.
        If admin_mode Then
            If read_only Then
                LoadButton.Visibility = Visibility.Collapsed
            Else
                LoadButton.Visibility = Visibility.Visible
            End If
            LoadCombobox.Visibility = Visibility.Collapsed
            TargetColumn.Visibility = Visibility.Collapsed
            For Each l In Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList).OrderBy(Function(f) f.Name)
                DataLists.Add(l)
            Next
        Else
            ' When demo or template lists exist, the picker is divided into sections. Headers and
            ' separators are placeholder DataList objects that carry only a Name and have no Id,
            ' so the Load command stays disabled for them. The order is: own header, own lists,
            ' blank, template header, templates, blank, demo header, demos. A section appears only
            ' if it has lists.
            If Account.DataLists.Where(Function(f) f.IsDemoList OrElse f.IsTemplateList).Any Then
                DataLists.Add(New Model.DataList With {.Name = "--- Eigene Wertelisten ---"})
                For Each l In Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList).OrderBy(Function(f) f.Name)
                    DataLists.Add(l)
                Next
                If Account.DataLists.Where(Function(f) f.IsTemplateList).Any Then
                    DataLists.Add(New Model.DataList With {.Name = ""})
                    DataLists.Add(New Model.DataList With {.Name = "--- Branchen-Wertelisten ---"})
                    For Each l In Account.DataLists.Where(Function(f) f.IsTemplateList).OrderBy(Function(f) f.Name)
                        DataLists.Add(l)
                    Next
                End If
                If Account.DataLists.Where(Function(f) f.IsDemoList).Any Then
                    DataLists.Add(New Model.DataList With {.Name = ""})
                    DataLists.Add(New Model.DataList With {.Name = "--- Standard-Wertelisten ---"})
                    For Each l In Account.DataLists.Where(Function(f) f.IsDemoList).OrderBy(Function(f) f.Name)
                        DataLists.Add(l)
                    Next
                End If
            Else
                For Each l In Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList).OrderBy(Function(f) f.Name)
                    DataLists.Add(l)
                Next
            End If
            ' show_target applies only outside admin mode, because admin mode always hides the
            ' target column.
            If Not show_target Then
                TargetColumn.Visibility = Visibility.Collapsed
            End If
        End If
        ' An element already linked to a mapped list opens locked, with that list preselected. The
        ' lookup searches only the picker entries, so in admin mode a linked demo or template list
        ' is not found and the dialog stays editable.
        If Me.Element IsNot Nothing Then
            If Me.Element.DataListId.HasValue AndAlso Me.Element.DataListId.Value <> Guid.Empty Then
                Dim dl = DataLists.Where(Function(f) f.Id.HasValue AndAlso f.Id.Value = Me.Element.DataListId.Value).FirstOrDefault
                If dl IsNot Nothing AndAlso dl.HasMapping Then
                    IsReadOnlyMode = True
                    TargetColumn.Visibility = Visibility.Collapsed
                    colEdit.Visibility = Visibility.Collapsed
                    Me.DataList = dl
                End If
            End If
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnableDataListCombo"))
    End Sub
    ''' <summary>
    ''' Items must be ValueJson whenever a filter target is set, because of the DirectCast. Target
    ''' comparison is an exact string match.
    ''' </summary>
    Private Function OptionsFilter(item As Object) As Boolean
        If String.IsNullOrWhiteSpace(_filter_target) Then
            Return True
        End If
        Return _filter_target = DirectCast(item, ValueJson).Target
    End Function
    Private Sub Button_Click_Close(sender As Object, e As RoutedEventArgs)
        ' Closing commits nothing extra, because edits already live in the caller's collection.
        DialogResult = True
        Close()
    End Sub
    ''' <summary>
    ''' The new row takes the current filter target so that it passes the filter and shows up. The
    ''' grid then scrolls to the view's last item.
    ''' </summary>
    Private Sub Button_Click_Add(sender As Object, e As RoutedEventArgs)
        Dim val As New Model.ValueJson
        val.Id = Guid.NewGuid
        val.Target = _filter_target
        _options_lists.Add(val)
        Me.dgOptions.ScrollIntoView(Me.dgOptions.Items.GetItemAt(Me.dgOptions.Items.Count - 1))
    End Sub
    Private Sub Button_Click_Delete(sender As Object, e As RoutedEventArgs)
        ' The button's DataContext is the row's item, so it identifies which value to remove.
        Dim v = DirectCast(sender, FrameworkElement).DataContext
        If v Is Nothing Then Return
        If v Is Nothing OrElse Not TypeOf (v) Is IValue Then Return
        _options_lists.Remove(DirectCast(v, IValue))
    End Sub

    Private Sub CommandBinding_CanExecute_Load(sender As Object, e As CanExecuteRoutedEventArgs)
        ' A selected list is required, and it must have a non-empty Id. Header and separator
        ' placeholders have no Id, so they can never be loaded.
        e.CanExecute = If(Account IsNot Nothing AndAlso Account.DataLists IsNot Nothing AndAlso Account.DataLists.Any AndAlso DataList IsNot Nothing AndAlso DataList.Id.HasValue, DataList.Id.Value <> Guid.Empty, False)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The user is asked only when existing entries would be affected and the load will not link a
    ''' mapped list. With a filter, only entries of that target count as existing. Yes appends
    ''' copies, No replaces, and any other answer aborts without change. When no question is asked,
    ''' the result stays No, so the load replaces. For example, with filter "Rows" and a collection
    ''' holding 2 Columns entries and 3 Rows entries, No removes the 3 Rows entries and keeps the
    ''' Columns entries.
    ''' </summary>
    Private Sub CommandBinding_Executed_Load(sender As Object, e As ExecutedRoutedEventArgs)
        Dim result As MsgBoxResult = MsgBoxResult.No
        Dim are_entries_but_empty As Boolean = False
        If _options_lists.Any Then
            are_entries_but_empty = True
            If Not String.IsNullOrWhiteSpace(_filter_target) Then
                are_entries_but_empty = _options_lists.Where(Function(f) f.Target = _filter_target).Any
            End If
        End If
        If Not DataList.HasMapping OrElse Not String.IsNullOrWhiteSpace(_filter_target) Then
            If are_entries_but_empty Then
                result = MsgBox(Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_QuestionLoad, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_Caption)
            End If
        End If
        If result = MsgBoxResult.Yes Then
            For Each val As ValueJson In DataList.Items
                ' Cloning keeps edits here from touching the data list's own items. Image data is
                ' dropped unless the element is a VisualResponse, and an empty Content falls back
                ' to Text.
                Dim new_val As ValueJson = val.Clone()
                If Element Is Nothing OrElse Element.Type <> Types.FormControlType.VisualResponse Then
                    new_val.CustomData = ""
                End If
                new_val.Target = _filter_target
                If String.IsNullOrWhiteSpace(new_val.Content) AndAlso Not String.IsNullOrWhiteSpace(new_val.Text) Then new_val.Content = new_val.Text
                If _adjust_value Then
                    new_val.Content = AdjustValue(new_val.Content)
                End If
                _options_lists.Add(new_val)
            Next
        ElseIf result = MsgBoxResult.No Then
            If String.IsNullOrWhiteSpace(_filter_target) Then
                _options_lists.Clear()
            Else
                ' The visible items are copied out first, because removing from the source while
                ' enumerating its view would change the collection during enumeration.
                Dim filter_items As New List(Of IValue)
                For Each val As IValue In Options
                    filter_items.Add(val)
                Next
                For Each filter As IValue In filter_items
                    _options_lists.Remove(filter)
                Next
            End If
            For Each val As ValueJson In DataList.Items
                Dim new_val As ValueJson = val.Clone()
                If Element Is Nothing OrElse Element.Type <> Types.FormControlType.VisualResponse Then
                    new_val.CustomData = ""
                End If
                new_val.Target = _filter_target
                If String.IsNullOrWhiteSpace(new_val.Content) AndAlso Not String.IsNullOrWhiteSpace(new_val.Text) Then new_val.Content = new_val.Text
                If _adjust_value Then
                    new_val.Content = AdjustValue(new_val.Content)
                    _options_lists.Add(new_val)
                Else
                    _options_lists.Add(new_val)
                End If

            Next
        Else
            Return
        End If
        ' Only the first default in collection order survives. For example, three items marked
        ' default become one.
        Try
            If _single_default Then
                Dim values = _options_lists.Where(Function(f) f.IsDefault).ToList
                If values.Count > 1 Then
                    Dim i As Integer = 0
                    For Each val As IValue In values
                        If i > 0 Then
                            val.IsDefault = False
                        End If
                        i += 1
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        ' Both branches write Element.DataListId when an Element is set. A mapped list
        ' loaded with no filter locks the dialog and links the element to the shared list. Any
        ' other load unlinks it.
        If DataList.HasMapping AndAlso String.IsNullOrWhiteSpace(_filter_target) Then
            ' Locking hides the edit and target columns, so the linked list's values cannot be
            ' changed in this dialog.
            IsReadOnlyMode = True
            TargetColumn.Visibility = Visibility.Collapsed
            colEdit.Visibility = Visibility.Collapsed

            If Me.Element IsNot Nothing Then
                Me.Element.DataListId = DataList.Id
                MsgBox("Die globale Werteliste wurde dem Baustein zugeordnet.", MsgBoxStyle.Information, Telvolia.SeltaVia.App.Core.Resources.Strings.AppDesigner_Title)
            End If
        Else
            IsReadOnlyMode = False
            colEdit.Visibility = Visibility.Visible
            TargetColumn.Visibility = Visibility.Visible
            If Me.Element IsNot Nothing Then Me.Element.DataListId = Nothing
        End If
        e.Handled = True
    End Sub
    Private Sub CommandBinding_CanExecute_Show(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = DataList IsNot Nothing
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Opens a nested read-only copy of this dialog in admin mode over the selected list's own
    ''' Items. It has no targets and no filter, shows the default column, and adds the list name to
    ''' the title. Because admin mode is on and there is no element, the image column shows. Both
    ''' windows must have at least one merged resource dictionary.
    ''' </summary>
    Private Sub CommandBinding_Executed_Show(sender As Object, e As ExecutedRoutedEventArgs)
        Dim dialog As OptionsDialog = New OptionsDialog()
        dialog.Owner = Me
        dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        dialog.Resources.MergedDictionaries(0).Source = Me.Resources.MergedDictionaries(0).Source
        dialog.Init(Account, DataList.Items, New Dictionary(Of String, Target), New List(Of Model.DataList), True, False, True, False, String.Empty, True, DataList.Name, True)
        dialog.ShowDialog()
        e.Handled = True
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnableDataListCombo"))
    End Sub
    Private Sub CommandBinding_CanExecute_Import(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    ''' <summary>
    ''' The command only marks itself handled. The import dialog is opened by
    ''' LoadButton_Click_Import.
    ''' </summary>
    Private Sub CommandBinding_Executed_Import(sender As Object, e As ExecutedRoutedEventArgs)
        e.Handled = True
    End Sub
    Private Sub CommandBinding_CanExecute_Save(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Saving needs a non-empty filtered view and an account, and then a free slot in the
        ' quota. The quota compares the configured limit with the number of own lists, ignoring
        ' demo and template lists. For example, a limit of 5 with 5 own lists disables saving,
        ' while a negative limit allows it regardless of count.
        e.CanExecute = If(Options IsNot Nothing AndAlso Options.Count > 0 AndAlso Account IsNot Nothing,
                       Account.Configuration.DataLists > Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList).Count Or Account.Configuration.DataLists < 0,
                       False)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Asks for a name. An existing list with that name is overwritten after confirmation;
    ''' otherwise a new list is created. Either way, the list gets clones of the visible options
    ''' with Target cleared, so a saved list is target-neutral. Only an accepted name dialog
    ''' proceeds.
    ''' </summary>
    Private Sub CommandBinding_Executed_Save(sender As Object, e As ExecutedRoutedEventArgs)
        Dim name_dialog As New InputBoxWindow
        name_dialog.Init(Telvolia.SeltaVia.App.Core.Resources.Strings.GlobalDataLists_QuestionName, Telvolia.SeltaVia.App.Core.Resources.Strings.GlobalDataLists_Caption, "")
        name_dialog.Owner = Me
        name_dialog.ShowDialog()

        If name_dialog.DialogResult.HasValue Then
            If name_dialog.DialogResult.Value Then
                Dim input_name = name_dialog.InputValue
                ' The match runs against every account list, demo and template lists included.
                Dim data_list = Account.DataLists.Where(Function(f) f.Name = input_name).FirstOrDefault
                If data_list IsNot Nothing Then
                    Dim result As MsgBoxResult = MsgBox(String.Format(Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_QuestionSaveExist, input_name), MsgBoxStyle.OkCancel, Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_CaptionSave)
                    If result = MsgBoxResult.Cancel Then
                        Return
                    End If
                    data_list.Items.Clear()
                    For Each option_item As Object In Options
                        Dim new_item As IValue = option_item.Clone()
                        new_item.Target = String.Empty
                        data_list.Items.Add(new_item)
                    Next
                    Dim worker As New BackgroundWorker
                    SetBusy(Telvolia.SeltaVia.App.Core.Resources.Strings.Busy_DataListsUpdate)
                    ' An unsuccessful Result is turned into an exception so that it arrives as
                    ' e1.Error in the completion handler, which runs on the UI thread and clears
                    ' the busy state.
                    AddHandler worker.DoWork, Sub()
                                                  Dim save_result As Model.Result = TelvoliaService.SaveDataList(Account, data_list, False)
                                                  If Not save_result.Success Then
                                                      Throw New Exception(save_result.ErrorString)
                                                  End If
                                              End Sub
                    AddHandler worker.RunWorkerCompleted, Sub(s1 As Object, e1 As RunWorkerCompletedEventArgs)
                                                              SetBusy("")
                                                              If e1.Error IsNot Nothing Then
                                                                  MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_CaptionUpdate)
                                                              End If
                                                          End Sub
                    worker.RunWorkerAsync()
                Else
                    ' The flag passed to SaveDataList is True here and False for an overwrite.
                    data_list = New Model.DataList With {.Name = input_name}
                    For Each option_item As Object In Options
                        Dim new_item As IValue = option_item.Clone()
                        new_item.Target = String.Empty
                        data_list.Items.Add(new_item)
                    Next
                    SetBusy(Telvolia.SeltaVia.App.Core.Resources.Strings.Busy_DataListsCreate)
                    Dim worker As New BackgroundWorker
                    AddHandler worker.DoWork, Sub()
                                                  Dim save_result As Model.Result = TelvoliaService.SaveDataList(Account, data_list, True)
                                                  If Not save_result.Success Then
                                                      Throw New Exception(save_result.ErrorString)
                                                  End If
                                              End Sub
                    AddHandler worker.RunWorkerCompleted, Sub(s1 As Object, e1 As RunWorkerCompletedEventArgs)
                                                              SetBusy("")
                                                              If e1.Error IsNot Nothing Then
                                                                  MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Telvolia.SeltaVia.App.Core.Resources.Strings.DataLists_CaptionNew)
                                                                  Return
                                                              End If
                                                              ' The new list joins Account.DataLists only after a
                                                              ' successful save. It goes into the picker at index
                                                              ' 1, just under the first header, only when the
                                                              ' picker is sectioned.
                                                              Account.DataLists.Add(data_list)
                                                              If DataLists.Where(Function(f) f.IsDemoList OrElse f.IsTemplateList).Any Then
                                                                  DataLists.Insert(1, data_list)
                                                              End If
                                                          End Sub
                    worker.RunWorkerAsync()
                End If
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' In single-default mode, every default in the filtered view is cleared and then set on the
    ''' sender's item. Defaults hidden by the filter stay untouched. _ignore_check makes the next
    ''' call reset the flag and return, so a Checked raised again by the assignment below does not
    ''' start a second pass.
    ''' </summary>
    Private Sub OnChecked(sender As Object, e As RoutedEventArgs)
        If _single_default Then
            If _ignore_check Then
                _ignore_check = False
                Return
            End If
            For Each val As Object In Options
                If val.IsDefault Then
                    val.IsDefault = False
                End If
            Next
            _ignore_check = True
            sender.DataContext.IsDefault = True
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' The import dialog receives the caller's collection, so imported values go straight into it.
    ''' </summary>
    Private Sub LoadButton_Click_Import(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OptionsImportDialog
        dialog.Init(_options_lists)
        dialog.Owner = Me
        dialog.Resources.MergedDictionaries(0).Source = Me.Resources.MergedDictionaries(0).Source
        dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        dialog.ShowDialog()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' When Content is empty but Text is not, Text is copied into Content, trimmed if adjusting is
    ''' on. For example, Text " Red " with an empty Content becomes Content "Red". Errors are logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub DataGridTextColumn_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            If e.Source IsNot Nothing AndAlso TypeOf (e.Source) Is TextBox Then
                If Not TypeOf (e.Source.DataContext) Is IValue Then
                    Return
                End If
                Dim val As IValue = DirectCast(DirectCast(e.Source, TextBox).DataContext, IValue)
                If String.IsNullOrWhiteSpace(val.Content) AndAlso Not String.IsNullOrWhiteSpace(val.Text) Then
                    Dim txt As String = val.Text
                    If _adjust_value Then
                        val.Content = AdjustValue(txt)
                    Else
                        val.Content = txt
                    End If
                End If
            End If
        Catch ex As Exception
            _logger.Error("Exception while handling lostfocus", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Null, empty or whitespace input is returned unchanged; anything else is trimmed at both
    ''' ends.
    ''' </summary>
    Private Function AdjustValue(txt As String) As String
        If String.IsNullOrWhiteSpace(txt) Then
            Return txt
        End If
        Return txt.Trim
    End Function
    ''' <summary>
    ''' Any key other than an arrow, pressed on a template-column cell, starts editing and selects
    ''' the editor's text. Arrow keys fall through to normal grid navigation. Focus moves during
    ''' BeginEdit, so the focused element is read again afterwards.
    ''' </summary>
    Private Sub DataGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim dataGrid As DataGrid = DirectCast(sender, DataGrid)

        'Abort,  if the KeyDown is not on a triggered DataGridTemplateColumn
        Dim currentCell As UIElement = DirectCast(Keyboard.FocusedElement, UIElement)

        If TypeOf currentCell Is DataGridCell Then
            If TypeOf (DirectCast(currentCell, DataGridCell).Column) Is DataGridTemplateColumn AndAlso e.Key <> Key.Down AndAlso e.Key <> Key.Up AndAlso e.Key <> Key.Left AndAlso e.Key <> Key.Right Then
                dataGrid.BeginEdit()
                currentCell = DirectCast(Keyboard.FocusedElement, UIElement)

                If TypeOf currentCell Is TextBox Then SelectAll(currentCell)

                Keyboard.Focus(currentCell)
            End If
        End If
    End Sub
    Private Sub dgOptions_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs) Handles dgOptions.PreparingCellForEdit

    End Sub

    ''' <summary>
    ''' Selection is queued through the dispatcher so it runs after the current focus handling has
    ''' completed.
    ''' </summary>
    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim txb As TextBox = sender
        Me.Dispatcher.BeginInvoke(New SelectAllDelegate(AddressOf SelectAll), txb)
    End Sub
    ''' <summary>
    ''' A non-empty message shows the busy indicator with that text. An empty or whitespace message
    ''' only hides it and leaves BusyContent as it was.
    ''' </summary>
    Private Sub SetBusy(Optional message As String = "")
        If Not String.IsNullOrWhiteSpace(message) Then
            Me.BusyContent = message
            Me.IsBusy = True
        Else
            Me.IsBusy = False
        End If
    End Sub
    Private Delegate Sub SelectAllDelegate(txt As TextBox)

    Private Sub SelectAll(txt As TextBox)
        txt.SelectAll()
    End Sub
    ''' <summary>
    ''' In single-default mode, an unchecking click is only marked handled. A checking click clears
    ''' every default in the view and sets the clicked row's default.
    ''' </summary>
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        If _single_default Then
            If Not e.Source.IsChecked Then
                e.Handled = True
                Return
            End If
            For Each val As Object In Options
                If val.IsDefault Then
                    val.IsDefault = False
                End If
            Next
            sender.DataContext.IsDefault = True
            e.Handled = True
        End If
    End Sub

    Private Sub Window_Unloaded(sender As Object, e As RoutedEventArgs)
        ' Commits any pending row edit so that an uncommitted cell value reaches its item before
        ' the window goes away.
        dgOptions.CommitEdit(DataGridEditingUnit.Row, True)
    End Sub

    Private Sub dgOptions_Unloaded(sender As Object, e As RoutedEventArgs)
        CType(sender, DataGrid).CommitEdit(DataGridEditingUnit.Row, True)
    End Sub
    Private Sub CommandBinding_CanExecute_SelectImage(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = _enable_images
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The command source's DataContext is the row's ValueJson. Files over 10 * 1024 * 1024 =
    ''' 10,485,760 bytes are rejected. Constructing the BitmapImage checks that the file decodes; a
    ''' failure lands in the catch block. The raw file bytes, converted by AppService.ByteToString,
    ''' are stored in CustomData. When Text and Content are both empty, they take the file name
    ''' without its extension, for example "logo.png" becomes "logo".
    ''' </summary>
    Private Sub CommandBinding_Executed_SelectImage(sender As Object, e As ExecutedRoutedEventArgs)
        Dim val As ValueJson = DirectCast(DirectCast(e.OriginalSource, System.Windows.Controls.Button).DataContext, ValueJson)
        Dim openDialog As New Microsoft.Win32.OpenFileDialog With {
            .Filter = "PNG Grafik (*.png)|*.png|JPG Grafik (*.jpg)|*.jpg",
            .Title = "Grafik wählen"
        }
        If openDialog.ShowDialog() Then
            Try
                Dim info As New FileInfo(openDialog.FileName)
                If info.Length > (10 * 1024 * 1024) Then
                    MsgBox("Die gewählte Grafik ist zu groß. Maximale Dateigröße beträgt: 10 MB.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Grafik wählen")
                    Return
                End If
                Dim img As New System.Windows.Media.Imaging.BitmapImage(New Uri(openDialog.FileName))
                val.CustomData = AppService.ByteToString(IO.File.ReadAllBytes(openDialog.FileName))
                If String.IsNullOrWhiteSpace(val.Text) AndAlso String.IsNullOrWhiteSpace(val.Content) Then
                    val.Text = info.Name.Replace(info.Extension, "")
                    val.Content = val.Text
                End If
            Catch ex As Exception
                Xceed.Wpf.Toolkit.MessageBox.Show("Ungültiges Grafik-Format.", "Grafik wählen", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Deleting is possible only where images are enabled and the row already holds image data.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_DeleteImage(sender As Object, e As CanExecuteRoutedEventArgs)
        If Not _enable_images Then
            e.CanExecute = False
            e.Handled = True
            Return
        End If
        Dim val As ValueJson = DirectCast(DirectCast(e.OriginalSource, System.Windows.Controls.Button).DataContext, ValueJson)
        e.CanExecute = val IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(val.CustomData)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' After confirmation, the row's image data is cleared to Nothing.
    ''' </summary>
    Private Sub CommandBinding_Executed_DeleteImage(sender As Object, e As ExecutedRoutedEventArgs)
        If MsgBox("Möchten Sie das Bild wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bild löschen") = MsgBoxResult.Yes Then
            DirectCast(DirectCast(e.OriginalSource, System.Windows.Controls.Button).DataContext, ValueJson).CustomData = Nothing
        End If
        e.Handled = True
    End Sub

#Region "Handle Selection"
    ''' <summary>
    ''' The first click on an editable cell focuses it, then selects either the cell or its row,
    ''' depending on the grid's SelectionUnit.
    ''' </summary>
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If TypeOf sender Is System.Windows.Controls.DataGridCell Then
            Dim cell As System.Windows.Controls.DataGridCell = DirectCast(sender, System.Windows.Controls.DataGridCell)
            If cell IsNot Nothing AndAlso Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
                If Not cell.IsFocused Then
                    cell.Focus()
                End If
            End If
            Dim dataGrid As System.Windows.Controls.DataGrid = FindVisualParent(Of DataGrid)(cell)
            If dataGrid IsNot Nothing Then
                If dataGrid.SelectionUnit <> DataGridSelectionUnit.FullRow Then
                    If Not cell.IsSelected Then
                        cell.IsSelected = True
                    End If
                Else
                    Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(cell)
                    If row IsNot Nothing AndAlso Not row.IsSelected Then
                        row.IsSelected = True
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks the element itself first, then walks up the visual tree. Returns Nothing if no
    ''' ancestor has the requested type.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As UIElement)(ByVal element As UIElement) As T
        Dim parent As UIElement = element
        While (parent IsNot Nothing)
            Dim correctlyTyped As T = TryCast(parent, T)
            If correctlyTyped IsNot Nothing Then
                Return correctlyTyped
            End If
            parent = TryCast(VisualTreeHelper.GetParent(parent), UIElement)
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Searches the logical tree depth-first, skipping the element itself, and returns the first
    ''' descendant of the requested type, or Nothing.
    ''' </summary>
    Private Shared Function FindVisualChildren(Of T As UIElement)(ByVal element As UIElement) As T
        Dim e As UIElement = element
        If element Is Nothing Then Return Nothing
        For Each item In LogicalTreeHelper.GetChildren(e)
            If TypeOf item Is T Then
                Return item
            End If
            Dim instance As T = FindVisualChildren(Of T)(item)
            If instance IsNot Nothing Then
                Return instance
            End If
        Next
        Return Nothing
    End Function
#End Region


    Private Sub TextBox_GotFocus_1(sender As Object, e As RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Selects all text as soon as the box loads, so typing replaces the existing value.
    ''' </summary>
    Private Sub InputTextBox_Loaded(sender As Object, e As RoutedEventArgs)
        If sender IsNot Nothing AndAlso TypeOf (sender) Is TextBox Then
            SelectAll(sender)
        End If
    End Sub

    ''' <summary>
    ''' One-shot flag shared with OnChecked. It is set before the sender's IsDefault is assigned and
    ''' cleared on the next call.
    ''' </summary>
    Private _ignore_check As Boolean = False
    ''' <summary>
    ''' Toggles per-row styling. A missing style is created as Normal size, left aligned, while an
    ''' existing style is removed, along with its colors.
    ''' </summary>
    Private Sub CheckBox_Click_EnableStyling(sender As Object, e As RoutedEventArgs)
        Dim val As ValueJson = sender.DataContext
        If val.LabelStyle Is Nothing Then
            val.LabelStyle = New Models.BriteNex.TextStyle With {.Size = Types.TextSizeEnum.Normal, .Alignment = Types.TextAlignmentEnum.Left}
        Else
            val.LabelStyle = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the row has a style, and then clears only its fore color.
    ''' </summary>
    Private Sub Button_Click_ResetForeColor(sender As Object, e As RoutedEventArgs)
        Dim val As ValueJson = sender.DataContext
        If val.LabelStyle IsNot Nothing Then
            val.LabelStyle.ForeColor = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless the row has a style, and then clears only its back color.
    ''' </summary>
    Private Sub Button_Click_ResetBackColor(sender As Object, e As RoutedEventArgs)
        Dim val As ValueJson = sender.DataContext
        If val.LabelStyle IsNot Nothing Then
            val.LabelStyle.BackColor = Nothing
        End If
    End Sub
End Class

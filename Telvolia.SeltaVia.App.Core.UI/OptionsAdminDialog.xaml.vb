' Lets a user manage an account's real data lists, meaning those that are neither demo nor
' template lists. The user can search them by name and, optionally, by item text. They can create,
' rename in the grid, delete and edit lists, and open mapped lists through a separate command.
' Init must run first: it stores the account, takes the default ListCollectionView over
' Account.DataLists and installs a filter, and most handlers dereference Account. Every server
' call (save, delete, fetch, change check) runs in a BackgroundWorker's DoWork, and a failed
' result is turned into an exception there. The completion handler, back on the UI thread, clears
' the busy state, shows any error in a message box, and only then updates local collections and
' the title. Editing first asks the server whether the list changed, may pull the newer copy,
' opens an OptionsDialog and saves the list once that dialog closes.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Resources
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Designer


''' <summary>
''' Interaktionslogik für OptionsAdminDialog.xaml
''' </summary>
Public Class OptionsAdminDialog
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Search text from the watermark box, read by FilterPredicate; empty or whitespace means no
    ''' text filter.
    ''' </summary>
    Private _searchText As String = String.Empty
    ''' <summary>
    ''' The service is built on the first read of TelvoliaService, which here happens inside a
    ''' worker's DoWork; the default Lazy mode makes that first creation thread-safe.
    ''' </summary>
    Private _telvolia_service As Lazy(Of Services.TelvoliaService) = New Lazy(Of Services.TelvoliaService)()
    ''' <summary>
    ''' Command objects exposed for XAML bindings; the constructor fills both from CommonCommands.
    ''' </summary>
    Private _CommandDataListEdit_Click As Object
    Private _CommandDataListShow_Click As Object
    Private _is_busy As Boolean

    Private _busy_content As String
    Private _account As Account
    Private _data_lists As ListCollectionView
    ''' <summary>
    ''' When True, a search that fails on the list name also tries the texts of the list's items.
    ''' </summary>
    Private _include_items As Boolean = False

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Computed on each read, so it changes only when UpdateWindowTitle raises PropertyChanged for
    ''' it.
    ''' </summary>
    Public ReadOnly Property WindowTitle As String
        Get
            If Account Is Nothing Then
                Return Strings.GlobalDataLists_Caption
            End If

            ' The caption gets the number of real lists and the configured limit, e.g. 3 real
            ' lists with a limit of 5 fills the format with 3 and 5; demo and template lists never
            ' count.
            Return String.Format(Strings.GlobalDataLists_CaptionLogin, Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList).Count(), Account.Configuration.DataLists)
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

        CommandDataListEdit_Click = CommonCommands.CommandDataListEdit
        CommandDataListShow_Click = CommonCommands.CommandDataListShow
    End Sub

    Public Property CommandDataListEdit_Click As Object
        Get
            Return _CommandDataListEdit_Click
        End Get
        Set(value As Object)
            _CommandDataListEdit_Click = value
        End Set
    End Property

    Public Property CommandDataListShow_Click As Object
        Get
            Return _CommandDataListShow_Click
        End Get
        Set(value As Object)
            _CommandDataListShow_Click = value
        End Set
    End Property

    Public ReadOnly Property TelvoliaService As Services.TelvoliaService
        Get
            Return _telvolia_service.Value
        End Get
    End Property

    ''' <summary>
    ''' Raises PropertyChanged on every set, even when the value is unchanged.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _is_busy
        End Get
        Set(value As Boolean)
            _is_busy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property

    Public Property BusyContent As String
        Get
            Return _busy_content
        End Get
        Set(value As String)
            _busy_content = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyContent"))
        End Set
    End Property

    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property

    Public Property DataListsView As ListCollectionView
        Get
            Return _data_lists
        End Get
        Set(value As ListCollectionView)
            _data_lists = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DataListsView"))
        End Set
    End Property

    Public Property IncludeItems As Boolean
        Get
            Return _include_items
        End Get
        Set(value As Boolean)
            ' The view is refiltered before the change is announced, so bindings see the new
            ' search mode already applied.
            _include_items = value
            HandleFilter()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeItems"))
        End Set
    End Property

    ''' <summary>
    ''' Precondition: account is not Nothing, as it is dereferenced right away. GetDefaultView
    ''' returns the one shared default view for this collection, so every other binding to
    ''' Account.DataLists sees the same filter.
    ''' </summary>
    Public Sub Init(account As Account)
        Me.Account = account
        ' The DirectCast needs the default view to be a ListCollectionView, which WPF creates for
        ' IList-based collections.
        Me.DataListsView = DirectCast(CollectionViewSource.GetDefaultView(Me.Account.DataLists), ListCollectionView)

        ' This first filter only hides demo and template lists; HandleFilter later replaces it
        ' with FilterPredicate, which also applies the search.
        Me.DataListsView.Filter = New Predicate(Of Object)(AddressOf OptionsFilter)

        UpdateWindowTitle()
    End Sub

    Private Sub CommandBinding_CanExecute_New(sender As Object, e As CanExecuteRoutedEventArgs)
        ' AndAlso binds tighter than Or, so this reads as (account AndAlso real count below limit)
        ' Or (account AndAlso limit below zero). With a limit of 5 and 5 real lists, the first
        ' part is False. With a limit of -1, the second part is True whatever the count.
        e.CanExecute = Account IsNot Nothing AndAlso (Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList).Count() < Account.Configuration.DataLists) _
            Or (Account IsNot Nothing AndAlso (Account.Configuration.DataLists < 0))

        ' Marking it handled stops the routed query from going on to other bindings.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Asks for a name, rejects blank and duplicate names, then saves the new list in the
    ''' background. Only after the server accepts it is the list added locally and opened for
    ''' editing.
    ''' </summary>
    Private Sub CommandBinding_Executed_New(sender As Object, e As ExecutedRoutedEventArgs)
        Dim name As String = ""
        Dim input_box = New InputBoxWindow() With {
                .Owner = Me,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }

        ' The input box takes over this window's first merged resource dictionary; both windows
        ' must have at least one.
        input_box.Resources.MergedDictionaries(0).Source = Me.Resources.MergedDictionaries(0).Source
        input_box.Init(Strings.GlobalDataLists_QuestionName, Strings.GlobalDataLists_Caption, "")
        Dim dialog_result = input_box.ShowDialog()

        ' ShowDialog returns a nullable Boolean; only an explicit True accepts the input, so
        ' closing or cancelling leaves name empty and ends at the check below.
        If dialog_result.HasValue AndAlso dialog_result.Value = True Then
            name = input_box.InputValue
        End If

        If String.IsNullOrWhiteSpace(name) Then
            e.Handled = True
            Return
        End If

        ' The name itself is saved untrimmed.
        Dim dta = FindRealListNamed(name, Nothing)

        ' A duplicate stops here, before any busy state is set or any request is sent.
        If dta IsNot Nothing Then
            MsgBox(Strings.GlobalDataLists_NameExist, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
            Return
        End If

        SetBusy(Strings.Busy_DataListsCreate)

        ' Only the name is set locally; the True passed to SaveDataList is used only on creation,
        ' while UpdateDataLists passes False for existing lists.
        Dim new_dta = New DataList() With {.Name = name}

        Dim worker = New BackgroundWorker()
        ' Runs off the UI thread; throwing turns a failed result into e1.Error for the completion
        ' handler.
        AddHandler worker.DoWork, Sub(s1, e1)
                                      Dim result = TelvoliaService.SaveDataList(Account, new_dta, True)

                                      If Not result.Success Then
                                          Throw New Exception(result.ErrorString)
                                      End If
                                  End Sub
        ' RunWorkerCompleted runs on the UI thread that started the worker, so the view can be
        ' changed and a window opened here.
        AddHandler worker.RunWorkerCompleted, Sub(s1, e1)
                                                  SetBusy("")

                                                  If e1.Error IsNot Nothing Then
                                                      MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                                                      Return
                                                  End If

                                                  ' AddNewItem adds the list to the underlying
                                                  ' Account.DataLists through the view, so the title
                                                  ' count below includes it.
                                                  DataListsView.AddNewItem(new_dta)
                                                  DataListsView.CommitNew()

                                                  UpdateWindowTitle()
                                                  ' The new list goes straight into the editor, which
                                                  ' saves it again when closed.
                                                  ShowEditDialog(new_dta)
                                              End Sub

        worker.RunWorkerAsync()

        e.Handled = True
    End Sub

    Private Sub Button_Click_Close(sender As Object, e As RoutedEventArgs)
        Me.Close()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The clicked element's DataContext is the row's list. After a Yes/No confirmation the delete
    ''' runs in the background, and local collections change only once the server reports success.
    ''' </summary>
    Private Sub Button_Click_Delete(sender As Object, e As RoutedEventArgs)
        Dim dta = DirectCast(sender, FrameworkElement).DataContext

        If dta IsNot Nothing AndAlso TypeOf dta Is DataList Then
            Dim answer = MsgBox(Strings.GlobalDataLists_QuestionDelete, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Strings.GlobalDataLists_Caption)
            ' With a Yes/No box, any answer other than No counts as Yes.
            If answer = MsgBoxResult.No Then
                e.Handled = True
                Return
            End If

            SetBusy(Strings.Busy_DataListsDelete)

            Dim worker = New BackgroundWorker()
            AddHandler worker.DoWork, Sub(s1, e1)
                                          Dim result = TelvoliaService.DeleteDataList(Account, e1.Argument)

                                          If Not result.Success Then
                                              Throw New Exception(result.ErrorString)
                                          End If

                                          ' Handing the argument back as Result tells the
                                          ' completion handler which list was deleted.
                                          e1.Result = e1.Argument
                                      End Sub
            AddHandler worker.RunWorkerCompleted, Sub(s1, e1)
                                                      SetBusy("")

                                                      If e1.Error IsNot Nothing Then
                                                          MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                                                          Return
                                                      End If

                                                      Dim deleted_dta = DirectCast(e1.Result, DataList)

                                                      ' A mapped list's mapping is dropped from the
                                                      ' account too, so no mapping is left pointing at the
                                                      ' removed list.
                                                      If deleted_dta.HasMapping Then
                                                          Account.DataListMappings.Remove(deleted_dta.Mapping)
                                                      End If

                                                      Account.DataLists.Remove(deleted_dta)
                                                      DataListsView.Remove(deleted_dta)
                                                      DataListsView.CommitEdit()

                                                      UpdateWindowTitle()
                                                  End Sub

            worker.RunWorkerAsync(dta)
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Before editing, the server is asked whether the list changed since it was loaded. On a
    ''' change, Yes copies the newer name, timestamps and items into the local object, No keeps the
    ''' local copy, and Cancel opens nothing. After the dialog closes, the list is saved and the
    ''' view refiltered.
    ''' </summary>
    Private Sub Button_Click_Edit(sender As Object, e As RoutedEventArgs)
        Dim dta = DirectCast(sender, FrameworkElement).DataContext

        If dta IsNot Nothing AndAlso TypeOf dta Is DataList Then
            Dim edit_dta As DataList = DirectCast(dta, DataList)
            Dim worker = New BackgroundWorker()
            AddHandler worker.DoWork, Sub(s1, e1)
                                          ' Result starts as the list itself, so an unchanged list
                                          ' or a No answer still opens the editor.
                                          e1.Result = e1.Argument

                                          Dim check = TelvoliaService.HasDataListRaceCondition(Account, DirectCast(e1.Result, DataList))

                                          If Not check.Success Then
                                              Throw New Exception(check.ErrorString)
                                          End If

                                          Dim answer As MsgBoxResult

                                          If check.DataListChanged Then
                                              ' The three answers map to: load the newer list
                                              ' (Yes), keep the local one (No), or abort editing
                                              ' (Cancel).
                                              answer = MsgBox("Die Werteliste hat sich seit der letzten Aktualisierung geändert. Möchten Sie die neue Werteliste laden?", MsgBoxStyle.YesNoCancel, Strings.GlobalDataLists_Caption)

                                              If answer = MsgBoxResult.Yes Then
                                                  ' The first entry of check.DataLists is taken as the
                                                  ' server's current version of the list.
                                                  Dim current_dta = check.DataLists.First()

                                                  ' The newer data is applied only while a list with
                                                  ' the same Id is still in the account.
                                                  If Account.DataLists.Where(Function(f) f.Id = edit_dta.Id).FirstOrDefault() IsNot Nothing Then
                                                      ' The copy is queued onto the UI thread, where the
                                                      ' bound list and its items are changed.
                                                      Application.Current.Dispatcher.BeginInvoke(
                                                          Sub()
                                                              e1.Result.Name = current_dta.Name
                                                              e1.Result.ModifiedAt = current_dta.ModifiedAt
                                                              e1.Result.CreatedAt = current_dta.CreatedAt
                                                              ' Items are cleared and refilled instead of
                                                              ' replaced, so the list keeps the same collection
                                                              ' instance.
                                                              e1.Result.Items.Clear()

                                                              For Each item As IValue In current_dta.Items
                                                                  e1.Result.Items.Add(item)
                                                              Next
                                                          End Sub)
                                                      Return
                                                  End If
                                              ElseIf answer = MsgBoxResult.Cancel Then
                                                  ' Nothing as Result makes the completion handler
                                                  ' skip the dialog.
                                                  e1.Result = Nothing
                                              End If
                                          End If
                                      End Sub
            AddHandler worker.RunWorkerCompleted, Sub(s1, e1)
                                                      If e1.Error IsNot Nothing Then
                                                          MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                                                          Return
                                                      End If

                                                      If e1.Result IsNot Nothing Then
                                                          Dim dialog = New OptionsDialog() With {
                                                          .Owner = Window.GetWindow(Me),
                                                          .WindowStartupLocation = WindowStartupLocation.CenterOwner
                                                      }

                                                          dialog.Resources.MergedDictionaries(0).Source = Resources.MergedDictionaries(0).Source
                                                          ' Init gets the same positional flags as in
                                                          ' ShowEditDialog; the Show command differs only by
                                                          ' False in the seventh and True in the twelfth
                                                          ' position.
                                                          dialog.Init(Me.Account, e1.Result.Items, New Dictionary(Of String, Target), New List(Of DataList),
                                                                  True, False, True, False, String.Empty, True, e1.Result.Name, False, Nothing)

                                                          dialog.ShowDialog()

                                                          ' The edited list is saved, and the view is
                                                          ' refiltered because a new name or new item texts
                                                          ' can change which lists match the search.
                                                          UpdateDataLists(e1.Result)
                                                          HandleFilter()
                                                      End If

                                                  End Sub

            worker.RunWorkerAsync(edit_dta)
        End If

        e.Handled = True
    End Sub

    Private Sub WatermarkTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Each text change stores the new text and refilters at once.
        _searchText = DirectCast(sender, Xceed.Wpf.Toolkit.WatermarkTextBox).Text

        HandleFilter()

        e.Handled = True
    End Sub

    ''' <summary>
    ''' GetDefaultView on a view returns that view itself, so this swaps the filter of DataListsView
    ''' and refreshes it. Any exception is caught and ignored: before Init, for example, the view is
    ''' Nothing, and the list simply stays as it was.
    ''' </summary>
    Private Sub HandleFilter()
        Try
            With CollectionViewSource.GetDefaultView(DataListsView)
                ' FilterPredicate takes a DataList, and VB's relaxed delegate conversion casts
                ' each Object item to DataList when it fits it into Predicate(Of Object).
                .Filter = New Predicate(Of Object)(AddressOf FilterPredicate)
                .Refresh()
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The filter set in Init, without search: it hides only demo and template lists.
    ''' </summary>
    Private Function OptionsFilter(item As Object) As Boolean
        Return Not DirectCast(item, DataList).IsDemoList AndAlso Not DirectCast(item, DataList).IsTemplateList
    End Function

    ''' <summary>
    ''' Both sides are lowercased, so matching ignores case. Example with search "rot" and a list
    ''' "Farben" that has an item "Rot": the name does not match, so with IncludeItems False the
    ''' list is hidden. With IncludeItems True, the item text "rot" contains the search and the list
    ''' is shown.
    ''' </summary>
    Private Function FilterPredicate(item As DataList) As Boolean
        If item.IsDemoList OrElse item.IsTemplateList Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(_searchText) Then
            If item.Name.ToLower().Contains(_searchText.ToLower()) Then
                Return True
            End If

            If Not IncludeItems Then
                Return False
            End If

            ' Items whose text is empty or whitespace are skipped, as are their lists if no other
            ' item matches.
            Dim vt = item.Items.Where(Function(f) Not String.IsNullOrWhiteSpace(f.Text) AndAlso f.Text.ToLower().Contains(_searchText.ToLower())).FirstOrDefault()
            Return If(vt IsNot Nothing, True, False)
        End If

        Return True
    End Function

    ''' <summary>
    ''' A non-blank message shows the busy state with that text; a blank one hides it and leaves
    ''' BusyContent unchanged.
    ''' </summary>
    Private Sub SetBusy(Optional message As String = "")
        If Not String.IsNullOrWhiteSpace(message) Then
            BusyContent = message
            IsBusy = True
        Else
            IsBusy = False
        End If
    End Sub

    ''' <summary>
    ''' Checks a rename with the same rules as a new name and puts the stored name back into the
    ''' editor when a rule fails or the edit is cancelled; an accepted name is set locally and then
    ''' saved in the background.
    ''' </summary>
    Private Sub DataGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        'DataList aktualisieren
        If e.Row IsNot Nothing Then
            Dim dta = e.Row.DataContext

            If dta IsNot Nothing Then
                If e.EditAction = DataGridEditAction.Cancel Then
                    ' On cancel the editor shows the stored name again.
                    DirectCast(e.EditingElement, TextBox).Text = DirectCast(dta, DataList).Name
                ElseIf TypeOf e.EditingElement Is TextBox Then
                    Dim new_name = DirectCast(e.EditingElement, TextBox).Text

                    ' Same rules as for a new list: no empty name and no name already used by
                    ' another real list. Otherwise the stored name is put back.
                    If String.IsNullOrWhiteSpace(new_name) Then
                        DirectCast(e.EditingElement, TextBox).Text = DirectCast(dta, DataList).Name
                        Return
                    End If

                    ' Passing the edited list as except leaves it out of the comparison, so
                    ' "Farben" can be renamed to "farben " without a clash.
                    Dim existing = FindRealListNamed(new_name, dta)

                    If existing IsNot Nothing Then
                        MsgBox(Strings.GlobalDataLists_NameExist, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                        DirectCast(e.EditingElement, TextBox).Text = DirectCast(dta, DataList).Name
                        Return
                    End If

                    DirectCast(dta, DataList).Name = new_name

                    UpdateDataLists(dta)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The real list other than except whose name matches. Both sides are trimmed and lowercased,
    ''' so " Farben " collides with "farben"; demo and template lists are not looked at.
    ''' </summary>
    Private Function FindRealListNamed(name As String, except As DataList) As DataList
        ' except is compared by reference; with Nothing, every real list is compared.
        Return Account.DataLists.Where(Function(f) f IsNot except AndAlso f.Name.Trim().ToLower() = name.Trim().ToLower() AndAlso Not f.IsDemoList AndAlso Not f.IsTemplateList).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Saves an existing list (False as the third argument) in the background. Without a list or an
    ''' account it does nothing, and on success it only clears the busy state.
    ''' </summary>
    Private Sub UpdateDataLists(datalist As DataList)
        If datalist IsNot Nothing AndAlso Account IsNot Nothing Then
            Dim worker = New BackgroundWorker()
            SetBusy(Strings.Busy_DataListsUpdate)
            AddHandler worker.DoWork, Sub(s1, e1)
                                          Dim result = TelvoliaService.SaveDataList(Account, datalist, False)

                                          If Not result.Success Then
                                              Throw New Exception(result.ErrorString)
                                          End If
                                      End Sub
            AddHandler worker.RunWorkerCompleted, Sub(s1, e1)
                                                      SetBusy("")

                                                      If e1.Error IsNot Nothing Then
                                                          MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                                                          Return
                                                      End If
                                                  End Sub
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' The title is computed, so callers raise this after anything that changes the number of real
    ''' lists.
    ''' </summary>
    Public Sub UpdateWindowTitle()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowTitle"))
    End Sub

    ''' <summary>
    ''' Reloads the real lists from the server. Once the fetch succeeds, local real lists are
    ''' swapped for the server's on the UI thread, and demo and template lists stay untouched.
    ''' </summary>
    Private Sub Button_Click_Refresh(sender As Object, e As RoutedEventArgs)
        Dim worker = New BackgroundWorker()
        SetBusy("Aktualisiere Wertelisten")
        AddHandler worker.DoWork, Sub(s1, e1)
                                      Dim result = TelvoliaService.GetDataLists(Account)

                                      If Not result.Success Then
                                          Throw New Exception(result.ErrorString)
                                      End If

                                      ' The local real lists are collected into a fixed list
                                      ' first, so the removal loop works on a set that does not
                                      ' change while Account.DataLists is being changed.
                                      Dim vl As New List(Of DataList)

                                      For Each dta As DataList In Account.DataLists.Where(Function(f) Not f.IsDemoList AndAlso Not f.IsTemplateList)
                                          vl.Add(dta)
                                      Next

                                      ' The swap is queued onto the UI thread, where
                                      ' Account.DataLists is bound.
                                      Application.Current.Dispatcher.BeginInvoke(
                                          Sub()
                                              For Each dta In vl
                                                  Account.DataLists.Remove(dta)
                                              Next

                                              'Echte Wertelisten hinzufügen oder aktualisieren.
                                              For Each dta In result.DataLists
                                                  ' Each server list gets back the account mapping
                                                  ' whose DataListId matches its Id, or Nothing when
                                                  ' there is none.
                                                  Dim mapping = Account.DataListMappings.Where(Function(f) f.DataListMapping.DataListId = dta.Id).FirstOrDefault()
                                                  dta.Mapping = mapping

                                                  Account.DataLists.Add(dta)
                                              Next

                                              UpdateWindowTitle()
                                          End Sub)
                                  End Sub
        AddHandler worker.RunWorkerCompleted, Sub(s1, e1)
                                                  SetBusy("")

                                                  If e1.Error IsNot Nothing Then
                                                      MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                                                      Return
                                                  End If
                                              End Sub
        worker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Show is enabled only for mapped lists and Edit only for unmapped ones, so at most one of the
    ''' two applies to a given list.
    ''' </summary>
    Private Sub CommandBinding_CanExecute_DtaShow(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False

        If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is IDataList Then
            e.CanExecute = DirectCast(e.Parameter, DataList).HasMapping
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the dialog for the list's items without a server change check and without saving
    ''' afterwards.
    ''' </summary>
    Private Sub CommandBinding_Executed_DtaShow(sender As Object, e As ExecutedRoutedEventArgs)
        'Anzeigen
        Dim dta As IDataList = e.Parameter

        Dim dialog = New OptionsDialog() With {
        .Owner = Window.GetWindow(Me),
        .WindowStartupLocation = WindowStartupLocation.CenterOwner
        }

        dialog.Resources.MergedDictionaries(0).Source = Me.Resources.MergedDictionaries(0).Source
        dialog.Init(Me.Account, dta.Items, New Dictionary(Of String, Target), New List(Of DataList),
                  True, False, False, False, String.Empty, True, dta.Name, True, Nothing)

        dialog.ShowDialog()

        e.Handled = True
    End Sub

    Private Sub CommandBinding_CanExecute_DtaEdit(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False

        If e.Parameter IsNot Nothing AndAlso TypeOf e.Parameter Is IDataList Then
            e.CanExecute = Not DirectCast(e.Parameter, DataList).HasMapping
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Follows the same change check and Yes/No/Cancel handling as Button_Click_Edit, but hands the
    ''' result to ShowEditDialog.
    ''' </summary>
    Private Sub CommandBinding_Executed_DtaEdit(sender As Object, e As ExecutedRoutedEventArgs)
        Dim dta = e.Parameter

        If dta IsNot Nothing AndAlso TypeOf dta Is DataList Then
            Dim edit_dta As DataList = DirectCast(dta, DataList)
            Dim worker = New BackgroundWorker()
            AddHandler worker.DoWork, Sub(s1, e1)
                                          e1.Result = e1.Argument

                                          Dim check = TelvoliaService.HasDataListRaceCondition(Account, DirectCast(e1.Result, DataList))

                                          If Not check.Success Then
                                              Throw New Exception(check.ErrorString)
                                          End If

                                          Dim answer As MsgBoxResult

                                          If check.DataListChanged Then
                                              answer = MsgBox("Die Werteliste hat sich seit der letzten Aktualisierung geändert. Möchten Sie die neue Werteliste laden?", MsgBoxStyle.YesNoCancel, Strings.GlobalDataLists_Caption)

                                              If answer = MsgBoxResult.Yes Then
                                                  Dim current_dta = check.DataLists.First()

                                                  If Account.DataLists.Where(Function(f) f.Id = edit_dta.Id).FirstOrDefault() IsNot Nothing Then
                                                      Application.Current.Dispatcher.BeginInvoke(
                                                          Sub()
                                                              e1.Result.Name = current_dta.Name
                                                              e1.Result.ModifiedAt = current_dta.ModifiedAt
                                                              e1.Result.CreatedAt = current_dta.CreatedAt
                                                              e1.Result.Items.Clear()

                                                              For Each item As IValue In current_dta.Items
                                                                  e1.Result.Items.Add(item)
                                                              Next
                                                          End Sub)
                                                      Return
                                                  End If
                                              ElseIf answer = MsgBoxResult.Cancel Then
                                                  e1.Result = Nothing
                                              End If
                                          End If
                                      End Sub
            AddHandler worker.RunWorkerCompleted, Sub(s1, e1)
                                                      If e1.Error IsNot Nothing Then
                                                          MsgBox(e1.Error.Message, MsgBoxStyle.Critical, Strings.GlobalDataLists_Caption)
                                                          Return
                                                      End If

                                                      If e1.Result IsNot Nothing Then
                                                          ShowEditDialog(e1.Result)

                                                      End If

                                                  End Sub

            worker.RunWorkerAsync(edit_dta)
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the editor modally for the list's items. Once the editor closes, it saves the list in
    ''' the background and refilters; Nothing does nothing.
    ''' </summary>
    Private Sub ShowEditDialog(dta As DataList)
        If dta IsNot Nothing Then
            Dim dialog = New OptionsDialog() With {
                .Owner = Window.GetWindow(Me),
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            }

            dialog.Resources.MergedDictionaries(0).Source = Resources.MergedDictionaries(0).Source
            dialog.Init(Me.Account, dta.Items, New Dictionary(Of String, Target), New List(Of DataList),
                  True, False, True, False, String.Empty, True, dta.Name, False, Nothing)

            dialog.ShowDialog()

            UpdateDataLists(dta)
            HandleFilter()
        End If
    End Sub
End Class

' Edits the data-set rows and columns of one form control in a WPF DataGrid backed by an untyped
' DataTable, and writes them back into the control's Values list. Table column 0 holds permission
' user ids and column 1 the default-row flag; every further table column matches, by position, a
' grid text column whose header is a ValueJson, and the grid ends with one extra delete-button
' column. Init builds the target field list, LoadFromElement turns stored "Columns" and "Rows"
' values into grid columns and table rows, and the buttons and the file import edit that table.
' Saving runs SaveToElement on a BackgroundWorker and then raises Save_Complete or Save_Error,
' which the window handles by closing or by asking whether to close.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports DalnoFen.Interfaces
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Models
Imports DalnoFen.Types
Imports log4net
Imports Newtonsoft.Json

Partial Public Class DataSetWindow
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(DataSetWindow))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Event Save_Complete()
    Public Event Save_Error(ex As Exception)

    Public ReadOnly Property AccountUsers
        Get
            ' Sorted by UserId each time it is read; Account must be set before the getter runs.
            Return Account.Users.OrderBy(Function(f) f.UserId)
        End Get
    End Property

    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set
            _isBusy = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property
    Private _isBusy As Boolean

    ''' <summary>
    ''' Set by imports and column reordering, and reset after every save attempt, whether it failed
    ''' or not.
    ''' </summary>
    Public Property HasChanges As Boolean
        Get
            Return _hasChanges
        End Get
        Set
            _hasChanges = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasChanges"))
        End Set
    End Property
    Private _hasChanges As Boolean

    Public Property BusyContent As String
        Get
            Return _busyContent
        End Get
        Set
            _busyContent = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyContent"))
        End Set
    End Property
    Private _busyContent As String

    ''' <summary>
    ''' The first entry is always an empty string added by Init, so a column can have no target; the
    ''' rest are InputFieldName values of other controls.
    ''' </summary>
    Public Property InputFields As ObservableCollection(Of String)
        Get
            Return _input_fields
        End Get
        Set
            _input_fields = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomRows"))
        End Set
    End Property
    Private _input_fields As ObservableCollection(Of String) = New ObservableCollection(Of String)

    Public ReadOnly Property WindowTitle As String
        Get
            ' Falls back from Label to InputFieldName when the label is blank, and to an empty
            ' suffix when no element is set.
            Dim value = ""
            If Element IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(Element.Label) Then
                    value = Element.Label
                End If
                If String.IsNullOrWhiteSpace(value) Then
                    value = Element.InputFieldName
                End If
            End If
            Return "Datensatzverwaltung - " & value
        End Get
    End Property

    Public Property Element As IFormControl
        Get
            Return _element
        End Get
        Set
            _element = Value

            ' Lets WPF views bound to Values accept changes made under _itemsLock on the save
            ' worker thread; _itemsLock is created in the constructor, so the lock exists before
            ' any element is assigned.
            If _element IsNot Nothing Then
                BindingOperations.EnableCollectionSynchronization(_element.Values, _itemsLock)
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Element"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowTitle"))
        End Set
    End Property
    Private _element As IFormControl

    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property
    Private _app As WorkflowAppDesigner = New WorkflowAppDesigner

    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
        End Set
    End Property
    Private _account As Account

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _itemsLock = New Object()
    End Sub

    ''' <summary>
    ''' Shared lock for Element.Values, used both by the collection synchronization and by
    ''' SaveToElement.
    ''' </summary>
    Dim _itemsLock As Object

    ''' <summary>
    ''' Set while ComboBox_SelectionChanged puts back the previous content, so the selection change
    ''' that this causes is not checked again.
    ''' </summary>
    Private _ignore_change As Boolean = False

    Public Sub Init(account As Account, app As WorkflowAppDesigner, ByRef element As IFormControl)
        Me.Account = account
        Me.Element = element
        Me.App = app

        ' Decides which controls become targets: inside a repeat, only the children of repeat
        ' controls; otherwise only controls at the top level.
        Dim isInsideRepeat = CType(element, FormControlDesigner).IsControlInsideRepeat(app.Pages, False)

        InputFields.Add("")
        For Each page As IPage In app.Pages
            For Each formcontrol As IFormControl In page.Content
                ' Only controls with a nonzero Category are looked at, and the edited element
                ' itself is skipped so it cannot be its own target.
                For Each item As FormControlDesigner In formcontrol.FormControls.Where(Function(a As FormControlDesigner) a.Category <> 0)
                    If item.Id = element.Id Then
                        Continue For
                    End If

                    If item.Type = FormControlType.Repeat Then
                        If isInsideRepeat Then
                            ' The element is inside a repeat, so the repeat's own children are the
                            ' candidates; this inner Continue For skips only the matching child.
                            For Each item2 As FormControlDesigner In item.FormControls
                                If item2.Id = element.Id Then
                                    Continue For
                                End If
                                If item2.CanDataSet Then
                                    InputFields.Add(item2.InputFieldName)
                                End If
                            Next
                            ' A repeat control is never offered as a target itself in this mode,
                            ' so the outer loop moves on.
                            Continue For
                        End If
                    End If

                    ' Outside a repeat every candidate, repeat controls included, is added when
                    ' CanDataSet is set; inside a repeat, non-repeat controls are never added.
                    If Not isInsideRepeat AndAlso item.CanDataSet Then
                        InputFields.Add(item.InputFieldName)
                    End If
                Next
            Next
        Next

        ' The delete column must be added after loading, because LoadFromElement starts by
        ' clearing every grid column.
        LoadFromElement()


        AddDeleteRowColumn()
    End Sub

    ''' <summary>
    ''' A blank or missing message hides the busy indicator; any other text is shown and turns it
    ''' on.
    ''' </summary>
    Private Sub SetBusy(Optional message As String = "")
        If String.IsNullOrWhiteSpace(message) Then
            IsBusy = False
            Return
        End If

        BusyContent = message
        IsBusy = True
    End Sub

    Private Sub AddDeleteRowColumn()
        ' This column must stay last: new value columns are inserted at Columns.Count - 1 so they
        ' come before it.
        Dim dgtmplLoad As New DataGridTemplateColumn
        dgtmplLoad.Header = ""

        Dim ctDel As DataTemplate = Me.FindResource("deleteTemplate")
        dgtmplLoad.CellTemplate = ctDel

        dgDataSet.Columns.Add(dgtmplLoad)
    End Sub

    Private Sub LoadFromElement()
        Try
            dgDataSet.Columns.Clear()

            ' The DataTable columns hold strings; grid and table keep the same order, so value
            ' column n in the grid is table column n.
            Dim dt As New DataTable()

            dt.Columns.Add(New DataColumn("PermissionUsers"))
            dt.Columns.Add(New DataColumn("DefaultRow"))

            Dim tmpl As New DataGridTemplateColumn

            Dim tb As New TextBlock() With {.Text = "Benutzer", .ToolTip = "Nur ausgewählte Benutzer sehen den Datensatz"}
            tmpl.Header = tb

            Dim ct As DataTemplate = Me.FindResource("usersTemplate")
            tmpl.CellTemplate = ct

            dgDataSet.Columns.Add(tmpl)

            Dim tmpl2 As New DataGridTemplateColumn

            Dim tb2 = New TextBlock() With {.Text = "Standard", .ToolTip = "Zeile als Standard-Auswahl definieren"}
            tmpl2.Header = tb2

            Dim ct2 As DataTemplate = Me.FindResource("defaultTemplate")
            tmpl2.CellTemplate = ct2

            dgDataSet.Columns.Add(tmpl2)

            'New: Including DisplayIndex given by user through mouse drag'n drop
            Dim cellIndexes As New List(Of Integer)

            'First: Set binding column names

            Dim veColumns = Element.Values.Where(Function(f) f.Target = "Columns")

            If veColumns.Any Then
                Dim i As Integer = 0

                For Each value In veColumns
                    Dim tmpl3 As New DataGridTextColumn

                    Dim th2 As DataTemplate = Me.FindResource("headerTemplate")

                    tmpl3.HeaderTemplate = th2

                    ' A blank caption becomes "Spalte" plus the 1-based position among the stored
                    ' columns, e.g. the third column becomes "Spalte 3"; this is written into the
                    ' stored value itself.
                    If String.IsNullOrWhiteSpace(value.Text) Then
                        value.Text = "Spalte " & (i + 1).ToString
                    End If

                    ' The header is the ValueJson object itself, so later code can read Id,
                    ' Content and IsPreview straight from the grid column.
                    tmpl3.Header = value

                    ' The binding path is the Id as text, and the same text names the DataTable
                    ' column added below, which joins grid column and cell data.
                    tmpl3.Binding = New Binding(tmpl3.Header.Id.ToString)

                    'New: Including DisplayIndex given by user through mouse drag'n drop
                    Dim cellIndex As String = value.GetCustomData(CustomDataEnum.PersistedIndex)
                    If Not String.IsNullOrWhiteSpace(cellIndex) Then
                        Dim tmpIndex As Integer = -1
                        ' The persisted index is read back from the custom data that
                        ' dgDataSet_ColumnReordered writes; unparsable or repeated values are
                        ' ignored.
                        If Integer.TryParse(cellIndex, tmpIndex) Then
                            If Not cellIndexes.Contains(tmpIndex) Then
                                tmpl3.DisplayIndex = tmpIndex
                                cellIndexes.Add(tmpIndex)
                            End If
                        End If
                    End If



                    dgDataSet.Columns.Add(tmpl3)

                    dt.Columns.Add(New DataColumn(tmpl3.Header.Id.ToString))

                    i += 1
                Next
            End If

            ' Picks the last value column, or the Default column when there are none; the delete
            ' column does not exist yet.
            Dim lastCol = dgDataSet.Columns.LastOrDefault

            If lastCol IsNot Nothing Then
                lastCol.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
            End If

            Dim veRows = Element.Values.Where(Function(f) f.Target = "Rows")


            If veRows.Any Then
                For Each value In veRows
                    Dim dr = dt.NewRow

                    ' Row content is a JSON list of strings placed in order from table column 2,
                    ' e.g. ["x","y"] fills columns 2 and 3.
                    Dim users = JsonConvert.DeserializeObject(Of List(Of String))(value.Content)

                    Dim col As Integer = 2
                    For Each user In users
                        dr(col) = user
                        col += 1
                    Next


                    'check first customdata
                    CheckAndFixCustomData(value.CustomData)

                    dr("PermissionUsers") = IIf(String.IsNullOrWhiteSpace(value.CustomData), "", value.CustomData)
                    ' The flag is kept as the text "True" or "False" and parsed back with
                    ' Boolean.TryParse on save and in CheckBox_Checked_1.
                    dr("DefaultRow") = value.IsDefault.ToString
                    dt.Rows.Add(dr)
                Next
            End If

            Dim dv = dt.AsDataView

            dgDataSet.ItemsSource = dv
        Catch ex As Exception
            ' Any failure is only logged, so the grid can be left half built.
            _logger.Fatal("Exception while loading values from control", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only user ids found in Account.Users and joins them with commas, e.g. "u1.u9.u2" with
    ''' u9 unknown becomes "u1,u2"; a period is used as separator only when the text contains one.
    ''' Null or whitespace input is left unchanged, and a result with no known users becomes an
    ''' empty string.
    ''' </summary>
    Private Sub CheckAndFixCustomData(ByRef customData As String)
        If Not String.IsNullOrWhiteSpace(customData) Then
            'first check and repaie customData
            Dim jString = customData
            Dim newJString = ""
            Dim sepString = ","
            If jString.Contains(".") Then
                sepString = "."
            End If
            Dim users = jString.Split(sepString)
            For Each usr In users
                If Not String.IsNullOrWhiteSpace(usr) Then
                    Dim fUser = Account.Users.Where(Function(f) f.UserId = usr).FirstOrDefault
                    If fUser IsNot Nothing Then
                        newJString &= usr & ","
                    End If
                End If
            Next
            'load customData
            If Not String.IsNullOrWhiteSpace(newJString) Then
                ' Removes the trailing comma left by the join loop.
                customData = newJString.Substring(0, newJString.Length - 1)
            Else
                customData = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called on the save worker thread, so grid headers are read through the Dispatcher and every
    ''' change to Values is made under _itemsLock. The list is rebuilt from scratch: all "Columns"
    ''' values first, in table column order, then one "Rows" value per table row.
    ''' </summary>
    Private Sub SaveToElement(element As IFormControl, dg As DataGrid)
        SyncLock _itemsLock
            element.Values.Clear()
        End SyncLock

        Dim dv = CType(dg.ItemsSource, DataView)

        ' Grid index 2 is the first value column, matching table column 2 once the two fixed table
        ' columns are skipped.
        Dim col As Integer = 2
        For Each column As DataColumn In dv.Table.Columns
            If column.ColumnName = "PermissionUsers" OrElse column.ColumnName = "DefaultRow" Then
                Continue For
            End If

            Dim value As ValueJson = Nothing

            Me.Dispatcher.Invoke(Sub()
                                     value = dg.Columns(col).Header
                                 End Sub)

            ' Each column header is stored again as the column value itself, so its Id, caption,
            ' target and custom data carry over.
            If value IsNot Nothing Then
                value.Target = "Columns"
                SyncLock _itemsLock
                    element.Values.Add(value)
                End SyncLock
            End If

            col += 1
        Next

        For Each row As DataRow In dv.Table.Rows
            Dim value As New ValueJson With {.Target = "Rows"}

            If Not TypeOf (row("PermissionUsers")) Is DBNull Then
                value.CustomData = CType(row("PermissionUsers"), String)
            End If

            Dim users As New List(Of String)
            ' Cells are saved by position from column 2 on; empty cells become "" so each row
            ' keeps one entry per column.
            For j = 2 To row.ItemArray.Count - 1

                If Not TypeOf (row.ItemArray(j)) Is DBNull Then
                    users.Add(CType(row.ItemArray(j), String))
                Else
                    users.Add("")
                End If
            Next
            If Not TypeOf (row("DefaultRow")) Is DBNull Then
                Dim def = CType(row("DefaultRow"), String)
                Boolean.TryParse(def, value.IsDefault)
            End If

            ' Same JSON list format that LoadFromElement deserializes.
            value.Content = JsonConvert.SerializeObject(users)

            SyncLock _itemsLock
                element.Values.Add(value)
            End SyncLock
        Next

    End Sub

    Private Sub CloseWindow()
        Close()
    End Sub

    Private Sub HandleSaveError(ex As Exception)
        ' Answering Yes closes the window and drops the unsaved edits; No keeps the dialog open.
        If MsgBox("Fehler beim Speichern der Datensatzwerte!" & vbNewLine & ex.Message & vbNewLine & vbNewLine & "Möchten Sie den Dialog trotzdem schließen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical,
                  "Datensatzwerte speichern") = MsgBoxResult.Yes Then
            CloseWindow()
        End If
    End Sub

    ''' <summary>
    ''' Handler for the preview check box in a column header; it clears IsPreview on every other
    ''' value column, so only the checked column stays the preview.
    ''' </summary>
    Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)
        Try
            Dim dv As DataView = dgDataSet.ItemsSource

            ' The DataContext is the header ValueJson, read late-bound; its Id is compared with
            ' each column header's Id.
            Dim dc As Object = sender.DataContext

            Dim col As Integer = 2
            For Each column As DataColumn In dv.Table.Columns
                If column.ColumnName = "PermissionUsers" OrElse column.ColumnName = "DefaultRow" Then
                    Continue For
                End If

                Dim vj As ValueJson = dgDataSet.Columns.Item(col).Header

                If vj?.Id <> CType(dc.Id, Guid?) Then
                    If vj IsNot Nothing AndAlso vj.IsPreview Then
                        vj.IsPreview = False
                    End If
                End If

                col += 1
            Next

        Catch ex As Exception
            _logger.Error("Exception", ex)
            MsgBox("Fehler beim Wählen der Vorschau-Spalte!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Datensatzauswahlverwaltung")
        End Try
    End Sub

    ''' <summary>
    ''' Stops two columns from using the same target field: when another column's Content already
    ''' equals the new selection, a message is shown and the old selection comes back.
    ''' </summary>
    Private Sub ComboBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        Try
            If _ignore_change Then
                Return
            End If

            Dim dv As DataView = dgDataSet.ItemsSource

            Dim value As ValueJson = sender.DataContext

            Dim control_changed = False
            ' No removed item means the box is getting its first value, e.g. while the grid loads,
            ' so there is nothing to check; a blank choice is allowed for any number of columns.
            If e.AddedItems.Count = 0 Then
                Return
            End If
            Dim newItem As String = e.AddedItems(0)
            If e.RemovedItems.Count = 0 OrElse String.IsNullOrWhiteSpace(newItem) Then
                Return
            End If
            Dim oldItem As String = e.RemovedItems(0)

            Dim col As Integer = 2
            For Each column As DataColumn In dv.Table.Columns
                If column.ColumnName = "PermissionUsers" OrElse column.ColumnName = "DefaultRow" Then
                    Continue For
                End If

                Dim vj As ValueJson = dgDataSet.Columns.Item(col).Header

                If vj?.Id <> value.Id Then
                    If vj IsNot Nothing AndAlso vj.Content = newItem Then
                        control_changed = True
                        Exit For
                    End If
                End If

                col += 1
            Next

            If control_changed Then
                MsgBox("Der gewählte Zielbaustein ist bereits in einer anderen Spalte gewählt!", MsgBoxStyle.Critical, "Datensatzauswahlverwaltung")
                ' Putting Content back fires this handler again, which the flag turns into a
                ' no-op.
                _ignore_change = True
                value.Content = oldItem
                _ignore_change = False
            End If

        Catch ex As Exception
            _logger.Error("Exception", ex)
            MsgBox("Fehler beim Wählen des Zielbausteins!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Datensatzauswahlverwaltung")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row behind the clicked delete button; the button's DataContext is the row view.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim dv As DataView = dgDataSet.ItemsSource
        Dim dc = sender.DataContext

        dv.Table.Rows.Remove(CType(dc.Row, DataRow))
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim dv As DataView = dgDataSet.ItemsSource

        ' New rows start with no permitted users and not default; all value cells stay DBNull and
        ' are saved as "".
        Dim dr As DataRow = dv.Table.NewRow
        dr("PermissionUsers") = ""
        dr("DefaultRow") = False
        dv.Table.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' Adds an empty value column. A new GUID names both the binding path and the DataTable column,
    ''' so grid and table stay aligned.
    ''' </summary>
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Dim dv As DataView = dgDataSet.ItemsSource

        Dim colName = Guid.NewGuid.ToString

        Dim tmpl3 As New DataGridTextColumn
        Dim th2 As DataTemplate = Me.FindResource("headerTemplate")

        tmpl3.HeaderTemplate = th2

        tmpl3.Header = New ValueJson() With {.Text = "Spalte", .Target = "Columns", .IsPreview = False, .IsSearch = False}

        tmpl3.Binding = New Binding(colName)

        ' Inserted in front of the delete column, which must stay last.
        dgDataSet.Columns.Insert(dgDataSet.Columns.Count - 1, tmpl3)

        dv.Table.Columns.Add(New DataColumn(colName))
    End Sub

    ''' <summary>
    ''' Removes the value column whose header Id matches the clicked header. If it was the preview
    ''' column, the preview moves to the next value column when there is one, otherwise to the
    ''' previous value column. The grid index found is also used as the table column index.
    ''' </summary>
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Try
            Dim value As ValueJson = sender.DataContext
            Dim dv As DataView = dgDataSet.ItemsSource

            Dim col As Integer = 0
            For Each column As DataGridColumn In dgDataSet.Columns
                If TypeOf (column.Header) Is ValueJson AndAlso CType(column.Header.Id, Guid?) = value.Id Then


                    If Not CBool(column.Header.IsPreview) Then
                        Exit For
                    End If

                    ' With columns [Users, Default, A, B, Delete], deleting A at index 2 gives 5 -
                    ' 2 = 3 > 2, so B becomes the preview.
                    If dgDataSet.Columns.Count - 2 > col Then
                        dgDataSet.Columns(col + 1).Header.IsPreview = True
                        Exit For
                    Else
                        ' Deleting B at index 3 in that layout fails the first test (3 > 3 is
                        ' false), so A at index 2 becomes the preview.
                        If dgDataSet.Columns.Count > 3 AndAlso col > 0 Then
                            If TypeOf (dgDataSet.Columns(col - 1).Header) Is ValueJson Then
                                dgDataSet.Columns(col - 1).Header.IsPreview = True
                                Exit For
                            End If
                        End If

                        If dgDataSet.Columns.Count - 3 > 1 Then
                            dgDataSet.Columns(col + 1).Header.IsPreview = True
                            Exit For
                        End If
                    End If

                    Exit For
                End If

                col += 1
            Next


            ' Removing at the same index in grid and table keeps their column positions aligned.
            dgDataSet.Columns.RemoveAt(col)
            dv.Table.Columns.RemoveAt(col)
        Catch ex As Exception
            MsgBox("Fehler beim Löschen der Spalte!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Datensatzverwaltung")
        End Try

    End Sub

    Private Sub Button_Click_LoadFile(sender As Object, e As RoutedEventArgs)

        Dim btn As Button = sender

        Dim diag = New DataSetLoadExternalFileWindow
        diag.Owner = GetWindow(Me)
        diag.WindowStartupLocation = WindowStartupLocation.CenterOwner

        ' The import window gets the same first merged resource dictionary as this window.
        diag.Resources.MergedDictionaries.Item(0).Source = Me.Resources.MergedDictionaries.Item(0).Source

        For Each input_field In InputFields.ToList
            diag.Targets.Add(input_field)
        Next

        AddHandler diag.Import_Complete, AddressOf HandleImportedData

        ' A CommandParameter of "csv" opens CSV import; any other value opens Excel import.
        diag.FileType = IIf(btn.CommandParameter = "csv", ExternalFileTypeEnum.CSV, ExternalFileTypeEnum.Excel)

        diag.ShowDialog()

        diag = Nothing
    End Sub

    ''' <summary>
    ''' Called by the import window with the parsed source. Yes appends columns and rows, No first
    ''' clears everything back to the fixed columns, Cancel does nothing. A source column whose
    ''' SourceIndex is already on a grid header is not added again.
    ''' </summary>
    Private Sub HandleImportedData(data As ImportSource, hasHeaders As Boolean, hasUsers As Boolean)
        Try
            Dim msg = MsgBox("Neue Einträge hinzufügen (JA) oder bestehende Einträge überschreiben (NEIN)?",
                             MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Datensatzauswahlverwaltung")

            If msg = MsgBoxResult.Cancel Then
                Return
            End If

            Dim dv As DataView = dgDataSet.ItemsSource

            If msg = MsgBoxResult.No Then
                dv.Table.Clear()
                dv.Table.Rows.Clear()

                While dv.Table.Columns.Count > 2
                    dv.Table.Columns.RemoveAt(2)
                End While

                ' Leaves three grid columns: Users, Default and the delete column at the end.
                While dgDataSet.Columns.Count > 3
                    dgDataSet.Columns.RemoveAt(2)
                End While
            End If

            ' Number of value columns already in the table, used as the base for new persisted
            ' indexes.
            Dim users_cnt = dv.Table.Columns.Count - 2

            'New: Including DisplayIndex given by user through mouse drag'n drop
            Dim cellIndexes = data.Columns.Select(Function(f) f.Index).ToList


            Dim index As Integer = 1
            Dim cnt As Integer = 1

            ' When the source has a users column, numbering starts at 0 instead of 1.
            If hasUsers Then
                index = 0
                cnt = 0
            End If

            For Each src_col In data.Columns
                Dim exists = False
                For Each col As DataGridColumn In dgDataSet.Columns.Where(Function(f) TypeOf (f.Header) Is ValueJson)
                    Dim vj = CType(col.Header, ValueJson)

                    Dim cd = vj.GetCustomData(CustomDataEnum.SourceIndex)
                    If Not String.IsNullOrWhiteSpace(cd) Then
                        If src_col.Index = CDbl(cd) Then
                            exists = True
                            Exit For
                        End If
                    End If
                Next


                If Not exists Then
                    Dim id As Guid = Guid.NewGuid
                    Dim colName = id.ToString

                    Dim tmpl3 As New DataGridTextColumn
                    Dim th2 As DataTemplate = Me.FindResource("headerTemplate")

                    tmpl3.HeaderTemplate = th2

                    ' The caption is the source header or "Spalte" plus the source index; Content
                    ' is the target field chosen in the import window.
                    Dim vj = New ValueJson() With {.Text = IIf(hasHeaders, src_col.Column, "Spalte " & src_col.Index), .Content = src_col.Target, .IsPreview = False, .IsSearch = False}
                    vj.SetCustomData(CustomDataEnum.SourceIndex, src_col.Index)

                    ' E.g. appending to two existing value columns without a users column gives
                    ' persisted indexes 3, 4 and so on for the new columns.
                    vj.SetCustomData(CustomDataEnum.PersistedIndex, users_cnt + index)

                    tmpl3.Header = vj
                    tmpl3.Binding = New Binding(colName)

                    dgDataSet.Columns.Insert(dgDataSet.Columns.Count - 1, tmpl3)

                    dv.Table.Columns.Add(New DataColumn(colName))
                    index += 1
                End If

                cnt += 1
            Next

            'New: Check DisplayIndex
            Dim idxList As New List(Of IndexList)
            For Each col As DataGridColumn In dgDataSet.Columns.Where(Function(f) TypeOf (f.Header) Is ValueJson)
                Dim vj = CType(col.Header, ValueJson)

                Dim cdSrc = vj.GetCustomData(CustomDataEnum.SourceIndex)
                Dim cdPers = vj.GetCustomData(CustomDataEnum.PersistedIndex)
                Dim disp = col.DisplayIndex
                idxList.Add(New IndexList() With {.DisplayIndex = disp, .PersistedIndex = cdPers, .SourceIndex = cdSrc})

            Next

            If data.DataTable IsNot Nothing Then
                If data.DataTable.Rows.Count > 0 Then
                    For Each row As DataRow In data.DataTable.Rows
                        Dim dr = dv.Table.NewRow

                        ' Column 0 of the source is read as permission users only when hasUsers is
                        ' set; it goes through CheckAndFixCustomData first.
                        If hasUsers Then
                            If Not TypeOf (row(0)) Is DBNull AndAlso Not String.IsNullOrWhiteSpace(row(0)) Then
                                CheckAndFixCustomData(row(0))
                                dr("PermissionUsers") = row(0)
                            End If
                        End If

                        dr("DefaultRow") = False

                        ' Cells are copied by position from table column 2 on, in the order of
                        ' cellIndexes, whatever columns already sit at those positions.
                        Dim col = 2

                        For Each copyItem As Integer In cellIndexes
                            dr(col) = row(copyItem)
                            col += 1
                        Next

                        dv.Table.Rows.Add(dr)
                    Next
                End If
            End If

            HasChanges = True
        Catch ex As Exception
            _logger.Warn("Exception", ex)
            MsgBox("Fehler beim Importieren der Daten!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Datensatzauswahlverwaltung")
        End Try
    End Sub

    'New: Save DisplayIndex
    Private Sub dgDataSet_ColumnReordering(sender As Object, e As DataGridColumnReorderingEventArgs)
        If Not TypeOf (e.Column.Header) Is ValueJson Then
            e.Cancel = True
            Return
        End If
        HasChanges = True

    End Sub

    Private Sub CommandBinding_CanExecute_Save(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Refuses to save when there are value columns but none is marked as preview; the exception is
    ''' thrown on the worker and reaches RunWorkerCompleted as its Error. Grid columns are created
    ''' on the UI thread, so the worker reads them through the Dispatcher.
    ''' </summary>
    Private Sub CommandBinding_Executed_Save(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        SetBusy("Datensatzwerte werden gespeichert")

        Dim bg As New System.ComponentModel.BackgroundWorker

        AddHandler bg.DoWork, Sub(ss, ee)

                                  Dim dg As DataGrid = ee.Argument
                                  Dim dv As DataView = dg.ItemsSource

                                  'check for preview-rows (if more than no rowname is entered)

                                  Dim col As Integer = 0
                                  Dim containsPreview As Boolean = False
                                  ' The loop walks table columns by index and reads the grid
                                  ' column at the same index; the fixed columns have no ValueJson
                                  ' header and are skipped.
                                  For Each column As DataColumn In dv.Table.Columns
                                      Dim value As ValueJson = Nothing


                                      Me.Dispatcher.Invoke(Sub()
                                                               If TypeOf (dg.Columns.Item(col).Header) Is ValueJson Then
                                                                   value = CType(dg.Columns.Item(col).Header, ValueJson)
                                                               End If

                                                           End Sub)

                                      If value IsNot Nothing Then
                                          If value.IsPreview Then
                                              containsPreview = True
                                              Exit For
                                          End If
                                      End If

                                      col += 1
                                  Next

                                  ' More than two table columns means at least one value column
                                  ' exists.
                                  If Not containsPreview AndAlso dv.Table.Columns.Count > 2 Then
                                      Throw New Exception("Keine Vorschau-Spalte gewählt!")
                                  End If

                                  SaveToElement(Element, dg)
                              End Sub

        ' Runs on the UI thread because the worker was started from it; the events lead to
        ' CloseWindow or HandleSaveError through the handlers added on Loaded.
        AddHandler bg.RunWorkerCompleted, Sub(ss, ee)

                                              If ee.Error IsNot Nothing Then
                                                  _logger.Warn("Exception", ee.Error)
                                                  RaiseEvent Save_Error(ee.Error)
                                              Else
                                                  RaiseEvent Save_Complete()
                                              End If

                                              HasChanges = False
                                              SetBusy()
                                          End Sub

        bg.RunWorkerAsync(dgDataSet)
    End Sub

    ''' <summary>
    ''' Handler for the default check box of a row: clears the first other row flagged as default
    ''' and stops, which keeps a single default row as long as there was at most one before.
    ''' </summary>
    Private Sub CheckBox_Checked_1(sender As Object, e As RoutedEventArgs)
        'Uncheck all other rows as default

        Dim dv As DataView = dgDataSet.ItemsSource
        ' The DataContext is the row view, so .Row gives the DataRow being edited.
        Dim row As DataRow = sender.DataContext.Row

        For Each dr As DataRow In dv.Table.Rows
            If dr Is row Then
                Continue For
            End If

            Dim isdefault = False
            If Not TypeOf (dr("DefaultRow")) Is DBNull Then
                Boolean.TryParse(CType(dr("DefaultRow"), String), isdefault)
            End If

            If isdefault Then
                dr("DefaultRow") = "False"
                Return
            End If

        Next

    End Sub

    Private Sub Button_Click_Close(sender As Object, e As RoutedEventArgs)
        ' Closing always goes through save; the window closes only when Save_Complete fires or the
        ' user confirms after an error.
        CommandBinding_Executed_Save(Me, Nothing)
    End Sub


    ''' <summary>
    ''' Handlers are added when the window loads and removed when it closes.
    ''' </summary>
    Private Sub DataSetWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler Save_Complete, AddressOf CloseWindow
        AddHandler Save_Error, AddressOf HandleSaveError
    End Sub

    Private Sub DataSetWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler Save_Complete, AddressOf CloseWindow
        RemoveHandler Save_Error, AddressOf HandleSaveError
    End Sub

    Private Sub dgDataSet_ColumnDisplayIndexChanged(sender As Object, e As DataGridColumnEventArgs)

    End Sub


    'New: Save DisplayIndex
    Private Sub dgDataSet_ColumnReordered(sender As Object, e As DataGridColumnEventArgs)
        For Each col As DataGridColumn In dgDataSet.Columns
            If TypeOf (col.Header) Is ValueJson Then
                CType(col.Header, ValueJson).SetCustomData(CustomDataEnum.PersistedIndex, col.DisplayIndex)
            End If
        Next
    End Sub

End Class

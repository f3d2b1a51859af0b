' A WPF dialog lets the user pick an Excel, CSV or text file and read it into a DataTable with
' DataImportService on a BackgroundWorker. For each column of that table it builds an
' ImportSourceColumn with a short preview. The user then selects columns and assigns targets. The
' Import command is enabled only when a file name is set, at least one column is selected and no
' two columns share a non-empty target. On import, unselected columns are dropped, Import_Complete
' is raised and the window closes with DialogResult True. ImportSource.Columns is filled on the
' worker thread and read by bindings on the UI thread, so every change to it is guarded by one
' shared lock object.
Imports System.ComponentModel
Imports log4net
Imports System.Data
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Collections.ObjectModel
Imports Telvolia.SeltaVia.App.Core.Model

Partial Public Class DataSetLoadExternalFileWindow
    Implements INotifyPropertyChanged
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(DataSetLoadExternalFileWindow))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised only from CommandBinding_Executed_Import, after the unselected columns have been
    ''' removed, so handlers receive the selected columns only.
    ''' </summary>
    Public Event Import_Complete(ByVal data As ImportSource, ByVal hasHeaders As Boolean, ByVal hasUsers As Boolean)

    ''' <summary>
    ''' The service is created on first access of ImportService, which in practice happens inside
    ''' the worker's DoWork when the Processing handler is attached.
    ''' </summary>
    Private _import_service As System.Lazy(Of DataImportService) _
        = New System.Lazy(Of DataImportService)

    Private _isSelectable As Boolean = True

    ''' <summary>
    ''' Set to False after a file loads without error; the setter raises PropertyChanged only when
    ''' the value actually changes.
    ''' </summary>
    Public Property IsSelectable As Boolean
        Get
            Return _isSelectable
        End Get
        Set(value As Boolean)
            If value = Me._isSelectable Then Return
            Me._isSelectable = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelectable"))
        End Set
    End Property

    ''' <summary>
    ''' The setter also raises CsvVisibility because that property is computed from FileType and has
    ''' no setter of its own.
    ''' </summary>
    Private _filetype As ExternalFileTypeEnum = ExternalFileTypeEnum.Excel
    ''' <summary>
    ''' Selected file type to import
    ''' </summary>
    ''' <returns></returns>
    Public Property FileType As ExternalFileTypeEnum
        Get
            Return _filetype
        End Get
        Set(value As ExternalFileTypeEnum)
            _filetype = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileType"))
            'CsvVisibility depends on filetype
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CsvVisibility"))
        End Set
    End Property

    ''' <summary>
    ''' Handling import of external file (excel, csv, txt) or external db-table 
    ''' </summary>
    ''' <returns></returns>
    Private ReadOnly Property ImportService As DataImportService
        Get
            Return _import_service.Value
        End Get
    End Property


    Private _isBusy As Boolean
    ''' <summary>
    ''' If true screen disabled
    ''' </summary>
    ''' <returns></returns>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(ByVal value As Boolean)
            _isBusy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property

    Private _busyContent As String
    ''' <summary>
    ''' Busymessage
    ''' </summary>
    ''' <returns></returns>
    Public Property BusyContent As String
        Get
            Return _busyContent
        End Get
        Set(ByVal value As String)
            _busyContent = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyContent"))
        End Set
    End Property

    Private _targets As New ObservableCollection(Of String)
    Public Property Targets As ObservableCollection(Of String)
        Get
            Return _targets
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _targets = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Targets"))
        End Set
    End Property

    ''' <summary>
    ''' Collection synchronization is registered in the constructor for the Columns of this initial
    ''' instance only; a new instance assigned through the setter is not registered.
    ''' </summary>
    Private _importSource As ImportSource = New ImportSource
    Public Property ImportSource As ImportSource
        Get
            Return _importSource
        End Get
        Set(value As ImportSource)
            _importSource = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ImportSource"))
        End Set
    End Property


    Private _filename As String
    Public Property Filename As String
        Get
            Return _filename
        End Get
        Set(value As String)
            _filename = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Filename"))
        End Set
    End Property

    Private _hasHeaders As Boolean

    Public Property HasHeaders As Boolean
        Get
            Return _hasHeaders
        End Get
        Set(value As Boolean)
            If value = Me._hasHeaders Then Return
            Me._hasHeaders = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasHeaders"))
        End Set
    End Property

    'first column contains user information (e.g. user_id)
    Private _hasUsers As Boolean
    ''' <summary>
    ''' When True, the DataTable column at index 0 gets no ImportSourceColumn entry.
    ''' </summary>
    Public Property HasUsers As Boolean
        Get
            Return _hasUsers
        End Get
        Set(value As Boolean)
            _hasUsers = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasUsers"))
        End Set
    End Property

    ''' <summary>
    ''' Only the first character is used when reading a CSV file; an empty or whitespace value makes
    ''' the load fail with an error message.
    ''' </summary>
    Private _delimiter As String = ","

    Public Property Delimiter As String
        Get
            Return _delimiter
        End Get
        Set(value As String)
            _delimiter = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Delimiter"))
        End Set
    End Property

    ''' <summary>
    ''' Taken by SyncLock around every change to ImportSource.Columns on the worker thread, and
    ''' handed to WPF so bindings lock the same object while they read the collection.
    ''' </summary>
    Private _itemsLock As Object

    ''' <summary>
    ''' Determine visibility for csv-settings
    ''' </summary>
    Public ReadOnly Property CsvVisibility As System.Windows.Visibility
        Get
            If FileType = ExternalFileTypeEnum.CSV Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Sub New()

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Initialisiere Grundeinstellungen in der InitializeComponent()-Aufruf folgenden.
        'Spaltenbindung an ImportSource.columns
        Me._itemsLock = New Object()
        ' Must run after InitializeComponent and before any load, so that a worker thread can
        ' change Columns while the UI is bound to it.
        BindingOperations.EnableCollectionSynchronization(ImportSource.Columns, _itemsLock)

    End Sub

    ''' <summary>
    ''' Open filedialog to load data table from excel or csv
    ''' </summary>
    Private Sub Button_Click_SelectFile(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The extension filter follows FileType; any type other than Excel or CSV falls back to
        ' the .txt filter.
        Using f As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
            If FileType = ExternalFileTypeEnum.Excel Then
                f.Filter = "Excel-Datei (*.xlsx)|*.xlsx"
                f.DefaultExt = ".xlsx"

            ElseIf FileType = ExternalFileTypeEnum.CSV Then
                f.Filter = "CSV-Datei (*.csv)|*.csv"
                f.DefaultExt = ".csv"

            Else
                f.Filter = "TextDatei (*.txt)|*.txt"
                f.DefaultExt = ".txt"
            End If

            If f.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' The chosen name is lower-cased before the extension check, so "DATA.XLSX"
                ' passes; a name that does not match returns silently and leaves Filename and the
                ' column list unchanged.
                If Not f.FileName.ToLower().EndsWith(f.DefaultExt) Then

                    Return
                End If

                Me.Filename = f.FileName

                'validate import file and fill column collection                
                CreateDataSource()

            End If
        End Using
    End Sub
    ''' <summary>
    ''' Show importing state
    ''' </summary>
    ''' <param name="current_row"></param>
    ''' <param name="rows"></param>
    Private Sub HandleImportProcessing(current_row As Integer, rows As Integer)
        ' Shows progress as busy text, for example current_row 3 and rows 10 give "Lese Zeile 3
        ' von 10".
        Me.SetBusy(String.Format("Lese Zeile {0} von {1}", current_row, rows))
    End Sub

    ''' <summary>
    ''' Create datetable and datasource
    ''' </summary>
    Private Sub CreateDataSource()
        ' The busy state is set on the calling thread before the worker starts, and it is cleared
        ' again in RunWorkerCompleted.
        Me.SetBusy("Dateiinhalt wird gelesen")

        Dim backgroundWorker = New BackgroundWorker
        'background - load process
        AddHandler backgroundWorker.DoWork,
            Sub(sender As Object, e As DoWorkEventArgs)
                'Handle process processing event
                AddHandler ImportService.Processing, AddressOf HandleImportProcessing

                'clear previous data and columns
                SyncLock _itemsLock
                    ' The results of an earlier load are cleared first, so a second file replaces
                    ' the columns instead of appending to them.
                    ImportSource.Columns.Clear()
                End SyncLock
                ImportSource.DataTable = Nothing

                Dim dt As DataTable = Nothing

                If FileType = ExternalFileTypeEnum.Excel Then
                    dt = ImportService.ExcelToDataTable(Filename, HasHeaders)
                ElseIf FileType = ExternalFileTypeEnum.CSV Then
                    ' The exception ends DoWork and reaches RunWorkerCompleted as e.Error, where
                    ' it is logged and shown to the user.
                    If (String.IsNullOrWhiteSpace(Me.Delimiter)) Then Throw New Exception("Keine Spaltentrenner angegeben!")
                    ' CChar keeps only the first character, so a delimiter of "; " reads as ';'.
                    dt = ImportService.CsvToDataTable(Filename, HasHeaders, CChar(Me.Delimiter))
                End If

                ' For a file type that is neither Excel nor CSV, dt stays Nothing and no columns
                ' are built.
                If Not dt Is Nothing Then
                    ImportSource.DataTable = dt

                    Dim i As Integer = 0
                    For Each col As DataColumn In dt.Columns
                        Dim preview As String = ""
                        ' The preview joins the first two values with a space, for example "Anna"
                        ' and "Ben" give "Anna Ben"; one row gives that single value and an empty
                        ' table gives "".
                        If dt.Rows.Count > 1 Then
                            preview = dt.Rows(0).Item(i) & " " & dt.Rows(1).Item(i)
                        ElseIf dt.Rows.Count = 1 Then
                            preview = dt.Rows(0).Item(i)
                        End If
                        'Add newly created ImportSourceColumn
                        If (Me.HasUsers AndAlso i > 0) OrElse (Not Me.HasUsers) Then
                            SyncLock _itemsLock
                                ImportSource.Columns.Add(New ImportSourceColumn With {
                                         .Column = col.ColumnName,
                                         .Index = i,
                                         .Preview = preview,
                                         .Selected = True}
                                        )
                            End SyncLock
                        End If
                        ' i is incremented for every column, including the skipped one, so Index
                        ' values stay unique and match dt.Columns.
                        i += 1
                    Next
                End If
            End Sub

        'background - finished
        AddHandler backgroundWorker.RunWorkerCompleted,
            Sub(sender As Object, e As RunWorkerCompletedEventArgs)

                ' BackgroundWorker raises this on the thread that called RunWorkerAsync, so the
                ' UI-bound properties can be set here directly.
                If e.Error IsNot Nothing Then
                    _logger.Warn("Exception", e.Error)
                    MsgBox("Fehler beim Laden des Dateiinhaltes!" & vbCrLf & e.Error.Message, MsgBoxStyle.Critical, "Load file")
                Else
                    ' On an error IsSelectable stays True, so the user can change the settings and
                    ' choose a file again.
                    Me.IsSelectable = False
                End If

                'Remove processing event
                RemoveHandler ImportService.Processing, AddressOf HandleImportProcessing

                ' The busy state is cleared on success and on error alike; the Processing handler
                ' is removed first, so repeated loads do not stack up handlers.
                Me.SetBusy("")
            End Sub

        backgroundWorker.RunWorkerAsync()

    End Sub

    Private Sub Button_Click_Cancel(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only if ImportSourceColumn.Target is filled and unique field
    ''' </summary>
    Private Sub CommandBinding_CanExecute_Import(ByVal sender As System.Object,
        ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        'check for unique targets
        Dim targets = Me.ImportSource.Columns _
                      .Where(Function(f) Not String.IsNullOrWhiteSpace(f.Target)) _
                      .GroupBy(Function(f) f.Target)
        ' Targets are grouped by exact string equality, so two columns both targeting "Name"
        ' disable the command, while "Name" and "name" do not.
        Dim hasDuplicateTargets = targets.Where(Function(g) g.Count > 1).Any()

        ' And binds tighter than AndAlso here, so the condition reads as: a file name is set,
        ' ImportSource exists, and at least one column is selected with no duplicate targets.
        e.CanExecute = Not String.IsNullOrWhiteSpace(Me.Filename) _
                         AndAlso Me.ImportSource IsNot Nothing _
                         AndAlso Me.ImportSource.Columns.Where(Function(c) c.Selected).Any() _
                         And Not hasDuplicateTargets

    End Sub

    ''' <summary>
    ''' Import
    ''' </summary>
    Private Sub CommandBinding_Executed_Import(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        'remove not selected columns
        Dim notused = From c In Me.ImportSource.Columns
                      Where Not c.Selected
                      Select c.Index
        ' The indices are copied to a list first because the query reads Columns, which the loop
        ' below modifies.
        Dim notusedList As List(Of Integer) = notused.ToList
        For Each index As Integer In notusedList
            ' Columns are looked up by Index, which is unique per entry because CreateDataSource
            ' gives each DataColumn position its own value.
            Dim item = Me.ImportSource.Columns.Where(Function(c) c.Index = index).FirstOrDefault
            If item IsNot Nothing Then
                Me.ImportSource.Columns.Remove(item)
            End If
        Next

        ' The event is raised before the dialog result is set, so handlers run while the window is
        ' still open.
        RaiseEvent Import_Complete(Me.ImportSource, Me.HasHeaders, Me.HasUsers)
        ' True tells a ShowDialog caller that the import completed; cancelling closes the window
        ' without setting it.
        Me.DialogResult = True
        Me.Close()
    End Sub



    ''' <summary>
    ''' Set busystate
    ''' </summary>
    ''' <param name="message"></param>
    Private Sub SetBusy(Optional ByVal message As String = "")
        ' An empty or whitespace message only clears IsBusy and leaves the old BusyContent in
        ' place.
        If String.IsNullOrWhiteSpace(message) Then
            Me.IsBusy = False
        Else
            Me.BusyContent = message
            Me.IsBusy = True
        End If
    End Sub


End Class

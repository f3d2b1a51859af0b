' Lets the user load an Excel or CSV file as a preview table and append two chosen columns of
' every row, as text and content values, to a collection supplied by the caller. Init hands over
' the target collection. The Load command reads the file through the import service and fills
' Columns with a blank entry followed by one name per table column. The Import command maps the
' two selected column indices onto each row and then closes the window. _success_preview allows
' importing only after a load has completed.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Services
Imports Microsoft.Win32

Public Class OptionsImportDialog
    Inherits Window
    Implements INotifyPropertyChanged

#Region " Private fields "

    Private Shared _logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(OptionsImportDialog))
    ''' <summary>
    ''' The import service is created only on first access through ImportService.
    ''' </summary>
    Private _import_service As New Lazy(Of DataImportService)()
    ''' <summary>
    ''' Set only once a load has built the column list, and reset at the start of each load, so a
    ''' failed load keeps Import disabled.
    ''' </summary>
    Private _success_preview As Boolean = False
    Private _data_table As DataTable = Nothing
    Private _options As ObservableCollection(Of DalnoFen.Interfaces.BriteNex.IValue)
    Private _filename As String
    Private _has_headers As Boolean = True
    Private _delimiter As String = ","
    Private _columns As New ObservableCollection(Of String)
    ''' <summary>
    ''' These are indices into Columns, where -1 means nothing is chosen. Index 0 is the blank
    ''' entry, so index n maps to DataTable column n-1.
    ''' </summary>
    Private _column_text As Integer = -1
    Private _column_value As Integer = -1

#End Region

#Region " Ctor "

    Public Sub New()
        Me.InitializeComponent()
    End Sub

#End Region

#Region " Properties / INotifyPropertyChanged "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private ReadOnly Property ImportService As DataImportService
        Get
            Return Me._import_service.Value
        End Get
    End Property

    Public Property DataTable() As DataTable
        Get
            Return Me._data_table
        End Get
        Set(value As DataTable)
            Me._data_table = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DataTable"))
        End Set
    End Property
    Public Property Options() As ObservableCollection(Of DalnoFen.Interfaces.BriteNex.IValue)
        Get
            Return Me._options
        End Get
        Set(value As ObservableCollection(Of DalnoFen.Interfaces.BriteNex.IValue))
            Me._options = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Options"))
        End Set
    End Property
    Public Property Filename() As String
        Get
            Return Me._filename
        End Get
        Set(value As String)
            Me._filename = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Filename"))
        End Set
    End Property
    Public Property HasHeaders() As Boolean
        Get
            Return Me._has_headers
        End Get
        Set(value As Boolean)
            Me._has_headers = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasHeaders"))
        End Set
    End Property
    Public Property Delimiter() As String
        Get
            Return Me._delimiter
        End Get
        Set(value As String)
            Me._delimiter = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Delimiter"))
        End Set
    End Property
    Public Property Columns() As ObservableCollection(Of String)
        Get
            Return Me._columns
        End Get
        Set(value As ObservableCollection(Of String))
            Me._columns = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Columns"))
        End Set
    End Property
    Public Property ColumnText() As Integer
        Get
            Return Me._column_text
        End Get
        Set(value As Integer)
            Me._column_text = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ColumnText"))
        End Set
    End Property
    Public Property ColumnValue() As Integer
        Get
            Return Me._column_value
        End Get
        Set(value As Integer)
            Me._column_value = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ColumnValue"))
        End Set
    End Property

#End Region

#Region " Eventhandler "

    Private Sub CommandBinding_CanExecute_Import(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Import needs a completed preview and a real column for both text and value. Neither -1
        ' nor the blank entry at index 0 qualifies.
        e.CanExecute = _success_preview AndAlso ColumnText > 0 AndAlso ColumnValue > 0
        e.Handled = True
    End Sub

    Private Sub CommandBinding_Executed_Import(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Each row becomes one value appended to Options. For example, ColumnText = 2 reads
            ' row.Item(1), the table's second column. DBNull cells become empty strings.
            For Each row As DataRow In Me.DataTable.Rows
                Dim value As New Model.ValueJson()
                If Not IsDBNull(row.Item(Me.ColumnText - 1)) Then
                    value.Text = CType(row.Item(Me.ColumnText - 1), String)
                Else
                    value.Text = String.Empty
                End If
                If Me.ColumnValue >= 0 Then
                    If Not IsDBNull(row.Item(Me.ColumnValue - 1)) Then
                        value.Content = CType(row.Item(Me.ColumnValue - 1), String)
                    Else
                        value.Content = String.Empty
                    End If
                End If
                Me.Options.Add(value)
            Next
            e.Handled = True
            ' The window closes only after every row was added. On an exception, rows already
            ' added stay in Options and the dialog stays open.
            Me.Close()
        Catch ex As Exception
            _logger.Error("Exception", ex)
            MsgBox("Fehler beim Importieren der Werteliste.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Werteliste importieren")
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute_Load(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Not String.IsNullOrWhiteSpace(Me.Filename)
    End Sub

    Private Sub CommandBinding_Executed_Load(sender As Object, e As ExecutedRoutedEventArgs)
        _success_preview = False
        ' The column list is rebuilt from scratch, and the leading empty string is the "no column"
        ' choice at index 0.
        Me.Columns.Clear()
        Me.Columns.Add(String.Empty)
        Try
            If Me.btnExcel.IsChecked Then
                Me.DataTable = Me.ImportService.ExcelToDataTable(Me.Filename, False)
            Else
                ' Only the first character of Delimiter is passed as the separator.
                Me.DataTable = Me.ImportService.CsvToDataTable(Me.Filename, Me.HasHeaders, CChar(Me.Delimiter))
            End If
            ' Unnamed columns get a 1-based label. For example, a blank-named third column shows
            ' as "Spalte 3".
            Dim column As Integer = 1
            For Each c As DataColumn In Me.DataTable.Columns
                If Not String.IsNullOrWhiteSpace(c.ColumnName) Then
                    Me.Columns.Add(c.ColumnName)
                Else
                    Me.Columns.Add("Spalte " & column.ToString())
                End If
                column += 1
            Next

            _success_preview = True
            ' Selections are cleared, so the user must pick columns for the new file before Import
            ' becomes enabled.
            Me.ColumnText = -1
            Me.ColumnValue = -1
        Catch ex As Exception
            ' On failure _success_preview stays False, so Import remains disabled.
            MsgBox("Fehler beim Importieren!", MsgBoxStyle.Critical)
        End Try

        e.Handled = True
    End Sub

    Private Sub OptionsImportDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The CSV options panel starts hidden, as in Excel mode.
        Me.panelCsv.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Makes the two toggle buttons an exclusive pair. The clicked one is forced checked so a
    ''' second click cannot uncheck it, the other is unchecked, and the CSV panel is shown only in
    ''' CSV mode.
    ''' </summary>
    Private Sub ToggleButton_Click_Mode(sender As Object, e As RoutedEventArgs)
        Dim b As ToggleButton = sender
        Select Case b.CommandParameter
            Case "csv"
                Me.panelCsv.Visibility = Visibility.Visible
                b.IsChecked = True
                Me.btnExcel.IsChecked = False
            Case "excel"
                Me.panelCsv.Visibility = Visibility.Collapsed
                b.IsChecked = True
                Me.btnCsv.IsChecked = False
        End Select
        b = Nothing
    End Sub

    Private Function IsExcel() As Boolean
        Return Me.btnExcel.IsChecked.Value
    End Function

    Private Sub Button_Click_SelectFile(sender As Object, e As RoutedEventArgs)
        Using ofd As New System.Windows.Forms.OpenFileDialog()
            If Me.IsExcel Then
                ofd.Filter = "Excel-Datei (*.xlsx)|*.xlsx"
                ofd.DefaultExt = ".xlsx"
            Else
                ofd.Filter = "CSV-Datei (*.csv)|*.csv"
                ofd.DefaultExt = ".csv"
            End If
            ' A chosen file whose lowercased name lacks the expected extension is ignored and
            ' Filename keeps its old value. For example, "List.XLSX" is accepted in Excel mode.
            If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If Not ofd.FileName.ToLower().EndsWith(ofd.DefaultExt) Then
                    Exit Sub
                End If
                Me.Filename = ofd.FileName
            End If
        End Using
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Stores the caller's collection itself, so values appended on import appear there directly.
    ''' </summary>
    Public Sub Init(ByRef options As ObservableCollection(Of DalnoFen.Interfaces.BriteNex.IValue))
        Me.Options = options
    End Sub

#End Region


End Class

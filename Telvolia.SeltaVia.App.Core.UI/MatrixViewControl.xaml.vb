' Renders a read-only matrix preview by splitting one values collection into row items and column
' items through two filtered views, then rebuilding gridMatrix with a header row, a label column
' and a disabled radio button in every cell. Init must run first: it stores the layout, builds
' both views, hooks their change events to a 500 ms one-shot timer and draws once. The timer
' debounces bursts of changes into one redraw, which is marshalled to the UI dispatcher because
' the timer fires on a worker thread. All colours are bindings to Layout properties through
' ColorToSolidBrushConverter, so colour changes apply without a redraw.
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media.Animation
Imports DalnoFen.Types
Imports DalnoFen.Interfaces.BriteNex
Imports Telvolia.SeltaVia.App.Core.Model

''' <summary>
''' The setters raise PropertyChanged so that anything bound to Rows, Columns or Layout sees a
''' replaced instance.
''' </summary>
Public Class MatrixViewControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' rows
    Private _rows As ListCollectionView

    Public Property Rows As ListCollectionView
        Get
            Return _rows
        End Get
        Set(ByVal value As ListCollectionView)
            _rows = value
            ' Raised on every assignment, even when the same view is assigned again.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Rows)))
        End Set
    End Property

    ' columns
    Private _columns As ListCollectionView

    Public Property Columns As ListCollectionView
        Get
            Return _columns
        End Get
        Set(ByVal value As ListCollectionView)
            _columns = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Columns)))
        End Set
    End Property

    ' layout
    Private _layout As ILayout

    Public Property Layout As ILayout
        Get
            Return _layout
        End Get
        Set(ByVal value As ILayout)
            _layout = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Layout)))
        End Set
    End Property

    ' constructor
    Public Sub New()
        InitializeComponent()
    End Sub

    ' initialization
    Public Sub Init(element As FormControlDesigner, layout As ILayout)

        ' layout
        Me.Layout = layout

        ' timer
        _timer.AutoReset = False

        ' rows/columns collection
        Dim rowsCollectionView As ICollectionView = New CollectionViewSource With {.Source = element.Values}.View
        ' Each CollectionViewSource builds its own view over element.Values, so the row and column
        ' filters stay separate even though both views read the same list.
        Dim columnsCollectionView As ICollectionView = New CollectionViewSource With {.Source = element.Values}.View

        ' The cast requires element.Values to be a list, so that the view is a ListCollectionView;
        ' any other view type makes CType throw here.
        Rows = CType(rowsCollectionView, ListCollectionView)
        Rows.Filter = AddressOf RowFilter
        Columns = CType(columnsCollectionView, ListCollectionView)
        Columns.Filter = AddressOf ColumnFilter

        ' track changes
        AddHandler rowsCollectionView.CollectionChanged, Sub()
                                                             ' Changes only trigger a redraw when the layout has
                                                             ' a predefined design, and this check reads the
                                                             ' captured layout argument, not the Layout property.
                                                             ' Stopping and restarting the timer debounces the
                                                             ' redraw: five changes 100 ms apart give one redraw
                                                             ' 500 ms after the last change.
                                                             If layout.PredefinedDesign <> Design.None Then
                                                                 If _timer.Enabled Then _timer.Stop()
                                                                 _timer.Start()
                                                             End If
                                                         End Sub
        AddHandler columnsCollectionView.CollectionChanged, Sub()
                                                                If layout.PredefinedDesign <> Design.None Then
                                                                    If _timer.Enabled Then _timer.Stop()
                                                                    _timer.Start()
                                                                End If
                                                            End Sub

        ' draw grid
        DrawGrid()

    End Sub

    ' row/column filter
    Private Function RowFilter(item As Object) As Boolean
        ' Items whose Target is neither "Rows" nor "Columns" appear in neither view, and a
        ' non-ValueJson item makes CType throw while the view filters.
        Return CType(item, ValueJson).Target = "Rows"
    End Function

    Private Function ColumnFilter(item As Object) As Boolean
        Return CType(item, ValueJson).Target = "Columns"
    End Function

#Region "Timer"

    ' timer to track changes
    Private WithEvents _timer As New Timers.Timer(500)

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so gridMatrix is only touched
    ''' inside BeginInvoke. Any exception from the redraw is caught and discarded there.
    ''' </summary>
    Private Sub _timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _timer.Elapsed
        ' stop timer
        _timer.Stop()
        ' ui dispatcher
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       Try

                                                           ' draw grid
                                                           Me.DrawGrid()

                                                       Catch ex As Exception
                                                       End Try
                                                   End Sub)
    End Sub
#End Region


#Region "Draw Grid"

    ''' <summary>
    ''' Children are cleared once here, while each draw method resets only its own definitions. With
    ''' 3 columns and 2 rows this builds 4 column definitions, 3 row definitions and 3 headers + 2
    ''' labels + 6 cells = 11 children.
    ''' </summary>
    Private Sub DrawGrid()
        gridMatrix.Children.Clear()
        DrawColumns()
        DrawRows()
    End Sub

    Private Sub DrawColumns()

        gridMatrix.ColumnDefinitions.Clear()
        ' The Auto column 0 holds the row labels, so column headers start at index 1.
        gridMatrix.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)})

        If Columns Is Nothing Then Exit Sub

        ' Counts are taken from the filtered view, so only items that pass ColumnFilter get a
        ' column.
        Dim iColumnsCount As Integer = Columns.Count

        For k = 1 To iColumnsCount

            gridMatrix.ColumnDefinitions.Add(New ColumnDefinition)

            Dim txt As New TextBlock()
            txt.TextWrapping = TextWrapping.Wrap
            txt.HorizontalAlignment = HorizontalAlignment.Center

            Dim bindingTxt As New System.Windows.Data.Binding("Text")
            ' The header binds to the item's Text, so renaming a value updates the header without
            ' a redraw.
            bindingTxt.Source = Columns(k - 1)
            txt.SetBinding(TextBlock.TextProperty, bindingTxt)

            ' font color1
            Dim bindingForeground_1 As New System.Windows.Data.Binding("SchemaFontColor1")
            bindingForeground_1.Source = Layout
            bindingForeground_1.Converter = New ColorToSolidBrushConverter
            bindingForeground_1.Mode = BindingMode.OneWay

            ' background - color 1
            Dim bindingBackground_1 As New System.Windows.Data.Binding("SchemaColor1")
            bindingBackground_1.Source = Layout
            bindingBackground_1.Converter = New ColorToSolidBrushConverter
            bindingBackground_1.Mode = BindingMode.OneWay

            txt.SetBinding(TextBlock.ForegroundProperty, bindingForeground_1)
            txt.Margin = New Thickness(0, 4, 0, 4)

            Dim grd As New Grid()
            grd.SetBinding(Panel.BackgroundProperty, bindingBackground_1)
            grd.Children.Add(txt)
            ' Column k matches the ColumnDefinition added in this iteration, because definition 0
            ' is the label column.
            grd.SetValue(Grid.ColumnProperty, k)
            gridMatrix.Children.Add(grd)

        Next

    End Sub

    Private Sub DrawRows()

        gridMatrix.RowDefinitions.Clear()
        ' The Auto row 0 is left to the column headers drawn by DrawColumns.
        gridMatrix.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Auto)})

        If Rows Is Nothing Then Exit Sub

        Dim iRowsCount As Integer = Rows.Count

        For k = 1 To iRowsCount

            gridMatrix.RowDefinitions.Add(New RowDefinition)

            Dim grdRow As New Grid()

            Dim txt As New TextBlock()
            txt.TextWrapping = TextWrapping.Wrap
            Dim bindingTxt As New System.Windows.Data.Binding("Text")
            bindingTxt.Source = Rows(k - 1)
            txt.SetBinding(TextBlock.TextProperty, bindingTxt)

            txt.VerticalAlignment = VerticalAlignment.Bottom
            grdRow.Children.Add(txt)

            txt.Margin = New Thickness(4)

            ' The label grid has no column set, so it sits in column 0 of row k.
            grdRow.SetValue(Grid.RowProperty, k)
            gridMatrix.Children.Add(grdRow)

            ' foreground - color3
            Dim bindingForeground_3 As New System.Windows.Data.Binding("SchemaFontColor3")
            bindingForeground_3.Source = Layout
            bindingForeground_3.Converter = New ColorToSolidBrushConverter
            bindingForeground_3.Mode = BindingMode.OneWay

            txt.SetBinding(TextBlock.ForegroundProperty, bindingForeground_3)

            ' background - color3
            Dim bindingBackground_3 As New System.Windows.Data.Binding("SchemaColor3")
            bindingBackground_3.Source = Layout
            bindingBackground_3.Converter = New ColorToSolidBrushConverter
            bindingBackground_3.Mode = BindingMode.OneWay

            grdRow.SetBinding(Panel.BackgroundProperty, bindingBackground_3)

            ' background - color2
            Dim bindingBackground_2 As New System.Windows.Data.Binding("SchemaColor2")
            bindingBackground_2.Source = Layout
            bindingBackground_2.Converter = New ColorToSolidBrushConverter
            bindingBackground_2.Mode = BindingMode.OneWay

            ' This second SetBinding replaces the SchemaColor3 binding on odd rows: rows 1 and 3
            ' use SchemaColor2, and row 2 keeps SchemaColor3.
            If k Mod 2 <> 0 Then grdRow.SetBinding(Panel.BackgroundProperty, bindingBackground_2)

            ' One cell is created per column for each row, so the cell count is rows × columns.
            For m = 1 To Columns.Count

                Dim grd As New Grid()

                Dim radio As New RadioButton()

                ' Disabled radios only display state. IsChecked is bound one-way to the column
                ' item's IsDefault, so every cell in a column shows the same checked state.
                radio.IsEnabled = False
                radio.HorizontalAlignment = HorizontalAlignment.Center
                radio.Margin = New Thickness(4)

                grd.SetValue(Grid.RowProperty, k)
                grd.SetValue(Grid.ColumnProperty, m)

                Dim bindingIsDefault As New Binding("IsDefault")
                bindingIsDefault.Source = Columns(m - 1)
                bindingIsDefault.Mode = BindingMode.OneWay
                radio.SetBinding(ToggleButton.IsCheckedProperty, bindingIsDefault)

                grd.SetBinding(Panel.BackgroundProperty, bindingBackground_3)
                ' The same odd/even striping as the label grid is applied, so each whole row
                ' shares one background.
                If k Mod 2 <> 0 Then grd.SetBinding(Panel.BackgroundProperty, bindingBackground_2)

                grd.Children.Add(radio)

                gridMatrix.Children.Add(grd)
            Next
        Next
    End Sub
#End Region

End Class

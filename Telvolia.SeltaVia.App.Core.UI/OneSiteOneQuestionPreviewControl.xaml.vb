' Builds a read-only preview of one form element inside pnlControls. It picks WPF controls by the
' element's FormControlType and wires them to the element and to the app's layout colours. Callers
' pass the app through Init and then call Fill, which queues FillInternal on the application
' dispatcher. FillInternal clears the panel, stores the element, recomputes the neighbour page
' captions and adds the type-specific controls. Because _element and _app are WithEvents fields,
' later element property changes trigger another Fill, and page changes recompute BeforePage and
' AfterPage. The two click handlers only raise ElementBackward and ElementFordward; whoever
' listens does the actual navigation.
Option Strict Off

Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports Telvolia.SeltaVia.App.Core.Services
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit
Imports log4net
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media

Partial Public Class OneSiteOneQuestionPreviewControl
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared across all instances. Each failing branch in FillInternal logs the element and app
    ''' through it before logging the exception itself.
    ''' </summary>
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(OneSiteOneQuestionPreviewControl))
    ''' <summary>
    ''' Raised by the click handlers below. The control itself does not change Element when either
    ''' event fires.
    ''' </summary>
    Public Event ElementBackward()
    Public Event ElementFordward()

    ''' <summary>
    ''' WithEvents field: assigning a new FormControlDesigner through Element detaches the handlers
    ''' from the previous object and attaches them to the new one. This way _element_PropertyChanged
    ''' and _app_PagesChanged always follow the element currently previewed.
    ''' </summary>
    Private WithEvents _element As FormControlDesigner
    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the same instance is
    ''' assigned again. Bindings whose paths start at Element therefore re-evaluate on each
    ''' FillInternal call.
    ''' </summary>
    Public Property Element() As FormControlDesigner
        Get
            Return Me._element
        End Get
        Set(ByVal value As FormControlDesigner)
            Me._element = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Element"))
        End Set
    End Property

    ''' <summary>
    ''' Caption for the page after the current element, computed in _app_PagesChanged. It stays
    ''' empty when there is no following page or the element is not found among the pages.
    ''' </summary>
    Private _after_page As String
    Public Property AfterPage() As String
        Get
            Return Me._after_page
        End Get
        Set(ByVal value As String)
            Me._after_page = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AfterPage"))
        End Set
    End Property

    ''' <summary>
    ''' Caption for the page before the current element, computed in _app_PagesChanged. It stays
    ''' empty at the first page or when the element is not found.
    ''' </summary>
    Private _before_page As String
    Public Property BeforePage() As String
        Get
            Return Me._before_page
        End Get
        Set(ByVal value As String)
            Me._before_page = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BeforePage"))
        End Set
    End Property
    ' Implements INotifyPropertyChanged.PropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' WithEvents, so PagesChanged on the assigned app reruns _app_PagesChanged. Replacing the app
    ''' moves that subscription to the new instance.
    ''' </summary>
    Private WithEvents _app As WorkflowAppDesigner
    Public Property App() As WorkflowAppDesigner
        Get
            Return Me._app
        End Get
        Set(ByVal value As WorkflowAppDesigner)
            Me._app = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property

    ''' <summary>
    ''' Both arrows start visible, and FillInternal resets them to Visible on every rebuild. Only
    ''' the None type hides the right arrow.
    ''' </summary>
    Private _left_arrow_visibility As Visibility = Visibility.Visible
    Public Property LeftArrowVisibility() As Visibility
        Get
            Return Me._left_arrow_visibility
        End Get
        Set(ByVal value As Visibility)
            Me._left_arrow_visibility = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LeftArrowVisibility"))
        End Set
    End Property

    Private _right_arrow_visibility As Visibility = Visibility.Visible
    Public Property RightArrowVisibility() As Visibility
        Get
            Return Me._right_arrow_visibility
        End Get
        Set(ByVal value As Visibility)
            Me._right_arrow_visibility = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RightArrowVisibility"))
        End Set
    End Property

    ''' <summary>
    ''' Setting the current thread culture to en-US affects all culture-sensitive formatting and
    ''' parsing on the constructing thread, not only this control. The date and time pickers below
    ''' override it with their own de-DE culture.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
    End Sub

    ''' <summary>
    ''' Only stores the app; no preview is built until Fill is called. Setting App raises
    ''' PropertyChanged so bindings on App.Layout paths refresh.
    ''' </summary>
    Public Sub Init(app As WorkflowAppDesigner)
        _logger.Debug("Init")
        Me.App = app
    End Sub

    ''' <summary>
    ''' Rebuilds the whole preview from scratch and runs on the dispatcher thread through Fill. Each
    ''' type branch has its own Try, so a failure there is logged and leaves whatever that branch
    ''' had already added. The outer Try catches failures before the Select, such as reading Type
    ''' from a null element.
    ''' </summary>
    Private Sub FillInternal(element As FormControlDesigner)
        Try
            ' Clearing first means repeated Fill calls never stack controls; the newest call's
            ' result replaces older ones.
            pnlControls.Children.Clear()

            ' Stored before _app_PagesChanged runs, because the caption lookup compares page
            ' controls against Element.
            Me.Element = element

            _app_PagesChanged()

            ' Without an app there are no layout colours or pages, so the panel stays empty. The
            ' captions were already cleared by the call above.
            If Me.App Is Nothing Then
                Return
            End If

            ' Reset on each rebuild because the Signature branch collapses the label and nothing
            ' else makes it visible again.
            lblLabel.Visibility = Visibility.Visible

            LeftArrowVisibility = Visibility.Visible
            RightArrowVisibility = Visibility.Visible

            ' Each case adds its own controls to pnlControls. A type without a case adds nothing
            ' and keeps both arrows visible.
            Select Case element.Type
                Case Types.FormControlType.DataSet
                    Try
                        ' DataSet values are split by Target. Entries marked "Columns" describe
                        ' the columns; entries marked "Rows" each hold one row as a JSON array of
                        ' strings.
                        Dim columns = element.Values.Where(Function(f) f.Target = "Columns")
                        Dim values = element.Values.Where(Function(f) f.Target = "Rows")

                        Dim values_list = New List(Of String)
                        Dim column_index As Integer = -1
                        Dim value_index As Integer = -1

                        ' Finds the first column flagged IsPreview; its position becomes the index
                        ' into each row's array. Example: columns A, B (preview), C give
                        ' column_index 1.
                        Dim tmp_index As Integer = 0
                        For Each col In columns
                            If col.IsPreview Then
                                column_index = tmp_index
                                Exit For
                            End If
                            tmp_index += 1
                        Next

                        Dim row_index = 0
                        ' For a row whose Content is ["x","y","z"] and column_index 1, "y" is
                        ' added to the list. With no preview column nothing is added, so the combo
                        ' shows no items.
                        For Each row In values
                            ' Invalid JSON, or a row shorter than column_index + 1, throws. The
                            ' combo is then never added and the catch below logs the element.
                            Dim values_rows = JsonConvert.DeserializeObject(Of List(Of String))(row.Content)
                            If column_index >= 0 Then
                                values_list.Add(values_rows(column_index))
                            End If

                            ' When several rows are flagged IsDefault the last one wins, since
                            ' value_index is overwritten each time. With none flagged it stays -1
                            ' and the combo starts with no selection.
                            If row.IsDefault Then value_index = row_index

                            row_index += 1
                        Next

                        ' The combo gets a plain string list rather than a binding, so changes to
                        ' the rows only appear after the next Fill.
                        Dim combo As New ComboBox() With {.Margin = New Thickness(0, 4, 0, 0)}
                        combo.ItemsSource = values_list
                        combo.SelectedIndex = value_index

                        ' Autocomplete makes the combo editable with text search, letting typed
                        ' text jump to matching entries.
                        If element.IsAutoComplete Then
                            combo.IsTextSearchEnabled = True
                            combo.IsEditable = True
                        End If

                        pnlControls.Children.Add(combo)
                    Catch exDS As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling dataset control", exDS)
                    End Try

                Case Types.FormControlType.Repeat
                    Try
                        ' The heading is ItemDescription plus a fixed suffix, bold and wrapped so
                        ' long descriptions stay inside the panel.
                        Dim repeat_text = New TextBlock() With {.Text = element.ItemDescription & " hinzufügen", .HorizontalAlignment = System.Windows.HorizontalAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
                        repeat_text.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold)

                        ' The colour binding is applied only when ColorTranslator.ToHtml gives a
                        ' non-blank string for the layout colour; otherwise the text keeps its
                        ' default foreground. The same test guards every layout colour binding
                        ' below.
                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            ' The path starts at the inherited DataContext, not at element, and
                            ' the binding is one-way; StringToBrush turns the colour value into a
                            ' brush.
                            repeat_text.SetBinding(TextBlock.ForegroundProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        pnlControls.Children.Add(repeat_text)

                        ' Add icon: the resource visual serves as an opacity mask over a white
                        ' 16x16 rectangle. The icon's shape therefore shows in white on the black
                        ' 20x20 rounded border.
                        Dim brush_icon_before = New VisualBrush With {
                           .Stretch = Stretch.Uniform,
                           .Visual = FindResource("appbar_add_white")
                        }

                        Dim rect_icon_before = New Shapes.Rectangle With {
                            .Margin = New Thickness(0, 0, 0, 0),
                            .Fill = New SolidColorBrush(Colors.White),
                            .Width = 16,
                            .Height = 16,
                            .OpacityMask = brush_icon_before
                        }

                        Dim border_icon_before = New System.Windows.Controls.Border With {
                            .CornerRadius = New CornerRadius(5),
                            .Background = New SolidColorBrush(Colors.Black),
                            .Width = 20,
                            .Height = 20,
                            .Margin = New Thickness(0, 8, 0, 0),
                            .Padding = New Thickness(0),
                            .HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        }

                        border_icon_before.Child = rect_icon_before
                        pnlControls.Children.Add(border_icon_before)

                        ' Shows the allowed range, e.g. Minimum 1 and Maximum 5 give "( 1 / 5 )".
                        Dim repeat_count As New TextBlock
                        repeat_count.Text = "( " & element.Minimum & " / " & element.Maximum & " )"
                        repeat_count.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        repeat_count.FontSize = 10
                        pnlControls.Children.Add(repeat_count)

                        Dim lbl = New TextBlock() With {.Text = "n. " & element.ItemDescription, .Margin = New Thickness(0, 4, 0, 4)}
                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaColor1)) Then
                            lbl.SetBinding(TextBlock.ForegroundProperty, New Binding("App.Layout.SchemaColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If
                        pnlControls.Children.Add(lbl)

                        ' Read-only grid with headers only: one column per child control flagged
                        ' ShowInRepeatOverview, and no rows are added. Every column has star width
                        ' 5, so with three columns each takes a third.
                        Dim dg = New DataGrid() With {.HeadersVisibility = DataGridHeadersVisibility.All, .AutoGenerateColumns = False, .IsReadOnly = True, .Margin = New Thickness(0, 8, 0, 0)}
                        For Each f As FormControlDesigner In element.FormControls.Where(Function(f1) f1.ShowInRepeatOverview)
                            dg.Columns.Add(New DataGridTextColumn() With {.Header = f.HeaderTitle, .Width = New DataGridLength(5, DataGridLengthUnitType.Star)})
                        Next

                        ' When no child is marked for the overview, a hint text takes the place of
                        ' the empty grid.
                        If Not dg.Columns.Any() Then
                            Dim nodatagrid = New TextBlock() With {.HorizontalAlignment = System.Windows.HorizontalAlignment.Center, .Text = "Kein Baustein für Übersicht ausgewählt.", .Margin = New Thickness(0, 4, 0, 4)}
                            pnlControls.Children.Add(nodatagrid)
                        Else
                            pnlControls.Children.Add(dg)
                        End If
                    Catch exRep As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling repeat control", exRep)
                    End Try

                Case Types.FormControlType.Formula
                    Try
                        ' The formula preview shows placeholder text. Only Numbers mode derives
                        ' its text; the other modes use fixed strings.
                        Select Case element.FormulaMode
                            Case Types.FormulaModeEnum.Datetime
                                Dim placeholder = New TextBox() With {.Text = "0d,00:00", .IsReadOnly = True}
                                pnlControls.Children.Add(placeholder)
                            Case Types.FormulaModeEnum.Numbers
                                Dim placeholder = New TextBox() With {.Text = "0", .IsReadOnly = True}

                                ' The MultiBinding feeds the element's FormulaMode and Mask into
                                ' FormulaToPreviewTextConverter, whose result replaces the initial
                                ' "0" once active. Both parts come from GetBinding, so their
                                ' source is element itself, one-way.
                                Dim multi_binding = New MultiBinding()
                                multi_binding.Bindings.Add(GetBinding(element, "FormulaMode"))
                                multi_binding.Bindings.Add(GetBinding(element, "Mask"))
                                multi_binding.Converter = New FormulaToPreviewTextConverter()

                                placeholder.SetBinding(TextBox.TextProperty, multi_binding)

                                pnlControls.Children.Add(placeholder)

                            Case Types.FormulaModeEnum.String
                                Dim placeholder = New TextBox() With {.Text = "Platzhalter", .IsReadOnly = True}

                                pnlControls.Children.Add(placeholder)
                        End Select

                    Catch exF As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling formula control", exF)
                    End Try

                Case Types.FormControlType.DateTime
                    Try
                        ' Custom data is read per element; its Readonly entry decides whether the
                        ' pickers are enabled.
                        Dim customdata = CustomDataService.GetCustomDataDictionary(Me.Element)

                        ' calc defaults to True, so the pickers start disabled unless a Readonly
                        ' entry says otherwise. Boolean.TryParse sets calc to False for text that
                        ' is not a valid boolean. So "false", and also an unparseable value such
                        ' as "x", enable the pickers, while "True" keeps them disabled.
                        Dim calc As Boolean = True

                        If customdata.ContainsKey(Types.CustomDataEnum.Readonly) Then
                            Boolean.TryParse(customdata(Types.CustomDataEnum.Readonly), calc)
                        End If

                        ' Date and Time modes get one picker each, and TimeStamp shows only a
                        ' clock icon. Every other mode gets both a date picker and a time picker
                        ' bound to the same Element.Content.
                        Select Case element.Mode
                            Case Types.TimeMode.Date
                                ' An explicit de-DE culture with fixed format strings keeps the
                                ' picker display independent of the en-US thread culture set in
                                ' the constructor.
                                Dim date_picker = New DateTimePicker() With {.Format = DateTimeFormat.Custom, .FormatString = "dd.MM.yyyy", .Watermark = "Datum auswählen", .TimePickerVisibility = Visibility.Collapsed, .CultureInfo = New CultureInfo("de-DE")}
                                ' The binding has a path but no source, so it resolves against the
                                ' inherited DataContext.
                                date_picker.SetBinding(DateTimePicker.ValueProperty, New Binding("Element.Content"))
                                date_picker.IsEnabled = Not calc

                                pnlControls.Children.Add(date_picker)
                            Case Types.TimeMode.Time
                                Dim time_picker = New TimePicker() With {.Format = DateTimeFormat.Custom, .FormatString = "HH:mm", .Watermark = "Uhrzeit auswählen", .CultureInfo = New CultureInfo("de-DE")}
                                time_picker.SetBinding(TimePicker.ValueProperty, New Binding("Element.Content"))
                                time_picker.IsEnabled = Not calc

                                pnlControls.Children.Add(time_picker)

                            Case Types.TimeMode.TimeStamp

                                Try
                                    ' Clock icon: a 25x25 rectangle filled with the font colour
                                    ' and masked by the appbar_clock resource, so only the icon's
                                    ' shape is painted.
                                    Dim rect_gps = New Shapes.Rectangle
                                    rect_gps.Width = 25
                                    rect_gps.Height = 25

                                    If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                                        rect_gps.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                                    End If

                                    rect_gps.OpacityMask = New VisualBrush() With {
                                        .Visual = FindResource("appbar_clock")
                                    }

                                    pnlControls.Children.Add(rect_gps)
                                Catch ex As Exception
                                    _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                                    _logger.Fatal("Exception while handling gps control", ex)
                                End Try
                            Case Else
                                Dim date_picker = New DateTimePicker() With {.Format = DateTimeFormat.Custom, .FormatString = "dd.MM.yyyy", .Watermark = "Datum auswählen", .TimePickerVisibility = Visibility.Collapsed, .CultureInfo = New CultureInfo("de-DE")}
                                date_picker.SetBinding(DateTimePicker.ValueProperty, New Binding("Element.Content"))
                                date_picker.IsEnabled = Not calc

                                pnlControls.Children.Add(date_picker)
                                ' The second picker shares Element.Content with the date picker,
                                ' so both display the same value in their own formats.
                                Dim datetime2 = New TimePicker() With {.Format = DateTimeFormat.Custom, .FormatString = "HH:mm", .CultureInfo = New CultureInfo("de-DE")}
                                datetime2.SetBinding(TimePicker.ValueProperty, New Binding("Element.Content"))
                                datetime2.IsEnabled = Not calc

                                pnlControls.Children.Add(datetime2)
                        End Select

                    Catch exDT As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling datetime control", exDT)
                    End Try

                Case Types.FormControlType.Button
                    ' Disabled so the preview cannot be clicked. Its content follows Element.Text,
                    ' and its foreground, background and border follow the layout colours through
                    ' one-way StringToBrush bindings.
                    Dim preview_button = New Button() With {.IsEnabled = False}
                    preview_button.SetBinding(ContentControl.ContentProperty, New Binding("Element.Text"))
                    preview_button.SetBinding(Control.ForegroundProperty, New Binding("App.Layout.SchemaFontColor2") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                    preview_button.SetBinding(Control.BackgroundProperty, New Binding("App.Layout.SchemaColor2") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                    preview_button.SetBinding(Control.BorderBrushProperty, New Binding("App.Layout.SchemaColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})

                    pnlControls.Children.Add(preview_button)

                Case Types.FormControlType.File
                    Try
                        ' The File type shows only a page icon, centred in a horizontal
                        ' StackPanel.
                        Dim stacker As New StackPanel() With {.Orientation = Orientation.Horizontal}
                        stacker.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        Dim rect_camera1 As New Shapes.Rectangle
                        rect_camera1.Width = 20
                        rect_camera1.Height = 25

                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            rect_camera1.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        rect_camera1.OpacityMask = New VisualBrush() With {
                            .Visual = FindResource("appbar_page_multiple")
                        }

                        stacker.Children.Add(rect_camera1)

                        pnlControls.Children.Add(stacker)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling camera control", ex)
                    End Try

                Case Types.FormControlType.Camera
                    Try
                        ' The Camera type shows a camera icon. When the element allows loading
                        ' from the library, a second photo icon appears 8 units to its right.
                        Dim stacker As New StackPanel() With {.Orientation = Orientation.Horizontal}
                        stacker.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        Dim rect_camera1 As New Shapes.Rectangle
                        rect_camera1.Width = 30
                        rect_camera1.Height = 25

                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            rect_camera1.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        rect_camera1.OpacityMask = New VisualBrush() With {
                            .Visual = FindResource("appbar_camera")
                        }

                        stacker.Children.Add(rect_camera1)

                        If element.CanLoadFromLibrary Then
                            Dim rect_camera2 As New Shapes.Rectangle
                            rect_camera2.Margin = New Thickness(8, 0, 0, 0)
                            rect_camera2.Width = 25
                            rect_camera2.Height = 25

                            If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                                rect_camera2.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                            End If

                            rect_camera2.OpacityMask = New VisualBrush() With {
                                    .Visual = FindResource("ic_photo")
                                }

                            stacker.Children.Add(rect_camera2)
                        End If

                        pnlControls.Children.Add(stacker)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling camera control", ex)
                    End Try

                Case Types.FormControlType.barcodeGenerator
                    Try
                        Dim qrcode = New Image()

                        ' Source is set explicitly to element, so the image follows the element's
                        ' BarcodeType regardless of DataContext. BarcodeTypeToImageConverter picks
                        ' the image, which is capped at 100 units high.
                        Dim binding_qr = New Binding("BarcodeType")
                        binding_qr.Source = element
                        binding_qr.Converter = New BarcodeTypeToImageConverter
                        binding_qr.Mode = BindingMode.OneWay
                        qrcode.SetBinding(Image.SourceProperty, binding_qr)

                        qrcode.MaxHeight = 100
                        pnlControls.Children.Add(qrcode)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling barcode generator control", ex)
                    End Try

                Case Types.FormControlType.Barcode
                    Try
                        ' The Barcode type shows a scanner icon with an 8-unit bottom gap, above a
                        ' read-only text box bound to Element.Content.
                        Dim rect_barcode = New Shapes.Rectangle()
                        rect_barcode.Width = 35
                        rect_barcode.Height = 25

                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            rect_barcode.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        rect_barcode.OpacityMask = New VisualBrush() With {
                            .Visual = FindResource("appbar_barcode")
                        }

                        rect_barcode.Margin = New Thickness(0, 0, 0, 8)
                        pnlControls.Children.Add(rect_barcode)

                        Dim barcode_control = New TextBox() With {.IsReadOnly = True}
                        barcode_control.SetBinding(TextBox.TextProperty, New Binding("Element.Content"))

                        pnlControls.Children.Add(barcode_control)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling barcode control", ex)
                    End Try

                Case Types.FormControlType.Document
                    Try
                        ' Nothing is shown when the element has no values. Otherwise only the
                        ' first value is used: its Text as the file name and its Content as the
                        ' file data.
                        If Me.Element.Values.Any() Then
                            Dim stacker As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 0)}
                            Dim rect_document = New Shapes.Rectangle()
                            rect_document.OpacityMask = New VisualBrush() With {
                                .Visual = FindResource("appbar_page_file_pdf")
                            }

                            rect_document.Width = 18
                            rect_document.Height = 20

                            If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                                rect_document.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                            End If

                            stacker.Children.Add(rect_document)

                            Dim tb = New TextBlock() With {.Text = Me.Element.Values.First.Text, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(4, 0, 0, 0)}
                            ' A left click writes the first value's bytes, decoded by
                            ' AppService.StringToByte, to the temp folder under the file-name part
                            ' of its Text, then opens that file through Process.Start. The handler
                            ' reads Me.Element at click time, not the element captured when the
                            ' preview was built.
                            AddHandler tb.MouseDown, Sub(sender, e)
                                                         If e.ChangedButton = MouseButton.Left Then
                                                             If Me.Element.Values.Any() Then
                                                                 Dim bytes = AppService.StringToByte(Me.Element.Values.First.Content)
                                                                 Dim info_file As New FileInfo(Me.Element.Values.First.Text)
                                                                 Dim filename As String = Path.GetFileName(Me.Element.Values.First.Text)
                                                                 ' The temp path is normalised and stripped of
                                                                 ' trailing separators, so it can be compared with
                                                                 ' Path.GetDirectoryName of the output path, which
                                                                 ' has none.
                                                                 Dim temp_folder As String = Path.GetFullPath(Path.GetTempPath()).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                                                                 ' A Text that ends in a separator yields no file
                                                                 ' name, and the click then does nothing.
                                                                 If String.IsNullOrEmpty(filename) Then Return
                                                                 Dim output_path As String = Path.GetFullPath(Path.Combine(temp_folder, filename))
                                                                 ' Writing only goes ahead when the resolved output
                                                                 ' path lies directly in the temp folder, compared
                                                                 ' without regard to case. Otherwise the click does
                                                                 ' nothing.
                                                                 If Not String.Equals(Path.GetDirectoryName(output_path), temp_folder, StringComparison.OrdinalIgnoreCase) Then Return
                                                                 File.WriteAllBytes(output_path, bytes)

                                                                 Process.Start(output_path)
                                                             End If
                                                         End If
                                                     End Sub
                            stacker.Children.Add(tb)

                            pnlControls.Children.Add(stacker)
                        End If
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling document control", ex)
                    End Try

                Case Types.FormControlType.gps
                    Try
                        ' The gps type shows a 25x25 icon masked by the "gps" resource.
                        Dim rect As New Shapes.Rectangle
                        rect.Width = 25
                        rect.Height = 25

                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            rect.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        rect.OpacityMask = New VisualBrush() With {
                            .Visual = FindResource("gps")
                        }

                        pnlControls.Children.Add(rect)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling gps control", ex)
                    End Try

                Case Types.FormControlType.Drawing
                    Try
                        ' The Drawing type shows a fixed bitmap loaded from a pack URI. BeginInit
                        ' and EndInit bracket the setting of UriSource, as BitmapImage requires.
                        Dim logo_drawing = New BitmapImage()
                        logo_drawing.BeginInit()
                        logo_drawing.UriSource = New Uri("pack://application:,,,/Telvolia.App.Core.UI;component/Images/Drawing.png")
                        logo_drawing.EndInit()

                        Dim drawing_control = New Image() With {.Source = logo_drawing}
                        pnlControls.Children.Add(drawing_control)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling drawing control", ex)
                    End Try

                Case Types.FormControlType.Signature
                    Try
                        ' Signature area: a grey grid with a 70-unit blank row for the signature,
                        ' a star-sized row holding the separator line, and a 20-unit row holding
                        ' the element label under the line.
                        Dim label_grid = New Grid With {.Background = Brushes.LightGray}
                        label_grid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(70)})
                        label_grid.RowDefinitions.Add(New RowDefinition())
                        label_grid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(20)})

                        Dim label_separator = New Separator() With {.Margin = New Thickness(4)}
                        label_separator.SetValue(Grid.RowProperty, 1)
                        label_grid.Children.Add(label_separator)

                        Dim element_label = New TextBlock() With {.Text = element.Label, .HorizontalAlignment = System.Windows.HorizontalAlignment.Center, .VerticalAlignment = System.Windows.VerticalAlignment.Bottom, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 5)}
                        element_label.SetValue(Grid.RowProperty, 2)
                        ' The label is shown inside the grid instead, so the standard lblLabel is
                        ' collapsed. FillInternal makes it visible again on the next rebuild.
                        Me.lblLabel.Visibility = Visibility.Collapsed
                        label_grid.Children.Add(element_label)

                        pnlControls.Children.Add(label_grid)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling signature control", ex)
                    End Try

                Case Types.FormControlType.Slider
                    Try
                        _logger.DebugFormat("try adding slider control")
                        ' A disabled slider whose range and position follow the element's Minimum,
                        ' Maximum and Content, one-way.
                        Dim slider_control = New Slider() With {.IsEnabled = False, .Margin = New Thickness(0, 4, 0, 0)}
                        slider_control.SetBinding(Slider.MinimumProperty, GetBinding(element, "Minimum"))
                        slider_control.SetBinding(Slider.MaximumProperty, GetBinding(element, "Maximum"))
                        slider_control.SetBinding(Slider.ValueProperty, GetBinding(element, "Content"))
                        slider_control.TickPlacement = TickPlacement.BottomRight
                        pnlControls.Children.Add(slider_control)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling slider control", ex)
                    End Try

                Case Types.FormControlType.Textbox
                    Try
                        ' Masked mode uses a MaskedTextBox bound one-way to element for height,
                        ' max length, mask, text and read-only state. All other modes use a plain
                        ' TextBox bound by path to Element.Content.
                        If element.TextMode = Types.TextboxMode.IsMasked Then
                            Dim mask_textbox = New MaskedTextBox() With {.IsEnabled = False, .Margin = New Thickness(0, 4, 0, 0)}
                            mask_textbox.SetBinding(MaskedTextBox.HeightProperty, GetBinding(element, "TextBoxHeightInPreview"))
                            mask_textbox.SetBinding(MaskedTextBox.MaxLengthProperty, GetBinding(element, "Maximum"))
                            mask_textbox.SetBinding(MaskedTextBox.MaskProperty, GetBinding(element, "Mask"))
                            mask_textbox.SetBinding(TextBox.TextProperty, GetBinding(element, "Content"))
                            mask_textbox.SetBinding(TextBoxBase.IsReadOnlyProperty, GetBinding(element, "IsReadOnly"))
                            pnlControls.Children.Add(mask_textbox)
                        Else

                            Dim text_textbox = New TextBox()
                            Dim binding_text = New Binding("Element.Content")
                            text_textbox.SetBinding(TextBox.TextProperty, binding_text)

                            ' Multi-line previews are 55 units high with an automatic scroll bar
                            ' and are always read-only. Single-line previews are 22 units high and
                            ' take the element's IsReadOnly as it is at fill time.
                            If element.TextMode = Types.TextboxMode.IsMultiLine Then
                                text_textbox.Height = 55
                                text_textbox.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                                text_textbox.IsReadOnly = True
                            Else
                                text_textbox.Height = 22
                                text_textbox.IsReadOnly = element.IsReadOnly
                            End If

                            pnlControls.Children.Add(text_textbox)
                        End If
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling datetime control", ex)
                    End Try

                Case Types.FormControlType.Options
                    Try
                        ' Two columns: the combo fills the first, and the "+" button takes the
                        ' auto-sized second.
                        Dim combo_grid = New Grid
                        combo_grid.ColumnDefinitions.Add(New ColumnDefinition())
                        combo_grid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0, GridUnitType.Auto)})

                        Dim combo = New ComboBox() With {.Margin = New Thickness(0, 4, 0, 0), .DisplayMemberPath = "Text"}
                        ' Items come from element.Values, shown by their Text. SelectedItem is
                        ' bound two-way to SelectedValue, so picking an item writes back to the
                        ' element. _element_PropertyChanged skips SelectedValue, so that write
                        ' does not rebuild the preview and drop the combo.
                        combo.SetBinding(ComboBox.ItemsSourceProperty, GetBinding(element, "Values"))
                        combo.SetBinding(ComboBox.SelectedItemProperty, GetBinding(element, "SelectedValue", BindingMode.TwoWay))

                        If element.IsAutoComplete Then
                            combo.IsTextSearchEnabled = True
                            combo.IsEditable = True
                        End If

                        Dim add_button As New Button() With {.Content = "+"}
                        add_button.Style = FindResource("ImageButtonStyle")

                        add_button.Margin = New Thickness(4, 0, 0, 0)
                        add_button.IsEnabled = False
                        add_button.Background = Brushes.Transparent
                        ' The "+" button is always disabled and is visible only when
                        ' element.IsEditable is true, through BooleanToVisibilityConverter. The
                        ' empty parameter means no ConverterParameter is set.
                        add_button.SetBinding(UIElement.VisibilityProperty, GetBinding(element, "IsEditable", New BooleanToVisibilityConverter(), ""))

                        combo_grid.Children.Add(combo)
                        combo_grid.Children.Add(add_button)

                        Grid.SetColumn(add_button, 1)

                        pnlControls.Children.Add(combo_grid)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling options control", ex)
                    End Try

                Case Types.FormControlType.RadioButton
                    Try
                        Dim theItemsControl As New ItemsControl
                        ' The items panel is a centred WrapPanel whose orientation binds to
                        ' Element.Orientation. The template for each value is picked by
                        ' RadioButtonItemsSelector.
                        Dim factoryItemsPanel As New FrameworkElementFactory(GetType(WrapPanel))

                        factoryItemsPanel.SetBinding(StackPanel.OrientationProperty, New Binding("Element.Orientation"))
                        factoryItemsPanel.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)

                        Dim itemsPanelTemplate As New ItemsPanelTemplate()
                        itemsPanelTemplate.VisualTree = factoryItemsPanel
                        theItemsControl.ItemsPanel = itemsPanelTemplate

                        Dim data_template = New DataTemplate(GetType(ValueJson))
                        theItemsControl.ItemTemplateSelector = New RadioButtonItemsSelector()

                        Dim radiobutton_factory = New FrameworkElementFactory(GetType(Button))
                        radiobutton_factory.SetBinding(Control.ForegroundProperty, New Binding("App.Layout.SchemaFontColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        radiobutton_factory.SetBinding(Control.BackgroundProperty, New Binding("App.Layout.SchemaColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        radiobutton_factory.SetBinding(Control.BorderBrushProperty, New Binding("App.Layout.SchemaColor2") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        data_template.VisualTree = radiobutton_factory

                        ' The item source is Element.Values resolved by path against the
                        ' DataContext, so the items follow that collection.
                        theItemsControl.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("Element.Values"))
                        pnlControls.Children.Add(theItemsControl)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling radiobutton control", ex)
                    End Try

                Case Types.FormControlType.None
                    ' The None type adds no control and hides the right arrow; the left arrow
                    ' stays visible.
                    RightArrowVisibility = Visibility.Hidden

                Case Types.FormControlType.RatingScale
                    Try
                        ' Rendering of the rating scale is left to MatrixViewControl, which
                        ' receives the element and the app layout.
                        Dim matrix_view = New MatrixViewControl()
                        matrix_view.Init(element, Me.App.Layout)

                        pnlControls.Children.Add(matrix_view)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling rataing scale control", ex)
                    End Try

                Case Types.FormControlType.StarRating
                    Try
                        Dim rating_control As New RatingsControl
                        ' Star fill and outline both use the element's Color, copied channel by
                        ' channel into a WPF colour. The star count follows Element.Maximum, and
                        ' the filled value is Element.Content converted to an integer.
                        rating_control.StarForegroundColor = New SolidColorBrush(Color.FromArgb(element.Color.A, element.Color.R, element.Color.G, element.Color.B))
                        rating_control.StarOutlineColor = rating_control.StarForegroundColor
                        rating_control.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        rating_control.SetBinding(RatingsControl.ValueProperty, New Binding("Element.Content") With {.Converter = New StringToIntegerConverter()})
                        rating_control.SetBinding(RatingsControl.NumberOfStarsProperty, New Binding("Element.Maximum"))
                        rating_control.SetBinding(RatingsControl.BackgroundColorProperty, New Binding("App.Layout.SchemaColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        pnlControls.Children.Add(rating_control)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling star rating control", ex)
                    End Try

                Case Types.FormControlType.Image
                    Try
                        If Me.Element.Values.Any Then
                            ' Only the first value's Content is decoded; a null result means no
                            ' image is added.
                            Dim img_bytes = AppService.StringToByte(Me.Element.Values.First.Content)

                            If img_bytes IsNot Nothing Then
                                ' The stream is positioned at its start before BitmapImage reads
                                ' it. The image is capped at 100 units high.
                                Dim memStream As MemoryStream = New MemoryStream(img_bytes)

                                memStream.Seek(0, SeekOrigin.Begin)

                                Dim bitmap = New BitmapImage()
                                bitmap.BeginInit()
                                bitmap.StreamSource = memStream
                                bitmap.EndInit()

                                Dim imageControl As New Image()
                                imageControl.MaxHeight = 100
                                imageControl.Source = bitmap

                                pnlControls.Children.Add(imageControl)
                            End If
                        End If
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling image control", ex)
                    End Try
                Case Types.FormControlType.CheckBox
                    Try
                        ' Checkboxes stack vertically in a centred StackPanel.
                        ' RadioButtonItemsSelector is created with the "CheckBoxesPreviewTemplate"
                        ' key to choose each value's template.
                        Dim theItemsControl As New ItemsControl
                        theItemsControl.HorizontalAlignment = System.Windows.HorizontalAlignment.Center

                        Dim factoryItemsPanel As New FrameworkElementFactory(GetType(StackPanel))

                        Dim itemsPanelTemplate As New ItemsPanelTemplate()
                        itemsPanelTemplate.VisualTree = factoryItemsPanel
                        theItemsControl.ItemsPanel = itemsPanelTemplate

                        Dim data_template = New DataTemplate(GetType(ValueJson))
                        theItemsControl.ItemTemplateSelector = New RadioButtonItemsSelector("CheckBoxesPreviewTemplate")

                        Dim checkbox_factory = New FrameworkElementFactory(GetType(CheckBox))
                        checkbox_factory.SetBinding(ContentControl.ContentProperty, New Binding("Text"))
                        checkbox_factory.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsDefault") With {.Mode = BindingMode.TwoWay})
                        checkbox_factory.SetBinding(Control.ForegroundProperty, New Binding("App.Layout.SchemaFontColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})

                        data_template.VisualTree = checkbox_factory

                        theItemsControl.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("Element.Values"))
                        pnlControls.Children.Add(theItemsControl)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling checkbox control", ex)
                    End Try

                Case Types.FormControlType.Text
                    Try
                        ' Only the first value's Content is used; with no values the text is
                        ' empty.
                        Dim text_content = ""
                        If element.Values.Any() Then
                            text_content = element.Values.First().Content
                        End If

                        Dim evaluated_text = New BindableTextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}

                        ' TextToInlineConverter is called directly instead of through a binding,
                        ' so the inlines are computed once per Fill.
                        Dim inline_converter As New TextToInlineConverter()
                        Dim lst_inline As ObservableCollection(Of System.Windows.Documents.Inline) = inline_converter.Convert(text_content, GetType(String), Nothing, Nothing)
                        evaluated_text.Inlines.Clear()
                        evaluated_text.Inlines.AddRange(lst_inline)

                        pnlControls.Children.Add(evaluated_text)

                        ' HasUnsavedChanges is saved before BeforeText and AfterText are cleared
                        ' and restored afterwards, so showing the preview leaves the flag as it
                        ' was.
                        Dim hasUnsavedChanges As Boolean = Me.App.HasUnsavedChanges
                        ' Removes text from from text-element after preview
                        element.BeforeText = ""
                        element.AfterText = ""
                        Me.App.HasUnsavedChanges = hasUnsavedChanges
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling text control", ex)
                    End Try

                Case Types.FormControlType.Audio
                    Try
                        ' The Audio type shows a centred microphone icon.
                        Dim stacker As New StackPanel() With {.Orientation = Orientation.Horizontal}
                        stacker.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        Dim rect_audio As New Shapes.Rectangle
                        rect_audio.Width = 20
                        rect_audio.Height = 25

                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            rect_audio.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        rect_audio.OpacityMask = New VisualBrush() With {
                            .Visual = FindResource("appbar_microphone_google")
                        }

                        stacker.Children.Add(rect_audio)

                        pnlControls.Children.Add(stacker)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling audio control", ex)
                    End Try

                Case Types.FormControlType.Location
                    Try
                        ' The Location type shows a 29x25 map icon.
                        Dim rect_location = New Shapes.Rectangle
                        rect_location.Width = 29
                        rect_location.Height = 25

                        If Not String.IsNullOrWhiteSpace(System.Drawing.ColorTranslator.ToHtml(Me.App.Layout.SchemaFontColor3)) Then
                            rect_location.SetBinding(Shapes.Rectangle.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush()})
                        End If

                        rect_location.OpacityMask = New VisualBrush() With {
                            .Visual = FindResource("appbar_map_gps")
                        }

                        pnlControls.Children.Add(rect_location)
                    Catch ex As Exception
                        _logger.FatalFormat("element => {0} / app {1}", element, Me.App)
                        _logger.Fatal("Exception while handling location control", ex)
                    End Try
            End Select
        Catch ex As Exception
            ' Catches anything thrown outside the per-type blocks, such as a null element or a
            ' failure in the caption lookup, and only logs it. The panel keeps whatever was added
            ' before the failure.
            _logger.Fatal("Exception", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Queues the rebuild with BeginInvoke on the application dispatcher and returns at once, so it
    ''' can be called from any thread. Several quick calls run in turn, and the last one's controls
    ''' remain.
    ''' </summary>
    Public Sub Fill(element As FormControlDesigner)
        Application.Current.Dispatcher.BeginInvoke(Sub() FillInternal(element))
    End Sub

    ''' <summary>
    ''' Any element property change other than the four listed reruns Fill on the sender.
    ''' SelectedValue is among the skipped names, so the two-way Options combo binding does not
    ''' rebuild the preview it belongs to.
    ''' </summary>
    Private Sub _element_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _element.PropertyChanged
        If e.PropertyName = "MissingOptionsWarning" OrElse e.PropertyName = "MissingOptionsWarningMessage" OrElse e.PropertyName = "SelectedValue" OrElse e.PropertyName = "Values" Then
            ' noop
        Else
            Fill(DirectCast(sender, FormControlDesigner))
        End If
    End Sub

#Region "Binding Helpers"
    ''' <summary>
    ''' The binding is sourced directly from the given element rather than the DataContext, and is
    ''' one-way unless a mode is passed.
    ''' </summary>
    Private Function GetBinding(element As FormControlDesigner, property_name As String, Optional mode As BindingMode = BindingMode.OneWay) As Binding
        Return New Binding(property_name) With {.Source = element, .Mode = mode}
    End Function

    ''' <summary>
    ''' Overload with a converter, always one-way. A blank parameter leaves ConverterParameter
    ''' unset.
    ''' </summary>
    Private Function GetBinding(element As FormControlDesigner, property_name As String, converter As IValueConverter, Optional parameter As String = "") As Binding
        Dim result = New Binding(property_name) With {.Source = element, .Mode = BindingMode.OneWay, .Converter = converter}
        If Not String.IsNullOrWhiteSpace(parameter) Then
            result.ConverterParameter = parameter
        End If

        Return result
    End Function
#End Region

    Private Sub _element_ControlChanged() Handles _element.ControlChanged
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' Back-arrow click: only raises ElementBackward.
        RaiseEvent ElementBackward()
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' Forward-arrow click: only raises ElementFordward.
        RaiseEvent ElementFordward()
    End Sub

    ''' <summary>
    ''' Also handles the element's PropertyChanged, so captions are recomputed on every element
    ''' property change, as well as on page changes and in each FillInternal call. Both captions are
    ''' cleared first, so any early exit leaves them empty.
    ''' </summary>
    Private Sub _app_PagesChanged() Handles _app.PagesChanged, _element.PropertyChanged
        BeforePage = String.Empty
        AfterPage = String.Empty

        ' With exactly one page there are no neighbours and the captions stay empty. With zero
        ' pages the loop does not run.
        If Element IsNot Nothing AndAlso App IsNot Nothing AndAlso App.Pages IsNot Nothing AndAlso App.Pages.Count <> 1 Then
            Dim index As Integer = -1
            ' A page matches when the first control of its first content block is the same
            ' instance as Element; the search stops at the first match.
            For i As Integer = 0 To App.Pages.Count - 1
                If App.Pages(i).Content.First().FormControls.First() Is Element Then
                    index = i
                    Exit For
                End If
            Next

            ' Example: with 5 pages and a match at index 2, BeforePage comes from page 1 and
            ' AfterPage from page 3. At index 0 only AfterPage is set, and at index 4 only
            ' BeforePage.
            If index >= 0 Then
                If index > 0 Then
                    Dim before = App.Pages(index - 1)

                    ' The caption is the neighbour's HeaderTitle plus markers: "*" when required,
                    ' a lock when read-only, and " (ƒormel)" when it has data bindings or is a
                    ' formula. For example, a required formula titled "Sum" becomes "Sum*
                    ' (ƒormel)".
                    BeforePage = DirectCast(before.Content.First().FormControls.First(), FormControlDesigner).HeaderTitle
                    If before.Content.First().FormControls.First().Required Then BeforePage += "*"
                    If before.Content.First().FormControls.First().IsReadOnly Then BeforePage += "🔒"

                    If before.Content.First().FormControls.First().DataBindings.Any OrElse before.Content.First().FormControls.First().Type = Types.FormControlType.Formula Then BeforePage += " (ƒormel)"
                End If

                If index < App.Pages.Count - 1 Then
                    Dim after = App.Pages(index + 1)

                    ' The same marker rules as for BeforePage, applied to the following page.
                    AfterPage = DirectCast(after.Content.First().FormControls.First(), FormControlDesigner).HeaderTitle
                    If after.Content.First().FormControls.First().Required Then AfterPage += "*"
                    If after.Content.First().FormControls.First().IsReadOnly Then AfterPage += "🔒"

                    If after.Content.First().FormControls.First().DataBindings.Any OrElse after.Content.First().FormControls.First().Type = Types.FormControlType.Formula Then AfterPage += " (ƒormel)"
                End If
            End If
        End If
    End Sub

End Class

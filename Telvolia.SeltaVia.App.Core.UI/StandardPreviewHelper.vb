' Builds a read-only preview of a designed form by walking a list of form control designers and,
' for each control type, appending WPF elements to a StackPanel. Most preview elements are bound
' one-way to properties of the designer object rather than filled once, so later edits in the
' designer show up without rebuilding the panel. HandleLabel and AddBeforeText put the lead-in
' text and the label above a control. AddControl wraps the control in a two-column grid with an
' optional help icon. AddRepeat calls back into AddControls for nested controls. App and the icon
' visuals are read directly while the elements are built, so they have to be set before
' AddControls runs.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports DalnoFen.Interfaces
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Interfaces.Designer
Imports DalnoFen.Types
Imports log4net
Imports Newtonsoft.Json

Public Class StandardPreviewHelper

    ''' <summary>
    ''' One logger shared by all instances; AddControls writes debug entries per branch and error or
    ''' fatal entries when building a control fails.
    ''' </summary>
    Private Shared _logger As ILog = LogManager.GetLogger(GetType(StandardPreviewHelper))
    ''' <summary>
    ''' Icon visuals supplied by the host. Each one becomes the Visual of a VisualBrush used as an
    ''' OpacityMask on a filled Rectangle, so only the icon's shape shows, painted in the
    ''' rectangle's fill colour.
    ''' </summary>
    Public Property appbar_information_circle As Visual
    Public Property appbar_page_file_pdf As Visual
    Public Property appbar_add_white As Visual
    Public Property appbar_barcode As Visual
    Public Property appbar_camera As Visual
    Public Property appbar_pages As Visual
    Public Property appbar_library As Visual
    Public Property appbar_gps As Visual
    Public Property appbar_clock As Visual
    Public Property appbar_microphone_google As Visual
    Public Property appbar_map_gps As Visual


    ''' <summary>
    ''' Style given to the disabled "+" button next to the combo box in the Options preview.
    ''' </summary>
    Public Property ImageButtonStyle As Style

    ''' <summary>
    ''' Designer app whose Layout provides the schema colours used as default foregrounds. In the
    ''' Text branch, its HasUnsavedChanges flag is saved and put back. A Nothing value makes the
    ''' first branch that reads App.Layout throw, and the outer handler in AddControls then ends the
    ''' loop.
    ''' </summary>
    Public Property App As WorkflowAppDesigner


    ''' <summary>
    ''' Adds the lead-in text block and then the label text block for one control, in that order, so
    ''' both sit above the control the caller adds next. Returns the result of AddBeforeText as an
    ''' Object.
    ''' </summary>
    Private Function HandleLabel(ByVal element As FormControlDesigner, ByRef pnlControls As StackPanel) As Object
        Dim isCheckboxWithMultipleItem As Boolean
        isCheckboxWithMultipleItem = False
        ' Der Label
        If AddBeforeText(pnlControls, element) Then
            ' AddBeforeText returns True in every case, so this flag is always True when
            ' HandleLabel returns.
            isCheckboxWithMultipleItem = True
        End If
        Dim lbl As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}

        ' The label is hidden or shown through the designer's ShowLabelInPreview flag, which is
        ' converted to a Visibility value.
        Dim visibiltyBinding As New Binding("ShowLabelInPreview") With {.Source = element, .Converter = New BooleanToVisibilityConverter(), .Mode = BindingMode.OneWay}
        lbl.SetBinding(TextBlock.VisibilityProperty, visibiltyBinding)

        ' The label text is computed from four designer properties at once. Any change to Label,
        ' IsReadOnly, Required or Type makes MultiElementLabelPreviewConverter run again with all
        ' four current values.
        Dim mb As New MultiBinding
        mb.Bindings.Add(GetBinding(element, "Label", BindingMode.OneWay))
        mb.Bindings.Add(GetBinding(element, "IsReadOnly", BindingMode.OneWay))
        mb.Bindings.Add(GetBinding(element, "Required", BindingMode.OneWay))
        mb.Bindings.Add(GetBinding(element, "Type", BindingMode.OneWay))
        mb.Converter = New MultiElementLabelPreviewConverter
        lbl.SetBinding(TextBlock.TextProperty, mb)

        ' SchemaFontColor3 is passed as the converter parameter. A brush made from its ARGB
        ' channels is used both when the style colour is null and when the binding fails, so the
        ' label never falls back to the default black.
        lbl.SetBinding(TextBlock.ForegroundProperty, GetBinding(element, "LabelStyle.ForeColor", New StyleColorToBrushConverter, App.Layout.SchemaFontColor3, New SolidColorBrush(System.Windows.Media.Color.FromArgb(App.Layout.SchemaFontColor3.A, App.Layout.SchemaFontColor3.R, App.Layout.SchemaFontColor3.G, App.Layout.SchemaFontColor3.B))))
        ' The parameter 12 goes to the size converter only. No null or fallback value is set here,
        ' so the second GetBinding overload leaves TargetNullValue and FallbackValue untouched.
        lbl.SetBinding(TextBlock.FontSizeProperty, GetBinding(element, "LabelStyle.Size", New StyleSizeToDoubeConverter, 12))
        lbl.SetBinding(TextBlock.FontStyleProperty, GetBinding(element, "LabelStyle.IsItalic", New StyleItalicToFontConverter, ""))
        lbl.SetBinding(TextBlock.FontWeightProperty, GetBinding(element, "LabelStyle.IsBold", New StyleBoldToFontConverter, ""))
        lbl.SetBinding(TextBlock.TextDecorationsProperty, GetBinding(element, "LabelStyle.IsUnderline", New StyleUnderlineToFontConverter, ""))
        lbl.SetBinding(FrameworkElement.HorizontalAlignmentProperty, GetBinding(element, "LabelStyle.Alignment", New StyleAlignmentConverter, ""))

        ' Passing Nothing makes AddControl skip the help icon, so a help icon can only appear next
        ' to the control itself, never next to its label.
        AddControl(pnlControls, lbl, Nothing)

        ' A Boolean is returned through an Object result; the Checkbox branch stores it with an
        ' inferred type and tests it with Not.
        Return isCheckboxWithMultipleItem
    End Function

    ''' <summary>
    ''' Creates a binding on the given property path with the designer element as an explicit
    ''' Source. Because the Source is explicit, the binding does not depend on the target's
    ''' DataContext.
    ''' </summary>
    Private Function GetBinding(ByVal element As FormControlDesigner, ByVal property_name As String, Optional ByVal mode As BindingMode = BindingMode.OneWay) As Binding
        Dim b As Binding = New Binding(property_name)
        b.Source = element
        b.Mode = mode
        Return b
    End Function

    ''' <summary>
    ''' Combines two bindings under one multi-value converter. The converter receives the two values
    ''' in the order they were added.
    ''' </summary>
    Private Function GetMultiBinding(ByVal b1 As Binding, ByVal b2 As Binding, ByVal converter As IMultiValueConverter, Optional ByVal parameter As Object = "") As MultiBinding
        Dim res As MultiBinding = New MultiBinding()
        res.Bindings.Add(b1)
        res.Bindings.Add(b2)
        res.Converter = converter
        Return res
    End Function

    ''' <summary>
    ''' Builds a one-way binding on the designer element with a converter. Callers pass "" as the
    ''' usual parameter; because "" is not Nothing, it still becomes the ConverterParameter.
    ''' </summary>
    Private Function GetBinding(ByVal element As FormControlDesigner, ByVal property_name As String, ByVal converter As IValueConverter, Optional ByVal parameter As Object = "", Optional ByVal null_value As Object = Nothing) As Binding
        Dim b As Binding = New Binding(property_name)
        b.Source = element
        b.Mode = BindingMode.OneWay
        b.Converter = converter
        ' A single null_value serves as both TargetNullValue (the source value is null) and
        ' FallbackValue (the path cannot be resolved, for example when LabelStyle itself is
        ' Nothing). Both are left unset when null_value is Nothing.
        If Not null_value Is Nothing Then
            b.TargetNullValue = null_value
        End If
        If Not null_value Is Nothing Then
            b.FallbackValue = null_value
        End If
        ' Only a Nothing parameter is skipped. Any other value, including an empty string or a
        ' System.Drawing.Color, reaches the converter unchanged.
        If Not parameter Is Nothing Then
            b.ConverterParameter = parameter
        End If
        Return b
    End Function

    ''' <summary>
    ''' Renders each control as preview elements appended to pnlControls, in list order. Every
    ''' item must be a FormControlDesigner. An
    ''' exception outside the dataset branch ends the loop, and elements already added stay in
    ''' the panel.
    ''' </summary>
    Public Sub AddControls(ByRef pnlControls As StackPanel, controls As IList(Of IFormControl))
        ' A failure anywhere except the Dataset and Checkbox branches, which have their own
        ' handlers, is logged once here and stops the remaining controls from being added.
        Try
            _logger.DebugFormat("try adding {0} controls to preview", controls.Count)
            ' The loop variable is typed as FormControlDesigner, so each IFormControl is cast on
            ' entry to the loop body.
            For Each element As FormControlDesigner In controls
                ' One branch per control type. A type with no Case adds nothing and the loop moves
                ' on.
                Select Case CType(element, FormControlDesigner).Type
                    Case FormControlType.Dataset
                        Try
                            _logger.DebugFormat("try adding dataset control")

                            'Der Label
                            HandleLabel(element, pnlControls)
                            ' Column and row definitions share the element's Values list and are
                            ' told apart only by Target. Their relative order in Values decides
                            ' column positions and row indexes below.
                            Dim columns = CType(element, FormControlDesigner).Values.Where(Function(f) f.Target = "Columns")
                            Dim rows = CType(element, FormControlDesigner).Values.Where(Function(f) f.Target = "Rows")
                            Dim previewColDefault As New List(Of String)
                            ' Both indexes start at -1. If no column is marked IsPreview, the
                            ' combo box stays empty; if no row is marked IsDefault, SelectedIndex
                            ' -1 leaves it with no selection.
                            Dim previewColIndex As Integer = -1
                            Dim previewDefaultRowIndex As Integer = -1

                            ' Finds the position of the first column flagged IsPreview. For
                            ' columns A, B (IsPreview) and C the loop exits with previewColIndex =
                            ' 1; later columns flagged IsPreview are ignored.
                            Dim pk = 0
                            For Each col In columns
                                If col.IsPreview Then
                                    previewColIndex = pk
                                    Exit For
                                End If
                                pk += 1
                            Next

                            Dim i = 0
                            ' Each row's Content is a JSON array of strings with one entry per
                            ' column. With previewColIndex 1, a row whose Content is ["x","y","z"]
                            ' contributes "y". Every row adds one entry, so list positions match
                            ' row positions.
                            For Each row As IValue In rows
                                Dim vals = JsonConvert.DeserializeObject(Of List(Of String))(row.Content)
                                If previewColIndex >= 0 Then
                                    previewColDefault.Add(vals(previewColIndex))
                                End If
                                ' When several rows are flagged IsDefault, the last one wins
                                ' because the index is overwritten on each match.
                                If row.IsDefault Then
                                    previewDefaultRowIndex = i
                                End If
                                i += 1
                            Next
                            Dim cmb As New ComboBox With {.Margin = New Thickness(0, 4, 0, 0)}
                            ' The items are plain strings from the preview column. Unlike the
                            ' Options branch, this list is built once and does not follow later
                            ' changes to the element's Values.
                            cmb.ItemsSource = previewColDefault


                            cmb.SelectedIndex = previewDefaultRowIndex
                            ' Auto-complete is read once here. An editable combo box with text
                            ' search lets the preview imitate typing into the field.
                            If CType(element, FormControlDesigner).IsAutoComplete Then
                                cmb.IsTextSearchEnabled = True
                                cmb.IsEditable = True
                            End If

                            AddControl(pnlControls, cmb, element)
                        Catch ex As Exception
                            ' Dataset failures, such as invalid JSON in a row, are logged and only
                            ' this control is skipped; the outer loop goes on with the next one.
                            _logger.FatalFormat("element => {0} / app {1}", element, App)
                            _logger.Fatal("Exception while handling dataset control", ex)
                        End Try
                    Case FormControlType.Formula
                        'Der Label
                        _logger.DebugFormat("try adding formula control")
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' The preview text is computed from FormulaMode and Mask together, so
                        ' changing either one updates the text.
                        Dim mb As New MultiBinding
                        mb.Bindings.Add(GetBinding(element, "FormulaMode", BindingMode.OneWay))
                        mb.Bindings.Add(GetBinding(element, "Mask", BindingMode.OneWay))
                        mb.Converter = New FormulaToPreviewTextConverter
                        Dim form As New TextBlock
                        form.SetBinding(TextBlock.TextProperty, mb)
                        ' Uses ContentStyle rather than LabelStyle, with the same SchemaFontColor3
                        ' default brush as labels, so the formula body and its label can be styled
                        ' separately.
                        form.SetBinding(TextBlock.ForegroundProperty, GetBinding(element, "ContentStyle.ForeColor", New StyleColorToBrushConverter, App.Layout.SchemaFontColor3, New SolidColorBrush(System.Windows.Media.Color.FromArgb(App.Layout.SchemaFontColor3.A, App.Layout.SchemaFontColor3.R, App.Layout.SchemaFontColor3.G, App.Layout.SchemaFontColor3.B))))
                        form.SetBinding(TextBlock.FontSizeProperty, GetBinding(element, "ContentStyle.Size", New StyleSizeToDoubeConverter, 12))
                        form.SetBinding(TextBlock.FontStyleProperty, GetBinding(element, "ContentStyle.IsItalic", New StyleItalicToFontConverter, ""))
                        form.SetBinding(TextBlock.FontWeightProperty, GetBinding(element, "ContentStyle.IsBold", New StyleBoldToFontConverter, ""))
                        form.SetBinding(TextBlock.TextDecorationsProperty, GetBinding(element, "ContentStyle.IsUnderline", New StyleUnderlineToFontConverter, ""))
                        form.SetBinding(FrameworkElement.HorizontalAlignmentProperty, GetBinding(element, "ContentStyle.Alignment", New StyleAlignmentConverter, ""))
                        AddControl(pnlControls, form, element)

                    Case FormControlType.Slider
                        'Der Label
                        _logger.DebugFormat("try adding slider control")
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' The slider is disabled, so it only shows its range and position.
                        ' Minimum, Maximum and the current value come from the designer's Minimum,
                        ' Maximum and Content.
                        Dim slider As New Slider With {.IsEnabled = False, .Margin = New Thickness(0, 4, 0, 0)}
                        slider.SetBinding(RangeBase.MinimumProperty, GetBinding(element, "Minimum", BindingMode.OneWay))
                        slider.SetBinding(RangeBase.MaximumProperty, GetBinding(element, "Maximum", BindingMode.OneWay))
                        slider.SetBinding(RangeBase.ValueProperty, GetBinding(element, "Content", BindingMode.OneWay))
                        ' Ticks are drawn below the track so the range is visible even though the
                        ' slider cannot be moved.
                        slider.TickPlacement = Primitives.TickPlacement.BottomRight
                        AddControl(pnlControls, slider, element)
                    Case FormControlType.Textbox
                        _logger.DebugFormat("try adding textbox control")
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' TextMode is read once when the preview is built. Switching between
                        ' masked and plain mode takes effect only after the preview is rebuilt.
                        If CType(element, FormControlDesigner).TextMode = TextboxMode.IsMasked Then
                            ' The masked box takes its mask from Mask and its maximum length from
                            ' Maximum. It is disabled, so the preview cannot be typed into.
                            Dim txt As New Xceed.Wpf.Toolkit.MaskedTextBox With {.IsEnabled = False, .Margin = New Thickness(0, 4, 0, 0)}
                            txt.SetBinding(TextBox.HeightProperty, GetBinding(element, "TextBoxHeightInPreview", BindingMode.OneWay))
                            txt.SetBinding(TextBox.MaxLengthProperty, GetBinding(element, "Maximum", BindingMode.OneWay))
                            txt.SetBinding(Xceed.Wpf.Toolkit.MaskedTextBox.MaskProperty, GetBinding(element, "Mask", BindingMode.OneWay))
                            txt.SetBinding(TextBox.TextProperty, GetBinding(element, "Content", BindingMode.OneWay))
                            txt.SetBinding(TextBoxBase.IsReadOnlyProperty, GetBinding(element, "IsReadOnly", BindingMode.OneWay))
                            AddControl(pnlControls, txt, element)
                        Else
                            ' The plain text box shows the same computed label text as a
                            ' watermark, which appears while Content is empty.
                            Dim txt As New Xceed.Wpf.Toolkit.WatermarkTextBox With {.IsEnabled = False, .Margin = New Thickness(0, 4, 0, 0)}
                            txt.SetBinding(TextBox.HeightProperty, GetBinding(element, "TextBoxHeightInPreview", BindingMode.OneWay))
                            txt.SetBinding(TextBox.MaxLengthProperty, GetBinding(element, "Maximum", BindingMode.OneWay))

                            Dim mbLabel As New MultiBinding
                            mbLabel.Bindings.Add(GetBinding(element, "Label", BindingMode.OneWay))
                            mbLabel.Bindings.Add(GetBinding(element, "IsReadOnly", BindingMode.OneWay))
                            mbLabel.Bindings.Add(GetBinding(element, "Required", BindingMode.OneWay))
                            mbLabel.Bindings.Add(GetBinding(element, "Type", BindingMode.OneWay))
                            mbLabel.Converter = New MultiElementLabelPreviewConverter
                            txt.SetBinding(Xceed.Wpf.Toolkit.WatermarkTextBox.WatermarkProperty, mbLabel)
                            txt.SetBinding(TextBox.TextProperty, GetBinding(element, "Content", BindingMode.OneWay))
                            txt.SetBinding(TextBoxBase.IsReadOnlyProperty, GetBinding(element, "IsReadOnly", BindingMode.OneWay))
                            ' The cast reaches the scroll bar setting declared on TextBoxBase;
                            ' with Auto, a vertical bar appears only when the text is taller than
                            ' the bound preview height.
                            CType(txt, System.Windows.Controls.Primitives.TextBoxBase).VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                            AddControl(pnlControls, txt, element)
                        End If

                    Case FormControlType.Checkbox
                        'Der Label
                        _logger.DebugFormat("try adding checkbox control")
                        'Der Label
                        Dim isCheckboxWithMultipleItem = HandleLabel(element, pnlControls)
                        Try
                            ' Left alignment keeps the checkboxes at the left edge instead of
                            ' stretching across the preview width.
                            Dim itemsHost As New ItemsControl() With {.HorizontalAlignment = HorizontalAlignment.Left}

                            ' A vertical StackPanel is the items panel, so the checkboxes are
                            ' stacked one per line.
                            Dim f As FrameworkElementFactory = New FrameworkElementFactory(GetType(StackPanel))
                            Dim template As ItemsPanelTemplate = New ItemsPanelTemplate()
                            template.VisualTree = f
                            itemsHost.ItemsPanel = template

                            Dim dt As DataTemplate = New DataTemplate(GetType(IValue))
                            ' The item template is chosen by RadioButtonItemsSelector with the key
                            ' "CheckBoxesPreviewTemplate". The selector, not the DataTemplate
                            ' built around it, decides how each value is drawn.
                            itemsHost.ItemTemplateSelector = New RadioButtonItemsSelector("CheckBoxesPreviewTemplate")

                            Dim fchk As FrameworkElementFactory = New FrameworkElementFactory(GetType(CheckBox))
                            fchk.SetBinding(ContentControl.ContentProperty, New Binding("Text"))
                            ' The checkbox factory binds IsChecked two-way to each value's
                            ' IsDefault, so ticking a box would write back to that value object.
                            fchk.SetBinding(Primitives.ToggleButton.IsCheckedProperty, New Binding("IsDefault") With {.Mode = BindingMode.TwoWay})
                            fchk.SetBinding(Control.ForegroundProperty, New Binding("App.Layout.SchemaFontColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                            dt.VisualTree = fchk
                            itemsHost.SetBinding(ItemsControl.ItemsSourceProperty, GetBinding(element, "Values", BindingMode.OneWay))

                            ' Since HandleLabel always returns True, this margin branch is skipped
                            ' and the list sits directly under the label.
                            If Not isCheckboxWithMultipleItem Then
                                itemsHost.Margin = New Thickness(0, 4, 0, 0)
                            End If

                            ' Any exception in this branch is caught by the empty handler below,
                            ' so a failing checkbox adds nothing and the loop continues.
                            AddControl(pnlControls, itemsHost, element)
                        Catch ex As Exception

                        End Try
                    Case FormControlType.Image
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' The image source comes from the element's Values through a Base64
                        ' converter with an empty parameter and no fallback. The height is capped
                        ' at 100 so a large picture does not dominate the preview.
                        Dim img As New System.Windows.Controls.Image
                        img.SetBinding(System.Windows.Controls.Image.SourceProperty, GetBinding(element, "Values", New Base64ValuesToBitmapImageConverter, "", Nothing))
                        img.MaxHeight = 100
                        AddControl(pnlControls, img, element)
                    Case FormControlType.Repeat
                        ' Repeat controls have their own layout and recurse into AddControls for
                        ' their children.
                        AddRepeat(pnlControls, element)
                    Case FormControlType.RatingScale
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' The rating-scale grid is built by MatrixViewControl.Init from the
                        ' element and the app layout, not through bindings in this class.
                        Dim matrix As New MatrixViewControl
                        matrix.Init(element, App.Layout)
                        AddControl(pnlControls, matrix, element)
                    Case FormControlType.StarRating
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' Star colour, star count and current value are bound to the element's
                        ' Color, Maximum and Content.
                        Dim rating As New RatingsControl

                        ' One binding object feeds both the star fill and the outline, so they
                        ' always share the element's colour.
                        Dim ratingColorBind = GetBinding(element, "Color", BindingMode.OneWay)
                        ratingColorBind.Converter = New ColorToSolidBrushConverter
                        rating.SetBinding(RatingsControl.StarForegroundColorProperty, ratingColorBind)
                        rating.SetBinding(RatingsControl.StarOutlineColorProperty, ratingColorBind)
                        rating.HorizontalAlignment = HorizontalAlignment.Center
                        ' This path has no explicit Source, so it resolves against the DataContext
                        ' the rating control inherits from the preview panel.
                        rating.SetBinding(RatingsControl.BackgroundColorProperty, New Binding("App.Layout.SchemaColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        rating.SetBinding(RatingsControl.NumberOfStarsProperty, GetBinding(element, "Maximum", BindingMode.OneWay))
                        rating.SetBinding(RatingsControl.ValueProperty, GetBinding(element, "Content", BindingMode.OneWay))
                        AddControl(pnlControls, rating, element)
                    Case FormControlType.Document
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' The document block is centred and contains an icon and the file name
                        ' beneath it.
                        Dim btnPict As New StackPanel With {.Orientation = Orientation.Vertical, .Margin = New Thickness(0, 2, 0, 0), .HorizontalAlignment = HorizontalAlignment.Center}
                        ' The whole block's visibility follows the number of attached values, so
                        ' it reacts when a document is added or removed.
                        Dim countBind = GetBinding(element, "Values.Count", BindingMode.OneWay)
                        countBind.Converter = New CountToVisibilityConverter
                        countBind.ConverterParameter = "reverse"
                        btnPict.SetBinding(UIElement.VisibilityProperty, countBind)
                        ' The PDF icon is shown through an opacity mask on an 18×20 rectangle,
                        ' coloured by the bound schema font colour.
                        Dim rec = New System.Windows.Shapes.Rectangle
                        rec.OpacityMask = New VisualBrush With {.Visual = appbar_page_file_pdf}
                        rec.Width = 18
                        rec.Height = 20
                        ' The fill binding is added only when the current SchemaFontColor3
                        ' translates to a non-blank HTML colour string. The check runs once, at
                        ' build time.
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If

                        btnPict.Children.Add(rec)
                        Dim txt = New TextBlock
                        ' Shows the Text of the first value, which the click handler below also
                        ' treats as the file's name.
                        txt.SetBinding(TextBlock.TextProperty, GetBinding(element, "Values[0].Text", BindingMode.OneWay))
                        txt.VerticalAlignment = VerticalAlignment.Center
                        txt.Margin = New Thickness(4, 0, 0, 0)
                        AddColorToTextBlock(txt)
                        ' A left click writes the attached document to the temp folder and opens
                        ' it. Other buttons, and a click while Values is empty, do nothing.
                        AddHandler txt.MouseDown, Sub(sender, e)
                                                      If e.ChangedButton = MouseButton.Left Then
                                                          If CType(element, FormControlDesigner).Values.Any Then
                                                              ' The first value's Content is turned into the bytes
                                                              ' that get written, through AppService.StringToByte.
                                                              Dim bstr = AppService.StringToByte(CType(element, FormControlDesigner).Values.First.Content)
                                                              Dim fil = New FileInfo(CType(element, FormControlDesigner).Values.First.Text)
                                                              ' The temp folder is made absolute so it can be
                                                              ' compared with the resolved file path below.
                                                              Dim tempDir = IO.Path.GetFullPath(IO.Path.GetTempPath())
                                                              Dim fileName = IO.Path.GetFileName(CType(element, FormControlDesigner).Values.First.Text)
                                                              If Not String.IsNullOrWhiteSpace(fileName) Then
                                                                  ' GetFileName drops any directory part of Text, so
                                                                  ' for "C:\docs\report.pdf" only "report.pdf" is
                                                                  ' joined to the temp folder.
                                                                  Dim tmpPath = IO.Path.GetFullPath(IO.Path.Combine(tempDir, fileName))
                                                                  Dim tmpDir = IO.Path.GetDirectoryName(tmpPath)
                                                                  ' The file is written only when the resolved path's
                                                                  ' parent folder is the temp folder itself, compared
                                                                  ' case-insensitively with trailing separators
                                                                  ' removed. Any other result writes and opens
                                                                  ' nothing.
                                                                  If tmpDir IsNot Nothing AndAlso String.Equals(tmpDir.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), tempDir.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                                                                      Try
                                                                          ' An existing file with the same name in the temp
                                                                          ' folder is overwritten.
                                                                          File.WriteAllBytes(tmpPath, bstr)
                                                                          ' UseShellExecute hands the path to the shell, which
                                                                          ' opens it with the application registered for its
                                                                          ' extension.
                                                                          System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(tmpPath) With {.UseShellExecute = True})
                                                                      Catch ex As IOException
                                                                          ' Only IOException is caught here; any other
                                                                          ' exception from writing or starting the process
                                                                          ' leaves the click handler.
                                                                          _logger.Error("Could not write temp file for preview", ex)
                                                                      End Try
                                                                  End If
                                                              End If
                                                          End If
                                                      End If
                                                  End Sub
                        btnPict.Children.Add(txt)
                        AddControl(pnlControls, btnPict, element)
                    Case FormControlType.Barcode
                        ' Barcode and barcode-generator previews are built by helpers further
                        ' down.
                        AddBarcode(pnlControls, element)
                    Case FormControlType.BarcodeGenerator
                        AddBarCodeGenerator(pnlControls, element)
                    Case FormControlType.DateTime
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' Mode picks the picker layout. Date, Time and TimeStamp have their own
                        ' cases; any other mode shows a date picker followed by a time picker.
                        Select Case CType(element, FormControlDesigner).Mode
                            Case TimeMode.Date
                                ' Date-only picker in German day.month.year format. It is
                                ' read-only, so the preview shows Content without letting it be
                                ' changed.
                                Dim datepicker As Xceed.Wpf.Toolkit.DateTimePicker = New Xceed.Wpf.Toolkit.DateTimePicker
                                datepicker.Format = Xceed.Wpf.Toolkit.DateTimeFormat.Custom
                                datepicker.FormatString = "dd.MM.yyyy"
                                datepicker.Watermark = "Datum auswählen"
                                datepicker.TimePickerVisibility = Visibility.Collapsed
                                datepicker.IsReadOnly = True
                                datepicker.CultureInfo = New System.Globalization.CultureInfo("de-DE")

                                datepicker.SetBinding(Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of DateTime?).ValueProperty, GetBinding(element, "Content", BindingMode.OneWay))
                                ' This overrides the Collapsed value set a few lines above, so the
                                ' time part ends up Hidden: invisible but still taking up layout
                                ' space.
                                datepicker.TimePickerVisibility = Visibility.Hidden
                                datepicker.TimePickerShowButtonSpinner = False

                                AddControl(pnlControls, datepicker, element)

                            ' Time-only picker using a 24-hour hours:minutes format and the same
                            ' German culture.
                            Case TimeMode.Time
                                Dim timepicker As Xceed.Wpf.Toolkit.TimePicker = New Xceed.Wpf.Toolkit.TimePicker


                                timepicker.Format = Xceed.Wpf.Toolkit.DateTimeFormat.Custom
                                timepicker.FormatString = "HH:mm"
                                timepicker.Margin = New Thickness(0, 2, 0, 0)

                                timepicker.IsReadOnly = True
                                timepicker.CultureInfo = New System.Globalization.CultureInfo("de-DE")
                                timepicker.SetBinding(Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of DateTime?).ValueProperty, GetBinding(element, "Content", BindingMode.OneWay))
                                AddControl(pnlControls, timepicker, element)
                            ' A timestamp has no editable value in the preview, only a clock icon
                            ' of 25×25 in the schema font colour.
                            Case TimeMode.TimeStamp
                                Dim rec = New System.Windows.Shapes.Rectangle
                                rec.Width = 25
                                rec.Height = 25
                                If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                                    rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                                End If
                                rec.OpacityMask = New VisualBrush With {.Visual = appbar_clock}
                                AddControl(pnlControls, rec, element)
                            ' Combined date and time for every other mode. The date picker goes
                            ' through AddControl and gets the help-icon column.
                            Case Else
                                Dim datepicker As Xceed.Wpf.Toolkit.DateTimePicker = New Xceed.Wpf.Toolkit.DateTimePicker
                                datepicker.Format = Xceed.Wpf.Toolkit.DateTimeFormat.Custom
                                datepicker.FormatString = "dd.MM.yyyy"
                                datepicker.Watermark = "Datum auswählen"
                                datepicker.IsReadOnly = True
                                datepicker.TimePickerVisibility = Visibility.Collapsed
                                datepicker.CultureInfo = New System.Globalization.CultureInfo("de-DE")
                                datepicker.SetBinding(Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of DateTime?).ValueProperty, GetBinding(element, "Content", BindingMode.OneWay))

                                AddControl(pnlControls, datepicker, element)

                                ' Both pickers bind to the same Content, so they show the date and
                                ' time parts of one value.
                                Dim timepicker As Xceed.Wpf.Toolkit.TimePicker = New Xceed.Wpf.Toolkit.TimePicker
                                timepicker.Format = Xceed.Wpf.Toolkit.DateTimeFormat.Custom
                                timepicker.FormatString = "HH:mm"
                                timepicker.IsReadOnly = True
                                ' The right margin of 20 equals the width of the second column
                                ' AddControl reserves, so this picker ends where the wrapped date
                                ' picker's first column ends.
                                timepicker.Margin = New Thickness(0, 2, 20, 0)
                                timepicker.CultureInfo = New System.Globalization.CultureInfo("de-DE")
                                timepicker.SetBinding(Xceed.Wpf.Toolkit.Primitives.UpDownBase(Of DateTime?).ValueProperty, GetBinding(element, "Content", BindingMode.OneWay))
                                ' Added straight to the panel without AddControl, so no help icon
                                ' is placed next to the time picker.
                                pnlControls.Children.Add(timepicker)
                        End Select

                    Case FormControlType.Text
                        ' A Text control shows its Label as a heading with LabelStyle formatting
                        ' and a gray default colour, then its body below. No HandleLabel call is
                        ' made for this type.
                        Dim tb As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
                        tb.SetBinding(TextBlock.TextProperty, GetBinding(element, "Label", BindingMode.OneWay))
                        tb.SetBinding(TextBlock.VisibilityProperty, GetBinding(element, "Label", New StringToVisibilityConverter, "reverse"))
                        ' Unlike the other labels, the converter parameter and the null or
                        ' fallback brush here are gray, not the schema font colour.
                        tb.SetBinding(TextBlock.ForegroundProperty, GetBinding(element, "LabelStyle.ForeColor", New StyleColorToBrushConverter, System.Drawing.Color.Gray, New SolidColorBrush(System.Windows.Media.Colors.Gray)))
                        tb.SetBinding(TextBlock.FontSizeProperty, GetBinding(element, "LabelStyle.Size", New StyleSizeToDoubeConverter, 12))
                        tb.SetBinding(TextBlock.FontStyleProperty, GetBinding(element, "LabelStyle.IsItalic", New StyleItalicToFontConverter, ""))
                        tb.SetBinding(TextBlock.FontWeightProperty, GetBinding(element, "LabelStyle.IsBold", New StyleBoldToFontConverter, ""))
                        tb.SetBinding(TextBlock.TextDecorationsProperty, GetBinding(element, "LabelStyle.IsUnderline", New StyleUnderlineToFontConverter, ""))
                        tb.SetBinding(FrameworkElement.HorizontalAlignmentProperty, GetBinding(element, "LabelStyle.Alignment", New StyleAlignmentConverter, ""))
                        pnlControls.Children.Add(tb)
                        ' The body is the first value's Content, converted to inlines and
                        ' formatted with BeforeTextStyle. Its visibility also follows that
                        ' Content.
                        Dim stxt As New BindableTextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}

                        stxt.SetBinding(BindableTextBlock.BindableInlinesProperty, GetBinding(element, "Values[0].Content", New TextToInlineConverter, "", Nothing))
                        stxt.SetBinding(TextBlock.VisibilityProperty, GetBinding(element, "Values[0].Content", New StringToVisibilityConverter, "reverse", Nothing))
                        ' The foreground is computed from the schema font colour, resolved through
                        ' the inherited DataContext, together with the BeforeTextStyle colour from
                        ' the element.
                        stxt.SetBinding(TextBlock.ForegroundProperty, GetMultiBinding(New Binding("App.Layout.SchemaFontColor3"), GetBinding(element, "BeforeTextStyle.ForeColor", BindingMode.OneWay), New MultiStyleColorToBrushConverter, ""))
                        stxt.SetBinding(TextBlock.FontSizeProperty, GetBinding(element, "BeforeTextStyle.Size", New StyleSizeToDoubeConverter, 12))
                        stxt.SetBinding(TextBlock.FontStyleProperty, GetBinding(element, "BeforeTextStyle.IsItalic", New StyleItalicToFontConverter, ""))
                        stxt.SetBinding(TextBlock.FontWeightProperty, GetBinding(element, "BeforeTextStyle.IsBold", New StyleBoldToFontConverter, ""))
                        stxt.SetBinding(TextBlock.TextDecorationsProperty, GetBinding(element, "BeforeTextStyle.IsUnderline", New StyleUnderlineToFontConverter, ""))
                        stxt.SetBinding(FrameworkElement.HorizontalAlignmentProperty, GetBinding(element, "BeforeTextStyle.Alignment", New StyleAlignmentConverter, ""))
                        pnlControls.Children.Add(stxt)
                        ' A Text control keeps its text in Values, so any lead-in or trailing text
                        ' it still carries is cleared here.
                        If Not String.IsNullOrWhiteSpace(CType(element, FormControlDesigner).BeforeText) OrElse Not String.IsNullOrWhiteSpace(CType(element, FormControlDesigner).AfterText) Then
                            ' The unsaved-changes flag is saved before the clearing and restored
                            ' afterwards, so building the preview does not mark the app as
                            ' modified.
                            Dim stay = App.HasUnsavedChanges
                            CType(element, FormControlDesigner).BeforeText = ""
                            CType(element, FormControlDesigner).AfterText = ""
                            App.HasUnsavedChanges = stay
                        End If
                    Case FormControlType.Radiobutton
                        'Der Label
                        HandleLabel(element, pnlControls)

                        ' The radio items are laid out in a WrapPanel whose orientation follows
                        ' the element's Orientation, so they wrap onto further rows or columns
                        ' when space runs out.
                        Dim itemsHost = New ItemsControl
                        Dim f As FrameworkElementFactory = New FrameworkElementFactory(GetType(WrapPanel))

                        f.SetBinding(WrapPanel.OrientationProperty, GetBinding(element, "Orientation", BindingMode.OneWay))
                        f.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
                        Dim template As ItemsPanelTemplate = New ItemsPanelTemplate()
                        template.VisualTree = f
                        itemsHost.ItemsPanel = template
                        ' With no key given, RadioButtonItemsSelector picks the template for each
                        ' value; the factory has no item template of its own.
                        itemsHost.ItemTemplateSelector = New RadioButtonItemsSelector()
                        itemsHost.SetBinding(ItemsControl.ItemsSourceProperty, GetBinding(element, "Values", BindingMode.OneWay))
                        AddControl(pnlControls, itemsHost, element)
                    Case FormControlType.Options
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' Two columns: the combo box takes the remaining width and the add button
                        ' gets an auto-sized column at the right.
                        Dim g As Grid = New Grid()
                        g.ColumnDefinitions.Add(New ColumnDefinition())
                        g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0, GridUnitType.Auto)})
                        ' Items are the element's value objects, displayed through their Text
                        ' property. Unlike the Dataset branch, this list follows changes to
                        ' Values.
                        Dim cmb As ComboBox = New ComboBox() With {.Margin = New Thickness(0, 4, 0, 0), .DisplayMemberPath = "Text"}
                        cmb.SetBinding(ItemsControl.ItemsSourceProperty, GetBinding(element, "Values", BindingMode.OneWay))

                        ' SelectedItem is bound two-way to SelectedValue, so choosing an entry in
                        ' the preview writes the selection back to the designer element.
                        cmb.SetBinding(Selector.SelectedItemProperty, GetBinding(element, "SelectedValue", BindingMode.TwoWay))
                        ' Both text search and editability follow IsAutoComplete live, where the
                        ' Dataset branch reads the same flag only once.
                        cmb.SetBinding(ItemsControl.IsTextSearchEnabledProperty, GetBinding(element, "IsAutoComplete", BindingMode.OneWay))
                        cmb.SetBinding(ComboBox.IsEditableProperty, GetBinding(element, "IsAutoComplete", BindingMode.OneWay))
                        ' The "+" button is always disabled. Its visibility follows IsEditable, so
                        ' it only shows whether the field allows adding entries.
                        Dim btnAdd As Button = New Button With {.Content = "+"}
                        btnAdd.Style = ImageButtonStyle
                        btnAdd.Margin = New Thickness(4, 0, 0, 0)
                        btnAdd.IsEnabled = False
                        btnAdd.Background = System.Windows.Media.Brushes.Transparent
                        btnAdd.SetBinding(UIElement.VisibilityProperty, GetBinding(element, "IsEditable", New BooleanToVisibilityConverter, ""))
                        g.Children.Add(cmb)
                        g.Children.Add(btnAdd)
                        Grid.SetColumn(btnAdd, 1)
                        AddControl(pnlControls, g, element)
                    Case FormControlType.File
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' File pick is shown as a centred pages icon, 20×25, with no value.
                        Dim stpl As New StackPanel With {.Orientation = Orientation.Horizontal}
                        stpl.HorizontalAlignment = HorizontalAlignment.Center
                        Dim rec = New System.Windows.Shapes.Rectangle
                        rec.Width = 20
                        rec.Height = 25
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If
                        rec.OpacityMask = New VisualBrush With {.Visual = appbar_pages}
                        stpl.Children.Add(rec)
                        AddControl(pnlControls, stpl, element)
                    Case FormControlType.Camera
                        'Der Label
                        HandleLabel(element, pnlControls)

                        ' The camera icon is always shown. The second icon, library, appears only
                        ' while CanLoadFromLibrary is true.
                        Dim stpl As New StackPanel With {.Orientation = Orientation.Horizontal}
                        stpl.HorizontalAlignment = HorizontalAlignment.Center
                        Dim rec = New System.Windows.Shapes.Rectangle
                        rec.Width = 30
                        rec.Height = 25
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If
                        rec.OpacityMask = New VisualBrush With {.Visual = appbar_camera}
                        stpl.Children.Add(rec)

                        Dim rec2 = New System.Windows.Shapes.Rectangle
                        ' A 4-pixel left margin separates the library icon from the camera icon.
                        rec2.Margin = New Thickness(4, 0, 0, 0)

                        rec2.Width = 25
                        rec2.Height = 25
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec2.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If
                        rec2.OpacityMask = New VisualBrush With {.Visual = appbar_library}
                        rec2.SetBinding(UIElement.VisibilityProperty, GetBinding(element, "CanLoadFromLibrary", New BooleanToVisibilityConverter, ""))
                        stpl.Children.Add(rec2)
                        AddControl(pnlControls, stpl, element)
                    Case FormControlType.Gps
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' GPS has no value to show, only a 25×25 icon in the schema font colour.
                        Dim rec = New System.Windows.Shapes.Rectangle
                        rec.Width = 25
                        rec.Height = 25
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If
                        rec.OpacityMask = New VisualBrush With {.Visual = appbar_gps}
                        AddControl(pnlControls, rec, element)
                    Case FormControlType.Drawing
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' Same Base64 conversion as Image, but without the height cap.
                        Dim img As New System.Windows.Controls.Image
                        ' A pack URI to a built-in drawing picture is passed as the converter
                        ' parameter.
                        img.SetBinding(System.Windows.Controls.Image.SourceProperty, GetBinding(element, "Values", New Base64ValuesToBitmapImageConverter, "pack://application:,,,/Telvolia.App.Core.UI;component/Images/Drawing.png" _
                                        , Nothing))
                        AddControl(pnlControls, img, element)
                    Case FormControlType.Signature
                        AddBeforeText(pnlControls, element)
                        ' A signature box: gray background with three rows. The top row of 70 is
                        ' the signing area, a separator sits in the flexible middle row, and the
                        ' label is in the bottom row of 20.
                        Dim spn As New Grid
                        spn.Background = System.Windows.Media.Brushes.LightGray
                        ' Only AddBeforeText runs for signatures, not HandleLabel, so the label
                        ' text appears inside the box instead of above it.
                        spn.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(70)})
                        spn.RowDefinitions.Add(New RowDefinition)
                        spn.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(20)})
                        Dim sep = New Separator With {.Margin = New Thickness(4)}
                        sep.SetValue(Grid.RowProperty, 1)
                        spn.Children.Add(sep)
                        Dim txt As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Bottom, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 5)}
                        AddColorToTextBlock(txt)
                        txt.SetValue(Grid.RowProperty, 2)
                        ' Same four-property label text as HandleLabel, so required and read-only
                        ' markers look the same inside the signature box.
                        Dim mb As New MultiBinding
                        mb.Bindings.Add(GetBinding(element, "Label", BindingMode.OneWay))
                        mb.Bindings.Add(GetBinding(element, "IsReadOnly", BindingMode.OneWay))
                        mb.Bindings.Add(GetBinding(element, "Required", BindingMode.OneWay))
                        mb.Bindings.Add(GetBinding(element, "Type", BindingMode.OneWay))
                        mb.Converter = New MultiElementLabelPreviewConverter
                        txt.SetBinding(TextBlock.TextProperty, mb)
                        spn.Children.Add(txt)
                        AddControl(pnlControls, spn, element)
                    Case FormControlType.Separator
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' The element's Height drives the border thickness, a scale transform and
                        ' the margin, each through its own converter. The colour comes from the
                        ' element's Color.
                        Dim sep As New Separator
                        sep.SetBinding(Control.BorderBrushProperty, GetBinding(element, "Color", New ColorToSolidBrushConverter, ""))
                        sep.SetBinding(Control.BorderThicknessProperty, GetBinding(element, "Height", New IntegerToThicknessConverter, ""))
                        sep.SetBinding(UIElement.RenderTransformProperty, GetBinding(element, "Height", New IntegerToScaleTransformConverter, ""))
                        ' The margin conversion gets "0,2,0,#" as its parameter, while the
                        ' thickness conversion above gets an empty one.
                        sep.SetBinding(FrameworkElement.MarginProperty, GetBinding(element, "Height", New IntegerToThicknessConverter, "0,2,0,#"))
                        sep.VerticalAlignment = VerticalAlignment.Center
                        sep.VerticalContentAlignment = VerticalAlignment.Center
                        AddControl(pnlControls, sep, element)

                    Case FormControlType.Audio
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' Audio recording is shown as a centred microphone icon of 20×25.
                        Dim StpPnl As New StackPanel With {.Orientation = Orientation.Horizontal}
                        StpPnl.HorizontalAlignment = HorizontalAlignment.Center
                        Dim rec = New System.Windows.Shapes.Rectangle
                        rec.Width = 20
                        rec.Height = 25
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If
                        rec.OpacityMask = New VisualBrush With {.Visual = appbar_microphone_google}
                        StpPnl.Children.Add(rec)
                        AddControl(pnlControls, StpPnl, element)
                    Case FormControlType.Location
                        'Der Label
                        HandleLabel(element, pnlControls)
                        ' Location is shown as a 29×25 map icon in the schema font colour.
                        Dim rec = New System.Windows.Shapes.Rectangle

                        rec.Width = 29
                        rec.Height = 25
                        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
                            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
                        End If
                        rec.OpacityMask = New VisualBrush With {.Visual = appbar_map_gps}
                        AddControl(pnlControls, rec, element)

                End Select
            Next
        Catch ex As Exception
            ' Logged once. Elements added before the failure stay in the panel and the remaining
            ' controls are skipped.
            _logger.Error("Exception while adding controls to preview", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps one preview element in a grid: the element takes the remaining width and a fixed
    ''' 20-pixel column on the right holds the help icon when an element is given.
    ''' </summary>
    Private Sub AddControl(pnlControls As StackPanel, ctl As System.Windows.UIElement, element As FormControlDesigner)
        Dim grd As New Grid
        grd.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition)
        ' The 20-pixel column is reserved even when element is Nothing, so all wrapped controls
        ' have the same usable width.
        grd.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = New GridLength(20)})
        Grid.SetColumn(ctl, 0)
        ' Without a designer element there is no AfterText to bind, so no help icon is created.
        If element IsNot Nothing Then
            Dim afterTextBind = GetBinding(element, "AfterText", BindingMode.OneWay)
            afterTextBind.Converter = New StringToVisibilityConverter
            afterTextBind.ConverterParameter = "reverse"
            ' A 14-wide info icon in light gray, painted by masking a filled rectangle with the
            ' information-circle visual and showing a help cursor on hover.
            Dim tt As New System.Windows.Shapes.Rectangle With {
                    .Cursor = Cursors.Help,
                    .Margin = New Thickness(0, 2, 0, 0),
                    .Width = 14,
                    .Fill = New BrushConverter().ConvertFromString("#bbbbbb"),
                    .OpacityMask = New VisualBrush With {.Stretch = Stretch.Uniform, .Visual = appbar_information_circle}
                }
            ' The icon's visibility follows AfterText through the string-to-visibility converter,
            ' so it reacts live when the help text is edited.
            tt.SetBinding(UIElement.VisibilityProperty, afterTextBind)
            ' The tooltip's text block is bound to the same AfterText, so hovering shows the
            ' current help text.
            Dim toolTip As System.Windows.Controls.ToolTip = New System.Windows.Controls.ToolTip With {.Content = New TextBlock()}
            CType(toolTip.Content, TextBlock).SetBinding(Controls.TextBlock.TextProperty, GetBinding(element, "AfterText", BindingMode.OneWay))
            tt.ToolTip = toolTip
            tt.Height = 20
            Grid.SetColumn(tt, 1)
            grd.Children.Add(tt)
        End If
        ' The control is added after the icon. Both go into separate columns, so the order only
        ' decides which one is drawn on top if they overlap.
        grd.Children.Add(ctl)
        pnlControls.Children.Add(grd)
    End Sub

    ''' <summary>
    ''' Shows the label and an image chosen by BarcodeType. The image is added through AddControl
    ''' without the element, so barcode generators get no help icon.
    ''' </summary>
    Private Sub AddBarCodeGenerator(pnlControls As StackPanel, element As FormControlDesigner)
        ' Add Image with Type of Barcode
        HandleLabel(element, pnlControls)
        Dim img = New System.Windows.Controls.Image()
        Dim binde = New Binding("BarcodeType")
        binde.Source = element
        ' The converter maps the barcode type to an image; the binding is one-way, so changing the
        ' type swaps the picture.
        binde.Converter = New BarcodeTypeToImageConverter
        binde.Mode = BindingMode.OneWay
        img.SetBinding(System.Windows.Controls.Image.SourceProperty, binde)
        img.MaxHeight = 100
        AddControl(pnlControls, img, Nothing)


    End Sub

    ''' <summary>
    ''' A barcode field is shown as two rows. The first is a barcode icon carrying the element's
    ''' help icon; the second is a disabled text box with the scanned Content.
    ''' </summary>
    Private Sub AddBarcode(pnlControls As StackPanel, element As FormControlDesigner)
        HandleLabel(element, pnlControls)
        Dim rec = New System.Windows.Shapes.Rectangle
        rec.Width = 35
        rec.Margin = New Thickness(2)
        rec.Height = 25
        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
            rec.SetBinding(Shape.FillProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
        End If
        rec.OpacityMask = New System.Windows.Media.VisualBrush With {.Visual = appbar_barcode}
        ' The help icon goes on the icon row; the text box below is added with Nothing so the icon
        ' is not repeated.
        AddControl(pnlControls, rec, element)
        ' Height and maximum length come from TextBoxHeightInPreview and Maximum, the same
        ' bindings the textbox previews use.
        Dim txt As New TextBox With {.Margin = New Thickness(0, 4, 0, 0), .IsEnabled = False}
        txt.SetBinding(TextBox.TextProperty, GetBinding(element, "Content", BindingMode.OneWay))
        txt.SetBinding(TextBox.HeightProperty, GetBinding(element, "TextBoxHeightInPreview", BindingMode.OneWay))
        txt.SetBinding(TextBox.MaxLengthProperty, GetBinding(element, "Maximum", BindingMode.OneWay))
        AddControl(pnlControls, txt, Nothing)
    End Sub

    ''' <summary>
    ''' Binds a text block's foreground to SchemaFontColor3, resolved through the DataContext. This
    ''' happens only if that colour gives a non-blank HTML string at the time of the call.
    ''' </summary>
    Private Sub AddColorToTextBlock(txt As TextBlock)
        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor3)) Then
            txt.SetBinding(TextBlock.ForegroundProperty, New Binding("App.Layout.SchemaFontColor3") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
        End If
    End Sub

    ''' <summary>
    ''' Appends the lead-in text in BeforeTextStyle formatting. The block is always added; its
    ''' visibility follows BeforeText, so it takes no space while that text is empty and appears as
    ''' soon as it is filled.
    ''' </summary>
    Private Function AddBeforeText(pnlControls As StackPanel, element As FormControlDesigner) As Boolean
        Dim stxt As New BindableTextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
        stxt.SetBinding(BindableTextBlock.BindableInlinesProperty, GetBinding(element, "BeforeText", New TextToInlineConverter, "", Nothing))
        stxt.SetBinding(TextBlock.VisibilityProperty, GetBinding(element, "BeforeText", New StringToVisibilityConverter, "reverse", Nothing))
        stxt.SetBinding(TextBlock.ForegroundProperty, GetBinding(element, "BeforeTextStyle.ForeColor", New StyleColorToBrushConverter, App.Layout.SchemaFontColor3, New SolidColorBrush(System.Windows.Media.Color.FromArgb(App.Layout.SchemaFontColor3.A, App.Layout.SchemaFontColor3.R, App.Layout.SchemaFontColor3.G, App.Layout.SchemaFontColor3.B))))
        stxt.SetBinding(TextBlock.FontSizeProperty, GetBinding(element, "BeforeTextStyle.Size", New StyleSizeToDoubeConverter, 12))
        stxt.SetBinding(TextBlock.FontStyleProperty, GetBinding(element, "BeforeTextStyle.IsItalic", New StyleItalicToFontConverter, ""))
        stxt.SetBinding(TextBlock.FontWeightProperty, GetBinding(element, "BeforeTextStyle.IsBold", New StyleBoldToFontConverter, ""))
        stxt.SetBinding(TextBlock.TextDecorationsProperty, GetBinding(element, "BeforeTextStyle.IsUnderline", New StyleUnderlineToFontConverter, ""))
        stxt.SetBinding(FrameworkElement.HorizontalAlignmentProperty, GetBinding(element, "BeforeTextStyle.Alignment", New StyleAlignmentConverter, ""))
        pnlControls.Children.Add(stxt)
        ' Returns True whether or not BeforeText has content; callers cannot tell from the result
        ' whether any text is shown.
        Return True
    End Function


    ''' <summary>
    ''' Builds a static document preview: lead-in text, the label if it has text, and a "show
    ''' document" button. The label is set once instead of bound, so later edits are not reflected.
    ''' </summary>
    Private Sub AddDocument(pnlControls As StackPanel, element As FormControlDesigner)
        AddBeforeText(pnlControls, element)
        Dim tmp As TextBlock = Nothing
        ' A label is created and added only for non-blank text; whitespace-only labels produce
        ' nothing.
        If Not String.IsNullOrWhiteSpace(CType(element, FormControlDesigner).Label) Then
            tmp = New TextBlock With {.Text = CType(element, FormControlDesigner).Label, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
            AddColorToTextBlock(tmp)
            AddControl(pnlControls, tmp, Nothing)
        End If

        ' I put the required fellow inside the label field
        If CType(element, FormControlDesigner).Required Then
            ' A required field gets an asterisk appended to its label text.
            If tmp Is Nothing Then
                tmp = New TextBlock With {.Text = CType(element, FormControlDesigner).Label, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
                AddColorToTextBlock(tmp)
            End If
            tmp.Text += "*"
        End If


        ' The button colours come from the schema colours through the inherited DataContext. Each
        ' binding is added only when the colour it checks translates to a non-blank HTML string.
        Dim btn As New Button With {.Content = "Dokument anzeigen", .Margin = New Thickness(4, 0, 0, 0), .Padding = New Thickness(6, 2, 6, 2)}
        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaColor1)) Then
            btn.SetBinding(Control.BackgroundProperty, New Binding("App.Layout.SchemaColor2") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
        End If
        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaFontColor1)) Then
            btn.SetBinding(Control.ForegroundProperty, New Binding("App.Layout.SchemaFontColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
        End If
        pnlControls.Children.Add(btn)

    End Sub


    ''' <summary>
    ''' Shows a repeat group. An add box and the min/max count go in a centred block. Then comes
    ''' either an overview table (inline mode) or a heading. Last, an indented panel holds the
    ''' nested controls, built recursively.
    ''' </summary>
    Private Sub AddRepeat(ByVal pnlControls As StackPanel, element As FormControlDesigner)
        HandleLabel(element, pnlControls)
        Dim pnlContent As New StackPanel
        pnlContent.Orientation = Orientation.Vertical
        ' Same two-column layout as AddControl: content on the left and an optional 20-wide help
        ' column on the right.
        Dim g As New Grid
        g.ColumnDefinitions.Add(New ColumnDefinition)
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(20)})
        ' Texts here are built from ItemDescription, Minimum and Maximum once. Unlike the bound
        ' previews, they do not update until the preview is rebuilt.
        Dim txt As New TextBlock With {.Text = CType(element, FormControlDesigner).ItemDescription + " hinzufügen", .HorizontalAlignment = HorizontalAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
        txt.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold)
        AddColorToTextBlock(txt)
        pnlContent.Children.Add(txt)

        ' A white plus sign masked into a 16×16 rectangle on a black rounded 20×20 square imitates
        ' the add button.
        Dim vb As New VisualBrush
        vb.Stretch = Stretch.Uniform

        vb.Visual = appbar_add_white
        Dim i2 As New Shapes.Rectangle
        i2.HorizontalAlignment = HorizontalAlignment.Center
        i2.Margin = New Thickness(0, 0, 0, 0)
        i2.Fill = New SolidColorBrush(Colors.White)
        i2.Width = 16
        i2.Height = 16
        i2.OpacityMask = vb

        Dim b As New Border
        b.CornerRadius = New CornerRadius(5)
        b.Background = New SolidColorBrush(Colors.Black)
        b.Width = 20
        b.Height = 20
        b.Margin = New Thickness(0, 8, 0, 0)
        b.Padding = New Thickness(0)
        b.Child = i2
        Grid.SetColumn(b, 0)
        pnlContent.Children.Add(b)

        ' The help icon exists only if AfterText was non-blank when the preview was built; its
        ' tooltip holds that text as a fixed copy.
        If Not String.IsNullOrWhiteSpace(CType(element, FormControlDesigner).AfterText) Then
            Dim pop = New System.Windows.Shapes.Rectangle With {
               .Cursor = Cursors.Help,
               .Margin = New Thickness(0, 2, 0, 0),
               .Width = 14,
               .Fill = New BrushConverter().ConvertFromString("#bbbbbb"),
               .OpacityMask = New VisualBrush With {.Stretch = Stretch.Uniform, .Visual = appbar_information_circle}
           }

            Dim toolTip As System.Windows.Controls.ToolTip = New System.Windows.Controls.ToolTip With {.Content = New TextBlock With {.Text = CType(element, FormControlDesigner).AfterText}}
            pop.ToolTip = toolTip
            Grid.SetColumn(pop, 1)
            g.Children.Add(pop)
        End If
        Dim r As New TextBlock
        ' Shows the allowed count range, for example "( 1 / 5 )" for Minimum 1 and Maximum 5.
        r.Text = "( " & CType(element, FormControlDesigner).Minimum & " / " & CType(element, FormControlDesigner).Maximum & " )"
        r.HorizontalAlignment = HorizontalAlignment.Center
        r.FontSize = 10
        AddColorToTextBlock(r)
        pnlContent.Children.Add(r)
        g.Children.Add(pnlContent)
        pnlControls.Children.Add(g)
        ' Heading for the non-inline layout: "n. " followed by the item description, in bold,
        ' coloured through the SchemaColor1 binding when that colour is set.
        Dim txt2 As New TextBlock With {.Text = "n. " + CType(element, FormControlDesigner).ItemDescription, .FontSize = 13, .FontWeight = FontWeights.Bold, .Margin = New Thickness(5, 4, 0, 4)}
        txt2.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold)
        If Not String.IsNullOrWhiteSpace(ColorTranslator.ToHtml(App.Layout.SchemaColor1)) Then
            txt2.SetBinding(TextBlock.ForegroundProperty, New Binding("App.Layout.SchemaColor1") With {.Mode = BindingMode.OneWay, .Converter = New StringToBrush})
        End If
        ' The element is cast to RepeatFormControl here, so the inline check assumes the designer
        ' object is also of that type. Inline mode needs RepeatMode to have a value equal to
        ' Inline.
        If CType(element, RepeatFormControl).RepeatMode.HasValue AndAlso CType(element, RepeatFormControl).RepeatMode.Value = RepeatModeEnum.Inline Then
            Dim dt As New DataGrid
            dt.HeadersVisibility = DataGridHeadersVisibility.All
            dt.AutoGenerateColumns = False
            dt.IsReadOnly = True
            dt.Margin = New Thickness(0, 8, 0, 8)
            ' One star-width column per child flagged ShowInRepeatOverview, in child order. The
            ' header shows the child's Label through a binding.
            For Each fc As FormControlDesigner In CType(element, FormControlDesigner).FormControls.Where(Function(f) f.ShowInRepeatOverview)
                Dim col As New DataGridTextColumn() With {.Width = New DataGridLength(5, DataGridLengthUnitType.Star)}
                Dim tmp As New DataTemplate
                ' Each header is a StackPanel template named after the child's InputFieldName and
                ' containing one TextBlock bound to the child's Label.
                Dim spf As New FrameworkElementFactory(GetType(StackPanel))
                ' I have to use the Label for displaying - not the inputfieldname
                spf.Name = CType(fc, FormControlDesigner).InputFieldName
                Dim txc As New FrameworkElementFactory(GetType(TextBlock))
                txc.SetBinding(TextBlock.TextProperty, GetBinding(fc, "Label", BindingMode.OneWay))
                spf.AppendChild(txc)
                tmp.VisualTree = spf
                col.HeaderTemplate = tmp
                dt.Columns.Add(col)
            Next
            ' With no children selected for the overview, a notice replaces the empty table.
            If Not dt.Columns.Any Then
                Dim txtEmpty As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .Text = "Kein Baustein für Übersicht ausgewählt.", .Margin = New Thickness(0, 4, 0, 4)}
                pnlControls.Children.Add(txtEmpty)
            Else
                pnlControls.Children.Add(dt)
            End If
        Else
            pnlControls.Children.Add(txt2)
        End If

        ' Nested controls go into their own panel with a left indent of 10 and a bottom margin of
        ' 10, so they read as part of the repeat group.
        Dim pnl = New StackPanel With {.Margin = New Thickness(10, 0, 0, 10)}
        pnlControls.Children.Add(pnl)
        ' Recursion: the children are rendered by the same AddControls loop, so any nested Repeat
        ' goes one level deeper. A failure inside stops only this inner loop.
        AddControls(pnl, CType(element, FormControlDesigner).FormControls)

    End Sub


End Class

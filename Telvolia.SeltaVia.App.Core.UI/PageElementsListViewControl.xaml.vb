' Provides a WPF palette of form element templates for a page designer and turns clicks on them
' into requests to add elements. CreateElements fills PageElements with one preset prototype per
' entry, then sorts and groups the list view's default view. AddPageElementToPage handles a click
' on a list item: it raises AddGroup for group entries, ignores System-category entries, and
' otherwise raises AddElement with a clone of the clicked prototype. Setting App switches the
' group and SendData entries on or off depending on the layout's predefined design, then raises
' PropertyChanged so bindings refresh.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Model
Imports DalnoFen.Interfaces
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Types
Imports log4net

Partial Public Class PageElementsListViewControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(PageElementsListViewControl))
    ''' <summary>
    ''' Listeners receive a clone, never the listed prototype, so edits to a placed element leave
    ''' the palette entry unchanged.
    ''' </summary>
    Public Event AddElement(element As FormControlDesigner)
    ''' <summary>
    ''' Carries no element; the listener decides how a group is built.
    ''' </summary>
    Public Event AddGroup()

#Region " INotifyPropertyChanged "

    ''' <summary>
    ''' In this class, only the App setter raises it.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

#End Region

    ''' <summary>
    ''' Holds prototypes, not placed elements; lvPageElements shows it through the sorted, grouped
    ''' default view.
    ''' </summary>
    Public Property PageElements As ObservableCollection(Of FormControlDesigner) = New ObservableCollection(Of FormControlDesigner)
    Private _app As WorkflowAppDesigner = Nothing

    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value
            If PageElements IsNot Nothing Then
                ' Re-enable group and SendData entries first so they come back when the design
                ' changes away from None; only these two types are ever switched off here.
                For Each element In From p As FormControlDesigner In PageElements Where p.Type = FormControlType.group OrElse p.Type = FormControlType.SendData
                    element.IsEnabled = True
                    ' A Nothing App leaves the entries enabled; for example, switching the layout
                    ' from Design.None to another design turns them back on.
                    If _app IsNot Nothing AndAlso _app.Layout.PredefinedDesign = Design.None Then element.IsEnabled = False
                Next
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        End Set
    End Property

    Private Sub AddPageElementToPage(sender As Object, e As MouseButtonEventArgs)
        Dim sw As New Stopwatch
        sw.Start()
        If TypeOf sender Is ListViewItem Then
            ' Returns before e.Handled is set, so the click keeps routing.
            If sender.DataContext Is Nothing Then Return
            ' Right after this check, System-category entries return unhandled, so none of them
            ' can be placed by a click.
            If TypeOf sender.DataContext Is FormControlDesigner Then
                'Voorkom Groep plaatsing in een groep (nesting)
                If CType(sender.datacontext, FormControlDesigner).Category = CategoryTypeEnum.System Then Return
                If TypeOf sender.DataContext Is IFormControl AndAlso CType(sender.DataContext, IFormControl).Type = FormControlType.group Then
                    ' With Design.None a group click does nothing and stays unhandled.
                    If App.Layout.PredefinedDesign = Design.None Then 'Print document. only 1 page.
                        Return
                    Else
                        ' Groups are never cloned here; the AddGroup listener creates them.
                        RaiseEvent AddGroup()
                        e.Handled = True
                        Return
                    End If
                End If
            End If
            ' Clone is called late-bound on the DataContext, then cast back to
            ' FormControlDesigner.
            Dim newElement As FormControlDesigner = CType(CType(sender, ListViewItem).DataContext.Clone, FormControlDesigner)
            ' Choice-type elements start with one ValueJson entry marked IsDefault, so each new
            ' copy begins with one default value.
            If newElement.Type = FormControlType.checkbox OrElse newElement.Type = FormControlType.RadioButton OrElse newElement.Type = FormControlType.Options Then
                newElement.Values.Add(New ValueJson() With {.IsDefault = True})
            End If
            RaiseEvent AddElement(newElement)
        End If
        sw.Stop()
        ' Set even when the sender is not a ListViewItem, so every click reaching the end counts
        ' as handled.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Each call appends a full set of entries and another set of sort and group descriptions, so
    ''' it is meant to run once. lvPageElements.ItemsSource must already be set, because its default
    ''' view is what gets sorted.
    ''' </summary>
    Sub CreateElements()
        _logger.Debug("Creating page elements")
        ' The order of adds does not decide the display order; the view's sorting does.
        PageElements.Add(New AudioFormControl())
        PageElements.Add(New LocationFormControl())

        PageElements.Add(New DataSetFormControl With {.Category = CategoryTypeEnum.Input})
        PageElements.Add(New BarcodeFormControl())

        ' The numeric preset allows 0 up to the type maximum for both its integer and its double
        ' limits.
        PageElements.Add(New TextBoxFormControl With {.Header = "Zahlenfeld", .Maximum = Int32.MaxValue, .Minimum = 0, .MaximumDouble = [Double].MaxValue, .MinimumDouble = 0}) 'Numeric
        PageElements.Add(New CameraFormControl)


        PageElements.Add(New TextFormControl())
        PageElements.Add(New RepeatFormControl())
        PageElements.Add(New GroupFormControl())
        PageElements.Add(New GpsFormControl())

        PageElements.Add(New SignatureFormControl)

        PageElements.Add(New OptionsFormControl())
        PageElements.Add(New CheckboxFormControl())
        PageElements.Add(New DateTimeFormControl(False))
        PageElements.Add(New RadioButtonFormControl())

        ' The e-mail and password presets share a Maximum of 254.
        PageElements.Add(New TextBoxFormControl With {.Header = "E-Mail", .TextMode = TextboxMode.IsMailInput, .Maximum = 254}) 'Emailadres
        PageElements.Add(New TextBoxFormControl With {.Header = "Passwort", .TextMode = TextboxMode.IsPassword, .Maximum = 254}) 'Password
        PageElements.Add(New TextBoxFormControl With {.Header = "Webadresse", .TextMode = TextboxMode.IsUrl, .Maximum = Int32.MaxValue, .Minimum = Int32.MinValue}) 'URL

        PageElements.Add(New DocumentFormControl)
        PageElements.Add(New RatingScaleFormControl())
        PageElements.Add(New DrawingFormControl())
        PageElements.Add(New ImageFormControl)

        ' The star rating offers five stars.
        PageElements.Add(New StarRatingFormControl() With {.Maximum = 5})

        PageElements.Add(New SeparatorFormControl)
        ' The three formula entries differ only in FormulaMode.
        PageElements.Add(New FormulaFormControl With {.FormulaMode = FormulaModeEnum.Numbers})
        PageElements.Add(New FormulaFormControl With {.FormulaMode = FormulaModeEnum.DateTime})
        PageElements.Add(New FormulaFormControl With {.FormulaMode = FormulaModeEnum.String})

        'System elements
        PageElements.Add(New SliderFormControl With {.Category = CategoryTypeEnum.System})
        ' System-category entries are listed, but clicks on them are refused.
        PageElements.Add(New TextBoxFormControl With {.Header = "Fester Text", .TextMode = TextboxMode.IsSingleLine, .Category = CategoryTypeEnum.System})
        PageElements.Add(New FileFormControl With {.Category = CategoryTypeEnum.System})
        PageElements.Add(New BarcodeGeneratorFormControl With {.Category = CategoryTypeEnum.System})

        ' Sorting is by CategorySort, then SortOrder, and finally Header, so entries equal on the
        ' first two keys appear alphabetically by header.
        Dim view As CollectionView = CType(CollectionViewSource.GetDefaultView(lvPageElements.ItemsSource), CollectionView)
        view.SortDescriptions.Add(New SortDescription("CategorySort", ListSortDirection.Ascending))
        view.SortDescriptions.Add(New SortDescription("SortOrder", ListSortDirection.Ascending))
        view.SortDescriptions.Add(New SortDescription("Header", ListSortDirection.Ascending))
        ' Grouping by Category puts System entries under their own group.
        Dim group As New PropertyGroupDescription("Category")
        view.GroupDescriptions.Add(group)
    End Sub
End Class

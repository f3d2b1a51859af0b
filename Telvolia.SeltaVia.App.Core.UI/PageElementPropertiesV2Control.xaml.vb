Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net

''' <summary>
''' Property editor of the selected building block. The texts, flags and data list are edited in
''' place; options, formula, data set and visibility rules in the dialogs of this project, after
''' which ReFillPreview asks the host to show the block again.
''' </summary>
Partial Public Class PageElementPropertiesV2Control
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(PageElementPropertiesV2Control))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ReFillPreview(element As FormControlDesigner)
    Public Event ShowToast(title As String, message As String)

    Private _element As FormControlDesigner
    Private _app As WorkflowAppDesigner
    Private _account As Account
    Private _data_lists As List(Of DataList)

    Public Sub New()
        InitializeComponent()
        root.DataContext = Me
    End Sub

    Public ReadOnly Property Element As FormControlDesigner
        Get
            Return _element
        End Get
    End Property

    Public ReadOnly Property HasElement As Boolean
        Get
            Return _element IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsFormula As Boolean
        Get
            Return _element IsNot Nothing AndAlso _element.Type = FormControlType.Formula
        End Get
    End Property

    Public ReadOnly Property DataLists As List(Of DataList)
        Get
            Return _data_lists
        End Get
    End Property

    ''' <summary>
    ''' Shows element (Nothing hides the editor).
    ''' </summary>
    Public Sub Fill(element As FormControlDesigner, app As WorkflowAppDesigner, data_lists As IEnumerable(Of DataList), account As Account)
        _element = element
        _app = app
        _account = account
        _data_lists = If(data_lists Is Nothing, New List(Of DataList), data_lists.ToList())
        For Each prop In {"Element", "HasElement", "IsFormula", "DataLists"}
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        Next
    End Sub

    ''' <summary>
    ''' Field names keep only letters, digits and underscores. A name another block of the app uses
    ''' too is reported, since the app cannot be published that way.
    ''' </summary>
    Private Sub InputFieldName_LostFocus(sender As Object, e As RoutedEventArgs)
        If _element Is Nothing OrElse _app Is Nothing Then Return
        Dim typed As String = _element.InputFieldName
        _element.InputFieldName = _element.ClearText(typed)
        _app.ControlInputFieldNameChanged(_element)
        If _element.InputFieldName <> typed Then
            RaiseEvent ShowToast("Feldname angepasst", $"Der Feldname ""{typed}"" wurde zu ""{_element.InputFieldName}"".")
        End If
        If _element.HasDuplicateInputFieldName Then
            RaiseEvent ShowToast("Feldname doppelt", $"Der Feldname ""{_element.InputFieldName}"" wird in der App mehrfach verwendet.")
        End If
    End Sub

    Private Sub Button_Click_Options(sender As Object, e As RoutedEventArgs)
        _element.SetTargets(_app, True, Nothing, False)
        Dim dialog As New OptionsDialog With {.Owner = Window.GetWindow(Me)}
        dialog.Init(_account, CType(_element.Values, ObservableCollection(Of IValue)), _element.Targets, _data_lists, False, Not _element.CanMultiSelect,
                    True, False, "", True, _element.Label, False, _element)
        ShowAndRefill(dialog)
    End Sub

    Private Sub Button_Click_Formula(sender As Object, e As RoutedEventArgs)
        Dim dialog As New FormulaEditorWindow With {.Owner = Window.GetWindow(Me)}
        dialog.Init(_account, _app, _element)
        ShowAndRefill(dialog)
    End Sub

    Private Sub Button_Click_DataSet(sender As Object, e As RoutedEventArgs)
        Dim dialog As New DataSetWindow With {.Owner = Window.GetWindow(Me)}
        dialog.Init(_account, _app, _element)
        ShowAndRefill(dialog)
    End Sub

    Private Sub Button_Click_Visibility(sender As Object, e As RoutedEventArgs)
        ' The window edits an existing rule set in its default mode.
        If _element.VisibilityCondition Is Nothing Then _element.VisibilityCondition = New VisibilityCondition()
        Dim dialog As New VisibilityConditionWindow With {.Owner = Window.GetWindow(Me)}
        dialog.Init(_app, _element, VisibilityConditionModeEnum.Default)
        ShowAndRefill(dialog)
    End Sub

    Private Sub ShowAndRefill(dialog As Window)
        dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        dialog.ShowDialog()
        RaiseEvent ReFillPreview(_element)
    End Sub
End Class

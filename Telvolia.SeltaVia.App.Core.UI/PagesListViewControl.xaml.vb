Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports log4net

''' <summary>
''' The pages of an app in which every page holds one building block (in a group of its own). A
''' repeat shows its child blocks below it. Pages and blocks are selected, added, removed,
''' duplicated and moved (drag and drop through MyDefaultDropHandler) here.
''' </summary>
Partial Public Class PagesListViewControl
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(PagesListViewControl))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The block to show in the property editor; Nothing when none is selected.
    ''' </summary>
    Public Event ElementSelected(element As FormControlDesigner)
    ''' <summary>
    ''' The selected list entry itself: a page, or a block inside a repeat.
    ''' </summary>
    Public Event ElementSelectedUI(element As Object)

    Private _app As WorkflowAppDesigner
    Private _is_editable As Boolean = True

    Public Sub New()
        InitializeComponent()
        ' MyDefaultDropHandler finds the app through the DataContext of lvPage.
        lvPage.DataContext = Me
    End Sub

    Public ReadOnly Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
    End Property

    ''' <summary>
    ''' False in the mapping views, where the form is only shown.
    ''' </summary>
    Public ReadOnly Property IsEditable As Boolean
        Get
            Return _is_editable
        End Get
    End Property

    Public Sub Init(app As WorkflowAppDesigner, design_mode As DesignModeEnum)
        _logger.Debug("Init")
        _app = app
        _is_editable = design_mode <> DesignModeEnum.Mapping AndAlso design_mode <> DesignModeEnum.DataListMappingEditor
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEditable"))
    End Sub

    ''' <summary>
    ''' Adds the block on a new page after the selected one (or at the end) and selects it.
    ''' </summary>
    Public Sub AddElement(element As FormControlDesigner)
        If App Is Nothing Then Return
        Dim index As Integer = If(lvPage.SelectedIndex >= 0, lvPage.SelectedIndex + 1, App.Pages.Count)
        App.Pages.Insert(index, NewPage(element))
        lvPage.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Removes a page, the page of a block, or a block from its repeat.
    ''' </summary>
    Public Sub RemoveElementUI(element As Object)
        If App Is Nothing OrElse element Is Nothing Then Return
        Dim page As IPage = FindPage(element)
        If page IsNot Nothing Then
            Dim index As Integer = App.Pages.IndexOf(page)
            App.Pages.Remove(page)
            lvPage.SelectedIndex = Math.Min(index, App.Pages.Count - 1)
        Else
            FindContainer(App, TryCast(element, IFormControl))?.Remove(element)
        End If
    End Sub

    ''' <summary>
    ''' Puts a copy of a page's block on a new page after it, or a copy of a repeat's block after
    ''' it in the repeat.
    ''' </summary>
    Public Sub DuplicateElementUI(element As Object)
        If App Is Nothing OrElse element Is Nothing Then Return
        Dim page As IPage = FindPage(element)
        Dim original As FormControlDesigner = If(page IsNot Nothing, FirstElement(page), TryCast(element, FormControlDesigner))
        If original Is Nothing Then Return
        Dim copy As FormControlDesigner = Duplicate(App, original)
        If page IsNot Nothing Then
            Dim index As Integer = App.Pages.IndexOf(page) + 1
            App.Pages.Insert(index, NewPage(copy))
            lvPage.SelectedIndex = index
        Else
            Dim list As IList(Of IFormControl) = FindContainer(App, original)
            list?.Insert(list.IndexOf(original) + 1, copy)
        End If
    End Sub

    Public Sub ElementBackward()
        If lvPage.SelectedIndex > 0 Then lvPage.SelectedIndex -= 1
    End Sub

    Public Sub ElementForward()
        If lvPage.SelectedIndex < lvPage.Items.Count - 1 Then lvPage.SelectedIndex += 1
    End Sub

    ''' <summary>
    ''' The list (a group's or a repeat's controls) that holds element; Nothing when it is not in the
    ''' app.
    ''' </summary>
    Friend Shared Function FindContainer(app As WorkflowAppDesigner, element As IFormControl) As IList(Of IFormControl)
        If element Is Nothing Then Return Nothing
        For Each p In app.Pages
            For Each c In p.Content
                If c.FormControls.Contains(element) Then Return c.FormControls
                For Each fc In c.FormControls
                    If fc.FormControls.Contains(element) Then Return fc.FormControls
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A copy of the block and of its children under new ids, with input field names not yet used
    ''' in the app.
    ''' </summary>
    Friend Shared Function Duplicate(app As WorkflowAppDesigner, element As FormControlDesigner) As FormControlDesigner
        Dim copy As FormControlDesigner = element.Clone()
        Renew(app, copy)
        Return copy
    End Function

    Private Shared Sub Renew(app As WorkflowAppDesigner, control As FormControlDesigner)
        For Each v In control.Values
            v.Id = Guid.NewGuid()
        Next
        For Each child In control.FormControls.OfType(Of FormControlDesigner)().ToList()
            child.Id = Guid.NewGuid()
            Renew(app, child)
        Next
        AppService.SetUniqueInputFieldName(app, control)
    End Sub

    Private Shared Function NewPage(element As FormControlDesigner) As PageDesigner
        Dim page As New PageDesigner
        page.Content.Add(New GroupFormControl With {.Id = Guid.NewGuid()})
        page.Content.First().FormControls.Add(element)
        Return page
    End Function

    Private Shared Function FirstElement(page As IPage) As FormControlDesigner
        Return TryCast(page?.Content.FirstOrDefault()?.FormControls.FirstOrDefault(), FormControlDesigner)
    End Function

    ''' <summary>
    ''' The page itself, or the page whose block element is.
    ''' </summary>
    Private Function FindPage(element As Object) As IPage
        If TypeOf element Is IPage Then Return CType(element, IPage)
        Return App.Pages.FirstOrDefault(Function(p) FirstElement(p) Is element)
    End Function

    Private Sub lvPage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The selection of a repeat's list bubbles up to here and is handled by lvRepeat_SelectionChanged.
        If e.OriginalSource IsNot lvPage Then Return
        Dim page As IPage = TryCast(lvPage.SelectedItem, IPage)
        RaiseEvent ElementSelectedUI(page)
        RaiseEvent ElementSelected(FirstElement(page))
    End Sub

    Private Sub lvRepeat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim element As FormControlDesigner = TryCast(CType(sender, ListView).SelectedItem, FormControlDesigner)
        If element IsNot Nothing Then
            RaiseEvent ElementSelectedUI(element)
            RaiseEvent ElementSelected(element)
        End If
        e.Handled = True
    End Sub
End Class

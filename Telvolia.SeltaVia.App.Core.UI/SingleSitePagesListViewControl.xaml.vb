Imports System.ComponentModel
Imports DalnoFen.Interfaces.BriteNex
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net

''' <summary>
''' An app on a single page: each group of the first page is a GroupBoxWithListView holding its
''' building blocks. Groups and blocks are selected, removed and duplicated here.
''' </summary>
Partial Public Class SingleSitePagesListViewControl
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(SingleSitePagesListViewControl))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ElementSelected(element As FormControlDesigner)
    Public Event ElementSelectedUI(element As Object)

    Private _app As WorkflowAppDesigner

    Public Sub New()
        InitializeComponent()
        mainListBox.DataContext = Me
    End Sub

    Public ReadOnly Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
    End Property

    ''' <summary>
    ''' The groups of the first page; Nothing for an app without pages.
    ''' </summary>
    Public ReadOnly Property Groups As IList(Of IFormControl)
        Get
            Return _app?.Pages.FirstOrDefault()?.Content
        End Get
    End Property

    Public Sub Init(app As WorkflowAppDesigner, design_mode As DesignModeEnum)
        _logger.Debug("Init")
        _app = app
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Groups"))
    End Sub

    ''' <summary>
    ''' Removes a group, or a block from its group or repeat.
    ''' </summary>
    Public Sub RemoveElementUI(element As Object)
        If Groups Is Nothing OrElse Not TypeOf element Is IFormControl Then Return
        If Not Groups.Remove(CType(element, IFormControl)) Then PagesListViewControl.FindContainer(App, CType(element, IFormControl))?.Remove(element)
        RaiseEvent ElementSelected(Nothing)
    End Sub

    ''' <summary>
    ''' Puts a copy of a group or block right after it.
    ''' </summary>
    Public Sub DuplicateElementUI(element As Object)
        Dim original As FormControlDesigner = TryCast(element, FormControlDesigner)
        If Groups Is Nothing OrElse original Is Nothing Then Return
        Dim list As IList(Of IFormControl) = If(Groups.Contains(original), Groups, PagesListViewControl.FindContainer(App, original))
        list?.Insert(list.IndexOf(original) + 1, PagesListViewControl.Duplicate(App, original))
    End Sub

    ''' <summary>
    ''' The group panels are made by the item template, so their events are hooked when they load.
    ''' </summary>
    Private Sub GroupBox_Loaded(sender As Object, e As RoutedEventArgs)
        Dim box As GroupBoxWithListView = CType(sender, GroupBoxWithListView)
        RemoveHandler box.ElementSelected, AddressOf Group_ElementSelected
        RemoveHandler box.GroupSelected, AddressOf Group_GroupSelected
        RemoveHandler box.DeleteGroup, AddressOf Group_DeleteGroup
        AddHandler box.ElementSelected, AddressOf Group_ElementSelected
        AddHandler box.GroupSelected, AddressOf Group_GroupSelected
        AddHandler box.DeleteGroup, AddressOf Group_DeleteGroup
    End Sub

    Private Sub Group_ElementSelected(element As IFormControl)
        RaiseEvent ElementSelectedUI(element)
        RaiseEvent ElementSelected(TryCast(element, FormControlDesigner))
    End Sub

    Private Sub Group_GroupSelected(group_id As String)
        Dim group As IFormControl = FindGroup(group_id)
        RaiseEvent ElementSelectedUI(group)
        RaiseEvent ElementSelected(TryCast(group, FormControlDesigner))
    End Sub

    Private Sub Group_DeleteGroup(group_id As String)
        RemoveElementUI(FindGroup(group_id))
    End Sub

    Private Function FindGroup(group_id As String) As IFormControl
        Return Groups?.FirstOrDefault(Function(f) f.Id.HasValue AndAlso f.Id.Value.ToString() = group_id)
    End Function
End Class

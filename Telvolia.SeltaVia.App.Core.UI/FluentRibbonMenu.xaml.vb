Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports DalnoFen.Models.Pris
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net

''' <summary>
''' The designer's main menu: file, publish and account actions, the app list, the mappings of the
''' app and the views (form, mapping, list mapping, transformer). The view buttons set DesignMode,
''' Mapping and DataList, which the host binds to its own properties.
''' </summary>
Partial Public Class FluentRibbonMenu
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(FluentRibbonMenu))

    Public Shared ReadOnly DesignModeProperty As DependencyProperty = DependencyProperty.Register("DesignMode", GetType(DesignModeEnum), GetType(FluentRibbonMenu),
        New FrameworkPropertyMetadata(DesignModeEnum.None2, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    Public Shared ReadOnly MappingProperty As DependencyProperty = DependencyProperty.Register("Mapping", GetType(Mapping), GetType(FluentRibbonMenu),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    Public Shared ReadOnly DataListProperty As DependencyProperty = DependencyProperty.Register("DataList", GetType(DataList), GetType(FluentRibbonMenu),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event AppSelected(app As WorkflowAppDesigner)
    Public Event ShowPublish()
    Public Event ShowDelete()
    Public Event ShowSettings()
    Public Event ShowLogin()
    Public Event ShowAbout()
    Public Event Close()
    Public Event Busy(message As String)
    Public Event AppCount(count As Integer)
    Public Event ShowIxtaToDesign()
    Public Event ShowMappingDesign()
    Public Event ShowResourceDesign()
    Public Event ShowTransformerDesign()
    ''' <summary>
    ''' The host answers through has_input whether the transformer holds unsaved input.
    ''' </summary>
    Public Event HasTransformerUserInput(ByRef has_input As Boolean)
    Public Event ResetTransformer()

    Private _app As WorkflowAppDesigner
    Private _account As Account

    Public Sub New()
        InitializeComponent()
        bar.DataContext = Me
    End Sub

    Public ReadOnly Property Apps As New ObservableCollection(Of WorkflowAppDesigner)

    Public ReadOnly Property Account As Account
        Get
            Return _account
        End Get
    End Property

    Public Property DesignMode As DesignModeEnum
        Get
            Return CType(GetValue(DesignModeProperty), DesignModeEnum)
        End Get
        Set(value As DesignModeEnum)
            SetValue(DesignModeProperty, value)
        End Set
    End Property

    Public Property Mapping As Mapping
        Get
            Return CType(GetValue(MappingProperty), Mapping)
        End Get
        Set(value As Mapping)
            SetValue(MappingProperty, value)
        End Set
    End Property

    Public Property DataList As DataList
        Get
            Return CType(GetValue(DataListProperty), DataList)
        End Get
        Set(value As DataList)
            SetValue(DataListProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The selected app. Selecting another one raises AppSelected (also with Nothing, when the
    ''' selected app leaves the list).
    ''' </summary>
    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            If value Is _app Then Return
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("App"))
            SetMappingsInComboBox()
            RaiseEvent Busy("App wird geladen")
            RaiseEvent AppSelected(value)
            RaiseEvent Busy("")
        End Set
    End Property

    ''' <summary>
    ''' Shows the apps of the account and selects the app with selected_id, else the one with the id
    ''' of app. May be called from a worker thread.
    ''' </summary>
    Public Sub Init(acc As Account, app As WorkflowAppDesigner, apps As List(Of WorkflowAppDesigner), selected_id As Guid?)
        _logger.Debug("Init")
        Dispatcher.Invoke(Sub()
                              _account = acc
                              RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
                              Me.Apps.Clear()
                              For Each a In apps
                                  Me.Apps.Add(a)
                              Next
                              RaiseEvent AppCount(Me.Apps.Count)
                              Dim id As Guid? = If(selected_id.HasValue, selected_id, app?.Id)
                              Me.App = If(id.HasValue, Me.Apps.FirstOrDefault(Function(f) f.Id.Equals(id)), Nothing)
                          End Sub)
    End Sub

    ''' <summary>
    ''' Selects app, adding it to the list first unless is_listed says it is there already. The
    ''' app list drops down at most max_drop_down_height pixels.
    ''' </summary>
    Public Sub Init(app As WorkflowAppDesigner, max_drop_down_height As Double, is_listed As Boolean)
        cboApps.MaxDropDownHeight = max_drop_down_height
        If is_listed Then
            Me.App = app
        Else
            AddApp(app)
        End If
    End Sub

    Public Sub AddApp(app As WorkflowAppDesigner)
        Dispatcher.Invoke(Sub()
                              If Not Apps.Contains(app) Then Apps.Add(app)
                              RaiseEvent AppCount(Apps.Count)
                              Me.App = app
                          End Sub)
    End Sub

    Public Sub RemoveAppById(id As Guid)
        Dim found As WorkflowAppDesigner = Apps.FirstOrDefault(Function(f) f.Id.Equals(id))
        If found Is Nothing Then Return
        If found Is App Then App = Nothing
        Apps.Remove(found)
        RaiseEvent AppCount(Apps.Count)
    End Sub

    Public Sub SetApp(index As Integer)
        If index >= 0 AndAlso index < Apps.Count Then App = Apps(index)
    End Sub

    ''' <summary>
    ''' A list mapping goes to the account (and the current data list), any other mapping to the
    ''' selected app. With select_current it becomes the current mapping.
    ''' </summary>
    Public Sub AddMapping(mapping As Mapping, select_current As Boolean)
        If mapping.MappingType = MappingTypes.DataList Then
            If Not Account.DataListMappings.Contains(mapping) Then Account.DataListMappings.Add(mapping)
            If DataList IsNot Nothing Then DataList.Mapping = mapping
        ElseIf App IsNot Nothing AndAlso Not App.Mappings.Contains(mapping) Then
            App.Mappings.Add(mapping)
        End If
        SetMappingsInComboBox()
        If select_current Then
            Mapping = mapping
            cboMappings.SelectedItem = mapping
        End If
    End Sub

    ''' <summary>
    ''' Lists the mappings of the selected app and keeps the current mapping selected when it is one
    ''' of them.
    ''' </summary>
    Public Sub SetMappingsInComboBox()
        cboMappings.ItemsSource = App?.Mappings
        If App IsNot Nothing AndAlso Mapping IsNot Nothing AndAlso App.Mappings.Contains(Mapping) Then cboMappings.SelectedItem = Mapping
    End Sub

    ''' <summary>
    ''' An app name is free when no listed app has it (ignoring case and outer spaces).
    ''' </summary>
    Public Function CheckName(name As String) As Boolean
        Return Not Apps.Any(Function(f) IsSameName(f.Name, name))
    End Function

    ''' <summary>
    ''' A mapping name is free when no mapping of the same kind has it: the list mappings of the
    ''' account in the list-mapping view, else the mappings of the selected app.
    ''' </summary>
    Public Function CheckMappingName(name As String) As Boolean
        Dim mappings As IEnumerable(Of Mapping) = If(DesignMode = DesignModeEnum.DataListMappingEditor, Account?.DataListMappings, App?.Mappings)
        Return mappings Is Nothing OrElse Not mappings.Any(Function(f) IsSameName(f.Name, name))
    End Function

    Private Shared Function IsSameName(a As String, b As String) As Boolean
        Return String.Equals(If(a, "").Trim(), If(b, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Leaving the transformer drops what was entered there, so the user is asked first. False
    ''' keeps the current view.
    ''' </summary>
    Public Function CheckForChangeOnViewChange() As Boolean
        If DesignMode <> DesignModeEnum.Transformer Then Return True
        Dim has_input As Boolean = False
        RaiseEvent HasTransformerUserInput(has_input)
        If Not has_input Then Return True
        If MsgBox("Die Eingaben im Transformer gehen verloren. Möchten Sie fortfahren?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return False
        RaiseEvent ResetTransformer()
        Return True
    End Function

    Public Sub DeSelectViewMode()
        btnIxtaTo.IsChecked = False
        btnMapping.IsChecked = False
        btnResource.IsChecked = False
    End Sub

    ''' <summary>
    ''' Switches to the view of the clicked button unless CheckForChangeOnViewChange declines, in
    ''' which case the button gets its former state back.
    ''' </summary>
    Private Function SwitchView(button As ToggleButton, mode As DesignModeEnum) As Boolean
        If Not CheckForChangeOnViewChange() Then
            button.IsChecked = Not button.IsChecked
            Return False
        End If
        DeSelectViewMode()
        button.IsChecked = True
        DesignMode = mode
        Return True
    End Function

    Private Sub ToggleButton_Click_IxtaTo(sender As Object, e As RoutedEventArgs)
        If SwitchView(btnIxtaTo, DesignModeEnum.Design) Then RaiseEvent ShowIxtaToDesign()
    End Sub

    Private Sub ToggleButton_Click_Mapping(sender As Object, e As RoutedEventArgs)
        If Not SwitchView(btnMapping, DesignModeEnum.Mapping) Then Return
        If cboMappings.SelectedItem Is Nothing AndAlso App IsNot Nothing Then cboMappings.SelectedItem = App.Mappings.FirstOrDefault()
        Mapping = TryCast(cboMappings.SelectedItem, Mapping)
        RaiseEvent ShowMappingDesign()
    End Sub

    Private Sub ToggleButton_Click_Resource(sender As Object, e As RoutedEventArgs)
        If Not SwitchView(btnResource, DesignModeEnum.DataListMappingEditor) Then Return
        Mapping = DataList?.Mapping
        RaiseEvent ShowResourceDesign()
    End Sub

    Private Sub cboMappings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If cboMappings.SelectedItem IsNot Nothing AndAlso DesignMode = DesignModeEnum.Mapping Then Mapping = CType(cboMappings.SelectedItem, Mapping)
    End Sub

    Private Sub MenuItem_Click_Publish(sender As Object, e As RoutedEventArgs)
        If App IsNot Nothing Then RaiseEvent ShowPublish()
    End Sub

    Private Sub MenuItem_Click_Delete(sender As Object, e As RoutedEventArgs)
        If App IsNot Nothing AndAlso App.CanPublish Then RaiseEvent ShowDelete()
    End Sub

    Private Sub MenuItem_Click_Settings(sender As Object, e As RoutedEventArgs)
        RaiseEvent ShowSettings()
    End Sub

    Private Sub MenuItem_Click_Login(sender As Object, e As RoutedEventArgs)
        RaiseEvent ShowLogin()
    End Sub

    Private Sub MenuItem_Click_About(sender As Object, e As RoutedEventArgs)
        RaiseEvent ShowAbout()
    End Sub

    Private Sub MenuItem_Click_Close(sender As Object, e As RoutedEventArgs)
        RaiseEvent Close()
    End Sub
End Class

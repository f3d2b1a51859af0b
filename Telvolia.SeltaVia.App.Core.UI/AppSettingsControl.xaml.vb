Imports System.ComponentModel
Imports DalnoFen.Types
Imports Telvolia.SeltaVia.App.Core.Model
Imports log4net

''' <summary>
''' Settings of the selected app: name, description, design, the target after sending, flags and
''' colour scheme. A design change is reported by AppLayoutChanged when the window closes.
''' </summary>
Partial Public Class AppSettingsControl
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(AppSettingsControl))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event AppLayoutChanged(app As WorkflowAppDesigner)
    Public Event Busy(message As String)
    Public Event CloseConfigWindow()
    Public Event ColorSchemeSelected(color As ColorScheme)
    Public Event SaveColorScheme()

    Private _app As WorkflowAppDesigner
    Private _account As Account
    Private _color_scheme As ColorScheme
    Private _targets As New List(Of Target)
    ''' <summary>
    ''' The design when the settings were last opened, to tell a design change on closing.
    ''' </summary>
    Private _design As Design

    Public ReadOnly Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
    End Property

    Public ReadOnly Property Account As Account
        Get
            Return _account
        End Get
    End Property

    Public ReadOnly Property Designs As Design()
        Get
            Return {Design.Standard, Design.Grouped, Design.Profi}
        End Get
    End Property

    ''' <summary>
    ''' Picking a scheme copies its colours to the app (through ColorSchemeSelected).
    ''' </summary>
    Public Property ColorScheme As ColorScheme
        Get
            Return _color_scheme
        End Get
        Set(value As ColorScheme)
            If value Is _color_scheme Then Return
            _color_scheme = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ColorScheme"))
            If value IsNot Nothing Then RaiseEvent ColorSchemeSelected(value)
        End Set
    End Property

    Public ReadOnly Property Targets As List(Of Target)
        Get
            Return _targets
        End Get
    End Property

    ''' <summary>
    ''' App.TargetPageIdAfterSendResult as the Id text of a target; empty for none.
    ''' </summary>
    Public Property TargetId As String
        Get
            Return _app?.TargetPageIdAfterSendResult?.ToString()
        End Get
        Set(value As String)
            If _app Is Nothing Then Return
            _app.TargetPageIdAfterSendResult = If(String.IsNullOrEmpty(value), CType(Nothing, Guid?), Guid.Parse(value))
        End Set
    End Property

    Public Sub Init(ByRef acc As Account, ByRef app As WorkflowAppDesigner)
        _logger.Debug("Init")
        _account = acc
        _app = app
        If app IsNot Nothing Then _design = app.Layout.PredefinedDesign
        ' The scheme of the app is shown without raising ColorSchemeSelected, which would write its
        ' colours into the app again.
        Dim scheme_id As Guid? = app?.SchemaColorId
        _color_scheme = If(acc Is Nothing OrElse Not scheme_id.HasValue, Nothing, acc.ColorSchemes.FirstOrDefault(Function(f) f.Id.Equals(scheme_id)))
        For Each prop In {"Account", "App", "ColorScheme", "TargetId"}
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        Next
    End Sub

    ''' <summary>
    ''' The controls the app can jump to after sending, as filled by FormControlDesigner.SetTargets.
    ''' </summary>
    Public Sub SetTargets(targets As Dictionary(Of String, Target))
        _targets = targets.Values.OrderBy(Function(f) f.Name).ToList()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Targets"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TargetId"))
    End Sub

    Public Sub ClearTargets()
        SetTargets(New Dictionary(Of String, Target))
    End Sub

    ''' <summary>
    ''' Called when the settings window closes.
    ''' </summary>
    Public Sub Closing()
        If _app Is Nothing OrElse _app.Layout.PredefinedDesign = _design Then Return
        _design = _app.Layout.PredefinedDesign
        RaiseEvent AppLayoutChanged(_app)
    End Sub

    Private Sub Button_Click_Ok(sender As Object, e As RoutedEventArgs)
        RaiseEvent CloseConfigWindow()
    End Sub

    Private Sub Button_Click_SaveColorScheme(sender As Object, e As RoutedEventArgs)
        If _app Is Nothing OrElse _account Is Nothing Then Return
        RaiseEvent Busy("Farbschema wird gespeichert")
        Try
            RaiseEvent SaveColorScheme()
        Finally
            RaiseEvent Busy("")
        End Try
    End Sub
End Class

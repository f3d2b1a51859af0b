' Merges models produced by the transformer user control into the open app and switches the window
' into the transformer view. Both created handlers serialize the control's model to JSON and
' deserialize it into the app's own types, so the app receives new objects rather than the
' control's instances. Merging copies pages, content or form controls whose ReferenceId equals a
' fixed GUID and resets those IDs to Guid.Empty before attaching them. The view command first lets
' configControlNew veto the switch, then sets DesignMode and resizes the grid columns.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Input
Imports Telvolia.SeltaVia.App.Core.Definitions
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Resources
Imports Telvolia.SeltaVia.App.Core.Services
Imports Telvolia.SeltaVia.App.Core.UI
Imports Fluent
Imports MappingGUI_UserControl
Imports DalnoFen.Interfaces.BriteNex
Imports DalnoFen.AppTransformer
Imports DalnoFen.Models.Pris
Imports DalnoFen.Models
Imports DalnoFen.Types
Imports log4net

#End Region

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Fields"

#End Region

    Private Sub Control_IxtaToCreated(sender As Object, e As RoutedEventArgs)
        Try
            ' The sender must be the transformer Control; any other sender makes CType throw,
            ' which the Catch below logs.
            Dim jsonString As String = CType(sender, DalnoFen.AppTransformer.Usercontrol.Control).IxtaToModel.ToJson()
            Dim _wfa = JsonService.Deserialize(Of WorkflowAppDesigner)(jsonString)

            ' Only the three offered designs merge anything; for None the app is left
            ' unchanged, but the steps after the Select still run.
            Select Case _wfa.Layout.PredefinedDesign
                Case Design.Profi
                    'clear subpages ids
                    For Each _p In _wfa.Pages.Where(Function(f) f.ReferenceId = New Guid("99999999-9999-9999-9999-999999999999"))
                        _p.ReferenceId = Guid.Empty

                        For Each _c In _p.Content
                            _c.ReferenceId = Guid.Empty

                            For Each _fc In _c.FormControls
                                _fc.ReferenceId = Guid.Empty
                            Next
                        Next
                        App.Pages.Add(_p)
                    Next

                Case Design.Standard, Design.Grouped
                    ' Standard and Grouped use only the first page of both models; First throws if
                    ' either has no pages, which lands in the Catch.
                    For Each _c In _wfa.Pages.First().Content.Where(Function(f) f.ReferenceId = New Guid("99999999-9999-9999-9999-999999999999"))
                        _c.ReferenceId = Guid.Empty
                        'clear subformcontrols ids
                        For Each _fc In _c.FormControls
                            _fc.ReferenceId = Guid.Empty
                        Next

                        App.Pages.First().Content.Add(_c)
                    Next
                    'clear formcontrolIds
                    For Each _c In _wfa.Pages.First().Content.Where(Function(f) f.FormControls.Where(Function(fc) fc.ReferenceId = New Guid("99999999-9999-9999-9999-999999999999")).Any())
                        For Each _fc In _c.FormControls.Where(Function(fc) fc.ReferenceId = New Guid("99999999-9999-9999-9999-999999999999"))
                            _fc.ReferenceId = Guid.Empty
                            Dim _parent = App.Pages.First().Content.Where(Function(f) f.Id = _c.Id).FirstOrDefault()
                            If _parent IsNot Nothing Then
                                _parent.FormControls.Add(_fc)
                            End If
                        Next
                    Next

                    ' Content with a DeletedAt later than DateTimeOffset.MinValue is removed from
                    ' App's first page by Id, and an Id not found there is ignored.
                    For Each _fc In _wfa.Pages.First().Content.Where(Function(f) f.DeletedAt.HasValue AndAlso f.DeletedAt.Value > DateTimeOffset.MinValue)

                        Dim _f = App.Pages.First().Content.Where(Function(s) s.Id = _fc.Id).FirstOrDefault()
                        If _f IsNot Nothing Then
                            App.Pages.First().Content.Remove(_f)

                        End If
                    Next
            End Select

            _wfa = Nothing

            ' These steps also run for None, so App is still reassigned to MyApp and TransformApp.
            App.ControlInputFieldNameChanged(Nothing)

            MyApp = App
            TransformApp = App

        Catch ex As Exception
            _logger.Fatal("Exception", ex)
            MsgBox("Fehler")

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the handler above, this has no Try, so a failed cast or deserialization propagates to
    ''' the caller.
    ''' </summary>
    Private Sub Control_PrisMappingCreated(sender As Object, e As RoutedEventArgs)
        Dim json = CType(sender, DalnoFen.AppTransformer.Usercontrol.Control).PrisMapping.ToJson()
        Dim NewMap = JsonService.Deserialize(Of DalnoFen.Models.Pris.Mapping)(json)

        Dim m As DalnoFen.Models.Pris.Mapping = Nothing

        ' Only a non-empty Id found in App.Mappings leads to OverrideMapping; a missing, empty or
        ' unknown Id falls through to AddNewMapping.
        If NewMap.Id.HasValue Then
            If NewMap.Id.Value <> Guid.Empty Then
                m = App.Mappings.Where(Function(f) f.Id.HasValue AndAlso f.Id.Value = NewMap.Id.Value).FirstOrDefault()

            End If
        End If


        If m IsNot Nothing Then
            OverrideMapping(m, NewMap, False)

        Else
            AddNewMapping(NewMap, False)


        End If


    End Sub

    Private Sub configControlNew_ShowTransformerDesign() Handles configControlNew.ShowTransformerDesign
        ' Only colMain and colTransformer keep width, splitting 2:8; at 1000 px that gives 200 and
        ' 800, but MinWidth lifts main to 300, leaving 700.
        Me.colFormControls.Width = New GridLength(0)

        Me.colMain.Width = New GridLength(2, GridUnitType.Star)
        Me.colMain.MinWidth = 300

        Me.colMapping.Width = New GridLength(0)
        Me.colTransformer.Width = New GridLength(8, GridUnitType.Star)
        Me.colProperties.Width = New GridLength(0)
        Me.colPreview.Width = New GridLength(0)
    End Sub


    Private Sub CommandBinding_CanExecute_Transformer(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The command stays disabled while no app is loaded.
        e.CanExecute = App IsNot Nothing
    End Sub

    Private Sub CommandBinding_Executed_Transformer(sender As Object, e As ExecutedRoutedEventArgs)


        ' A False result cancels the switch and marks the event handled, leaving the current view.
        If configControlNew.CheckForChangeOnViewChange = False Then
            If e IsNot Nothing Then
                e.Handled = True
            End If
            Exit Sub
        End If

        configControlNew.DeSelectViewMode()

        DesignMode = DesignModeEnum.Transformer

        configControlNew_ShowTransformerDesign()

        e.Handled = True

    End Sub


    ''' <summary>
    ''' ByRef lets configControlNew read the answer after raising the event.
    ''' </summary>
    Private Sub configControlNew_HasTransformerUserInput(ByRef has_input As Boolean) Handles configControlNew.HasTransformerUserInput
        has_input = transformerControl.HasUserInput
    End Sub

    Private Sub configControlNew_ResetTransformer() Handles configControlNew.ResetTransformer
        transformerControl.Reset()
    End Sub


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HandleTheme()
    End Sub

    ''' <summary>
    ''' Toasts from the properties editor are shown through the window's own toast display.
    ''' </summary>
    Private Sub peProperties_ShowToast(title As String, message As String) Handles peProperties.ShowToast
        ShowTextToast(title, message)
    End Sub
End Class

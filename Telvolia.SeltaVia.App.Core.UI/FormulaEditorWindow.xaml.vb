' Hosts editing of a formula on a form control designer. Init assigns the account, element and
' app, and each setter raises PropertyChanged so bound controls refresh. The validate command is
' enabled only while the element has non-blank Content. Running it passes the app and element to
' the formula service and, on failure, shows the error text in a critical message box. A second
' command only closes the window. Element starts as Nothing, so validation stays disabled until
' Init sets it.
Imports System.ComponentModel
Imports System.Windows.Markup
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services

Partial Public Class FormulaEditorWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Shared ReadOnly _logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(DataSetWindow))

    ''' <summary>
    ''' The service is constructed on first access through FormulaService, so a window closed
    ''' without validating never creates one.
    ''' </summary>
    Private _formula_Service As Lazy(Of FormulaService) = New Lazy(Of FormulaService)()

    Private ReadOnly Property FormulaService As FormulaService
        Get
            Return _formula_Service.Value
        End Get
    End Property

    Private _element As FormControlDesigner

    Public Property Element As FormControlDesigner
        Get
            Return _element
        End Get
        Set(value As FormControlDesigner)
            _element = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Element)))
        End Set
    End Property

    ''' <summary>
    ''' Starts with a fresh designer so App is not Nothing before Init replaces it.
    ''' </summary>
    Private _app As WorkflowAppDesigner = New WorkflowAppDesigner()

    Public Property App As WorkflowAppDesigner
        Get
            Return _app
        End Get
        Set(value As WorkflowAppDesigner)
            _app = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(App)))
        End Set
    End Property


    Private _account As Account

    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Account)))
        End Set
    End Property

    Public Sub Init(account As Account, app As WorkflowAppDesigner, ByRef element As FormControlDesigner)
        Me.Account = account
        Me.Element = element
        Me.App = app

    End Sub


    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.Close()
        e.Handled = True
    End Sub


    Private Sub CommandBinding_CanExecute_Validate(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Example: Content made only of spaces counts as blank, so the command stays disabled.
        e.CanExecute = Me.Element IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.Element.Content)
    End Sub


    Private Sub CommandBinding_Executed_Validate(sender As Object, e As ExecutedRoutedEventArgs)
        Dim result = FormulaService.Validate(Me.App, Element)
        ' On success nothing is shown and the window stays open for further edits.
        If Not result.Success Then
            MsgBox(result.ErrorString, MsgBoxStyle.Critical, "Fehler bei der Validierung")
        End If
        e.Handled = True
    End Sub

End Class

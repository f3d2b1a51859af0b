Imports System.ComponentModel
Imports Telvolia.SeltaVia.App.Core.Model
Imports Telvolia.SeltaVia.App.Core.Services
Imports log4net

''' <summary>
''' Publishes the saved app to the checked users of the account through
''' TelvoliaService.PublishApp. Validating and saving the app before it opens is the host's part.
''' </summary>
Partial Public Class PublishControl
    Implements INotifyPropertyChanged

    Private Shared _logger As ILog = LogManager.GetLogger(GetType(PublishControl))

    Public Event PublishStart()
    Public Event PublishComplete()
    Public Event PublishSuccess()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly _cc_service As New Lazy(Of TelvoliaService)
    Private _app As WorkflowAppDesigner
    Private _account As Account

    Public Property Account As Account
        Get
            Return _account
        End Get
        Set(value As Account)
            _account = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Account"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Users"))
        End Set
    End Property

    ''' <summary>
    ''' The users the app can go to; as in DeleteControl the administrator "1000" is left out.
    ''' </summary>
    Public ReadOnly Property Users As List(Of User)
        Get
            Return Account?.Users.Where(Function(f) f.UserId <> "1000").ToList()
        End Get
    End Property

    Public Sub Init(ByRef acc As Account, ByRef app As WorkflowAppDesigner)
        _logger.Debug("Init")
        _app = app
        Account = acc
    End Sub

    ''' <summary>
    ''' Every publish starts with no user checked.
    ''' </summary>
    Public Sub Reset()
        Account?.UnCheckAllUsers()
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = _app IsNot Nothing AndAlso _app.CanPublish AndAlso Account IsNot Nothing AndAlso Account.HasUsersSelected
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The portal call runs on a worker. PublishComplete is raised on every outcome, PublishSuccess
    ''' only when the portal accepted the publish.
    ''' </summary>
    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim users As String = Account.SelectedUsers
        Dim bw As New BackgroundWorker
        AddHandler bw.DoWork, Sub(s As Object, ee As DoWorkEventArgs)
                                  ee.Result = _cc_service.Value.PublishApp(Account, _app, users)
                              End Sub
        AddHandler bw.RunWorkerCompleted, Sub(s As Object, ee As RunWorkerCompletedEventArgs)
                                              RaiseEvent PublishComplete()
                                              If ee.Error IsNot Nothing Then
                                                  MsgBox("Fehler beim Publizieren der App." & vbCrLf & ee.Error.Message, MsgBoxStyle.Critical)
                                              ElseIf Not CType(ee.Result, Result).Success Then
                                                  MsgBox("Fehler beim Publizieren der App." & vbCrLf & CType(ee.Result, Result).ErrorString, MsgBoxStyle.Critical)
                                              Else
                                                  RaiseEvent PublishSuccess()
                                              End If
                                          End Sub
        RaiseEvent PublishStart()
        bw.RunWorkerAsync()
        e.Handled = True
    End Sub
End Class

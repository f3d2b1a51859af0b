' Hooks WPF lifecycle events to log4net, logging startup, exit and any dispatcher exception left
' unhandled, which is logged as fatal.
Imports log4net
Imports System.Windows
Imports System.Windows.Threading

Public Class Application
  Inherits System.Windows.Application

  Private Shared _logger As ILog = LogManager.GetLogger(GetType(Application))

  ''' <summary>
  ''' e.Handled stays False, so WPF still treats the exception as unhandled after logging.
  ''' </summary>
  Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
    _logger.Fatal("Unhandled Exception", e.Exception)
  End Sub

  Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
    ' This must run before the first log call; AppContext.BaseDirectory is the executable's
    ' folder, whatever the working directory.
    log4net.Config.XmlConfigurator.Configure(New System.IO.FileInfo(System.IO.Path.Combine(AppContext.BaseDirectory, "log4net.config")))
    _logger.Info("Start")
  End Sub

  Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
    _logger.Info("Exit")
  End Sub

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            ' Each read builds a new AssemblyInfo.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

End Class

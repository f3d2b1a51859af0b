Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Starts the built portal stand-in (stubs/PortalStandIn) on a free port of 127.0.0.1 and points the
''' designer's services at it. TelvoliaService reads its base address once, so every test of this
''' assembly joins this one collection. The local app cache goes to a folder of its own.
''' </summary>
Public NotInheritable Class PortalStandInFixture
    Implements IDisposable

    Public Const Domain As String = "test"
    Public Const Password As String = "secret"
    Private ReadOnly _process As Process
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "portal-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim dll = GetType(PortalStandInFixture).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = "PortalStandIn").Value
        Dim start As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH"), "dotnet")) With {
            .Arguments = $"""{dll}"" --port {port} --domain {Domain} --password {Password}",
            .UseShellExecute = False}
        _process = Process.Start(start)
        Environment.SetEnvironmentVariable("TELVOLIA_PORTAL_BASE_URI", $"http://127.0.0.1:{port}/v2")
        Directory.CreateDirectory(_folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _folder)
        Using http As New HttpClient()
            For i = 0 To 100
                Try
                    http.GetAsync($"http://127.0.0.1:{port}/v2/v1/auth/authenticate").Wait()
                    Exit For
                Catch ex As AggregateException When i < 100 AndAlso Not _process.HasExited
                    Thread.Sleep(200)
                End Try
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill(True)
        _process.Dispose()
        Directory.Delete(_folder, True)
    End Sub

End Class

<CollectionDefinition("Portal")>
Public NotInheritable Class PortalCollection
    Implements ICollectionFixture(Of PortalStandInFixture)
End Class

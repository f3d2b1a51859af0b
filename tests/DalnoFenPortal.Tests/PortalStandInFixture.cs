/*
 * Launches the portal process with fixed domain, password and token, points both services at it
 * through environment variables, waits until it answers HTTP, and kills it on dispose.
 * PortalCollection attaches the fixture to the "Portal" collection, so xUnit creates one instance
 * for all tests in that collection and runs them one after another.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Xunit;

namespace DalnoFenPortal.Tests
{
    // Starts the built portal stand-in (stubs/PortalStandIn) on a free port of 127.0.0.1 and points
    // RestService and 002 TelvoliaService at it (MapGUI.Tests links this file). Both read their base
    // address once, so every test of an assembly that uses them joins this one collection.
    public sealed class PortalStandInFixture : IDisposable
    {
        public const string Domain = "test", Password = "secret", Token = "token-1";
        private readonly Process _process;

        public PortalStandInFixture()
        {
            // Binding port 0 lets the operating system pick a free port; the listener is stopped
            // at once so the child process can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            // The DLL path comes from an AssemblyMetadata attribute keyed "PortalStandIn"; First
            // throws if the test assembly carries no such attribute.
            var dll = typeof(PortalStandInFixture).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == "PortalStandIn").Value;
            // DOTNET_HOST_PATH, when set, names the dotnet host running the tests; otherwise
            // "dotnet" is resolved from PATH.
            var start = new ProcessStartInfo(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet")
            {
                Arguments = $"\"{dll}\" --port {port} --domain {Domain} --password {Password} --token {Token}",
                UseShellExecute = false
            };
            _process = Process.Start(start);
            // The two base URIs differ: one ends in "/v2/v1/" with a trailing slash, the other
            // stops at "/v2".
            Environment.SetEnvironmentVariable("DALNOFEN_PORTAL_BASE_URI", $"http://127.0.0.1:{port}/v2/v1/");
            Environment.SetEnvironmentVariable("TELVOLIA_PORTAL_BASE_URI", $"http://127.0.0.1:{port}/v2");
            using (var http = new HttpClient())
            {
                // Any HTTP response counts as ready, even an error status, since only connection
                // failures throw here. Retries every 200 ms; after the 101st failure, or at once
                // if the process has exited, the exception escapes and the fixture fails.
                for (var i = 0; ; i++)
                {
                    try
                    {
                        http.GetAsync($"http://127.0.0.1:{port}/v2/v1/auth/authenticate").Wait();
                        break;
                    }
                    catch (AggregateException) when (i < 100 && !_process.HasExited)
                    {
                        Thread.Sleep(200);
                    }
                }
            }
        }

        public void Dispose()
        {
            // Kill(true) ends the whole process tree, not only the launched host.
            _process.Kill(true);
            _process.Dispose();
        }
    }

    [CollectionDefinition("Portal")]
    public sealed class PortalCollection : ICollectionFixture<PortalStandInFixture>
    {
    }
}

using System;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using DalnoFen.Portal;
using Xunit;

namespace DalnoFenPortal.Tests
{
    public class RestServiceTests
    {
        [Fact]
        public async Task BaseAddressComesFromTheSetting()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            var baseUri = $"http://127.0.0.1:{port}/v2/v1/";
            Environment.SetEnvironmentVariable("DALNOFEN_PORTAL_BASE_URI", baseUri);

            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(baseUri);
                listener.Start();
                var request = listener.GetContextAsync();
                var authenticated = new RestService("token-1", "PRIS-test").IsAuthenticated();

                Assert.Same(request, await Task.WhenAny(request, authenticated, Task.Delay(10000)));
                var context = await request;
                var path = context.Request.Url.AbsolutePath;
                var token = context.Request.Headers["pellania_token"];
                context.Response.StatusCode = 200;
                context.Response.Close();

                Assert.True(await authenticated);
                Assert.Equal("/v2/v1/auth/authenticate", path);
                Assert.Equal("token-1", token);
            }
        }
    }
}

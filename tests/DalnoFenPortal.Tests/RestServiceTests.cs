/*
 * Runs RestService against the portal process of the "Portal" collection fixture, signing in
 * either with the fixture token or with the domain user "1000@test" and its password. Each test
 * writes an item through one call (mapping, result, task, data list) and reads it back through
 * another. All tests share the portal's data, so each finds its own item by the returned id or a
 * fresh AppId instead of counting everything.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using DalnoFen.Models.Designer;
using DalnoFen.Models.Portal;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Portal;
using DalnoFen.Types;
using Xunit;

namespace DalnoFenPortal.Tests
{
    [Collection("Portal")]
    public class RestServiceTests
    {
        /// <summary>
        /// Signs in as user 1000 of the fixture's domain; "PRIS-test" is passed through as it
        /// stands.
        /// </summary>
        private static RestService Service() =>
            new RestService(new DomainUser("1000@" + PortalStandInFixture.Domain, PortalStandInFixture.Password), "PRIS-test");

        [Fact]
        public async Task BaseAddressComesFromTheSetting()
        {
            // No address is passed here, so the call reaches the portal only if RestService took
            // the fixture's port from its setting.
            Assert.True(await new RestService(PortalStandInFixture.Token, "PRIS-test").IsAuthenticated());
        }

        [Fact]
        public async Task AuthenticatesWithUserAndPassword()
        {
            Assert.True(await Service().IsAuthenticated());
        }

        [Fact]
        public async Task WrongPasswordIsRefused()
        {
            var service = new RestService(new DomainUser("1000@" + PortalStandInFixture.Domain, "wrong"), "PRIS-test");

            // A refused sign-in surfaces as an HttpRequestException carrying status 401, not as a
            // false result.
            var e = await Assert.ThrowsAsync<HttpRequestException>(() => service.IsAuthenticated());
            Assert.Equal(HttpStatusCode.Unauthorized, e.StatusCode);
        }

        [Fact]
        public async Task ListsMappings()
        {
            var service = Service();
            var id = await service.AddMapping(new Mapping { Name = "Orders" });

            // DateTimeOffset.MinValue asks for every mapping; Single by id ignores mappings that
            // other tests added.
            var mappings = await service.GetAllMappings<Mapping>(DateTimeOffset.MinValue);

            Assert.Equal("Orders", mappings.Single(m => m.Id == id).Name);
        }

        [Fact]
        public async Task ListsResultsOfAnApp()
        {
            var service = Service();
            // A new AppId keeps results of other tests out, so exactly one result is expected, and
            // the one-hour window covers the result just added.
            var appId = Guid.NewGuid();
            var id = await service.AddResult(new Result { AppId = appId, AppName = "Survey" });

            var results = await service.ListAllResults<Result>(appId, DateTimeOffset.Now.AddHours(-1));

            Assert.Equal(id, Assert.Single(results).Id);
        }

        [Fact]
        public async Task AddsATaskAndReadsItsState()
        {
            var service = Service();
            var id = await service.AddTask(new DalnoFen.Models.Tasks.Task { Name = "Visit", Status = State.Received });

            Assert.Equal(State.Received, await service.GetTaskState(id));
        }

        [Fact]
        public async Task UpdatesADataList()
        {
            var service = Service();
            var list = new DataList { Name = "Cities" };
            // AddDataList returns the new id; storing it on the list lets UpdateDataList and
            // GetDataList address the same list.
            list.Id = await service.AddDataList(list);
            list.Name = "Towns";

            await service.UpdateDataList(list);

            Assert.Equal("Towns", (await service.GetDataList<DataList>(list.Id.Value)).Name);
        }
    }
}

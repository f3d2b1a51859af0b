/*
 * Checks that a user row of a result mapping survives the path from the mapping editor to the sync
 * tool: MappingService saves it signed in with an Account, and RestService reads it back signed in
 * with a DomainUser built from the same domain and password, both against the fixture's portal.
 * The final lookup repeats the sync tool's match on the portal user to find the database user.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using DalnoFen.Models.Portal;
using DalnoFen.Models.Pris;
using DalnoFen.Portal;
using DalnoFen.Types;
using DalnoFenPortal.Tests;
using Telvolia.SeltaVia.App.Core.Model;
using Telvolia.SeltaVia.App.Core.Services;
using Xunit;

namespace MapGUI.Tests
{
    [Collection("Portal")]
    public class AppMappingUserTests
    {
        [Fact]
        public async Task UserRowOfAnAppMappingIsSavedAndReadByTheSyncTool()
        {
            // A row as the users grid makes it: portal user picked, database user typed.
            var mapping = new Mapping { Name = "Aufträge", AppId = Guid.NewGuid(), MappingType = MappingTypes.Result };
            // CcUser holds the portal user picked in the grid, DbUser the database user typed next
            // to it.
            mapping.UserMappings.Add(new UserMapping { CcUser = "1001", DbUser = "mueller" });
            var account = new Account { Domain = "1000@" + PortalStandInFixture.Domain, Password = PortalStandInFixture.Password };

            // SaveMapping must leave the new id in mapping.Id, since the read-back below finds the
            // mapping by that id among those of other tests.
            Assert.True(new MappingService().SaveMapping(account, mapping).Success);
            var sync = new RestService(new DomainUser(account.Domain, account.Password), "PRIS-test");
            // MinValue fetches every mapping on the portal, including ones from other tests.
            var back = (await sync.GetAllMappings<Mapping>(DateTimeOffset.MinValue)).Single(m => m.Id == mapping.Id);

            // The sync tool's lookup for the user who did a result (011 ProcessingManager.Synchronization.cs).
            Assert.Equal("mueller", back.UserMappings.FirstOrDefault(u => u.CcUser?.ToLower().Trim() == "1001")?.DbUser);
        }
    }
}

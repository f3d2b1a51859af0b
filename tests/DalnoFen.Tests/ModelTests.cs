/*
 * Checks change stamps on lists and groups, content equality through ==, and reading a contract's
 * feature list from JSON.
 */
using System;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Designer;
using DalnoFen.Models.Portal;
using DalnoFen.Models.Pris;
using Newtonsoft.Json;
using Xunit;

namespace DalnoFen.Tests
{
    public class ModelTests
    {
        /// <summary>
        /// A fixed stamp, so any later stamping would show up as a different value.
        /// </summary>
        private static readonly DateTimeOffset Stamp = new DateTimeOffset(2020, 1, 1, 0, 0, 0, TimeSpan.Zero);

        [Fact]
        public void RemovedItemNoLongerStampsTheList()
        {
            var list = new DataList { Name = "Orte" };
            var value = new Value { Content = "a" };
            list.Items.Add(value);
            list.Items.Remove(value);
            // The list is stamped only after the value was removed, so a later change to that
            // value must not reach the list.
            list.ModifiedAt = Stamp;

            value.Content = "b";

            Assert.Equal(Stamp, list.ModifiedAt);
        }

        [Fact]
        public void ListAndGroupKeepTheirModifiedAtWhenRead()
        {
            var list = new DataList { Name = "Orte" };
            list.Items.Add(new Value { Content = "a" });
            list.ModifiedAt = Stamp;
            var group = new UserGroup { Name = "Team", Description = "Innendienst" };
            group.Users.Add(new DomainUser { Name = "Müller" });
            group.ModifiedAt = Stamp;

            // Reading back must not restamp: the value read equals the one written.
            Assert.Equal(Stamp, JsonConvert.DeserializeObject<DataList>(JsonConvert.SerializeObject(list)).ModifiedAt);
            Assert.Equal(Stamp, JsonConvert.DeserializeObject<UserGroup>(JsonConvert.SerializeObject(group)).ModifiedAt);
        }

        [Fact]
        public void EqualOperatorComparesContent()
        {
            Assert.True(new DoneItem { Field = "Erledigt", Value = "1" } == new DoneItem { Field = "Erledigt", Value = "1" });
            // Tables with the same field values are equal even though they are separate objects.
            Assert.True(new Table { Name = "Kopf", PrimaryKeyField = "ID" } == new Table { Name = "Kopf", PrimaryKeyField = "ID" });
            Assert.False(new Table { Name = "Kopf" } == new Table { Name = "Pos" });
            // Two separate byte arrays with the same bytes still make the tasks equal, so icons
            // are compared by content.
            Assert.True(new Models.Tasks.Task { AppIcon = new byte[] { 1, 2 } } == new Models.Tasks.Task { AppIcon = new byte[] { 1, 2 } });
        }

        [Fact]
        public void ContractReadsItsFeatures()
        {
            // The JSON uses lower-case names, which are expected to bind to Features.
            var contract = JsonConvert.DeserializeObject<Contract>("{\"packageName\":\"Test\",\"features\":[\"PRIS\"]}");

            Assert.Equal(new[] { "PRIS" }, contract.Features);
        }
    }
}

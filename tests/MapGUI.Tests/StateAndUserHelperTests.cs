/*
 * Checks two helpers of the mapping editor's view model that keep mapping rows in step with a
 * fixed list: StateHelper with the names of the State enum, and UserHelper with the account user
 * names handed to Fixture. Existing rows keep their values; rows are added or removed only to
 * match the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Xunit;

namespace MapGUI.Tests
{
    public class StateAndUserHelperTests
    {
        [Fact]
        public void StateEntriesAreCompletedOnceAndKeepTheirValues()
        {
            var mapping = new Mapping();
            mapping.StateMappings.Add(new StateMapping { Name = "Done", Value = "9" });
            var viewModel = Fixture.ViewModel(mapping);

            // Called twice to show the second call adds nothing: afterwards each State name
            // appears exactly once, the existing "Done" included.
            viewModel.StateHelper.CompleteStateMapItemEntries();
            viewModel.StateHelper.CompleteStateMapItemEntries();

            Assert.Equal(Enum.GetNames(typeof(State)).OrderBy(n => n), mapping.StateMappings.Select(s => s.Name).OrderBy(n => n));
            // The existing entry stays first with its value "9", so completion appends rows rather
            // than rebuilding the list.
            Assert.Equal("9", mapping.StateMappings[0].Value);
        }

        [Fact]
        public void UserEntriesFollowTheAccountUsersSortedByName()
        {
            var mapping = new Mapping();
            mapping.UserMappings.Add(new UserMapping { CcUser = "otto", DbUser = "OT" });
            mapping.UserMappings.Add(new UserMapping { CcUser = "anna", DbUser = "AN" });
            var viewModel = Fixture.ViewModel(mapping, users: new List<string> { "carl", "anna", "berta" });

            // Order matters: removing drops "otto", who is no account user; adding creates rows
            // for "carl" and "berta"; sorting orders by CcUser, and "anna" keeps DbUser "AN".
            viewModel.UserHelper.RemoveUserMapItemEntries();
            viewModel.UserHelper.AddUserMapItemEntries();
            viewModel.UserHelper.SortUserMapItemEntries();

            Assert.Equal(new[] { "anna", "berta", "carl" }, mapping.UserMappings.Select(u => u.CcUser));
            Assert.Equal("AN", mapping.UserMappings[0].DbUser);
        }
    }
}

/*
 * Tests the view model's per-tab validity flags for tables, fields and tasks. Each flag is read
 * again after the mapping changes and reflects the change without any refresh call, so the helper
 * evaluates the mapping on every read.
 */
using DalnoFen.Models.Pris;
using Xunit;

namespace MapGUI.Tests
{
    public class TabValidationHelperTests
    {
        [Fact]
        public void TablesTabIsInvalidWhileATableLacksItsPrimaryKey()
        {
            // Two tables named "T": the first has a primary key field, the second has none and
            // keeps the tab invalid until it is removed.
            var mapping = new Mapping { Database = new Database() };
            mapping.Relations.Add(new Relation { MasterTable = "T" });
            mapping.Tables.Add(new Table { Name = "T", PrimaryKeyField = "ID" });
            mapping.Tables.Add(new Table { Name = "T" });
            var validation = Fixture.ViewModel(mapping).TabValidationHelper;

            Assert.False(validation.TablesTabItemIsValid);
            mapping.Tables.RemoveAt(1);
            Assert.True(validation.TablesTabItemIsValid);
        }

        [Fact]
        public void FieldsTabIsInvalidWhileAnEntryHasATableButNoColumn()
        {
            var mapping = new Mapping();
            // An entry with a Table but no Field is incomplete; setting Field makes the tab valid.
            mapping.MapItems.Add(new MapItem { SourceName = "name", Table = "T" });
            var validation = Fixture.ViewModel(mapping).TabValidationHelper;

            Assert.False(validation.FieldsTabItemIsValid);
            mapping.MapItems[0].Field = "NAME";
            Assert.True(validation.FieldsTabItemIsValid);
        }

        [Fact]
        public void TasksTabIsInvalidWhenTheTaskTableHasNoIdFieldAndValidWithoutTaskMapping()
        {
            var mapping = new Mapping();
            var validation = Fixture.ViewModel(mapping).TabValidationHelper;
            // No TaskMapping counts as valid; a task table without a TaskIdField does not.
            Assert.True(validation.TasksTabItemIsValid);

            mapping.TaskMapping = new TaskMapping { Table = "Aufgaben" };
            Assert.False(validation.TasksTabItemIsValid);
            mapping.TaskMapping.TaskIdField = "ID";
            Assert.True(validation.TasksTabItemIsValid);
        }
    }
}

/*
 * Serializes a whole app and a whole mapping with Json.NET's default settings and reads each back
 * as a new object graph. The assertions go down to the innermost members, such as a value's
 * default flag, a visibility condition's operator and a task property's enum. A member that fails
 * to serialize, or a collection that loses its order, therefore shows up as a failure.
 */
using System;
using System.Linq;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Newtonsoft.Json;
using Xunit;

namespace DalnoFen.Tests
{
    public class JsonRoundTripTests
    {
        [Fact]
        public void AppWithPagesControlsValuesAndConditionSurvivesJson()
        {
            // The design and the page id are compared after the round trip, so both must be
            // serialized.
            var app = new IxtaTo { Id = Guid.NewGuid(), Name = "Prüfung", Layout = new Layout { PredefinedDesign = Design.Grouped } };
            var page = new Page { Id = Guid.NewGuid(), Title = "Seite 1" };
            // The group holds both input controls, and only the group goes into the page's
            // content.
            var group = new FormControl(FormControlType.Group) { Label = "Gruppe" };
            var name = new FormControl(FormControlType.Textbox) { InputFieldName = "name", TextMode = TextboxMode.IsMailInput };
            var choice = new FormControl(FormControlType.Options) { InputFieldName = "wahl" };
            // Only the first value is marked as the default.
            choice.Values.Add(new Value { Content = "a", Text = "A", IsDefault = true });
            choice.Values.Add(new Value { Content = "b", Text = "B" });
            var condition = new VisibilityCondition { IsVisible = true, Link = LinkTypeEnum.OR };
            condition.Conditions.Add(new Condition { Source = "name", Operator = OperatorTypeEnum.EQUALS, Value = "x" });
            // The condition hangs on the second control and refers to the first by its input name.
            choice.VisibilityCondition = condition;
            group.FormControls.Add(name);
            group.FormControls.Add(choice);
            page.Content.Add(group);
            app.Pages.Add(page);

            var back = JsonConvert.DeserializeObject<IxtaTo>(JsonConvert.SerializeObject(app));

            Assert.Equal("Prüfung", back.Name);
            Assert.Equal(Design.Grouped, back.Layout.PredefinedDesign);
            // Assert.Single fails unless there is exactly one page, and returns that page.
            var backPage = Assert.Single(back.Pages);
            Assert.Equal(page.Id, backPage.Id);
            Assert.Equal("Seite 1", backPage.Title);
            var controls = Assert.Single(backPage.Content).FormControls;
            // The children must come back in the order they were added, with their types.
            Assert.Equal(new[] { FormControlType.Textbox, FormControlType.Options }, controls.Select(c => c.Type));
            Assert.Equal(TextboxMode.IsMailInput, controls[0].TextMode);
            Assert.Equal(new[] { "a", "b" }, controls[1].Values.Select(v => v.Content));
            Assert.True(controls[1].Values[0].IsDefault);
            var backCondition = controls[1].VisibilityCondition;
            Assert.Equal(LinkTypeEnum.OR, backCondition.Link);
            var c = Assert.Single(backCondition.Conditions);
            // Comparing a tuple checks source, operator and value in one assertion.
            Assert.Equal(("name", OperatorTypeEnum.EQUALS, "x"), (c.Source, c.Operator, c.Value));
        }

        [Fact]
        public void MappingWithDatabaseTablesRelationsItemsTaskAndUsersSurvivesJson()
        {
            // Only IsTaskMapping is set here, and after the round trip MappingType is expected to
            // read Task.
            var mapping = new Mapping { Name = "Aufträge", AppName = "Prüfung", IsTaskMapping = true };
            mapping.Database = new Database { ConnectionString = "Data Source=srv;Initial Catalog=db" };
            mapping.Tables.Add(new Table { Name = "Kopf", PrimaryKeyField = "ID" });
            mapping.Tables.Add(new Table { Name = "Pos", PrimaryKeyField = "ID", ForeignKeyField = "Kopf_ID" });
            mapping.Relations.Add(new Relation { MasterTable = "Kopf", DetailTable = "Pos" });
            mapping.MapItems.Add(new MapItem { SourceName = "name", Table = "Kopf", Field = "Name" });
            // Task properties and done items are lists inside the task mapping, so they are
            // checked by index after reading.
            mapping.TaskMapping = new TaskMapping { Table = "Kopf", TaskIdField = "TaskId" };
            mapping.TaskMapping.TaskProperties.Add(new TaskProperty { Name = TaskPropertiesEnum.DeadLine, Field = "Frist" });
            mapping.TaskMapping.DoneItems.Add(new DoneItem { Field = "Erledigt", Value = "1" });
            mapping.UserMappings.Add(new UserMapping { CcUser = "1000@firma", DbUser = "mueller" });

            var back = JsonConvert.DeserializeObject<Mapping>(JsonConvert.SerializeObject(mapping));

            Assert.Equal(("Aufträge", "Prüfung", MappingTypes.Task), (back.Name, back.AppName, back.MappingType));
            Assert.Equal("Data Source=srv;Initial Catalog=db", back.Database.ConnectionString);
            Assert.Equal(new[] { "Kopf", "Pos" }, back.Tables.Select(t => t.Name));
            // Index 1 is the detail table, the only one with a foreign key.
            Assert.Equal("Kopf_ID", back.Tables[1].ForeignKeyField);
            Assert.Equal(("Kopf", "Pos"), (back.Relations[0].MasterTable, back.Relations[0].DetailTable));
            Assert.Equal(("name", "Kopf", "Name"), (back.MapItems[0].SourceName, back.MapItems[0].Table, back.MapItems[0].Field));
            Assert.Equal("TaskId", back.TaskMapping.TaskIdField);
            Assert.Equal((TaskPropertiesEnum.DeadLine, "Frist"), (back.TaskMapping.TaskProperties[0].Name, back.TaskMapping.TaskProperties[0].Field));
            Assert.Equal("1", back.TaskMapping.DoneItems[0].Value);
            Assert.Equal(("1000@firma", "mueller"), (back.UserMappings[0].CcUser, back.UserMappings[0].DbUser));
        }
    }
}

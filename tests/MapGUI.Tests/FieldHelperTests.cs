/*
 * Tests how the mapping editor's view model reconciles a mapping's MapItems with the input fields
 * of an app built by Fixture. Rebuilding keeps entries whose field is still in the app, adds
 * entries for new fields, drops entries whose field is gone, and sorts by app order. Checkbox
 * entries expand to one entry per option, and a repeat contributes its inner fields instead of
 * itself.
 */
using System.Linq;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Xunit;

namespace MapGUI.Tests
{
    public class FieldHelperTests
    {
        [Fact]
        public void RebuildDropsRemovedFieldsAddsNewOnesAndSortsInAppOrder()
        {
            var app = Fixture.App(Fixture.Input(FormControlType.Textbox, "name"), Fixture.Input(FormControlType.Textbox, "ort"));
            var mapping = new Mapping();
            // An entry without SourceName holds a fixed value and is tied to no app field, so the
            // rebuild keeps it and places it after the app fields.
            mapping.MapItems.Add(new MapItem { Table = "T", Field = "X", Value = "1" });
            mapping.MapItems.Add(new MapItem { SourceName = "ort", Table = "T", Field = "ORT" });
            // "alt" is not an input of the app, so the rebuild drops this entry.
            mapping.MapItems.Add(new MapItem { SourceName = "alt", Table = "T", Field = "ALT" });
            var viewModel = Fixture.ViewModel(mapping, app);

            viewModel.RebuildFieldsMappingCommand.Execute(null);

            // Trace: app order gives "name" (added), "ort" (kept with its column), then the
            // fixed-value entry with a null SourceName; "alt" is gone.
            Assert.Equal(new[] { "name", "ort", null }, mapping.MapItems.Select(i => i.SourceName));
            var added = mapping.MapItems[0];
            // Newly added entries come with both UseForTasks and UseForUpdate set.
            Assert.True(added.UseForTasks && added.UseForUpdate);
            Assert.Equal("ORT", mapping.MapItems[1].Field);
            Assert.Equal("X", mapping.MapItems[2].Field);
        }

        [Fact]
        public void CheckboxGetsOneEntryPerOptionRightAfterItsFirstEntry()
        {
            var app = Fixture.App(Fixture.Input(FormControlType.Checkbox, "wahl", "a", "b", "c"), Fixture.Input(FormControlType.Textbox, "name"));
            var mapping = new Mapping();
            mapping.MapItems.Add(new MapItem { SourceName = "wahl" });
            mapping.MapItems.Add(new MapItem { SourceName = "name" });
            var viewModel = Fixture.ViewModel(mapping, app);

            // The one "wahl" entry becomes three directly after it, with IndexName a, b and c; the
            // textbox entry keeps a null IndexName.
            viewModel.FieldHelper.AssignFieldsMapItemValues();

            Assert.Equal(new[] { "wahl", "wahl", "wahl", "name" }, mapping.MapItems.Select(i => i.SourceName));
            Assert.Equal(new[] { "a", "b", "c", null }, mapping.MapItems.Select(i => i.IndexName));
        }

        [Fact]
        public void InputFieldsInsideARepeatAreMappedInsteadOfTheRepeat()
        {
            var repeat = Fixture.Input(FormControlType.Repeat, "liste");
            repeat.FormControls.Add(Fixture.Input(FormControlType.Camera, "foto"));
            // The Text control has no InputFieldName and yields nothing, and the repeat "liste" is
            // replaced by its inner "foto", so the names are "name" then "foto".
            var app = Fixture.App(Fixture.Input(FormControlType.Textbox, "name"), repeat, new DalnoFen.Models.BriteNex.FormControl(FormControlType.Text));
            var viewModel = Fixture.ViewModel(new Mapping(), app);

            Assert.Equal(new[] { "name", "foto" }, viewModel.FieldHelper.GetIxtaToInputFieldNames());
        }
    }
}

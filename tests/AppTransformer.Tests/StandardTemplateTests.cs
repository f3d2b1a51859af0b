/*
 * Builds one app and the mapping the standard template would make for it, then checks that
 * validation accepts that mapping and rejects a copy that breaks a single rule. Each theory case
 * starts from a fresh standard mapping and makes one change, so a false result can be put down to
 * that change alone. Validation always runs against the same app built by App.
 */
using System.Linq;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Xunit;

namespace AppTransformer.Tests
{
    /// <summary>
    /// The standard template an existing PRIS mapping is checked against: main table named after
    /// the app, one child table per list field and per repeating section, keyed "ID" and
    /// "&lt;master&gt;_ID", with the relations between them.
    /// </summary>
    public class StandardTemplateTests
    {
        // App "2024 Bau-Auftrag": a text field, a check box list, and a repeating section with a
        // number field and a dropdown. Its SQL name is "_2024_Bau_Auftrag".
        private static IxtaTo App()
        {
            IxtaTo app = WizardModel.App("2024 Bau-Auftrag", Design.Standard);
            // A separator only groups controls, and its own fields, like Ort, map to the main
            // table.
            var section = new FormControl(FormControlType.Separator);
            section.FormControls.Add(new FormControl(FormControlType.Textbox) { InputFieldName = "Ort" });
            // A check box list gets a child table of its own, and the hyphen in its name turns
            // into an underscore.
            section.FormControls.Add(new FormControl(FormControlType.Checkbox) { InputFieldName = "Mängel-Liste" });
            // A repeat becomes a child table of the main table, and its fields map there.
            var posten = new FormControl(FormControlType.Repeat) { InputFieldName = "Posten" };
            posten.FormControls.Add(new FormControl(FormControlType.Textbox) { InputFieldName = "Menge" });
            // A list field inside the repeat gets a table keyed to the repeat's table, its nearest
            // master, rather than to the main table.
            posten.FormControls.Add(new FormControl(FormControlType.Options) { InputFieldName = "Einheit" });
            section.FormControls.Add(posten);
            var page = new Page();
            page.Content.Add(section);
            app.Pages.Add(page);
            return app;
        }

        private static Mapping StandardMapping()
        {
            var mapping = new Mapping();
            // Only the main table carries no key fields, and it comes first in the list.
            mapping.Tables.Add(new Table { Name = "_2024_Bau_Auftrag" });
            mapping.Tables.Add(new Table { Name = "_2024_Bau_Auftrag_Mängel_Liste", PrimaryKeyField = "ID", ForeignKeyField = "_2024_Bau_Auftrag_ID" });
            mapping.Tables.Add(new Table { Name = "_2024_Bau_Auftrag_Posten", PrimaryKeyField = "ID", ForeignKeyField = "_2024_Bau_Auftrag_ID" });
            mapping.Tables.Add(new Table { Name = "_2024_Bau_Auftrag_Posten_Einheit", PrimaryKeyField = "ID", ForeignKeyField = "_2024_Bau_Auftrag_Posten_ID" });
            mapping.Relations.Add(new Relation { MasterTable = "_2024_Bau_Auftrag", DetailTable = "_2024_Bau_Auftrag_Mängel_Liste" });
            mapping.Relations.Add(new Relation { MasterTable = "_2024_Bau_Auftrag", DetailTable = "_2024_Bau_Auftrag_Posten" });
            mapping.Relations.Add(new Relation { MasterTable = "_2024_Bau_Auftrag_Posten", DetailTable = "_2024_Bau_Auftrag_Posten_Einheit" });
            mapping.MapItems.Add(new MapItem { SourceName = "Ort", Table = "_2024_Bau_Auftrag", Field = "Ort" });
            // Source names use the sanitized field name, not the input name as typed in the app.
            mapping.MapItems.Add(new MapItem { SourceName = "Mängel_Liste", Table = "_2024_Bau_Auftrag_Mängel_Liste", Field = "Mängel_Liste" });
            mapping.MapItems.Add(new MapItem { SourceName = "Menge", Table = "_2024_Bau_Auftrag_Posten", Field = "Menge" });
            mapping.MapItems.Add(new MapItem { SourceName = "Einheit", Table = "_2024_Bau_Auftrag_Posten_Einheit", Field = "Einheit" });
            return mapping;
        }

        private static bool Validate(Mapping mapping)
        {
            // Creates a fresh view model around App() with an empty mapping; the mapping under
            // test goes in only as the argument.
            return WizardModel.Create(App(), new Mapping()).TemplateHelper.ValidateStandardTemplatePRISMapping(mapping);
        }

        [Fact]
        public void MappingBuiltByTheTemplateIsStandard()
        {
            Assert.True(Validate(StandardMapping()));
        }

        [Theory]
        [InlineData("main table not named after the app")]
        [InlineData("list field in the main table")]
        [InlineData("list table without the master's key")]
        [InlineData("section table without relation")]
        [InlineData("field of a section in the main table")]
        [InlineData("no table")]
        public void MappingBreakingATemplateRuleIsNotStandard(string rule)
        {
            Mapping mapping = StandardMapping();
            switch (rule)
            {
                case "main table not named after the app":
                    // Uses the app name as typed instead of its SQL form.
                    mapping.Tables.First().Name = "2024 Bau-Auftrag";
                    break;
                case "list field in the main table":
                    mapping.MapItems.First(m => m.SourceName == "Mängel_Liste").Table = "_2024_Bau_Auftrag";
                    break;
                case "list table without the master's key":
                    // Keys the Einheit table to the main table instead of to the Posten table it
                    // belongs to.
                    mapping.Tables.First(t => t.Name == "_2024_Bau_Auftrag_Posten_Einheit").ForeignKeyField = "_2024_Bau_Auftrag_ID";
                    break;
                case "section table without relation":
                    // Removes the relation by reference, while the Posten table itself stays in
                    // the list.
                    mapping.Relations.Remove(mapping.Relations.First(r => r.DetailTable == "_2024_Bau_Auftrag_Posten"));
                    break;
                case "field of a section in the main table":
                    mapping.MapItems.First(m => m.SourceName == "Menge").Table = "_2024_Bau_Auftrag";
                    break;
                case "no table":
                    // With no tables, validation has to return false instead of throwing, since a
                    // thrown exception would fail the test.
                    mapping.Tables.Clear();
                    break;
            }

            Assert.False(Validate(mapping));
        }
    }
}

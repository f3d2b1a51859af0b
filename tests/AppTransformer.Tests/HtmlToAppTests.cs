/*
 * Checks that the app transformer turns an HTML form, and a hand-built SQL table mapping, into
 * form controls of an IxtaTo app. Each test instance writes the sample form to its own temp HTML
 * file and deletes it in Dispose. Transform runs that file through the HTML source selector and
 * the Html_To_IxtaTo transformer. FromSqlTable writes a two-field mapping through
 * SqlTable_To_IxtaTo. AssertFieldsAdded then checks where the fields land, which depends on the
 * app's design: one page per field for Profi, one shared group on the first page otherwise.
 */
using System;
using System.IO;
using System.Linq;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Xunit;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace AppTransformer.Tests
{
    public class HtmlToAppTests : IDisposable
    {
        /// <summary>
        /// The form has ten fields. The tests expect the password input and the input without a
        /// type to be dropped, and the two radios named anrede to become one control, which leaves
        /// seven controls in form order.
        /// </summary>
        private const string Form = @"<html><body><form>
  <label for='vorname'>Vorname</label><input type='text' id='vorname' />
  <input type='email' name='mail' aria-label='E-Mail' />
  <select name='land'><option value='DE'>Deutschland</option><option value='AT'>Österreich</option></select>
  <input type='radio' name='anrede' value='Herr' /><input type='radio' name='anrede' value='Frau' />
  <input type='checkbox' id='agb' value='ja' />
  <textarea name='notiz'></textarea>
  <input type='password' id='kennwort' />
  <input id='ohnetyp' />
  <input type='number' name='menge' min='0.5' max='9.5' />
</form></body></html>";

        /// <summary>
        /// A new GUID in the name gives each test instance a file of its own, so no two instances
        /// share a form file.
        /// </summary>
        private readonly string file = Path.Combine(Path.GetTempPath(), $"form-{Guid.NewGuid()}.html");

        /// <summary>
        /// xUnit builds a new instance of the class for each test and disposes it afterwards, so
        /// the file is written before every test and deleted after it.
        /// </summary>
        public HtmlToAppTests() => File.WriteAllText(file, Form);

        public void Dispose() => File.Delete(file);

        private static IxtaTo NewApp(Design design)
        {
            // A Profi app gets no starting page here; for Profi, AssertFieldsAdded expects the
            // pages to hold exactly one per added field.
            IxtaTo app = WizardModel.App("Kontakt", design);
            // As the new-app dialog makes them, Standard and Grouped apps start with one empty group.
            if (design != Design.Profi)
            {
                var page = new Page();
                page.Content.Add(new FormControl(FormControlType.Group));
                app.Pages.Add(page);
            }
            return app;
        }

        private IxtaTo Transform(Design design)
        {
            IxtaTo app = NewApp(design);
            var mainViewModel = WizardModel.Create(app, new Mapping());
            // The selector is given the file URI of the temp file as its HTML source.
            mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri = new Uri(file).AbsoluteUri;

            // The steps run in this order: load the HTML source, build a mapping from it, keep
            // that mapping on the transformer view model, then write it into app.
            mainViewModel.HtmlSourceSelectorHelper.GetUrisData();
            ITransformerFactoryItem html = mainViewModel.TransformFactory.GetInstance(TransformDataModeTypes.Html_To_IxtaTo);
            mainViewModel.TransformerViewModel.TransformerMapping = html.CreateMappingFromSource();
            html.WriteMappingToTarget(mainViewModel.TransformerViewModel.TransformerMapping);

            // This is checked inside Transform, so every test that uses it fails here when the
            // selector could not read the file.
            Assert.True(mainViewModel.HtmlSourceSelectorViewModel.IsHtmlSourceValid);
            return app;
        }

        private static IxtaTo FromSqlTable(Design design)
        {
            IxtaTo app = NewApp(design);
            var mainViewModel = WizardModel.Create(app, new Mapping());
            // Both items are selected. Their names come back in AssertFieldsAdded as
            // InputFieldName, and as page titles for Profi.
            var mapping = new TransformerMapping();
            mapping.TransformerItems.Add(new TransformerItem { IsItemSelected = true, FormControlName = "Anzahl", FormControlType = FormControlTypesExtended.Zahlenfeld_ganzzahlig });
            mapping.TransformerItems.Add(new TransformerItem { IsItemSelected = true, FormControlName = "Datum", FormControlType = FormControlTypesExtended.Datumserfassung });

            mainViewModel.TransformFactory.GetInstance(TransformDataModeTypes.SqlTable_To_IxtaTo).WriteMappingToTarget(mapping);
            return app;
        }

        [Fact]
        public void FormFieldsBecomeControlsWithLabelsModesAndValues()
        {
            IxtaTo app = Transform(Design.Standard);

            // For Standard the empty leading group stays first, so Last() is the group that
            // received the fields. The indices follow form order: 0 vorname, 1 mail, 2 land, 3
            // anrede, 4 agb, 5 notiz, 6 menge. menge has min 0.5 and max 9.5, so it must come out
            // as 1 and 9.
            var controls = app.Pages.Single().Content.Last().FormControls.Cast<FormControl>().ToList();
            Assert.Equal("Vorname", controls[0].Label);
            Assert.Equal(TextboxMode.IsMailInput, controls[1].TextMode);
            Assert.Equal(new[] { "DE", "AT" }, controls[2].Values.Select(v => v.Text));
            Assert.Equal(new[] { "Herr", "Frau" }, controls[3].Values.Select(v => v.Text));
            Assert.Equal(TextboxMode.IsMultiLine, controls[5].TextMode);
            // Fractional bounds are rounded inward.
            Assert.Equal((1, 9), (controls[6].Minimum, controls[6].Maximum));
            // Every control must carry the same ReferenceId, the GUID written here.
            Assert.All(controls, c => Assert.Equal(Guid.Parse("99999999-9999-9999-9999-999999999999"), c.ReferenceId));
        }

        /// <summary>
        /// Each design runs once. Both the HTML path and the SQL path start from a fresh app of
        /// that design.
        /// </summary>
        [Theory]
        [InlineData(Design.Standard)]
        [InlineData(Design.Grouped)]
        [InlineData(Design.Profi)]
        public void HtmlPageAndSqlTableAddTheirFieldsInEveryDesign(Design design)
        {
            // password and untyped inputs are left out; the radio group is one control.
            AssertFieldsAdded(Transform(design), design, "vorname", "mail", "land", "anrede", "agb", "notiz", "menge");
            // The SQL path gets its own new app, so its two fields are checked on their own, in
            // mapping order.
            AssertFieldsAdded(FromSqlTable(design), design, "Anzahl", "Datum");
        }

        private static void AssertFieldsAdded(IxtaTo app, Design design, params string[] names)
        {
            if (design == Design.Profi)
            {
                // Each field gets a page of its own, holding one group with that field.
                Assert.Equal(names, app.Pages.Select(p => p.Title));
                // Every page must hold exactly one content item, and it must be a group.
                Assert.All(app.Pages, p => Assert.Equal(FormControlType.Group, p.Content.Single().Type));
                Assert.Equal(names, app.Pages.Select(p => p.Content.Single().FormControls.Single().InputFieldName));
            }
            else
            {
                // The fields go into an "App-Creator" group on page 1, and the empty leading group
                // is marked deleted.
                var contents = app.Pages.Single().Content;
                // contents[0] is the empty group that NewApp added. It stays in the list with
                // DeletedAt set, so the App-Creator group is at index 1.
                Assert.NotNull(contents[0].DeletedAt);
                Assert.Equal(FormControlType.Group, contents[1].Type);
                Assert.Equal("App-Creator", contents[1].Title);
                // Assert.Equal on sequences compares element by element, so the fields must appear
                // in exactly the order given in names.
                Assert.Equal(names, contents[1].FormControls.Select(c => c.InputFieldName));
            }
        }
    }
}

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
        private const string Form = @"<html><body><form>
  <label for='vorname'>Vorname</label><input type='text' id='vorname' />
  <input type='email' name='mail' aria-label='E-Mail' />
  <select name='land'><option value='DE'>Deutschland</option><option value='AT'>Österreich</option></select>
  <input type='radio' name='anrede' value='Herr' /><input type='radio' name='anrede' value='Frau' />
  <input type='checkbox' id='agb' value='ja' />
  <textarea name='notiz'></textarea>
  <input type='password' id='kennwort' />
  <input id='ohnetyp' />
</form></body></html>";

        private readonly string file = Path.Combine(Path.GetTempPath(), $"form-{Guid.NewGuid()}.html");

        public HtmlToAppTests() => File.WriteAllText(file, Form);

        public void Dispose() => File.Delete(file);

        private IxtaTo Transform(Design design)
        {
            IxtaTo app = WizardModel.App("Kontakt", design);
            var mainViewModel = WizardModel.Create(app, new Mapping());
            mainViewModel.HtmlSourceSelectorViewModel.HtmlSourceUri = new Uri(file).AbsoluteUri;

            mainViewModel.HtmlSourceSelectorHelper.GetUrisData();
            ITransformerFactoryItem html = mainViewModel.TransformFactory.GetInstance(TransformDataModeTypes.Html_To_IxtaTo);
            mainViewModel.TransformerViewModel.TransformerMapping = html.CreateMappingFromSource();
            html.WriteMappingToTarget(mainViewModel.TransformerViewModel.TransformerMapping);

            Assert.True(mainViewModel.HtmlSourceSelectorViewModel.IsHtmlSourceValid);
            return app;
        }

        [Fact]
        public void FormFieldsBecomeControlsInOneAppCreatorSectionOfTheFirstPage()
        {
            IxtaTo app = Transform(Design.Standard);

            var section = (FormControl)app.Pages.Single().Content.Single();
            Assert.Equal(FormControlType.Separator, section.Type);
            Assert.Equal("App-Creator", section.Title);
            var controls = section.FormControls.Cast<FormControl>().ToList();
            // password and untyped inputs are left out; the radio group is one control.
            Assert.Equal(new[] { "vorname", "mail", "land", "anrede", "agb", "notiz" }, controls.Select(c => c.InputFieldName));
            Assert.Equal("Vorname", controls[0].Label);
            Assert.Equal(TextboxMode.IsMailInput, controls[1].TextMode);
            Assert.Equal(new[] { "DE", "AT" }, controls[2].Values.Select(v => v.Text));
            Assert.Equal(new[] { "Herr", "Frau" }, controls[3].Values.Select(v => v.Text));
            Assert.Equal(TextboxMode.IsMultiLine, controls[5].TextMode);
            Assert.All(controls, c => Assert.Equal(Guid.Parse("99999999-9999-9999-9999-999999999999"), c.ReferenceId));
        }

        [Fact]
        public void GroupedDesignGivesEachFieldItsOwnPage()
        {
            IxtaTo app = Transform(Design.Grouped);

            Assert.Equal(new[] { "vorname", "mail", "land", "anrede", "agb", "notiz" }, app.Pages.Select(p => p.Title));
            Assert.All(app.Pages, p => Assert.Single(p.Content.Single().FormControls));
        }
    }
}

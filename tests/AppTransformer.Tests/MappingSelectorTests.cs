/*
 * Checks that, with no existing mappings, unchecking the new-mapping box and checking the manual
 * box leaves nothing selected while the mapping combo box stays enabled.
 */
using System.Collections.ObjectModel;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using Xunit;

namespace AppTransformer.Tests
{
    public class MappingSelectorTests
    {
        [Fact]
        public void WithoutMappingsTheNewMappingBoxIsUncheckedAndTheManualBoxChecked()
        {
            var mainViewModel = WizardModel.Create(WizardModel.App("A", Design.Standard), new Mapping());
            // An empty list leaves the selector no existing mapping it could pick.
            mainViewModel.PrisMappings = new ObservableCollection<Mapping>();
            PrisMappingSelectorViewModel selector = mainViewModel.PrisMappingSelectorViewModel;
            // Checked first so that the next line is a change from true to false.
            selector.IsCreateNewMappingChkBoxChecked = true;

            selector.IsCreateNewMappingChkBoxChecked = false;
            selector.IsCreateManualMappingChkBoxChecked = true;

            Assert.Null(selector.SelectedPrisMapping);
            Assert.True(selector.IsPrisMappingSelectorCmbBoxEnabled);
        }
    }
}

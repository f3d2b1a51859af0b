using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using DalnoFen.AppTransformer.Usercontrol.Helper;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;

namespace AppTransformer.Tests
{
    /// <summary>
    /// The wizard's MainViewModel with the parts the tested steps use. Its constructor builds the
    /// database step, whose fields are WPF values, and its PRIS_Mapping setter reaches the hosting
    /// WPF control; neither loads off Windows, so the object is made without the constructor and
    /// the mapping goes into its field.
    /// </summary>
    internal static class WizardModel
    {
        internal static MainViewModel Create(IxtaTo app, Mapping mapping)
        {
            var mainViewModel = (MainViewModel)RuntimeHelpers.GetUninitializedObject(typeof(MainViewModel));
            mainViewModel.LastIxtaToId = app.Id;
            mainViewModel.CommonHelper = new CommonHelper(mainViewModel);
            mainViewModel.TransformerHelper = new TransformerHelper(mainViewModel);
            mainViewModel.HtmlSourceSelectorHelper = new HtmlSourceSelectorHelper(mainViewModel);
            mainViewModel.RelationsHelper = new RelationsHelper(mainViewModel);
            mainViewModel.TemplateHelper = new TemplateHelper(mainViewModel);
            mainViewModel.TransformFactory = new TransformerFactory(mainViewModel);
            mainViewModel.HtmlSourceSelectorViewModel = new HtmlSourceSelectorViewModel(mainViewModel);
            mainViewModel.TransformerViewModel = new TransformerViewModel(mainViewModel);
            mainViewModel.PrisMappingSelectorViewModel = new PrisMappingSelectorViewModel(mainViewModel);
            mainViewModel.CreatorViewModel = new CreatorViewModel(mainViewModel);
            mainViewModel.IxtaToModel = app;
            typeof(MainViewModel).GetField("_pRIS_Mapping", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(mainViewModel, mapping);
            return mainViewModel;
        }

        internal static IxtaTo App(string name, DalnoFen.Types.Design design)
        {
            var app = new IxtaTo { Name = name, Id = Guid.NewGuid(), Layout = new Layout() };
            app.Layout.PredefinedDesign = design;
            return app;
        }
    }
}

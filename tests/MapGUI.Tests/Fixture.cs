using System.Collections.Generic;
using System.Reflection;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using MappingGUI_UserControl;

namespace MapGUI.Tests
{
    internal static class Fixture
    {
        /// <summary>
        /// The view model with the given mapping, app and account users. The mapping goes into the
        /// field directly: the PRIS_Mapping setter starts the mapping load, which needs SQL Server and
        /// the WPF view.
        /// </summary>
        public static MapGUI_UserControl_ViewModel ViewModel(Mapping mapping, IxtaTo app = null, List<string> users = null)
        {
            var viewModel = new MapGUI_UserControl_ViewModel(null);
            typeof(MapGUI_UserControl_ViewModel).GetField("_pRIS_Mapping", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(viewModel, mapping);
            viewModel.CCAccountUserNames = users;
            viewModel.IxtaToModel = app;
            return viewModel;
        }

        /// <summary>An app with one page holding one group of the given controls.</summary>
        public static IxtaTo App(params FormControl[] controls)
        {
            var group = new FormControl(FormControlType.Group);
            foreach (var control in controls)
                group.FormControls.Add(control);
            var page = new Page();
            page.Content.Add(group);
            var app = new IxtaTo { Name = "Prüfung" };
            app.Pages.Add(page);
            return app;
        }

        public static FormControl Input(FormControlType type, string inputFieldName, params string[] values)
        {
            var control = new FormControl(type) { InputFieldName = inputFieldName };
            foreach (var value in values)
                control.Values.Add(new Value { Content = value });
            return control;
        }
    }
}

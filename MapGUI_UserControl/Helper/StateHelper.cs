/*
 * Completes the loaded mapping's state list so it holds an entry for every name of the State enum,
 * then raises a change notification for PRIS_Mapping so bound grids refresh.
 */
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using System;
using System.Collections.Generic;
using System.Linq;

namespace MapGUI_UserControl.Helper
{
    internal class StateHelper
    {
        private readonly MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel;

        public StateHelper(MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Except matches names exactly and ignores duplicates, so existing entries stay untouched
        /// and only missing names are appended, in the order Enum.GetNames returns them. Example:
        /// with enum names A, B, C and an existing entry B, entries A and C are added. PRIS_Mapping
        /// must not be null.
        /// </summary>
        internal void CompleteStateMapItemEntries()
        {
            List<string> availableStateItemNames = Enum.GetNames(typeof(State)).ToList();
            List<string> existingStateItemNames = this.viewModel.PRIS_Mapping.StateMappings.Select(stateItem => stateItem.Name).ToList();
            IEnumerable<string> diffStateItemNames = availableStateItemNames.Except(existingStateItemNames);

            foreach (string diffStateItemName in diffStateItemNames)
            {
                this.viewModel.PRIS_Mapping.StateMappings.Add(new StateMapping() { Name = diffStateItemName });
            }

            this.RefreshStateDataGridBindings();
        }

        internal void RefreshStateDataGridBindings()
        {
            viewModel.OnPropertyChanged("PRIS_Mapping");
        }
    }
}

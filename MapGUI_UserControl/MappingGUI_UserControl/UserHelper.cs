/*
 * Keeps the view model's user mapping rows in step with its account user name list. It adds a row
 * with only CcUser set for each name that has no row, removes every row whose CcUser is no longer
 * listed, and orders the rows by CcUser. Adding and removing always end by raising a
 * property-changed notification for PRIS_Mapping, while sorting raises it only when the order
 * changed.
 */
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.Pris;
using System.Collections.Generic;
using System.Linq;

namespace MappingGUI_UserControl
{
    /// <summary>
    /// Class <c>UserHelper</c> holds methods for
    /// the list of the Telvolia User mapping entries in the
    /// DataGrid associated with the MapGUI_UserControl view instance.
    /// </summary>
    internal class UserHelper
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;

        public UserHelper(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        internal void AddUserMapItemEntries()
        {
            List<string> CCAccountUserNames = viewModel.CCAccountUserNames;
            List<string> mappedUsers = viewModel.PRIS_Mapping.UserMappings.Select(userItem => userItem.CcUser).ToList();
            // Except yields distinct names, so a name listed twice gets one row; with names A, B,
            // C and a row for B, rows for A and C are appended.
            foreach (string user in CCAccountUserNames.Except(mappedUsers).ToList())
            {
                viewModel.PRIS_Mapping.UserMappings.Add(new UserMapping { CcUser = user });
            }
            RefreshUserDataGridBindings();
        }

        internal void RemoveUserMapItemEntries()
        {
            List<string> CCAccountUserNames = viewModel.CCAccountUserNames;
            foreach (string abundantUser in viewModel.PRIS_Mapping.UserMappings.Select(userItem => userItem.CcUser).ToList().Except(CCAccountUserNames).ToList())
            {
                // Every row with that name is removed, duplicates included; ToList snapshots the
                // matches so the collection is not changed while being enumerated.
                foreach (IUserMapping userMapItem in viewModel.PRIS_Mapping.UserMappings.Where(i => i.CcUser == abundantUser).ToList())
                {
                    viewModel.PRIS_Mapping.UserMappings.Remove(userMapItem);
                }
            }
            RefreshUserDataGridBindings();
        }

        internal void SortUserMapItemEntries()
        {
            // OrderBy is deferred, but it reads the ToList copy, so it still yields all rows after
            // Clear empties the original.
            var userRows = viewModel.PRIS_Mapping.UserMappings.ToList().OrderBy(o => o.CcUser);
            // An already ordered list is left untouched and raises no notification.
            if (!userRows.SequenceEqual(viewModel.PRIS_Mapping.UserMappings))
            {
                viewModel.PRIS_Mapping.UserMappings.Clear();
                foreach (IUserMapping userItem in userRows)
                {
                    viewModel.PRIS_Mapping.UserMappings.Add(userItem);
                }
                RefreshUserDataGridBindings();
            }
        }

        internal void RefreshUserDataGridBindings()
        {
            viewModel.OnPropertyChanged("PRIS_Mapping");
        }
    }
}

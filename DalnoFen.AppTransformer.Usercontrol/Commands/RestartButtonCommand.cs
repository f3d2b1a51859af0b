/*
 * Restarts the wizard by calling CommonHelper.Reset on the shared MainViewModel, and asks the user
 * to confirm first when the create button is enabled.
 */
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;

using System;
using System.Windows;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command that is excecuted when restart button is clicked. Confirms restart by user if .
    /// </summary>
    public class RestartButtonCommand : ICommand
    {

        #region Feilds

        private readonly NavigationControllerViewModel navigationControllerViewModel;

        #endregion

        #region Constructors

        public RestartButtonCommand(NavigationControllerViewModel navigationControllerViewModel)
        {
            this.navigationControllerViewModel = navigationControllerViewModel;
        }

        #endregion

        #region ICommand Members

        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        public bool CanExecute(object parameter)
        {
            // Restart is always available.
            return true;
        }

        public void Execute(object parameter)
        {
            // IsCreateChosenFormatBtnEnabled decides whether a confirmation is needed; only when
            // it is set does the user get an OK/Cancel prompt warning that all settings will be
            // reset.
            if (navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled)
            {
                if (MessageBox.Show("Möchten Sie wirklich neu starten?\n\nAlle Einstellungen werden zurückgesetzt.", "Auto-Creator", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) == MessageBoxResult.OK)
                {
                    // Reset runs only on OK; Cancel or closing the box keeps the current state.
                    navigationControllerViewModel.MainViewModel.CommonHelper.Reset();
                }
            }
            else
            {
                // Without the flag, the reset happens at once, with no prompt.
                navigationControllerViewModel.MainViewModel.CommonHelper.Reset();
            }
    }

        #endregion
    }
}

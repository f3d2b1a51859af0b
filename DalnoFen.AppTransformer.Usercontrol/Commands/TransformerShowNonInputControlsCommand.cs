/*
 * Re-applies the filter of the transformer data grid after a filter checkbox changes, by
 * refreshing its collection view.
 */
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;
using System;
using System.Windows;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command refresh the datagri viewwith regards to filter based on the clicked checkboxes.
    /// </summary>
    public class TransformerShowNonInputControlsCommand : ICommand
    {

        #region Fields

        private readonly TransformerViewModel transformerViewModel;

        #endregion

        #region Properties

        #endregion

        #region Constructors

        public TransformerShowNonInputControlsCommand(TransformerViewModel transformerViewModel)
        {
            this.transformerViewModel = transformerViewModel;
        }

        #endregion

        #region ICommand Members

        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            // The refresh runs only while the transformer page is displayed; on other pages the
            // click does nothing.
            if (transformerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
            {
                // Refresh makes the view run its filter and sorting again over all items; the null
                // check skips it when no view has been created yet.
                transformerViewModel.TransformerItemsView?.Refresh();
            }
        }
        #endregion
    }
}

/*
 * Sets IsItemSelected on every TransformerItem in the transformer mapping to match a select-all
 * checkbox. It only does so while the Transformer step is the displayed view model.
 */
using System;
using System.Windows.Input;
using System.Windows.Controls;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Select/Unselect all TransformItems (checkboxes)
    /// 
    /// </summary>
    public class TransformDataGridSelectUnselectAllItemsCommand : ICommand
    {
        /// <summary>
        /// TransformerViewModel instance
        /// 
        /// </summary>
        private readonly TransformerViewModel transformViewModel;

        /// <summary>
        /// Executes when created
        /// 
        /// </summary>
        /// <param name="transformViewModel"></param>
        public TransformDataGridSelectUnselectAllItemsCommand(TransformerViewModel transformViewModel)
        {
            this.transformViewModel = transformViewModel;
        }

        /// <summary>
        /// Can Execute Changed event
        /// 
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Can execute
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public bool CanExecute(object parameter) => true;

        /// <summary>
        /// Execute
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public void Execute(object parameter)
        {
            CheckBox checkBox = parameter as CheckBox;
            // Outside the Transformer step the command does nothing, even if it is invoked.
            if (transformViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
            {
                // IsChecked is a nullable bool. An unchecked or indeterminate box, or a parameter
                // that is not a CheckBox, falls to the else branch and clears all items.
                if (checkBox != null && checkBox.IsChecked == true)
                {
                    foreach (TransformHelper.TransformerItem item in transformViewModel.TransformerMapping.TransformerItems)
                    {
                        item.IsItemSelected = true;
                    }
                }
                else
                {
                    foreach (TransformHelper.TransformerItem item in transformViewModel.TransformerMapping.TransformerItems)
                    {
                        item.IsItemSelected = false;
                    }
                }
            }                           
        }
    }
}

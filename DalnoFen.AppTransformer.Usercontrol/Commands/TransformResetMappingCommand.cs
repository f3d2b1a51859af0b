/*
 * Throws away the current transform mapping and rebuilds it from the source after the user
 * confirms. CanExecute follows a flag on the transformer view model, so WPF enables the reset
 * button only while that flag is set.
 */
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;

using System;
using System.Windows;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command to reset all mapping settings to the default values.
    /// </summary>
    public class TransformResetMappingCommand : ICommand
    {

        #region Fields

        private readonly TransformerViewModel transformerViewModel;

        #endregion

        #region Properties

        #endregion

        #region Constructors

        public TransformResetMappingCommand(TransformerViewModel transformerViewModel)
        {
            this.transformerViewModel = transformerViewModel;
        }

        #endregion

        #region ICommand Members

        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        public bool CanExecute(object parameter)
        {
            return transformerViewModel.IsTransformResetMappingCommandButtonEnabled;
        }

        public void Execute(object parameter)
        {
            // The table name list is refreshed before the prompt, so it is updated even if the
            // user cancels.
            var definedTableNames = transformerViewModel.MainViewModel.CommonHelper.GetDefinedTableNames();
            transformerViewModel.TransformerTableNames = definedTableNames;

            if (MessageBox.Show("Möchten Sie wirklich alle Zuordnungen neu aufbauen?\nAlle bisherigen Änderungen an den Zuordnungen werden verworfen.", "App-Creator", MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.OK)
            {
                // A new factory is fetched for the selected mode before the mapping is rebuilt, so
                // the mapping matches the current mode.
                transformerViewModel.TransformerFactoryItem = transformerViewModel.MainViewModel.TransformFactory.GetInstance(transformerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType);
                // Replaces the whole mapping object, discarding every change made to the
                // assignments.
                transformerViewModel.TransformerMapping = transformerViewModel.TransformerFactoryItem.CreateMappingFromSource();
            }
        }

        #endregion

    }
}

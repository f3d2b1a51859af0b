/*
 * Lets the user choose a folder for a table's external documents. A CommonOpenFileDialog in
 * folder-picker mode opens at the table's current ExternalDocumentPath. On OK, a non-blank
 * selection is written back to that property.
 */
using DalnoFen.Models.Pris;
using Microsoft.WindowsAPICodePack.Dialogs;
using System;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class TablesExternalDocumentPathButtonClickedCommand : ICommand
    {
        private MapGUI_UserControl_ViewModel viewModel;
        public TablesExternalDocumentPathButtonClickedCommand(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Runs synchronously on the calling thread, and ShowDialog blocks until the dialog closes.
        /// </summary>
        public void Execute(object parameter)
        {
            if (parameter is Table table && table != null)
            {
                var dlg = new CommonOpenFileDialog();
                dlg.IsFolderPicker = true;
                dlg.InitialDirectory = table.ExternalDocumentPath;
                // Cancel, or a null, empty or whitespace result, leaves the existing path
                // untouched.
                if (dlg.ShowDialog() == CommonFileDialogResult.Ok)
                {
                    if(!string.IsNullOrWhiteSpace(dlg.FileName))
                    {
                        table.ExternalDocumentPath = dlg.FileName;
                    }
                }
            }
        }
    }
}

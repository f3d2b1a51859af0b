/*
 * Lets the user choose a local file in the common open dialog and hands the chosen path to the
 * HTML source selector view model as a file URI. The dialog lists an HTML filter for *.html and
 * *.htm before an all-files filter.
 */
using System;
using System.Windows.Input;

using Microsoft.WindowsAPICodePack.Dialogs;

using DalnoFen.AppTransformer.Usercontrol.ViewModels;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    public class OpenUriFileCommand : ICommand
    {
        private readonly HtmlSourceSelectorViewModel htmlSourceSelectorViewModel;

        public OpenUriFileCommand(HtmlSourceSelectorViewModel htmlSourceSelectorViewModel)
        {
            this.htmlSourceSelectorViewModel = htmlSourceSelectorViewModel;
        }

        public event EventHandler CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            CommonOpenFileDialog dlg = new CommonOpenFileDialog
            {
                IsFolderPicker = false
            };

            dlg.Filters.Add(new CommonFileDialogFilter("HTML-Dateien", "*.html;*.htm"));
            dlg.Filters.Add(new CommonFileDialogFilter("Alle Dateien", "*.*"));

            // Cancelling the dialog, or confirming with a blank file name, leaves the current URI
            // unchanged.
            if (dlg.ShowDialog() == CommonFileDialogResult.Ok && !string.IsNullOrWhiteSpace(dlg.FileName))
            {
                htmlSourceSelectorViewModel.HtmlSourceUri = string.Format("file://{0}", dlg.FileName);
            }
        }
    }
}

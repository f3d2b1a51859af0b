using System;
using System.Windows.Input;
using System.Windows;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.Properties;
using System.Threading.Tasks;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Controls the WindowLoaded
    /// 
    /// </summary>
    public class ControlWindowLoadedCommand : ICommand
    {
        /// <summary>
        /// MainViewModel instance
        /// 
        /// </summary>
        private readonly MainViewModel mainViewModel;

        /// <summary>
        /// Executes when created
        /// 
        /// </summary>
        /// <param name="mainViewModel"></param>
        public ControlWindowLoadedCommand(MainViewModel mainViewModel)
        {
            this.mainViewModel = mainViewModel;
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
        /// Executes the loading of the available SqlServer names asynchronously, 
        /// sets UI elements while showing the progress bar on the databaseViewModel
        /// which is triggered by the command which is tightened to the Loaded event in the
        /// Usercontrol
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public async void Execute(object parameter)
        {
           // Visual "I'm working" feedback for the user as long as initializing locally persisted data into the store
           //
           mainViewModel.DatabaseViewModel.DbProgbarVisibility = Visibility.Visible;
           // The progress bar remains visible until the server list has been loaded below.
           mainViewModel.DatabaseViewModel.DbProgBarIsIndeterminate = true;

           // Native controls runtime settings
           //
           mainViewModel.IsTabItemExpanderExpanded = Settings.Default.IsTabItemExpanderExpanded;
           // An empty property name notifies WPF that every property has changed, so all bindings
           // of the database view re-read their values.
           mainViewModel.DatabaseViewModel.OnPropertyChanged("");

           // Enumerating SQL servers can be slow, so it runs on a pool thread while the window is
           // already shown.
           mainViewModel.DatabaseViewModel.SqlServerNames = await Task.Run(() => mainViewModel.DatabaseHelper.GetAvailableSqlServerNames());

           // If the enumeration throws, this line is not reached and the progress bar stays
           // visible.
           mainViewModel.DatabaseViewModel.DbProgbarVisibility = Visibility.Hidden;
           mainViewModel.DatabaseViewModel.DbProgBarIsIndeterminate = false;
        }
    }
}

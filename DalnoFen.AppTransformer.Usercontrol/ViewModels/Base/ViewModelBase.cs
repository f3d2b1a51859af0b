using DalnoFen.Models;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels.Base
{
    /// <summary>
    /// Base of the wizard's view models: change notification, the shared MainViewModel and the
    /// text of the chosen transform mode.
    /// </summary>
    public abstract class ViewModelBase : NotifyBase
    {
        private string _displaySelectedTransformDataModeType;

        protected ViewModelBase()
        {
        }

        protected ViewModelBase(MainViewModel mainViewModel)
        {
            MainViewModel = mainViewModel;
        }

        public MainViewModel MainViewModel { get; }

        public string DisplaySelectedTransformDataModeType
        {
            get => _displaySelectedTransformDataModeType;
            set
            {
                _displaySelectedTransformDataModeType = value;
                OnPropertyChanged("DisplaySelectedTransformDataModeType");
            }
        }
    }
}

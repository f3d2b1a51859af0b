/*
 * Holds the on-screen state of a creation panel: a checked flag and an enabled flag for each of
 * four checkboxes, a debug text, and whether the create button is enabled. Every property setter
 * stores its value and then calls OnPropertyChanged with the property's name, so bound controls
 * refresh from the view model. The constructor sets the startup state before any view reads it.
 * The main view model is passed to the base class.
 */
using DalnoFen.Interfaces;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class CreatorViewModel : ViewModelBase
    {
        private bool _isCreateIxtaToChkBoxChecked;
        private bool _isCreateSqlTableChkBoxChecked;
        private bool _isCreateResultPrisMappingChkBoxEnabled;

        /// <summary>
        /// Not set by the constructor, so it reads false until a caller changes it.
        /// </summary>
        private bool _isCreateTaskPrisMappingChkBoxEnabled;

        private bool _isCreateIxtaToChkBoxEnabled;
        private bool _isCreateSqlTableChkBoxEnabled;
        private bool _isCreateResultPrisMappingChkBoxChecked;

        private bool _isCreateTaskPrisMappingChkBoxChecked;

        /// <summary>
        /// Set to string.Empty by the constructor, so bindings start with empty text instead of
        /// null.
        /// </summary>
        private string _debugInformationsWindowText;
        private bool _isCreateChosenFormatBtnEnabled;

        /// <summary>
        /// Startup values are set through the properties rather than the fields, so each one also
        /// raises a change notification. Three checkbox pairs start checked and enabled. The task
        /// mapping pair is never assigned here, so both of its flags keep the bool default of
        /// false: unchecked and disabled.
        /// </summary>
        public CreatorViewModel(MainViewModel mainViewModel) : base(mainViewModel)
        {
            //CONFIGURATE STARTUP UI-CONFIGS     
            IsCreateIxtaToChkBoxChecked = true;
            this.IsCreateResultPrisMappingChkBoxChecked = true;
            this.IsCreateSqlTableChkBoxChecked = true;

            IsCreateIxtaToChkBoxEnabled = true;
            IsCreateResultPrisMappingChkBoxEnabled = true;
            IsCreateSqlTableChkBoxEnabled = true;

            this.DebugInformationsWindowText = string.Empty;
            this.IsCreateChosenFormatBtnEnabled = true;
        }

        public bool IsCreateIxtaToChkBoxChecked
        {
            get => this._isCreateIxtaToChkBoxChecked;
            set
            {
                // The setter does not compare the old and new values. Assigning the same value
                // still raises OnPropertyChanged, and the other setters here follow the same
                // pattern.
                this._isCreateIxtaToChkBoxChecked = value;
                this.OnPropertyChanged(nameof(this.IsCreateIxtaToChkBoxChecked));
            }
        }

        public bool IsCreateSqlTableChkBoxChecked
        {
            get => this._isCreateSqlTableChkBoxChecked;
            set
            {
                this._isCreateSqlTableChkBoxChecked = value;
                this.OnPropertyChanged(nameof(this.IsCreateSqlTableChkBoxChecked));
            }
        }

        public bool IsCreateResultPrisMappingChkBoxEnabled
        {
            get => _isCreateResultPrisMappingChkBoxEnabled;
            set
            {
                _isCreateResultPrisMappingChkBoxEnabled = value;
                this.OnPropertyChanged(nameof(this.IsCreateResultPrisMappingChkBoxEnabled));
            }
        }

        public bool IsCreateTaskPrisMappingChkBoxEnabled
        {
            get => this._isCreateTaskPrisMappingChkBoxEnabled;
            set
            {
                this._isCreateTaskPrisMappingChkBoxEnabled = value;
                this.OnPropertyChanged(nameof(this.IsCreateTaskPrisMappingChkBoxEnabled));
            }
        }

        public bool IsCreateIxtaToChkBoxEnabled
        {
            get => _isCreateIxtaToChkBoxEnabled;
            set
            {
                _isCreateIxtaToChkBoxEnabled = value;
                this.OnPropertyChanged(nameof(this.IsCreateIxtaToChkBoxEnabled));
            }
        }

        public bool IsCreateSqlTableChkBoxEnabled
        {
            get => _isCreateSqlTableChkBoxEnabled;
            set
            {
                _isCreateSqlTableChkBoxEnabled = value;
                this.OnPropertyChanged(nameof(this.IsCreateSqlTableChkBoxEnabled));
            }
        }

        public bool IsCreateResultPrisMappingChkBoxChecked
        {
            get => _isCreateResultPrisMappingChkBoxChecked;
            set
            {
                _isCreateResultPrisMappingChkBoxChecked = value;
                this.OnPropertyChanged(nameof(this.IsCreateResultPrisMappingChkBoxChecked));
            }
        }

        public bool IsCreateTaskPrisMappingChkBoxChecked
        {
            get => this._isCreateTaskPrisMappingChkBoxChecked;
            set
            {
                this._isCreateTaskPrisMappingChkBoxChecked = value;
                this.OnPropertyChanged(nameof(this.IsCreateTaskPrisMappingChkBoxChecked));
            }
        }

        /// <summary>
        /// Any assignment, including repeating the current text, replaces the whole string and
        /// sends one notification for the bound debug window.
        /// </summary>
        public string DebugInformationsWindowText
        {
            get => this._debugInformationsWindowText;
            set
            {
                this._debugInformationsWindowText = value;
                this.OnPropertyChanged(nameof(this.DebugInformationsWindowText));
            }
        }

        /// <summary>
        /// determines is the create file chosen by format button enabled
        /// </summary>
        public bool IsCreateChosenFormatBtnEnabled
        {
            get => this._isCreateChosenFormatBtnEnabled;
            set
            {
                // The view reacts only through the notification below. Writing the backing field
                // directly would change this value without the bound button updating.
                this._isCreateChosenFormatBtnEnabled = value;
                this.OnPropertyChanged(nameof(this.IsCreateChosenFormatBtnEnabled));
            }
        }
    }
}

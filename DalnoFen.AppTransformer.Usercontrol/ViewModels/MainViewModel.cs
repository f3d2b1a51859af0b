/*
 * Serves as the root view model of the app transformer user control. It owns one view model per
 * step, a set of helpers and a load command, and each is built with a reference back to this
 * instance so it can reach the shared state here. That state includes the loaded IxtaTo app, the
 * selected PRIS mapping and the list of mappings, the last app id, flags for user input and
 * changes, the selected tab and which step view model is displayed. Most setters store the value,
 * set IsChanged and raise a notification by property name. A few setters also copy the value to a
 * control found by name on the main window, or save it to user settings.
 */
using DalnoFen.AppTransformer.Usercontrol.Helper;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.AppTransformer.Usercontrol.Commands;
using DalnoFen.Interfaces;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using AppTransformer_UserControlView = System.Windows.Controls.UserControl;
using System.Windows;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    //-----------------------------------------------------------------------
    // MainViewModel
    //-----------------------------------------------------------------------

    public class MainViewModel : ViewModelBase
    {
        //===========================================================
        // Private member declarations
        //===========================================================

        private TransformSelectorViewModel _transformSelectorVIewModel;
        private DatabaseViewModel _databaseViewModel;
        private PrisMappingSelectorViewModel _prisMappingSelectorViewModel;
        private TablesViewModel _tablesViewModel;
        private HtmlSourceSelectorViewModel _htmlSourceSelectorViewModel;
        private TransformerViewModel _transformerViewModel;
        private CreatorViewModel _creatorViewModel;
        private NavigationControllerViewModel _navigationControllerViewModel;
        private RelationsViewModel _relationsViewModel;
        private AppTransformer_UserControlView _appTransformer_UserControlView;
        /// <summary>
        /// Only a cache for the AppTransformer_UserControl getter: every read of that property
        /// overwrites it with a fresh lookup, so a stored value is not reused from one read to the
        /// next.
        /// </summary>
        private Control _appTransformer_UserControl;
        private IxtaTo _ixtaToModel;
        private Mapping _pRIS_Mapping;
        private ObservableCollection<Mapping> _prisMappings;
        private Guid? _lastIxtaToId;
        private bool _hasUserInput;
        private bool _onMappingLoadedIsActive;
        private bool _isChanged;
        private int _selectedTabItemIndex;
        /// <summary>
        /// Typed as object so that any of the step view models can be assigned to it.
        /// </summary>
        private object _displayViewModel;
        private bool _isTabItemExpanderExpanded;
        private DatabaseHelper _databaseHelper;
        private CommonHelper _commonHelper;
        private TransformerFactory _transformFactory;
        private TransformerHelper _transformerHelper;
        private HtmlSourceSelectorHelper _htmlSourceSelectorHelper;
        private RelationsHelper _relationsHelper;
        private TablesHelper _tablesHelper;
        private TemplateHelper _templateHelper;
        private ICommand _controlWindowLoadedCommand;

        //===========================================================
        // Constructors
        //===========================================================

        #region Constructors

        public MainViewModel(AppTransformer_UserControlView appTransformer_UserControlView)
        {
            // The view is stored before any step view model or helper is created, so it is already
            // in place when each of them receives this instance.
            this.AppTransformer_UserControlView = appTransformer_UserControlView;

            // Each later property assignment in the constructor sets IsChanged back to true, so a
            // newly built instance reports IsChanged as true even though it is cleared here.
            this.IsChanged = false;
            // Setting HasUserInput also searches the main window for the named control and, if one
            // is found, copies false to it.
            this.HasUserInput = false;
            this.OnMappingLoadedIsActive = false;
            this.SelectedTabItemIndex = 0;

            // Each step view model receives this instance, which is how it reaches shared state
            // such as IxtaToModel and the other view models; while these constructors run, the
            // helper properties are still null.
            this.DatabaseViewModel = new DatabaseViewModel(this);
            this.PrisMappingSelectorViewModel = new PrisMappingSelectorViewModel(this);
            this.TablesViewModel = new TablesViewModel(this);
            this.HtmlSourceSelectorViewModel = new HtmlSourceSelectorViewModel(this);
            this.TransformerViewModel = new TransformerViewModel(this);
            this.CreatorViewModel = new CreatorViewModel(this);
            this.NavigationControllerViewModel = new NavigationControllerViewModel(this);
            this.RelationsViewModel = new RelationsViewModel(this);
            this.TransformSelectorViewModel = new TransformSelectorViewModel(this);

            // Helpers are built after the step view models. CommonHelper must exist before
            // IxtaToModel is assigned, because that setter calls it.
            this.DatabaseHelper = new DatabaseHelper(this);
            this.CommonHelper = new CommonHelper(this);
            this.TransformerHelper = new TransformerHelper(this);
            this.HtmlSourceSelectorHelper = new HtmlSourceSelectorHelper(this);
            this.RelationsHelper = new RelationsHelper(this);
            this.TablesHelper = new TablesHelper(this);
            this.TemplateHelper = new TemplateHelper(this);
            this.TransformFactory = new TransformerFactory(this);

            // The command also receives this instance, so executing it works on the same shared
            // state as the view models and helpers.
            this.ControlWindowLoadedCommand = new ControlWindowLoadedCommand(this);

            // Starts the display on the transform selector step; DisplayViewModel is the one
            // property that holds the current step view model.
            this.DisplayViewModel = this.TransformSelectorViewModel;

        }

        #endregion Constructors

        //===========================================================
        // Public Properties
        //===========================================================
        #region Public Properties

        public TransformSelectorViewModel TransformSelectorViewModel
        {
            // Like most setters here, this one has no equality check, so assigning the same
            // instance again still sets IsChanged and raises the notification.
            get => _transformSelectorVIewModel; set
            {
                _transformSelectorVIewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("TransformSelectorViewModel");
            }

        }
        public DatabaseViewModel DatabaseViewModel
        {
            get => _databaseViewModel; set
            {
                _databaseViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("DatabaseViewModel");
            }
        }
        public PrisMappingSelectorViewModel PrisMappingSelectorViewModel
        {
            get => _prisMappingSelectorViewModel; set
            {
                _prisMappingSelectorViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("PrisMappingSelectorViewModel");
            }
        }
        public TablesViewModel TablesViewModel
        {
            get => _tablesViewModel; set
            {
                _tablesViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("TablesViewModel");
            }
        }
        public HtmlSourceSelectorViewModel HtmlSourceSelectorViewModel
        {
            get => _htmlSourceSelectorViewModel; set
            {
                _htmlSourceSelectorViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("HtmlSourceSelectorViewModel");
            }
        }
        public TransformerViewModel TransformerViewModel
        {
            get => _transformerViewModel; set
            {
                _transformerViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("TransformerViewModel");
            }
        }
        public CreatorViewModel CreatorViewModel
        {
            get => _creatorViewModel; set
            {
                _creatorViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("CreatorViewModel");
            }
        }
        public NavigationControllerViewModel NavigationControllerViewModel
        {
            get => _navigationControllerViewModel; set
            {
                _navigationControllerViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("NavigationControllerViewModel");
            }
        }
        public RelationsViewModel RelationsViewModel
        {
            get => _relationsViewModel; set
            {
                _relationsViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("RelationsViewModel");
            }
        }
        /// <summary>
        /// Holds the view handed to the constructor; AppTransformer_UserControl does not use it and
        /// instead searches the main window by name.
        /// </summary>
        public AppTransformer_UserControlView AppTransformer_UserControlView
        {
            get => this._appTransformer_UserControlView as Control;
            set
            {
                _appTransformer_UserControlView = value;
                this.IsChanged = true;
                OnPropertyChanged("AppTransformer_UserControlView");
            }
        }
        /// <summary>
        /// Has no setter. Every read searches the application's main window by element name, so the
        /// result follows whatever is currently registered and is null when neither name is found.
        /// </summary>
        public Control AppTransformer_UserControl
        {
            get
            {
                _appTransformer_UserControl = (Control)Application.Current.MainWindow.FindName("AppTransformer_UserControl");
                if (_appTransformer_UserControl == null)
                {
                    // The second name is tried only when the first lookup returns null; for
                    // example, if the window registers only transformerControl, the first FindName
                    // returns null and this one returns the control.
                    _appTransformer_UserControl = (Control)Application.Current.MainWindow.FindName("transformerControl");
                }
                return _appTransformer_UserControl;
            }
        }
        public IxtaTo IxtaToModel
        {
            get => _ixtaToModel;

            set
            {
                // Assign only on a real change. Otherwise reloading the same app would rerun
                // OnNewIxtaToLoaded and raise the notification again.
                if (_ixtaToModel != value)
                {
                    // IsChanged is set before the notification, so handlers of the IxtaToModel
                    // change already see IsChanged as true.
                    _ixtaToModel = value;
                    this.IsChanged = true;
                    this.OnPropertyChanged("IxtaToModel");
                    // This runs after the field and notification are updated, so the helper sees
                    // the new app through IxtaToModel.
                    this.CommonHelper.OnNewIxtaToLoaded();
                }
            }
        }
        public Mapping PRIS_Mapping
        {
            get => _pRIS_Mapping; set
            {
                // This uses the same change guard as IxtaToModel, so the control is only updated
                // when a different mapping is set.
                if (_pRIS_Mapping != value)
                {
                    _pRIS_Mapping = value;
                    this.IsChanged = true;
                    this.OnPropertyChanged("PRIS_Mapping");
                    // Copies the new mapping to the control looked up by name, so the control and
                    // this view model hold the same mapping after each change.
                    AppTransformer_UserControl.PrisMapping = _pRIS_Mapping;
                }
            }
        }
        /// <summary>
        /// Replacing the whole collection raises this notification; adding or removing items inside
        /// it is reported by ObservableCollection itself, not through this setter.
        /// </summary>
        public ObservableCollection<Mapping> PrisMappings
        {
            get => _prisMappings; set
            {
                _prisMappings = value;
                this.IsChanged = true;
                OnPropertyChanged("PrisMappings");
            }
        }
        public Guid? LastIxtaToId
        {
            get => _lastIxtaToId; set
            {
                _lastIxtaToId = value;
                this.IsChanged = true;
                OnPropertyChanged("LastIxtaToId");
            }
        }
        public bool HasUserInput
        {
            get => _hasUserInput; set
            {
                _hasUserInput = value;
                this.IsChanged = true;
                OnPropertyChanged("HasUserInput");

                // The control is looked up afresh here, and the value is copied only when one of
                // the two names is found, so HasUserInput can be set before the control exists, as
                // the constructor does.
                if (AppTransformer_UserControl != null)
                {
                    AppTransformer_UserControl.HasUserInput = this.HasUserInput;
                }
            }
        }
        public bool OnMappingLoadedIsActive
        {
            get => _onMappingLoadedIsActive; set
            {
                _onMappingLoadedIsActive = value;
                this.IsChanged = true;
                OnPropertyChanged("OnMappingLoadedIsActive");
            }
        }
        /// <summary>
        /// Every other setter in this class sets this flag to true. This setter raises its
        /// notification on every assignment, even an unchanged one, and only the constructor's
        /// first step sets it to false.
        /// </summary>
        public bool IsChanged
        {
            get => _isChanged; set
            {
                _isChanged = value;
                OnPropertyChanged("IsChanged");
            }
        }
        /// <summary>
        /// Starts at 0 from the constructor; the setter accepts any int without a range check.
        /// </summary>
        public int SelectedTabItemIndex
        {
            get => _selectedTabItemIndex; set
            {
                _selectedTabItemIndex = value;
                this.IsChanged = true;
                OnPropertyChanged("SelectedTabItemIndex");
            }
        }
        public object DisplayViewModel
        {
            get => _displayViewModel; set
            {
                _displayViewModel = value;
                this.IsChanged = true;
                OnPropertyChanged("DisplayViewModel");
            }
        }
        public bool IsTabItemExpanderExpanded
        {
            get => _isTabItemExpanderExpanded; set
            {
                // Unlike most setters here, this one does nothing when the value is unchanged, so
                // settings are not written and saved for a repeated value.
                if (_isTabItemExpanderExpanded != value)
                {
                    _isTabItemExpanderExpanded = value;
                    this.IsChanged = true;
                    // The new state is written to the application settings and saved at once so it
                    // persists between runs; if Save throws, the field is already updated but no
                    // notification is raised.
                    Properties.Settings.Default.IsTabItemExpanderExpanded = value;
                    Properties.Settings.Default.Save();
                    OnPropertyChanged("IsTabItemExpanderExpanded");
                }
            }
        }

        #endregion Public Properties

        //===========================================================
        // Internal Properties
        //===========================================================
        #region Internal Properties

        internal DatabaseHelper DatabaseHelper
        {
            // The helpers follow the same store, flag and notify pattern as the view models, but
            // they are internal, so only code in this assembly can reach them.
            get => _databaseHelper; set
            {
                _databaseHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("DatabaseHelper");
            }
        }
        internal CommonHelper CommonHelper
        {
            // The IxtaToModel setter calls through this property, so replacing the helper changes
            // which instance handles a newly loaded app.
            get => _commonHelper; set
            {
                _commonHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("CommonHelper");
            }
        }
        internal TransformerFactory TransformFactory
        {
            get => _transformFactory; set
            {
                _transformFactory = value;
                this.IsChanged = true;
                OnPropertyChanged("TransformFactory");
            }
        }
        internal TransformerHelper TransformerHelper
        {
            get => _transformerHelper; set
            {
                _transformerHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("TransformerHelper");
            }
        }
        internal HtmlSourceSelectorHelper HtmlSourceSelectorHelper
        {
            get => _htmlSourceSelectorHelper; set
            {
                _htmlSourceSelectorHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("HtmlSourceSelectorHelper");
            }
        }
        internal RelationsHelper RelationsHelper
        {
            get => _relationsHelper; set
            {
                _relationsHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("RelationsHelper");
            }
        }
        internal TablesHelper TablesHelper
        {
            get => _tablesHelper; set
            {
                _tablesHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("TablesHelper");
            }
        }
        internal TemplateHelper TemplateHelper
        {
            get => _templateHelper; set
            {
                _templateHelper = value;
                this.IsChanged = true;
                OnPropertyChanged("TemplateHelper");
            }
        }
        #endregion Internal Properties
        //===========================================================
        // Bindable Commands
        //===========================================================
        #region Bindable Commands

        public ICommand ControlWindowLoadedCommand
        {
            // Exposed as ICommand so the view can bind to it; the instance created in the
            // constructor stays in place unless other code assigns a different command here.
            get => _controlWindowLoadedCommand; set
            {
                _controlWindowLoadedCommand = value;
                this.IsChanged = true;
                OnPropertyChanged("ControlWindowLoadedCommand");

            }
        }

        #endregion Bindable Commands
    }
}

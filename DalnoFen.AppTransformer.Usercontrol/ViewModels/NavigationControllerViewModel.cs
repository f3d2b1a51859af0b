/*
 * Controls the navigation bar that moves between the transformer's views: it tracks the enabled
 * state and visibility of the forward, backward, create and restart buttons and exposes the
 * commands bound to them. The constructor subscribes to MainViewModel.PropertyChanged. Each time
 * DisplayViewModel changes, DisplayViewModelChanged picks a branch first by the selected transform
 * mode and then by the runtime type of the newly displayed view model. Each branch sets button
 * visibility and prepares that view's model: it resets checkboxes and validity flags, loads table
 * names on a worker thread through CommonHelper, and builds or rebuilds the transformer mapping on
 * the UI dispatcher. Later steps read state that earlier steps left in MainViewModel, such as
 * PRIS_Mapping, the selected PRIS mapping and IxtaToModel.
 */
using DalnoFen.AppTransformer.Usercontrol.Commands;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;
using System.ComponentModel;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class NavigationControllerViewModel : ViewModelBase
    {
        #region Properties

        /// <summary>
        /// Backing field for the forward button's enabled state. Like every property in this class,
        /// the setter raises PropertyChanged on each assignment, even when the value does not
        /// change.
        /// </summary>
        private bool _isForwardButtonEnabled;
        public bool IsForwardButtonEnabled
        {
            get => _isForwardButtonEnabled;
            set
            {
                _isForwardButtonEnabled = value;
                OnPropertyChanged(nameof(IsForwardButtonEnabled));
            }
        }

        private bool _isBackwardButtonEnabled;
        public bool IsBackwardButtonEnabled
        {
            get => _isBackwardButtonEnabled;
            set
            {
                _isBackwardButtonEnabled = value;
                OnPropertyChanged(nameof(IsBackwardButtonEnabled));
            }
        }

        /// <summary>
        /// Forward button visibility depends on the step. It is Visible on the mode selector,
        /// Transformer and HTML source steps and Collapsed on the Creator step. Other steps leave
        /// it as it was.
        /// </summary>
        private Visibility _forwardButtonVisibility;
        public Visibility ForwardButtonVisibility
        {
            get => _forwardButtonVisibility;
            set
            {
                _forwardButtonVisibility = value;
                OnPropertyChanged(nameof(ForwardButtonVisibility));
            }
        }

        /// <summary>
        /// Backward button visibility is Collapsed on the mode selector and Visible from the
        /// Database or HTML source step. Other steps leave it as it was.
        /// </summary>
        private Visibility _backwardButtonVisibility;
        public Visibility BackwardButtonVisibility
        {
            get => _backwardButtonVisibility;
            set
            {
                _backwardButtonVisibility = value;
                OnPropertyChanged(nameof(BackwardButtonVisibility));
            }
        }

        /// <summary>
        /// Set to Visible only when the Creator step is shown. The mode selector and Transformer
        /// steps collapse it, and other steps keep its current value.
        /// </summary>
        private Visibility _createFormatButtonVisibility;
        public Visibility CreateFormatButtonVisibility
        {
            get => _createFormatButtonVisibility;
            set
            {
                _createFormatButtonVisibility = value;
                OnPropertyChanged(nameof(CreateFormatButtonVisibility));
            }
        }

        private Visibility _restartButtonVisibility;
        public Visibility RestartButtonVisibility
        {
            get => _restartButtonVisibility;
            set
            {
                _restartButtonVisibility = value;
                OnPropertyChanged(nameof(RestartButtonVisibility));
            }
        }

        private ICommand _forwardButtonCommand;
        public ICommand ForwardButtonCommand
        {
            get => _forwardButtonCommand;
            set
            {
                _forwardButtonCommand = value;
                OnPropertyChanged(nameof(ForwardButtonCommand));
            }
        }

        private ICommand _backwardButtonCommand;
        public ICommand BackwardButtonCommand
        {
            get => _backwardButtonCommand;
            set
            {
                _backwardButtonCommand = value;
                OnPropertyChanged(nameof(BackwardButtonCommand));
            }
        }

        private ICommand _restartButtonCommand;
        public ICommand RestartButtonCommand
        {
            get => _restartButtonCommand;
            set
            {
                _restartButtonCommand = value;
                OnPropertyChanged(nameof(RestartButtonCommand));
            }
        }

        private ICommand _createChosenFormatsCommand;
        public ICommand CreateChosenFormatsCommand
        {
            get => _createChosenFormatsCommand;
            set
            {
                _createChosenFormatsCommand = value;
                OnPropertyChanged(nameof(CreateChosenFormatsCommand));
            }
        }


        #endregion

        #region Constructor

        /// <summary>
        /// The visibility properties are not set here, so they keep the Visibility default,
        /// Visible, until the first DisplayViewModel change. Both buttons start enabled. Each
        /// command object is created once, with a reference to this view model.
        /// </summary>
        public NavigationControllerViewModel(MainViewModel mainViewModel) : base(mainViewModel)
        {
            //Initialize Properties
            IsForwardButtonEnabled = true;
            IsBackwardButtonEnabled = true;

            //Initialize ICommands
            ForwardButtonCommand = new ForwardButtonCommand(this);
            BackwardButtonCommand = new BackwardButtonCommand(this);
            RestartButtonCommand = new RestartButtonCommand(this);
            CreateChosenFormatsCommand = new CreateChosenFormatsCommand(this);

            //Subscribe to PropertyChanged of the MainViewModel - used to transition UserControlViews when DisplayViewModel changes
            mainViewModel.PropertyChanged += MainViewModel_PropertyChanged;
        }

        //Event Subscriber Methods
        private void MainViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only a change to DisplayViewModel triggers navigation handling, and the check is a
            // plain string match. If the property is renamed, the view updates stop without any
            // error.
            if (e.PropertyName == "DisplayViewModel")
                DisplayViewModelChanged();
        }

        #endregion

        //Methods Subscribed to Events
        private async void DisplayViewModelChanged()
        {
            // The handler is async void, so MainViewModel's setter returns at the first await and
            // does not wait for the step to load. Any exception goes to the synchronization
            // context, not to the caller. The outer switch picks the transform mode, and the inner
            // one matches the displayed view model by runtime type. A mode and view pair that is
            // not listed, or a null DisplayViewModel, changes nothing.
            switch (MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {
                //SQL to IxtaTo
                case TransformDataModeTypes.SqlTable_To_IxtaTo:
                    switch (MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                            // On the mode selector step the create and back buttons are hidden and
                            // the forward button is shown.
                            CreateFormatButtonVisibility = Visibility.Collapsed;
                            ForwardButtonVisibility = Visibility.Visible;
                            BackwardButtonVisibility = Visibility.Collapsed;
                            break;

                        case DatabaseViewModel _:
                            BackwardButtonVisibility = Visibility.Visible;
                            // ConnectionStringIsValid is cleared every time the Database step is
                            // entered, so validity has to be established again before it reads
                            // true. The PropertyChanged subscription below attaches to the
                            // Database object of the current PRIS_Mapping.
                            MainViewModel.DatabaseViewModel.ConnectionStringIsValid = false;
                            //Property Changed event subscriber
                            (MainViewModel.PRIS_Mapping.Database as INotifyPropertyChanged).PropertyChanged += MainViewModel.DatabaseViewModel.PRIS_Mapping_Database_PropertyChanged;
                            break;

                        case TablesViewModel _:
                            // Resumes on the UI thread: the Tables.Add below changes a bound collection.
                            MainViewModel.TablesViewModel.TableTableNames = await Task.Run(() => MainViewModel.CommonHelper.GetSqlTableNames());
                            // Guarantees that the mapping holds at least one Table. An empty list
                            // gets one new Table; a list that already has one or more entries is
                            // left untouched.
                            if (MainViewModel.PRIS_Mapping.Tables.Count == 0) MainViewModel.PRIS_Mapping.Tables.Add(new Table());
                            break;

                        case TransformerViewModel _:
                            // In this mode the Transformer step always enables and checks
                            // select-all and enables the reset button. In IxtaTo to SQL mode these
                            // depend on the manual mapping checkbox.
                            MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsEnabled = true;
                            MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsChecked = true;
                            MainViewModel.TransformerViewModel.IsTransformResetMappingCommandButtonEnabled = true;
                            CreateFormatButtonVisibility = Visibility.Collapsed;
                            ForwardButtonVisibility = Visibility.Visible;
                            //get System1 Table Names - set the labels to the second datagrid
                            MainViewModel.TransformerViewModel.TransformerTableNames = await Task.Run(() => MainViewModel.CommonHelper.GetDefinedTableNames()).ConfigureAwait(false);

                            //Reset the TransformValue Cells if not initial run
                            if (MainViewModel.TransformerViewModel.TransformerMapping == null)
                            {
                                // On the first visit TransformerMapping is null, so the factory
                                // instance for the selected mode builds a fresh mapping from the
                                // source; later visits run TransformRebuildMappingCommand instead.
                                // Both are queued on the application dispatcher, which runs them
                                // on the UI thread even if the preceding ConfigureAwait(false)
                                // left this method on a pool thread. Awaiting the returned
                                // operation waits until that work has run.
                                await Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                                {
                                    // TransformerFactoryItem is assigned first because the next
                                    // line calls CreateMappingFromSource on it.
                                    MainViewModel.TransformerViewModel.TransformerFactoryItem = MainViewModel.TransformFactory.GetInstance(MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType);
                                    MainViewModel.TransformerViewModel.TransformerMapping = MainViewModel.TransformerViewModel.TransformerFactoryItem.CreateMappingFromSource();
                                    MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsChecked = true;
                                }));
                            }
                            else
                            {
                                await Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() => { MainViewModel.TransformerViewModel.TransformRebuildMappingCommand.Execute(null); }));
                            }

                            // Runs after the awaits, possibly off the UI thread, and uses
                            // IxtaToModel as loaded by earlier steps.
                            MainViewModel.TransformerViewModel.FormControlNames = MainViewModel.CommonHelper.GetIxtaToFormControlNames(MainViewModel.IxtaToModel);
                            break;

                        case CreatorViewModel _:
                            ForwardButtonVisibility = Visibility.Collapsed;
                            CreateFormatButtonVisibility = Visibility.Visible;
                            // The Creator step clears the debug text and re-enables the create
                            // button on every entry.
                            MainViewModel.CreatorViewModel.DebugInformationsWindowText = string.Empty;
                            MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled = true;
                            // In this mode the IxtaTo checkbox is checked and enabled, and the SQL
                            // table checkbox is unchecked and disabled. The result mapping
                            // checkbox is checked and enabled. The task mapping checkbox is
                            // unchecked but still enabled.
                            MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxChecked = true;
                            MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxChecked = false;
                            MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked = true;
                            MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked = false;
                            MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxEnabled = true;
                            MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxEnabled = false;
                            MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxEnabled = true;
                            MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxEnabled = true;
                            break;

                    }

                    break;

                //IxtaTo to SQL
                case TransformDataModeTypes.IxtaTo_To_SqlTable:
                    // IxtaTo to SQL mode adds the mapping selector and Relations cases, and its
                    // Database step can load a saved mapping.
                    switch (MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                            CreateFormatButtonVisibility = Visibility.Collapsed;
                            ForwardButtonVisibility = Visibility.Visible;
                            BackwardButtonVisibility = Visibility.Collapsed;
                            break;

                        case PrisMappingSelectorViewModel _:
                            // Both a null list and an empty list take this branch. With null,
                            // ?.Count yields null, null == 0 is false, and the second test catches
                            // it. With no saved mappings, creating a new mapping is forced on and
                            // locked. The break skips the two lines below, which otherwise uncheck
                            // and unlock that checkbox.
                            if (MainViewModel.PrisMappings?.Count == 0 || MainViewModel.PrisMappings == null)
                            {
                                MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked = true;
                                MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxEnabled = false;
                                break;
                            }
                            MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked = false;
                            MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxEnabled = true;

                            break;

                        case DatabaseViewModel _:
                            BackwardButtonVisibility = Visibility.Visible;
                            MainViewModel.DatabaseViewModel.ConnectionStringIsValid = false;

                            // A chosen saved mapping becomes MainViewModel.PRIS_Mapping before the
                            // split helper and the connection test run, so anything they read from
                            // MainViewModel.PRIS_Mapping is the selected mapping. The test then
                            // runs at once, after ConnectionStringIsValid was cleared above. The
                            // subscription below attaches to the Database of whichever mapping is
                            // current at that point.
                            if(MainViewModel.PrisMappingSelectorViewModel.SelectedPrisMapping != null)
                            {
                                MainViewModel.PRIS_Mapping = MainViewModel.PrisMappingSelectorViewModel.SelectedPrisMapping;
                                MainViewModel.DatabaseHelper.SplitMappingConnectionStringToProps();
                                OnPropertyChanged("");
                                MainViewModel.DatabaseViewModel.TestSqlConnectionCommand.Execute(null);
                            }

                            //Property Changed event subscriber
                            (MainViewModel.PRIS_Mapping.Database as INotifyPropertyChanged).PropertyChanged += MainViewModel.DatabaseViewModel.PRIS_Mapping_Database_PropertyChanged;
                            break;

                        case TablesViewModel _:
                            // Unlike SQL to IxtaTo mode, this mode only loads the SQL table names
                            // and does not add an empty Table to the mapping.
                            MainViewModel.TablesViewModel.TableTableNames = await Task.Run(() => MainViewModel.CommonHelper.GetSqlTableNames()).ConfigureAwait(false);
                            break;

                        case RelationsViewModel _:
                            // Missing relations are added to PRIS_Mapping first; the defined table
                            // names are then fetched on a worker thread.
                            MainViewModel.RelationsHelper.CreateMissingRelations(MainViewModel.PRIS_Mapping);
                            //get System1 Table Names - set the labels to the first datagrid
                            List<string> masterDetailTableNames = await Task.Run(() => MainViewModel.CommonHelper.GetDefinedTableNames()).ConfigureAwait(false);
                            // The same List instance goes to both properties, so the detail and
                            // master sources always hold identical names. The detail setter also
                            // raises the master notification.
                            MainViewModel.RelationsViewModel.RelationDetailTableNames = masterDetailTableNames;
                            MainViewModel.RelationsViewModel.RelationMasterTableNames = masterDetailTableNames;
                            break;

                        case TransformerViewModel _:
                            // The select-all checkbox, its enabled state and the reset button all
                            // follow IsCreateManualMappingChkBoxChecked. All three are true when
                            // it is checked and false otherwise.
                            if(MainViewModel.PrisMappingSelectorViewModel.IsCreateManualMappingChkBoxChecked)
                            {
                                MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsChecked = true;
                                MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsEnabled = true;
                                MainViewModel.TransformerViewModel.IsTransformResetMappingCommandButtonEnabled = true;
                            }
                            else
                            {
                                MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsChecked = false;
                                MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsEnabled = false;
                                MainViewModel.TransformerViewModel.IsTransformResetMappingCommandButtonEnabled = false;
                            }
                            CreateFormatButtonVisibility = Visibility.Collapsed;
                            ForwardButtonVisibility = Visibility.Visible;
                            //get System1 Table Names - set the labels to the second datagrid
                            List<string> definedTablesNames = await Task.Run(() => MainViewModel.CommonHelper.GetDefinedTableNames()).ConfigureAwait(false);
                            MainViewModel.TransformerViewModel.TransformerTableNames = definedTablesNames;

                            //Create an empty list of TransformationItems, in case it is the first time creating a transform list
                            if (MainViewModel.TransformerViewModel.TransformerMapping == null)
                            {
                                // The first-visit test is the same as in SQL to IxtaTo mode. A
                                // null TransformerMapping gets a mapping from the factory, and an
                                // existing one is rebuilt by the command, both on the UI
                                // dispatcher. This branch does not reset select-all afterwards and
                                // does not load form control names.
                                await Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                                {
                                    MainViewModel.TransformerViewModel.TransformerFactoryItem = MainViewModel.TransformFactory.GetInstance(MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType);
                                    MainViewModel.TransformerViewModel.TransformerMapping = MainViewModel.TransformerViewModel.TransformerFactoryItem.CreateMappingFromSource();
                                }));
                            }
                            //Fill IxtaTo View with Custom Rules if any are defined for existing mappings
                            else
                            {
                                await Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() => MainViewModel.TransformerViewModel.TransformRebuildMappingCommand.Execute(null)));
                            }
                            break;

                        case CreatorViewModel _:
                            ForwardButtonVisibility = Visibility.Collapsed;
                            CreateFormatButtonVisibility = Visibility.Visible;
                            MainViewModel.CreatorViewModel.DebugInformationsWindowText = string.Empty;
                            MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled = true;
                            // The IxtaTo checkbox is unchecked and locked, and the SQL table
                            // checkbox is checked and enabled. The result and task checkboxes
                            // below follow the mapping. An existing Result mapping allows only
                            // Result, an existing Task mapping allows only Task, and a new mapping
                            // enables and checks both. An existing mapping of any other
                            // MappingType matches no branch, so the checkboxes keep their previous
                            // values. With a new mapping, short-circuiting skips reading
                            // PRIS_Mapping.MappingType.
                            MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxChecked = false;
                            MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxChecked = true;
                            MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxEnabled = false;
                            MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxEnabled = true;

                            //Enable/Disable PRIS Result Mapping CheckBoxes here
                            if (!MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked && MainViewModel.PRIS_Mapping.MappingType == MappingTypes.Result)
                            {
                                MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxEnabled = true;
                                MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked = true;
                                MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxEnabled = false;
                                MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked = false;
                            }
                            else if (!MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked && MainViewModel.PRIS_Mapping.MappingType == MappingTypes.Task)
                            {
                                MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxEnabled = false;
                                MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked = false;
                                MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxEnabled = true;
                                MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked = true;
                            }
                            else if (MainViewModel.PrisMappingSelectorViewModel.IsCreateNewMappingChkBoxChecked)
                            {
                                MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxEnabled = true;
                                MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked = true;
                                MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxEnabled = true;
                                MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked = true;
                            }
                            break;

                    }

                    break;

                //Html to IxtaTo
                case TransformDataModeTypes.Html_To_IxtaTo:
                    // This switch handles four steps: the mode selector, the HTML source selector,
                    // the Transformer and the Creator.
                    switch (MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                            CreateFormatButtonVisibility = Visibility.Collapsed;
                            ForwardButtonVisibility = Visibility.Visible;
                            BackwardButtonVisibility = Visibility.Collapsed;
                            break;

                        case HtmlSourceSelectorViewModel _:
                            ForwardButtonVisibility = Visibility.Visible;
                            BackwardButtonVisibility = Visibility.Visible;
                            // Entering the source step clears the source validity flag and drops
                            // the current mapping. The Transformer step in this mode builds a new
                            // mapping every time, without testing for null.
                            MainViewModel.HtmlSourceSelectorViewModel.IsHtmlSourceValid = false;
                            MainViewModel.TransformerViewModel.TransformerMapping = null;
                            break;

                        case TransformerViewModel _:
                            MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsEnabled = true;
                            MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsChecked = true;
                            MainViewModel.TransformerViewModel.IsTransformResetMappingCommandButtonEnabled = true;
                            CreateFormatButtonVisibility = Visibility.Collapsed;
                            // Here the mapping is always rebuilt from the factory on the UI
                            // dispatcher, replacing any mapping from an earlier visit. Afterwards
                            // FormControlNames is emptied, whereas SQL to IxtaTo mode refills it
                            // from IxtaToModel.
                            ForwardButtonVisibility = Visibility.Visible;

                            //Create an empty list of TransformationItems, in case it is the first time creating a transform list
                            await Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
                            {
                                MainViewModel.TransformerViewModel.TransformerFactoryItem = MainViewModel.TransformFactory.GetInstance(MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType);
                                MainViewModel.TransformerViewModel.TransformerMapping = MainViewModel.TransformerViewModel.TransformerFactoryItem.CreateMappingFromSource();
                                MainViewModel.TransformerViewModel.IsSelectUnselectAllItemsChecked = true;
                            }));

                            MainViewModel.TransformerViewModel.FormControlNames.Clear();
                            break;

                        case CreatorViewModel _:
                            ForwardButtonVisibility = Visibility.Collapsed;
                            CreateFormatButtonVisibility = Visibility.Visible;
                            MainViewModel.CreatorViewModel.DebugInformationsWindowText = string.Empty;
                            MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled = true;
                            // Only the IxtaTo output is offered: it is checked and enabled. The
                            // SQL table, result mapping and task mapping checkboxes are all
                            // unchecked and disabled.
                            MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxChecked = true;
                            MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxChecked = false;
                            MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked = false;
                            MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked = false;
                            MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxEnabled = true;
                            MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxEnabled = false;
                            MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxEnabled = false;
                            MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxEnabled = false;
                            break;
                    }

                    break;
            }
        }
    }
}

/*
 * Moves the wizard one page back, choosing the previous page from the selected transform mode and
 * the page currently shown in the main view model. CanExecute and Execute use the same page order
 * for each mode. SQL table to IxtaTo runs database, tables, transformer, creator. IxtaTo to SQL
 * table runs PRIS mapping selector, database, tables, relations, transformer, creator. HTML to
 * IxtaTo runs HTML source selector, transformer, creator. CanExecute decides whether a step back
 * is offered, and Execute performs it by assigning another page view model of the shared
 * MainViewModel to DisplayViewModel, so a change to either order has to be made in both methods.
 */
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;

using System;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command that is excecuted when backward button is clicked. Shows viewmodel corresponding to currently displayed viewmodel.
    /// </summary>
    public class BackwardButtonCommand : ICommand
    {

        #region Feilds

        /// <summary>
        /// Gives access to the shared MainViewModel, whose DisplayViewModel this command both reads
        /// and replaces.
        /// </summary>
        private readonly NavigationControllerViewModel navigationControllerViewModel;

        #endregion

        #region Constructors

        /// <summary>
        /// Keeps the given navigation controller; its MainViewModel and the displayed page are
        /// looked up again on every call, so page changes made elsewhere are always seen.
        /// </summary>
        public BackwardButtonCommand(NavigationControllerViewModel navigationControllerViewModel)
        {
            this.navigationControllerViewModel = navigationControllerViewModel;
        }


        #endregion

        #region ICommand Members

        /// <summary>
        /// Ties requery to WPF's CommandManager, so the back button's enabled state is re-evaluated
        /// whenever WPF suggests a requery instead of being raised by this class.
        /// </summary>
        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        /// <summary>
        /// Returns false on the first page of each mode and for any page or mode not listed, so the
        /// button is disabled exactly where Execute would not move.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            switch (navigationControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {
                case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                    switch (navigationControllerViewModel.MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                        case DatabaseViewModel _:
                            return false;
                        case TablesViewModel _:
                        case TransformerViewModel _:
                            return true;
                        case CreatorViewModel _:
                            // From the creator page, going back is allowed only while the same
                            // flag that enables the create button is set.
                            return navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled;
                        default:
                            return false;
                    }


                // Here the PRIS mapping selector is the first page after the mode selector, so it
                // cannot go back, just like the selector itself.
                case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:
                    switch (navigationControllerViewModel.MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                        case PrisMappingSelectorViewModel _:
                            return false;
                        case DatabaseViewModel _:
                        case TablesViewModel _:
                        case RelationsViewModel _:
                            return true;
                        case TransformerViewModel _:
                            // In IxtaTo-to-SQL, going back from the transformer is allowed only
                            // with a manual mapping, since only then were the relations pages
                            // passed through.
                            if (navigationControllerViewModel.MainViewModel.PrisMappingSelectorViewModel.IsCreateManualMappingChkBoxChecked)
                            {
                                return true;
                            }
                            return false;
                        case CreatorViewModel _:
                            return navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled;
                        default:
                            return false;
                    }

                // HTML to IxtaTo has no database or table pages; the HTML source selector is its
                // first page.
                case Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo:
                    switch (navigationControllerViewModel.MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                        case HtmlSourceSelectorViewModel _:
                            return false;
                        case TransformerViewModel _:
                            return true;
                        case CreatorViewModel _:
                            return navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled;
                        default:
                            return false;
                    }

                // Any other mode value disables going back.
                default:
                    return false;
            }
        }

        /// <summary>
        /// Replaces DisplayViewModel with the preceding page; on a first page, or for an unknown
        /// page or mode, nothing changes.
        /// </summary>
        public void Execute(object parameter)
        {
            // Marks that the user has interacted; it is set before the switch, so it is set even
            // when no page change follows.
            navigationControllerViewModel.MainViewModel.HasUserInput = true;


            switch (navigationControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {
                case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                    switch (navigationControllerViewModel.MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                        case DatabaseViewModel _:
                            break;
                        case TablesViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.DatabaseViewModel;
                            break;
                        case TransformerViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.TablesViewModel;
                            break;
                        case CreatorViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.TransformerViewModel;
                            break;
                        default:
                            break;
                    }

                    break;

                case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:
                    switch (navigationControllerViewModel.MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                        case PrisMappingSelectorViewModel _:
                            break;
                        case DatabaseViewModel _:
                            // In IxtaTo-to-SQL the database page follows the PRIS mapping
                            // selection, so going back returns there.
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.PrisMappingSelectorViewModel;
                            break;
                        case TablesViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.DatabaseViewModel;
                            break;
                        // The relations page returns to tables, following the longer IxtaTo to SQL
                        // table order.
                        case RelationsViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.TablesViewModel;
                            break;
                        case TransformerViewModel _:
                            // Always returns to the relations page; the CanExecute rule on the
                            // manual mapping checkbox decides whether this step is offered at all.
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.RelationsViewModel;
                            break;
                        case CreatorViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.TransformerViewModel;
                            break;
                        default:
                            break;
                    }
                    break;

                case Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo:
                    switch (navigationControllerViewModel.MainViewModel.DisplayViewModel)
                    {
                        case TransformSelectorViewModel _:
                        case HtmlSourceSelectorViewModel _:
                            break;
                        case TransformerViewModel _:
                            // Back from the transformer goes straight to the HTML source selector,
                            // the page before it in this mode.
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.HtmlSourceSelectorViewModel;
                            break;
                        case CreatorViewModel _:
                            navigationControllerViewModel.MainViewModel.DisplayViewModel = navigationControllerViewModel.MainViewModel.TransformerViewModel;
                            break;
                        default:
                            break;
                    }
                    break;

                default:
                    break;

            }

        }

        #endregion

    }
}

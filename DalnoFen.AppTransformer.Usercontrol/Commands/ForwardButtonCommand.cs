/*
 * Moves the wizard forward one step. The step order depends on the selected transform mode and on
 * which view model is currently shown in MainViewModel.DisplayViewModel. CanExecute checks whether
 * the current step is complete. Execute replaces DisplayViewModel with the next step's view model.
 * Both methods switch on the same mode and test the same view model types, so the two must be
 * changed together. The orders are: SqlTable_To_IxtaTo goes TransformSelector, Database, Tables,
 * Transformer, Creator. IxtaTo_To_SqlTable goes TransformSelector, PrisMappingSelector, Database,
 * then either Tables and Relations or straight to Transformer, then Creator. Html_To_IxtaTo goes
 * TransformSelector, HtmlSourceSelector, Transformer, Creator.
 */
using System;
using System.Windows.Input;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.Pris;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Forward helper
    /// 
    /// </summary>
    public class ForwardButtonCommand : ICommand
    {
        /// <summary>
        /// NavigationsControllerViewModel instance
        /// 
        /// </summary>
        private readonly NavigationControllerViewModel navigationsControllerViewModel;

        /// <summary>
        /// Executes when created
        /// 
        /// </summary>
        /// <param name="navigationsControllerViewModel"></param>
        public ForwardButtonCommand(NavigationControllerViewModel navigationsControllerViewModel)
        {
            // All state this command reads or changes is reached through this controller's
            // MainViewModel, so it holds no state of its own.
            this.navigationsControllerViewModel = navigationsControllerViewModel;
        }

        /// <summary>
        /// Can Execute Changed event
        /// 
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            // Because the event is forwarded to CommandManager.RequerySuggested, the button's
            // enabled state is only recomputed when WPF requeries commands (input, focus changes
            // or InvalidateRequerySuggested), not when a view model property changes.
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Can execute
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public bool CanExecute(object parameter)
        {
            // The TransformViewModel is not enabling sometimes so we have to add another condition because some
            // MainViewModel properties return null during init time see: MainViewModel.CanAddOrRemoveTabItem
            //
            switch (navigationsControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {
                // SqlTable_To_IxtaTo: each branch checks the step that is displayed right now.
                case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                    if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformSelectorViewModel)
                    {
                        // Leaving the first step requires a IxtaTo model with a non-empty name.
                        return (navigationsControllerViewModel.MainViewModel.IxtaToModel != null) ? !string.IsNullOrEmpty(navigationsControllerViewModel.MainViewModel.IxtaToModel.Name) : false;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is DatabaseViewModel)
                    {
                        // The Database step may only be left once the connection test has marked
                        // the connection string valid.
                        return (navigationsControllerViewModel.MainViewModel.DatabaseViewModel.ConnectionStringIsValid == true);
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TablesViewModel)
                    {
                        // The Tables step needs at least one table, every table named, and every
                        // name found in TableTableNames. Example: tables "A" and "B" with
                        // TableTableNames {"A", "C"} gives false, because "B" is not found.
                        if (navigationsControllerViewModel.MainViewModel.PRIS_Mapping.Tables.Count > 0)
                        {                                               
                            // the ForwardButton is only enabled if all Tables contains a name
                            //
                            return !(navigationsControllerViewModel.MainViewModel.PRIS_Mapping.Tables.Any(x => string.IsNullOrEmpty(x.Name)) == true)
                                        && (navigationsControllerViewModel.MainViewModel.PRIS_Mapping.Tables.All(x => navigationsControllerViewModel.MainViewModel.TablesViewModel.TableTableNames.Any(y => x.Name == y)) == true) ? true : false;
                        }

                        // An empty table list keeps the button disabled.
                        return false;

                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
                    {
                        // The Transformer step can always move on to the Creator.
                        return true;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is CreatorViewModel)
                    {
                        // Creator is the last step, so there is nothing to move forward to.
                        return false;
                    }
                    // Any other displayed view model, such as PrisMappingSelectorViewModel, which
                    // is not part of this mode, disables the button.
                    return false;
                // IxtaTo_To_SqlTable: this is the only mode with the PrisMappingSelector and
                // Relations steps.
                case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:
                    if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformSelectorViewModel)
                    {
                        return (navigationsControllerViewModel.MainViewModel.IxtaToModel != null) ? !string.IsNullOrEmpty(navigationsControllerViewModel.MainViewModel.IxtaToModel.Name) : false;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is PrisMappingSelectorViewModel)
                    {
                        // The mapping selector step has no condition of its own.
                        return true;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is DatabaseViewModel)
                    {
                        return (navigationsControllerViewModel.MainViewModel.DatabaseViewModel.ConnectionStringIsValid == true);
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TablesViewModel)
                    {
                        // Here only a non-blank name is required; unlike SqlTable_To_IxtaTo, the
                        // names need not match existing tables. A name of only spaces, e.g. "  ",
                        // fails because IsNullOrWhiteSpace also covers the empty case.
                        if (navigationsControllerViewModel.MainViewModel.PRIS_Mapping.Tables.Count > 0)
                        {                        
                            // the ForwardButtonCommand is only enabled if all Tables contains a name
                            //
                            return !(navigationsControllerViewModel.MainViewModel.PRIS_Mapping.Tables.Any(x => string.IsNullOrEmpty(x.Name) || string.IsNullOrWhiteSpace(x.Name)) == true);                               
                        }
                        return false;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is RelationsViewModel)
                    {
                        // The Relations step is complete only when RelationsHelper reports
                        // relations for every table in PRIS_Mapping.
                        return navigationsControllerViewModel.MainViewModel.RelationsHelper.IsForAllTablesRealitonsExisting(navigationsControllerViewModel.MainViewModel.PRIS_Mapping);
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
                    {
                        return true;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is CreatorViewModel)
                    {
                        return false;
                    }
                    return false;
                // Html_To_IxtaTo: this mode has no database or tables steps.
                case Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo:
                    if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformSelectorViewModel)
                    {
                        // This is the same rule as the other first steps: an IxtaTo model with a
                        // non-empty name, written as a nested conditional.
                        return (navigationsControllerViewModel.MainViewModel.IxtaToModel != null) ? ((!string.IsNullOrEmpty(navigationsControllerViewModel.MainViewModel.IxtaToModel.Name)) ? true : false) : false;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is HtmlSourceSelectorViewModel)
                    {
                        // The HTML source is validated in Execute after loading, so the button is
                        // enabled here without a check.
                        return true;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
                    {                        
                        return true;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is CreatorViewModel)
                    {
                        return false;
                    }

                    return false;
            }
            // A mode value not handled above disables the button.
            return false;
        }

        /// <summary>
        /// Execute
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public async void Execute(object parameter)
        {
            // this is here as trigger which will evaluate the MainViewModel.HasUserInput when clicking 
            // on the ForwardButton after entering a IxtaToName in CApis or after selecting an existing PrisMapping via 
            // searching in the CApis or after entering the Host Endpoint Url in the HttpSourceSelectorTabItem
            //
            navigationsControllerViewModel.MainViewModel.HasUserInput = true;
            // HasUserInput is set before the step switch, so it becomes true even when no branch
            // changes the displayed step, e.g. when Creator is shown.
            switch (navigationsControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {
                // Each branch advances exactly one step; Creator has no branch, so Execute does
                // nothing there.
                case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                    if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformSelectorViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.DatabaseViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is DatabaseViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.TablesViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TablesViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.TransformerViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.CreatorViewModel;
                    }
                    break;
                // Unlike the other modes, the next step after Database depends on the choice made
                // on the PrisMappingSelector step.
                case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:
                    if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformSelectorViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.PrisMappingSelectorViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is PrisMappingSelectorViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.DatabaseViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is DatabaseViewModel)
                    {
                        // The manual-mapping checkbox from the PrisMappingSelector step decides
                        // whether the user edits tables by hand or gets the standard mapping.
                        if (navigationsControllerViewModel.MainViewModel.PrisMappingSelectorViewModel.IsCreateManualMappingChkBoxChecked)
                        {
                            // User chooses to create manually mapped tables
                            //
                            navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.TablesViewModel;
                        }
                        else
                        {
                            // User chooses to create standard mapped tables (standard mapping)
                            //
                            // 1. Extend the just loaded PRIS Mapping with standard table fields
                            // 2. skip TablesViewModel and go to TransformerViewModel where all created TransformerItems are pre-selected
                            //
                            navigationsControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping = navigationsControllerViewModel.MainViewModel.TemplateHelper.ExtendStandardTemplateTransformerMapping();
                                
                            // The extended mapping is assigned before the display switch, so the
                            // Transformer step opens with it already in place; Tables and
                            // Relations are skipped on this path.
                            navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.TransformerViewModel;
                        }
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TablesViewModel)
                    {
                        // Manually mapped tables go through the Relations step before the
                        // Transformer.
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.RelationsViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is RelationsViewModel)
                    {
                        // From Relations, both paths of this mode meet again at the Transformer
                        // step.
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.TransformerViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.CreatorViewModel;
                    }
                    break;
                // This mode loads remote data when leaving the HtmlSourceSelector step.
                case Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo:
                    if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformSelectorViewModel)
                    {
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.HtmlSourceSelectorViewModel;
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is HtmlSourceSelectorViewModel)
                    {
                        // Only execute the 2nd phase of the GetUrisData() method which is loading the remote data
                        // after pressing the ForwardButton in the DataSourceSelectorTabItem
                        // LaunchURI happens in the first phase when changing the Uri(s) in the DataSourceSelectorTabItem
                        // Note: 1st phase first launches the uri only to detect if the remote is exisiting at all. 
                        //
                        navigationsControllerViewModel.MainViewModel.DatabaseViewModel.DbProgbarVisibility = Visibility.Visible;
                        // The progress bar belongs to DatabaseViewModel but is reused here as the
                        // shared busy indicator.
                        navigationsControllerViewModel.MainViewModel.DatabaseViewModel.DbProgBarIsIndeterminate = true;
                        // GetUrisData runs on a thread-pool thread so the UI stays responsive. The
                        // await resumes on the UI thread, so the property changes that follow
                        // happen there.
                        await Task.Run(() => { navigationsControllerViewModel.MainViewModel.HtmlSourceSelectorHelper.GetUrisData(); });
                        // Loading may change the source's validity, so CanExecute is reevaluated
                        // at once instead of waiting for the next user input.
                        CommandManager.InvalidateRequerySuggested();
                        navigationsControllerViewModel.MainViewModel.DatabaseViewModel.DbProgbarVisibility = Visibility.Hidden;
                        navigationsControllerViewModel.MainViewModel.DatabaseViewModel.DbProgBarIsIndeterminate = false;

                        // If the loaded HTML source is not valid, the view stays on the selector
                        // step so the user can correct the URIs.
                        if (navigationsControllerViewModel.MainViewModel.HtmlSourceSelectorViewModel.IsHtmlSourceValid)
                        {
                            navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.TransformerViewModel;
                        }
                    }
                    else if (navigationsControllerViewModel.MainViewModel.DisplayViewModel is TransformerViewModel)
                    {
                        // From the Transformer step, every mode ends at the Creator.
                        navigationsControllerViewModel.MainViewModel.DisplayViewModel = navigationsControllerViewModel.MainViewModel.CreatorViewModel;
                    }
                    break;
            }
        }
    }
}

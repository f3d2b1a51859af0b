/*
 * Runs the write steps chosen on the creator page against shared state reached through one
 * NavigationControllerViewModel's MainViewModel. Execute first enters at most one of three mode
 * branches, each passing the same TransformerMapping to
 * TransformerFactoryItem.WriteMappingToTarget. It then handles the result and task mapping boxes
 * independently. If the ticked box does not match the selected mode, no target is written and only
 * the mapping steps run. A successful run clears HasUserInput and the button flag, while an
 * exception only appends a message to the debug text.
 */
using System;
using System.Linq;
using System.Windows.Input;

using DalnoFen.AppTransformer.Usercontrol.ViewModels;

using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Writes the outputs ticked on the creator page and logs each step to the debug window.
    /// </summary>
    public class CreateChosenFormatsCommand : ICommand
    {
        /// <summary>
        /// This is the only state held. Each access goes through its MainViewModel at call time, so
        /// the command always sees current values rather than a snapshot taken at construction.
        /// </summary>
        private readonly NavigationControllerViewModel navigationControllerViewModel;

        public CreateChosenFormatsCommand(NavigationControllerViewModel navigationControllerViewModel)
        {
            this.navigationControllerViewModel = navigationControllerViewModel;
        }

        /// <summary>
        /// Forwarding to CommandManager.RequerySuggested makes bound buttons re-query CanExecute on
        /// WPF input and focus changes, so ticking a checkbox needs no explicit event raise.
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Enabled only on the creator page, with at least one of App, SQL table or result mapping
        /// ticked, and while the button flag is still set; the task-mapping box alone does not
        /// enable it.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            // The DisplayViewModel type test disables the command as soon as navigation leaves the
            // creator page. Because a successful Execute sets IsCreateChosenFormatBtnEnabled to
            // false, the command stays disabled after one run until that flag is set true again.
            return ((navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxChecked
                || navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxChecked
                || navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked)
            && navigationControllerViewModel.MainViewModel.DisplayViewModel is CreatorViewModel)
            && navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled;
        }

        public void Execute(object parameter)
        {
            // An exception stops all remaining steps and nothing already done is undone. For
            // example, if the result mapping throws after the App was extended, the App stays
            // extended and the task mapping is skipped.
            try
            {
                // Attach new items to source Codes
                if (navigationControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType == TransformDataModeTypes.SqlTable_To_IxtaTo && navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxChecked)
                {
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow($"Erweitere App \"{navigationControllerViewModel.MainViewModel.IxtaToModel.Name}\"...");
                    // The three branches make this same call. The mode only changes the log text
                    // and whether OnIxtaToCreated is raised, which the SQL branch does not do.
                    navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerFactoryItem.WriteMappingToTarget(navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping);
                    // This counts items with IsItemSelected, read after the write: five items with
                    // three ticked logs 3.
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow($"App mit {navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping.TransformerItems.Where(x => x.IsItemSelected).Count()} Bausteinen erweitert.");
                    (navigationControllerViewModel.MainViewModel.AppTransformer_UserControlView as Control).OnIxtaToCreated();
                }
                else if (navigationControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType == TransformDataModeTypes.IxtaTo_To_SqlTable && navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateSqlTableChkBoxChecked)
                {
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow("Erweitere SQL-Tabellen...");
                    navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerFactoryItem.WriteMappingToTarget(navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping);
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow("Alle SQL-Tabellen erweitert.");
                }
                else if (navigationControllerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType == TransformDataModeTypes.Html_To_IxtaTo && navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateIxtaToChkBoxChecked)
                {
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow($"Erweitere App \"{navigationControllerViewModel.MainViewModel.IxtaToModel.Name}\"...");
                    navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerFactoryItem.WriteMappingToTarget(navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping);
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow($"App mit {navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping.TransformerItems.Where(x => x.IsItemSelected).Count()} Bausteinen erweitert.");
                    (navigationControllerViewModel.MainViewModel.AppTransformer_UserControlView as Control).OnIxtaToCreated();
                }

                // Result and task mappings can both be created in the same run from the same
                // transformer mapping and PRIS mapping.
                if (navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateResultPrisMappingChkBoxChecked)
                {
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow("Erstelle Ergebnis-PRIS-Mapping ...");
                    // CreateFinalPrisMapping receives the same TransformerMapping, IxtaToModel and
                    // PRIS_Mapping objects in both mapping steps; only the MappingTypes value
                    // differs.
                    navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerFactoryItem.CreateFinalPrisMapping(navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping, navigationControllerViewModel.MainViewModel.IxtaToModel, navigationControllerViewModel.MainViewModel.PRIS_Mapping, DalnoFen.Types.MappingTypes.Result);
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow($"Ergebnis-PRIS-Mapping \"{navigationControllerViewModel.MainViewModel.PRIS_Mapping.Name}\" erstellt.");
                    (navigationControllerViewModel.MainViewModel.AppTransformer_UserControlView as Control).OnPrisMappingCreated();
                }
                // This is a separate if rather than an else-if. When both boxes are ticked, the
                // result mapping is created first and the task mapping second, each raising
                // OnPrisMappingCreated.
                if (navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateTaskPrisMappingChkBoxChecked)
                {
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow("Erstelle Aufgaben-PRIS-Mapping ...");
                    navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerFactoryItem.CreateFinalPrisMapping(navigationControllerViewModel.MainViewModel.TransformerViewModel.TransformerMapping, navigationControllerViewModel.MainViewModel.IxtaToModel, navigationControllerViewModel.MainViewModel.PRIS_Mapping, DalnoFen.Types.MappingTypes.Task);
                    // Both mapping log lines read the name from the same PRIS_Mapping object.
                    navigationControllerViewModel.MainViewModel.CommonHelper.WriteToAppCreatorDebugWindow($"Aufgaben-PRIS-Mapping \"{navigationControllerViewModel.MainViewModel.PRIS_Mapping.Name}\" erstellt.");
                    (navigationControllerViewModel.MainViewModel.AppTransformer_UserControlView as Control).OnPrisMappingCreated();
                }

                // Cleared only after every step succeeds; on an exception the button stays enabled
                // so the run can be retried, and the error goes to the debug window instead of a
                // dialog.
                navigationControllerViewModel.MainViewModel.HasUserInput = false;
                navigationControllerViewModel.MainViewModel.CreatorViewModel.IsCreateChosenFormatBtnEnabled = false;
            }
            catch (Exception ex)
            {
                // The message is appended to the text property directly rather than through
                // WriteToAppCreatorDebugWindow. HasUserInput and the button flag keep their
                // values, and the exception is not rethrown.
                navigationControllerViewModel.MainViewModel.CreatorViewModel.DebugInformationsWindowText += $"Fehler: {ex.Message}\nDer Vorgang wird abgebrochen.\n";
            }
        }
    }
}

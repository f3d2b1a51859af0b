using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;
using DalnoFen.Models.BriteNex;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command to change the mapping after value in the transform data mapping datagrid was changed.
    /// </summary>
    public class TransformDataGridTableNameSelectionChangedCommand : ICommand
    {
        #region Fields

        private readonly TransformerViewModel transformerViewModel;

        #endregion

        #region Properties

        #endregion

        #region Constructors

        public TransformDataGridTableNameSelectionChangedCommand(TransformerViewModel transformerViewModel)
        {
            this.transformerViewModel = transformerViewModel;
        }

        #endregion

        #region ICommand Members

        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            // A parameter that is not a TransformerItem, or null, makes the command do nothing.
            var selectedTransformerItem = parameter as TransformerItem;
            if (selectedTransformerItem != null)
            {
                switch (transformerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
                {
                    // Only the IxtaTo-to-SQL mode rebuilds assignments; the other modes ignore a
                    // table change.
                    case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                    case Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo:
                        break;

                    case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:
                        CreateMultiFieldControlsMasterDetailTableAssignments(selectedTransformerItem);
                        break;

                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Changes the table assignment of a MultiControl (Audio_Aufnahme, Foto, Zeichnung) and its TransformerItems.
        /// </summary>
        /// <param name="transFormerItem"></param>
        private void CreateMultiFieldControlsMasterDetailTableAssignments(TransformerItem transFormerItem)
        {
            // Only Foto, Audio_Aufnahme and Zeichnung controls are rebuilt; every other control
            // type keeps its single item unchanged.
            if (transFormerItem.FormControlType == Enumerations.Enumerations.FormControlTypesExtended.Foto ||
                transFormerItem.FormControlType == Enumerations.Enumerations.FormControlTypesExtended.Audio_Aufnahme ||
                transFormerItem.FormControlType == Enumerations.Enumerations.FormControlTypesExtended.Zeichnung)
            {
                // The index is taken before removal, so it marks where the first item for this
                // control stood and the new items go back into that same slot.
                int indexItem = transformerViewModel.TransformerMapping.TransformerItems.ToList().FindIndex(x => x.FormControlName == transFormerItem.FormControlName);
                bool isTableFirstLevel = true;

                // The item counts as first level when it sits on the master table (the first table
                // of PRIS_Mapping) or, inside a repeat control, on a direct detail table of that
                // master.
                if (transFormerItem.TableName == transformerViewModel.MainViewModel.PRIS_Mapping.Tables.First().Name || (transFormerItem.IsInRepeatControl && IsTableFirstLevel(transFormerItem)))
                {
                    isTableFirstLevel = true;
                }
                else
                {
                    isTableFirstLevel = false;
                }

                // All items sharing this FormControlName are removed before new ones are
                // generated, so the control never ends up with duplicate rows.
                RemoveOldTransformerItems(transformerViewModel.TransformerMapping.TransformerItems, transFormerItem);

                var newItems = new ObservableCollection<TransformerItem>();
                transformerViewModel.MainViewModel.TransformerHelper.CreateFotoAudioDrawingMultiFieldControlTransformerItems(
                    newItems,
                    transFormerItem.FormControl as FormControl, true, true, isTableFirstLevel, transFormerItem.IsInRepeatControl, transFormerItem.TableName);

                //Ensures correct order of master and pris_other table 
                foreach (var newItem in newItems.Reverse())
                {
                    transformerViewModel.TransformerMapping.TransformerItems.Insert(indexItem, newItem);
                }
            }
        }

        /// <summary>
        /// Removes all TransformerItems that are assigned to the same FormControl given by the FormControlName property of the given TransformerItem.
        /// </summary>
        /// <param name="transformerItems"></param>
        /// <param name="selectedTransformerItem"></param>
        private void RemoveOldTransformerItems(ObservableCollection<TransformerItem> transformerItems, TransformerItem selectedTransformerItem)
        {
            // The matches are copied with ToList first, because removing from the collection while
            // enumerating it would throw.
            foreach (var collectionItem in transformerViewModel.TransformerMapping.TransformerItems.Where(x => x.FormControlName == selectedTransformerItem.FormControlName).ToList())
            {
                transformerItems.Remove(collectionItem);
            }
        }

        /// <summary>
        /// Checks if the table of the given item is a detail table of the master table.
        /// </summary>
        /// <param name="transformerItem"></param>
        /// <returns>True if detail table of the master table; else false</returns>
        private Boolean IsTableFirstLevel(TransformerItem transformerItem)
        {
            var masterTableName = transformerViewModel.MainViewModel.PRIS_Mapping.Tables.First().Name;
            var itemTableName = transformerItem.TableName;

            bool result = transformerViewModel.MainViewModel.PRIS_Mapping.Relations.Any(x => x.MasterTable == masterTableName && x.DetailTable == itemTableName);

            return result;
        }

        #endregion
    }
}

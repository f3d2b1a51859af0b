/*
 * Brings the transform mapping back in line with the currently defined table names after tables
 * change. It fetches the table names from CommonHelper and publishes them as
 * TransformerTableNames. It then reconciles the items of TransformerMapping by transform mode. For
 * SQL table to IxtaTo, items of vanished tables are removed and items for new tables are taken
 * from a freshly built mapping. For IxtaTo to SQL table, items of vanished tables are moved to the
 * first defined table. Other modes only get the refreshed name list.
 */
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command to rebuild transform maping by comparing existing tables with new created ones. 
    /// </summary>
    public class TransformRebuildMappingCommand : ICommand
    {

        #region Fields

        private readonly TransformerViewModel transformerViewModel;

        #endregion

        #region Properties

        #endregion

        #region Constructors

        public TransformRebuildMappingCommand(TransformerViewModel transformerViewModel)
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
            // Table names are refreshed before any reconciliation, so both branches compare
            // against the same list.
            var definedTableNames = transformerViewModel.MainViewModel.CommonHelper.GetDefinedTableNames();
            transformerViewModel.TransformerTableNames = definedTableNames;

            switch (transformerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {

                // Removal of various TransformerItems that should be on new table, 
                // adding of various TransformerItems after refreshing table mapping.
                case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                    //Removal of TransformerItems
                    foreach (var orphanedTransformerItem in transformerViewModel.TransformerMapping.TransformerItems.Where(transformerItem => definedTableNames.All(definedTableName => definedTableName != transformerItem.TableName)).ToList().Distinct())
                    {
                        // The query was turned into a list with ToList before the loop, so
                        // removing items here does not change the collection being enumerated.
                        transformerViewModel.TransformerMapping.TransformerItems.Remove(orphanedTransformerItem);
                    }

                    //Addition of new TransformerItems
                    (from defTableName in definedTableNames
                     where transformerViewModel.TransformerMapping.TransformerItems.All(transformerItem => transformerItem.TableName != defTableName) select defTableName).ToList();
                    // Builds a complete fresh mapping from the source and keeps only those of its
                    // items whose table has no item in the current mapping. Example: with current
                    // items on tables A and B and defined tables B and C, the A items were removed
                    // above, the B items stay as they are, and only the C items of the fresh
                    // mapping are appended.
                    foreach (var newTransformerItem in transformerViewModel.TransformerFactoryItem.CreateMappingFromSource().TransformerItems.Where(newTransformerItem => transformerViewModel.TransformerMapping.TransformerItems.All(oldTransformerItem => oldTransformerItem.TableName != newTransformerItem.TableName)).ToList())
                    {
                        transformerViewModel.TransformerMapping.TransformerItems.Add(newTransformerItem);
                    }

                    break;

                // Removal of various TransformerItems that should be on new table, 
                // reassinging tablename of various TransformerItems to new table afterwards
                case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:

                    foreach (var orphanedTransformerItem in transformerViewModel.TransformerMapping.TransformerItems.Where(transformerItem => definedTableNames.All(definedTableName => definedTableName != transformerItem.TableName)).ToList().Distinct())
                    {
                        // Orphaned items are kept but pointed at the first defined table name,
                        // which requires at least one defined table.
                        transformerViewModel.TransformerMapping.TransformerItems.First(x => x == orphanedTransformerItem).TableName = definedTableNames.First();
                    }

                    break;

                default:
                    break;

            }

        }

        #endregion
    }
}

/*
 * Refreshes the lookup lists for the TransformerItem selected in the transformer grid; the lists
 * it fills depend on the transform mode. The SQL modes load the table's field names off the UI
 * thread, and only when the connection string is valid. IxtaTo_To_SqlTable also sanitizes the
 * field names of the whole mapping and enables the maximum-length box only for types that carry a
 * length. Html_To_IxtaTo reads form control names from the item's HTML node instead.
 */
using System;
using System.Windows.Input;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using System.Threading.Tasks;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Loads the FieldNames dependenting on the selected (checked) table item
    /// 
    /// </summary>
    public class TransformDataGridSelectionChangedCommand : ICommand
    {
        /// <summary>
        /// TransformViewModel instance
        /// 
        /// </summary>
        private readonly TransformerViewModel transformerViewModel;

        /// <summary>
        /// Executes when created
        /// 
        /// </summary>
        /// <param name="transformerViewModel"></param>
        public TransformDataGridSelectionChangedCommand(TransformerViewModel transformerViewModel)
        {
            this.transformerViewModel = transformerViewModel;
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
        /// Executes the load of the FieldNames or FormControlNames asynchronously depending 
        /// on the selected SelectedTransformDataModeEnumType
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public async void Execute(object parameter)
        {
            var transFormerItem = parameter as TransformerItem;
            // A null parameter, or one that is not a TransformerItem, leaves every list unchanged.
            if (transFormerItem != null)
            {
                switch (transformerViewModel.MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
                {
                    case Enumerations.Enumerations.TransformDataModeTypes.SqlTable_To_IxtaTo:
                        if (transformerViewModel.MainViewModel.DatabaseViewModel.ConnectionStringIsValid)
                        {
                            // Without a valid connection, TableFieldNames keeps its previous
                            // contents.
                            transformerViewModel.TableFieldNames = await Task.Run(() => transformerViewModel.MainViewModel.CommonHelper.GetSqlFieldNames(transFormerItem.TableName)).ConfigureAwait(false);
                        }
                        break;
                    case Enumerations.Enumerations.TransformDataModeTypes.IxtaTo_To_SqlTable:
                        // The field lookup is the same as in SqlTable_To_IxtaTo, but this mode
                        // goes on to sanitize names and adjust the length field.
                        if (transformerViewModel.MainViewModel.DatabaseViewModel.ConnectionStringIsValid)
                        {
                            transformerViewModel.TableFieldNames = await Task.Run(() => transformerViewModel.MainViewModel.CommonHelper.GetSqlFieldNames(transFormerItem.TableName)).ConfigureAwait(false);
                        }
                        // The cast expects the concrete TransformerMapping; any other
                        // ITransformerMapping implementation would throw InvalidCastException
                        // here.
                        TransformerMapping mapping = (TransformerMapping)transformerViewModel.TransformerMapping;
                        // The sanitizer works on the whole mapping, but only its TransformerItems
                        // collection is copied back; the mapping's other properties stay as they
                        // were.
                        mapping.TransformerItems = transformerViewModel.MainViewModel.TransformerHelper.SanitizeSqlFieldNames(mapping).TransformerItems;
                        // Only these types carry a length, so only they enable the
                        // maximum-length ComboBox.
                        if (transFormerItem.FieldDataType == System.Data.SqlDbType.Text ||
                            transFormerItem.FieldDataType == System.Data.SqlDbType.VarChar ||
                            transFormerItem.FieldDataType == System.Data.SqlDbType.NVarChar ||
                            transFormerItem.FieldDataType == System.Data.SqlDbType.Char ||
                            transFormerItem.FieldDataType == System.Data.SqlDbType.NChar ||
                            transFormerItem.FieldDataType == System.Data.SqlDbType.Binary ||
                            transFormerItem.FieldDataType == System.Data.SqlDbType.VarBinary)
                        {
                            transformerViewModel.IsTransformFieldDataCharacterMaximumLengthCmbBoxEnabled = true;
                        }
                        else
                        {
                            // The stale length is cleared when the type has none. For example,
                            // changing an item from NVarChar with length 50 to Int resets the
                            // length to null.
                            transFormerItem.FieldDataCharacterMaximumLength = null;
                            transformerViewModel.IsTransformFieldDataCharacterMaximumLengthCmbBoxEnabled = false;
                        }
                        break;
                    case Enumerations.Enumerations.TransformDataModeTypes.Html_To_IxtaTo:
                        // No connection check or background task is used here; the names are read
                        // directly from the selected item's HtmlControlNode.
                        transformerViewModel.FormControlNames = transformerViewModel.MainViewModel.HtmlSourceSelectorHelper.GetFormControlNamesByNode(transFormerItem.HtmlControlNode);
                        break;
                }
            }
        }
    }
}

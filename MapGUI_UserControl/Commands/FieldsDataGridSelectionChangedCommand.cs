/*
 * When a field row is selected in the fields grid, this rebuilds the pickers that depend on that
 * field. With a valid connection it first loads the SQL field names of the field's table off the
 * UI thread. It then finds the form control whose source name matches the field. From that
 * control's type it fills the index-name list, enables or disables the index combo box, and
 * chooses which enumeration's names become the value-property list. If no control matches, only
 * the value-property list is set, to the empty-control enumeration's names.
 */
using DalnoFen.Models.Pris;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class FieldsDataGridSelectionChangedCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public FieldsDataGridSelectionChangedCommand(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Bound to CommandManager.RequerySuggested so WPF re-queries CanExecute on its own
        /// schedule, but the answer is constant.
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        /// <summary>
        /// Always enabled; the type checks inside Execute decide whether anything happens.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Declared async void, so an exception from the SQL lookup is not returned to the caller
        /// but raised on the captured synchronization context.
        /// </summary>
        public async void Execute(object parameter)
        {
            // The type pattern already fails on null, so the extra null test never changes the
            // outcome.
            if (parameter is MapItem field && field != null)
            {
                // Without a valid connection FieldFieldNames keeps its previous list, but the
                // index and value-property lists below are still rebuilt.
                if (viewModel.ConnectionStringIsValid)
                {
                    // The await resumes on the captured context, so the index list updates below
                    // run on the UI thread.
                    viewModel.FieldFieldNames = await Task.Run(() =>
                    {
                        return viewModel.CommonHelper.GetSqlFieldNames(field.Table);
                    });
                }

                // Lookup uses the field's SourceName; a null result falls through to the else
                // branch at the end of the method.
                var formControl = viewModel.FieldHelper.GetFormControlBySourcename(field.SourceName);
                if (formControl != null)
                {
                    switch (formControl.Type)
                    {
                        case DalnoFen.Types.FormControlType.Camera:
                            {
                                // Example: Maximum 3 fills the list with Value1, Value2 and Value3
                                // (names are 1-based) and enables the picker, while Maximum 0
                                // empties and disables it. A negative Maximum matches neither
                                // branch, so the index list and its enabled flag keep whatever the
                                // previous selection left.
                                if (formControl.Maximum == 0)
                                {
                                    viewModel.FieldIndexNameNames.Clear();
                                    viewModel.IsFieldIndexComboBoxEnabled = false;
                                }
                                else if (formControl.Maximum > 0)
                                {
                                    viewModel.FieldIndexNameNames.Clear();
                                    for (int i = 0;  i < formControl.Maximum; i++)
                                    {
                                        viewModel.FieldIndexNameNames.Add("Value" + (i + 1).ToString());
                                    }
                                    viewModel.IsFieldIndexComboBoxEnabled = true;
                                }



                                // Camera, drawing and audio controls all share the same
                                // value-property enumeration.
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes)).ToList();
                                break;
                            }

                        // Same index rule as the camera: Maximum 0 disables the picker, a
                        // positive Maximum numbers it.
                        case DalnoFen.Types.FormControlType.Drawing:
                            {
                                if (formControl.Maximum == 0)
                                {
                                    viewModel.FieldIndexNameNames.Clear();
                                    viewModel.IsFieldIndexComboBoxEnabled = false;
                                }
                                else if (formControl.Maximum > 0)
                                {
                                    viewModel.FieldIndexNameNames.Clear();
                                    for (int i = 0; i < formControl.Maximum; i++)
                                    {
                                        viewModel.FieldIndexNameNames.Add("Value" + (i + 1).ToString());
                                    }
                                    viewModel.IsFieldIndexComboBoxEnabled = true;
                                }

                                // Value properties come from the enumeration shared with camera
                                // and audio.
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes)).ToList();
                                break;
                            }

                        // Same index rule as the camera and drawing cases.
                        case DalnoFen.Types.FormControlType.Audio:
                            {
                                if (formControl.Maximum == 0)
                                {
                                    viewModel.FieldIndexNameNames.Clear();
                                    viewModel.IsFieldIndexComboBoxEnabled = false;
                                }
                                else if (formControl.Maximum > 0)
                                {
                                    viewModel.FieldIndexNameNames.Clear();
                                    for (int i = 0; i < formControl.Maximum; i++)
                                    {
                                        viewModel.FieldIndexNameNames.Add("Value" + (i + 1).ToString());
                                    }
                                    viewModel.IsFieldIndexComboBoxEnabled = true;
                                }

                                // Value properties come from the enumeration shared with camera
                                // and drawing.
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.CameraDrawingAudioControlValuePropertyTypes)).ToList();

                                break;
                            }
                        // Each entry in Values becomes one index name, using its Content text. The
                        // picker is enabled even when Values is empty, which leaves an enabled but
                        // empty combo box.
                        case DalnoFen.Types.FormControlType.RadioButton:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                foreach (var value in formControl.Values)
                                {
                                    viewModel.FieldIndexNameNames.Add(value.Content);
                                }
                                viewModel.IsFieldIndexComboBoxEnabled = true;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.StandardControlValuePropertyTypes)).ToList();

                                break;
                            }
                        // A signature has no index choice and gets its own value-property
                        // enumeration.
                        case DalnoFen.Types.FormControlType.Signature:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                viewModel.IsFieldIndexComboBoxEnabled = false;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.SignatureControlValuePropertyTypes)).ToList();

                                break;
                            }
                        // Document and image controls share ImageDocumentControlValuePropertyTypes
                        // and never offer an index.
                        case DalnoFen.Types.FormControlType.Document:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                viewModel.IsFieldIndexComboBoxEnabled = false;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.ImageDocumentControlValuePropertyTypes)).ToList();

                                break;
                            }
                        case DalnoFen.Types.FormControlType.Image:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                viewModel.IsFieldIndexComboBoxEnabled = false;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.ImageDocumentControlValuePropertyTypes)).ToList();

                                break;
                            }
                        // GPS controls have no index and use their own value-property enumeration.
                        case DalnoFen.Types.FormControlType.Gps:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                viewModel.IsFieldIndexComboBoxEnabled = false;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.GPSControlValuePropertyTypes)).ToList();

                                break;
                            }
                        // Only values whose Target equals "Rows" exactly (ordinal, case-sensitive)
                        // become index names; entries with any other Target are skipped. The
                        // picker is enabled even if no row entries exist.
                        case DalnoFen.Types.FormControlType.RatingScale:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                foreach (var value in formControl.Values)
                                {
                                    if (value.Target == "Rows")
                                    {
                                        viewModel.FieldIndexNameNames.Add(value.Content);
                                    }
                                }
                                viewModel.IsFieldIndexComboBoxEnabled = true;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.StandardControlValuePropertyTypes)).ToList();
                                break;
                            }
                        // Any other control type gets no index choice and the standard
                        // value-property names.
                        default:
                            {
                                viewModel.FieldIndexNameNames.Clear();
                                viewModel.IsFieldIndexComboBoxEnabled = false;
                                viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.StandardControlValuePropertyTypes)).ToList();

                                break;
                            }
                    }
                }
                else
                {
                    // Only the value-property list is replaced here. The index list and its
                    // enabled flag keep the state left by the previous selection.
                    viewModel.FieldValuePropertyNames = Enum.GetNames(typeof(Enumerations.Enumerations.EmptyControlValuePropertyType)).ToList();
                }

                
            }
        }
    }
}

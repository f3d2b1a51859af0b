/*
 * Searches the app model's pages for the form control whose input field name equals the bound
 * value and returns that control's type. The search goes from each page's content to each content
 * control's child controls, and one level further inside Repeat controls. On the first match it
 * also writes the type name onto the map item with that source name, so every binding evaluation
 * can change the mapping. With no value, no parameter, no model or no match, it returns an empty
 * string and leaves the map items untouched.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using DalnoFen.Types;
using MappingGUI_UserControl;
using MapGUI_UserControl.Helper;
using Task = System.Threading.Tasks.Task;

namespace MapGUI_UserControl.Converter
{
    /// <summary>
    /// Finds the form control type for an input field name and records it on the matching map item
    /// as a side effect of binding.
    /// </summary>
    class FieldNameToTypeConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value skips the search at once and falls through to the empty-string result.
            if (value != null)
            {
                var inputFieldName = value as string;

                if(parameter != null)
                {
                    // The converter parameter must be the MapGUI_UserControl itself, because its
                    // DataContext supplies the app model.
                    MapGUI_UserControl_ViewModel viewModel = (parameter as MappingGUI_UserControl.MapGUI_UserControl).DataContext as MapGUI_UserControl_ViewModel;

                    DalnoFen.Models.BriteNex.IxtaTo ixtato = viewModel.IxtaToModel;
                    // Without an app model or its pages there is nothing to search.
                    if (ixtato != null)
                    {
                        if (ixtato.Pages != null)
                        {
                            // Pages and controls are visited in list order, so when two controls
                            // share a field name the first one found decides the type.
                            foreach (DalnoFen.Interfaces.BriteNex.IPage page in ixtato.Pages)
                                if (page.Content != null)
                                    foreach (DalnoFen.Interfaces.BriteNex.IFormControl formControl in page.Content)
                                        if (formControl.FormControls != null)
                                            foreach (DalnoFen.Interfaces.BriteNex.IFormControl control in formControl.FormControls)
                                            {
                                                // Controls in a camera/drawing/audio list are
                                                // searched one level deeper, and a nested match wins
                                                // over the list itself.
                                                if (control.Type == FormControlType.Repeat)
                                                {
                                                    foreach (DalnoFen.Interfaces.BriteNex.IFormControl camera in control.FormControls)
                                                    {
                                                        if (camera.InputFieldName == inputFieldName)
                                                        {
                                                            WriteControlTypeToMapItemsMapping(viewModel, inputFieldName, camera.Type);
                                                            return camera.Type;
                                                        }
                                                    }
                                                }
                                                // This check runs after the Repeat child search, so
                                                // a Repeat control with a matching name is returned
                                                // only when none of its children match.
                                                if (control.InputFieldName == inputFieldName)
                                                {
                                                    WriteControlTypeToMapItemsMapping(viewModel, inputFieldName, control.Type);
                                                    return control.Type;
                                                }
                                            }
                        }
                    }
                }
            }

            // The fallback is a string, not a FormControlType, so the binding target must accept
            // both kinds of value.
            return string.Empty;
        }

        /// <summary>
        /// Throwing here means the binding can only run from source to target.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        private void WriteControlTypeToMapItemsMapping(MapGUI_UserControl_ViewModel viewModel, string sourceName, FormControlType controlType)
        {
            // Only the first map item with that source name is updated.
            if (viewModel.PRIS_Mapping?.MapItems != null)
            {
                foreach (DalnoFen.Models.Pris.MapItem mapItem in viewModel.PRIS_Mapping.MapItems)
                    if (mapItem.SourceName == sourceName)
                    {
                        // The enum is stored by its name, so FormControlType.Repeat is saved as
                        // "Repeat".
                        mapItem.ControlType = controlType.ToString();
                        break;
                    }
            }
        }
    }
}

/*
 * Supplies descriptive text for controls from resource files chosen by the active mapping type.
 * The converter parameter is the resource key. The mapping type is read from the view model of the
 * mapping user control in the main window. Binding is one-way, since ConvertBack throws.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using MappingGUI_UserControl;
using DalnoFen.Types;
using MapGUI_UserControl.Resources;

namespace MapGUI_UserControl.Converter
{
    public class ControlTextDescriptionConverter : IValueConverter
    {
        /// <summary>
        /// Holds the last looked-up text. It is reset on every Convert call, so no earlier result
        /// leaks into a later one.
        /// </summary>
        public string ControlDescriptionText { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            ControlDescriptionText = null;
            var resourceKey = parameter as string;

            if (Application.Current.MainWindow != null)
            {
                // The control is searched under two element names, and the second is tried only
                // when the first finds nothing.
                var userControl = (MappingGUI_UserControl.MapGUI_UserControl)Application.Current.MainWindow.FindName("MapGuiUserControl") ?? (MappingGUI_UserControl.MapGUI_UserControl)Application.Current.MainWindow.FindName("mappingControl");

                if (userControl?.DataContext is MapGUI_UserControl_ViewModel viewModel)
                    if (viewModel.PRIS_Mapping != null)
                    {
                        // Each mapping type uses its own resource set, so one key can carry
                        // different text per type. A mapping type with no case here leaves the
                        // text null.
                        switch (viewModel.PRIS_Mapping.MappingType)
                        {
                            case MappingTypes.Result:
                                ControlDescriptionText = ResultMappingTexts.ResourceManager.GetString(resourceKey);
                                break;
                            case MappingTypes.Task:
                                ControlDescriptionText = TaskMappingTexts.ResourceManager.GetString(resourceKey);
                                break;
                            case MappingTypes.DataList:
                                ControlDescriptionText = DataListMappingTexts.ResourceManager.GetString(resourceKey);
                                break;
                        }

                        // A missing key or an unhandled mapping type yields a visible placeholder
                        // instead of blank text.
                        return ControlDescriptionText ?? "{ResourceTextStringNotFound}";
                    }
            }

            // An empty string is returned when there is no main window, no control, no matching
            // view model, or no mapping.
            return string.Empty;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}

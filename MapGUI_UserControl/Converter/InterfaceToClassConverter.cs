using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.Pris;

namespace MapGUI_UserControl.Converter
{
    /// <summary>
    /// Switches a table list between its interface type and its model class type for grid binding.
    /// </summary>
    class InterfaceToClassConverter : IValueConverter
    {
        /// <summary>
        /// Converts a value from list with interface elements to list with class elements.
        /// </summary>
        /// <param name="value">The value from interface list</param>
        /// <param name="targetType">The target type</param>
        /// <param name="parameter">Converter parameter</param>
        /// <param name="culture">The culture</param>
        /// <returns>The interface class list</returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if(value is ObservableCollection<ITable> interfaceCollection)
            {
                // Cast throws if any item is not a Table, so every element must be the model
                // class.
                return new ObservableCollection<Table>(interfaceCollection.Cast<Table>().ToList());
            }
            // Anything that is not an ITable collection is bound as an empty collection.
            return new ObservableCollection<ITable>();    
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is ObservableCollection<Table> classCollection)
            {
                return classCollection.Cast<ITable>().ToList();
            }
            return new ObservableCollection<ITable>();
        }
    }
}

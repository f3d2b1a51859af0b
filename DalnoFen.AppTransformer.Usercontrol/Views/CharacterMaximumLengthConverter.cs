using System;
using System.Globalization;
using System.Windows.Data;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Shows the column length -1 as "Max", the choice the transformer grid offers, and reads
    /// "Max" back as -1; a blank text is no length.
    /// </summary>
    public class CharacterMaximumLengthConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is int length && length == -1 ? "Max" : value?.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string text = value as string;
            if (string.IsNullOrWhiteSpace(text))
            {
                return null;
            }
            if (string.Equals(text.Trim(), "Max", StringComparison.OrdinalIgnoreCase))
            {
                return -1;
            }
            return int.TryParse(text, out int length) ? length : Binding.DoNothing;
        }
    }
}

using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace MapGUI_UserControl.Converter
{
    /// <summary>
    /// Exposes a list typed by an interface as an ObservableCollection of the matching model class,
    /// and mirrors edits back to the source list.
    /// </summary>
    public class InterfaceConverter : IValueConverter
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
            try
            {
                // Only generic lists whose first type argument is an interface are converted.
                // Anything else, or any failure, returns the value unchanged.
                if (value is IList originValueList && originValueList.GetType().GenericTypeArguments.Count() > 0 && originValueList.GetType().GenericTypeArguments[0].IsInterface)
                {
                    string classFullName = originValueList.GetType().GenericTypeArguments[0].FullName;
                    string[] classFullNameArray = classFullName.Split('.');
                    string modelTypeName = "DalnoFen.Models";
                    // The model type name is derived from the interface name. The first two
                    // namespace parts are replaced by "DalnoFen.Models", and the leading letter of
                    // the type name is dropped. For example, A.B.Pris.ITable becomes
                    // DalnoFen.Models.Pris.Table.
                    for (int i = 2; i < classFullNameArray.Length; i++)
                    {
                        if (i == classFullNameArray.Length - 1)
                            classFullNameArray[i] = classFullNameArray[i].Substring(1);
                        modelTypeName += "." + classFullNameArray[i];
                    }

                    var type = System.Reflection.Assembly.Load("DalnoFen.Models").GetType(modelTypeName);
                    var collection = Activator.CreateInstance(typeof(ObservableCollection<>).MakeGenericType(type));

                    if (collection is IList convertedValueList)
                        if (convertedValueList is INotifyCollectionChanged convertedValueListAsObservableCollectionn)
                        {
                            foreach (var item in originValueList)
                                if (item.GetType() == type)
                                    convertedValueList.Add(item);

                            // The handler keeps a reference to the source list, so edits made
                            // through the grid also reach the model.
                            convertedValueListAsObservableCollectionn.CollectionChanged += (sender, args) => Converted_CollectionChanged(sender, args, originValueList);
                        }

                    return collection;
                }
            }
            catch (System.Exception)
            {

            }

            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Updates the provided list while changing the converted list.
        /// </summary>
        /// <param name="sender">The convert target</param>
        /// <param name="e">The event triggered from converted collection changes</param>
        /// <param name="originValueList">The provided list to keep up to date</param>
        private void Converted_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e, IList originValueList)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    if (e.NewItems != null)
                        foreach (object newItem in e.NewItems)
                            originValueList.Add(newItem);
                    break;
                case NotifyCollectionChangedAction.Remove:
                    if (e.OldItems != null)
                        foreach (object oldItem in e.OldItems)
                            originValueList.Remove(oldItem);
                    break;
                case NotifyCollectionChangedAction.Replace:
                    // Replace and Move carry over only the first item, using the indices from the
                    // event.
                    originValueList.RemoveAt(e.NewStartingIndex);
                    originValueList.Insert(e.NewStartingIndex, e.NewItems[0]);
                    break;
                case NotifyCollectionChangedAction.Move:
                    originValueList.RemoveAt(e.OldStartingIndex);
                    originValueList.Insert(e.NewStartingIndex, e.NewItems[0]);
                    break;
                case NotifyCollectionChangedAction.Reset:
                    // Reset clears the source list completely, even when the converted list still
                    // holds items.
                    originValueList.Clear();
                    break;
            }
        }
    }
}

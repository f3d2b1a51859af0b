using System;
using System.Collections.Specialized;
using DalnoFen.Interfaces;
using System.ComponentModel;
using DalnoFen.Interfaces.Pris;

namespace DalnoFen
{
    /// <summary>
    /// Applies to any ISyncable parent. It is wired to a child collection so that child edits stamp
    /// the parent as modified.
    /// </summary>
    public static class ModificationHelper
    {
        public static void CollectionChanged(object sender, NotifyCollectionChangedEventArgs e, ISyncable parent)
        {
            if (e.NewItems != null)
            {
                // The cast throws if an added item does not implement INotifyPropertyChanged.
                foreach (INotifyPropertyChanged item in e.NewItems)
                {
                    item.PropertyChanged += (itemsender, args) => {
                        ProofModification(itemsender, args, parent);
                    };

                    if (item is IParentable)
                    {
                        (item as IParentable).Parent = parent;
                    }
                }
            }

            if (e.OldItems != null)
            {
                foreach (INotifyPropertyChanged item in e.OldItems)
                {
                    item.PropertyChanged -= (itemsender, args) => {
                        ProofModification(itemsender, args, parent);
                    };
                }
            }

            // Stamped on every collection change, including a reset where both item lists are
            // null.
            parent.ModifiedAt = DateTimeOffset.Now;
        }

        public static void ProofModification(object sender, PropertyChangedEventArgs e, ISyncable parent)
        {
            // Only a child's ModifiedAt change reaches the parent, which copies that value or
            // falls back to now.
            if (e.PropertyName == "ModifiedAt")
                parent.ModifiedAt = sender.GetType()?.GetProperty(e.PropertyName)?.GetValue(sender) as DateTimeOffset? ?? DateTimeOffset.Now;
        }

    }
}

/*
 * Keeps a parent's ModifiedAt current as its child collection changes. Items added to the
 * collection get a handler that copies the child's ModifiedAt to the parent, and they get the
 * parent as their Parent. Items that leave the collection lose the same handler, which is looked
 * up again by child and parent. Any collection change also stamps the parent with the current
 * time.
 */
using System;
using System.Collections.Specialized;
using DalnoFen.Interfaces;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using DalnoFen.Interfaces.Pris;

namespace DalnoFen
{
    public static class ModificationHelper
    {
        // One handler per child and parent, so that the same delegate can be unsubscribed later.
        private static readonly ConditionalWeakTable<INotifyPropertyChanged, ConditionalWeakTable<ISyncable, PropertyChangedEventHandler>> Handlers =
            new ConditionalWeakTable<INotifyPropertyChanged, ConditionalWeakTable<ISyncable, PropertyChangedEventHandler>>();
        public static void CollectionChanged(object sender, NotifyCollectionChangedEventArgs e, ISyncable parent)
        {
            if (e.NewItems != null)
            {
                // Every item must implement INotifyPropertyChanged, or the cast in this loop
                // throws.
                foreach (INotifyPropertyChanged item in e.NewItems)
                {
                    // The delegate is created once for each child and parent pair and then reused,
                    // so the removal below can find this exact instance. The weak tables do not
                    // keep either object alive.
                    item.PropertyChanged += Handlers.GetOrCreateValue(item).GetValue(parent, p =>
                        new PropertyChangedEventHandler((itemsender, args) => {
                            ProofModification(itemsender, args, p);
                        }));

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
                    ConditionalWeakTable<ISyncable, PropertyChangedEventHandler> byParent;
                    PropertyChangedEventHandler handler;
                    // Items that never got a handler for this parent are skipped.
                    if (Handlers.TryGetValue(item, out byParent) && byParent.TryGetValue(parent, out handler))
                    {
                        item.PropertyChanged -= handler;
                    }
                }
            }

            parent.ModifiedAt = DateTimeOffset.Now;
        }

        public static void ProofModification(object sender, PropertyChangedEventArgs e, ISyncable parent)
        {
            // The parent takes the child's own ModifiedAt through reflection. If the property is
            // missing or is not a DateTimeOffset, the current time is used instead.
            if (e.PropertyName == "ModifiedAt")
                parent.ModifiedAt = sender.GetType()?.GetProperty(e.PropertyName)?.GetValue(sender) as DateTimeOffset? ?? DateTimeOffset.Now;
        }

    }
}

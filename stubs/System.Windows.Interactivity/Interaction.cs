// Stand-in for System.Windows.Interactivity (Interaction.Behaviors, Interaction.Triggers), written from
// the project's own calls: 007 MapGUI_UserControl.xaml fills both lists on its elements.
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

namespace System.Windows.Interactivity
{
	/// <summary>
	/// The behaviors and triggers of an element. Each list is made on first use and kept on the
	/// element; what is put in it is hooked to the element, what is taken out is unhooked.
	/// </summary>
	public static class Interaction
	{
		private static readonly DependencyProperty BehaviorListProperty =
			DependencyProperty.RegisterAttached("BehaviorList", typeof(FreezableCollection<ElementHook>), typeof(Interaction));

		private static readonly DependencyProperty TriggerListProperty =
			DependencyProperty.RegisterAttached("TriggerList", typeof(FreezableCollection<EventTrigger>), typeof(Interaction));

		public static FreezableCollection<ElementHook> GetBehaviors(DependencyObject element)
		{
			return ListOn<ElementHook>(element, BehaviorListProperty);
		}

		public static FreezableCollection<EventTrigger> GetTriggers(DependencyObject element)
		{
			return ListOn<EventTrigger>(element, TriggerListProperty);
		}

		private static FreezableCollection<T> ListOn<T>(DependencyObject element, DependencyProperty slot) where T : ElementHook
		{
			var list = (FreezableCollection<T>)element.GetValue(slot);
			if (list != null)
				return list;
			// Kept as a property value of the element, the list and its items see the element's
			// DataContext, so bindings inside them resolve.
			list = new FreezableCollection<T>();
			element.SetValue(slot, list);
			var hooked = new List<T>();
			((INotifyCollectionChanged)list).CollectionChanged += (sender, e) =>
			{
				foreach (var gone in hooked.Where(hook => !list.Contains(hook)).ToList())
				{
					hooked.Remove(gone);
					gone.Unhook();
				}
				foreach (var added in list.Where(hook => !hooked.Contains(hook)).ToList())
				{
					hooked.Add(added);
					added.Hook(element);
				}
			};
			return list;
		}
	}

	/// <summary>Something that works on the one element it is hooked to (a behavior or a trigger).</summary>
	public abstract class ElementHook : Freezable
	{
		internal DependencyObject Element { get; private set; }

		internal void Hook(DependencyObject element)
		{
			if (ReferenceEquals(element, Element))
				return;
			if (Element != null)
				throw new InvalidOperationException(GetType().Name + " already works on another element.");
			if (!Fits(element))
				throw new InvalidOperationException(GetType().Name + " does not work on a " + element.GetType().Name + ".");
			Element = element;
			OnAttached();
		}

		internal void Unhook()
		{
			if (Element == null)
				return;
			OnDetaching();
			Element = null;
		}

		internal virtual bool Fits(DependencyObject element)
		{
			return true;
		}

		protected virtual void OnAttached()
		{
		}

		protected virtual void OnDetaching()
		{
		}

		protected override Freezable CreateInstanceCore()
		{
			return (Freezable)Activator.CreateInstance(GetType());
		}
	}
}

// Stand-in for System.Windows.Interactivity (Interaction, BehaviorCollection, TriggerCollection), written from the project's own calls.
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

namespace System.Windows.Interactivity
{
	/// <summary>The attached Behaviors and Triggers collections of an element.</summary>
	public static class Interaction
	{
		private static readonly DependencyProperty BehaviorsProperty =
			DependencyProperty.RegisterAttached("ShadowBehaviors", typeof(BehaviorCollection), typeof(Interaction), new FrameworkPropertyMetadata(null));

		private static readonly DependencyProperty TriggersProperty =
			DependencyProperty.RegisterAttached("ShadowTriggers", typeof(TriggerCollection), typeof(Interaction), new FrameworkPropertyMetadata(null));

		public static BehaviorCollection GetBehaviors(DependencyObject obj)
		{
			var behaviors = (BehaviorCollection)obj.GetValue(BehaviorsProperty);
			if (behaviors == null)
			{
				behaviors = new BehaviorCollection();
				obj.SetValue(BehaviorsProperty, behaviors);
				behaviors.Attach(obj);
			}
			return behaviors;
		}

		public static TriggerCollection GetTriggers(DependencyObject obj)
		{
			var triggers = (TriggerCollection)obj.GetValue(TriggersProperty);
			if (triggers == null)
			{
				triggers = new TriggerCollection();
				obj.SetValue(TriggersProperty, triggers);
				triggers.Attach(obj);
			}
			return triggers;
		}
	}

	/// <summary>
	/// A collection that attaches each item to the owner element as it is added and detaches it
	/// as it is removed.
	/// </summary>
	public abstract class AttachableCollection<T> : FreezableCollection<T> where T : DependencyObject
	{
		private readonly List<T> _attached = new List<T>();
		private DependencyObject _owner;

		internal AttachableCollection()
		{
			((INotifyCollectionChanged)this).CollectionChanged += OnCollectionChanged;
		}

		internal void Attach(DependencyObject owner)
		{
			_owner = owner;
			foreach (T item in this)
				AttachItem(item);
		}

		private void OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			if (_owner == null)
				return;
			foreach (var item in _attached.Except(this).ToList())
			{
				DetachItem(item);
				_attached.Remove(item);
			}
			foreach (T item in this)
				AttachItem(item);
		}

		private void AttachItem(T item)
		{
			if (_attached.Contains(item))
				return;
			_attached.Add(item);
			ItemAttach(item, _owner);
		}

		private void DetachItem(T item)
		{
			ItemDetach(item);
		}

		internal abstract void ItemAttach(T item, DependencyObject owner);

		internal abstract void ItemDetach(T item);
	}

	public sealed class BehaviorCollection : AttachableCollection<Behavior>
	{
		internal override void ItemAttach(Behavior item, DependencyObject owner)
		{
			item.Attach(owner);
		}

		internal override void ItemDetach(Behavior item)
		{
			item.Detach();
		}

		protected override Freezable CreateInstanceCore()
		{
			return new BehaviorCollection();
		}
	}

	public sealed class TriggerCollection : AttachableCollection<TriggerBase>
	{
		internal override void ItemAttach(TriggerBase item, DependencyObject owner)
		{
			item.Attach(owner);
		}

		internal override void ItemDetach(TriggerBase item)
		{
			item.Detach();
		}

		protected override Freezable CreateInstanceCore()
		{
			return new TriggerCollection();
		}
	}
}

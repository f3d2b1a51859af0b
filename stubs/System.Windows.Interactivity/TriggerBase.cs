// Stand-in for System.Windows.Interactivity (TriggerBase, TriggerAction, EventTrigger), written from the project's own calls.
using System.Reflection;
using System.Windows.Markup;
using System.Windows.Media.Animation;

namespace System.Windows.Interactivity
{
	/// <summary>Runs its actions when it fires.</summary>
	[ContentProperty("Actions")]
	public abstract class TriggerBase : Animatable
	{
		private static readonly DependencyPropertyKey ActionsPropertyKey =
			DependencyProperty.RegisterReadOnly("Actions", typeof(TriggerActionCollection), typeof(TriggerBase), new FrameworkPropertyMetadata(null));

		public static readonly DependencyProperty ActionsProperty = ActionsPropertyKey.DependencyProperty;

		protected TriggerBase()
		{
			SetValue(ActionsPropertyKey, new TriggerActionCollection());
		}

		public TriggerActionCollection Actions
		{
			get { return (TriggerActionCollection)GetValue(ActionsProperty); }
		}

		protected DependencyObject AssociatedObject { get; private set; }

		public void Attach(DependencyObject dependencyObject)
		{
			if (dependencyObject == AssociatedObject)
				return;
			AssociatedObject = dependencyObject;
			OnAttached();
		}

		public void Detach()
		{
			if (AssociatedObject == null)
				return;
			OnDetaching();
			AssociatedObject = null;
		}

		protected virtual void OnAttached()
		{
		}

		protected virtual void OnDetaching()
		{
		}

		protected void InvokeActions(object parameter)
		{
			foreach (TriggerAction action in Actions)
				action.CallInvoke(parameter);
		}
	}

	/// <summary>The actions of a trigger.</summary>
	public class TriggerActionCollection : FreezableCollection<TriggerAction>
	{
		protected override Freezable CreateInstanceCore()
		{
			return new TriggerActionCollection();
		}
	}

	/// <summary>Something a trigger does.</summary>
	public abstract class TriggerAction : Animatable
	{
		public static readonly DependencyProperty IsEnabledProperty =
			DependencyProperty.Register("IsEnabled", typeof(bool), typeof(TriggerAction), new FrameworkPropertyMetadata(true));

		public bool IsEnabled
		{
			get { return (bool)GetValue(IsEnabledProperty); }
			set { SetValue(IsEnabledProperty, value); }
		}

		internal void CallInvoke(object parameter)
		{
			if (IsEnabled)
				Invoke(parameter);
		}

		protected abstract void Invoke(object parameter);

		protected override Freezable CreateInstanceCore()
		{
			return (Freezable)Activator.CreateInstance(GetType());
		}
	}

	/// <summary>Fires when the named CLR or routed event of the element it is attached to is raised.</summary>
	public class EventTrigger : TriggerBase
	{
		private static readonly MethodInfo OnEventMethod = typeof(EventTrigger).GetMethod(nameof(OnEvent), BindingFlags.NonPublic | BindingFlags.Instance);
		private EventInfo _event;
		private Delegate _handler;

		public EventTrigger()
		{
		}

		public EventTrigger(string eventName)
		{
			EventName = eventName;
		}

		public string EventName { get; set; } = "Loaded";

		protected override void OnAttached()
		{
			base.OnAttached();
			_event = AssociatedObject.GetType().GetEvent(EventName);
			if (_event == null)
				throw new ArgumentException("The event " + EventName + " is not found on " + AssociatedObject.GetType().Name + ".");
			_handler = Delegate.CreateDelegate(_event.EventHandlerType, this, OnEventMethod);
			_event.AddEventHandler(AssociatedObject, _handler);
		}

		protected override void OnDetaching()
		{
			if (_event != null)
				_event.RemoveEventHandler(AssociatedObject, _handler);
			_event = null;
			_handler = null;
			base.OnDetaching();
		}

		private void OnEvent(object sender, EventArgs eventArgs)
		{
			InvokeActions(eventArgs);
		}

		protected override Freezable CreateInstanceCore()
		{
			return new EventTrigger();
		}
	}
}

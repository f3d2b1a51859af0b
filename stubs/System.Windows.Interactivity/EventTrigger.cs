// Stand-in for System.Windows.Interactivity (EventTrigger), written from the project's own calls:
// 007 MapGUI_UserControl.xaml runs an InvokeCommandAction on Loaded, SelectionChanged, LostFocus,
// PasswordChanged and RowEditEnding of its elements.
using System.Reflection;
using System.Windows.Markup;

namespace System.Windows.Interactivity
{
	/// <summary>Runs its commands each time the element raises the event named EventName.</summary>
	[ContentProperty(nameof(Commands))]
	public sealed class EventTrigger : ElementHook
	{
		private static readonly MethodInfo RaisedMethod =
			typeof(EventTrigger).GetMethod(nameof(Raised), BindingFlags.NonPublic | BindingFlags.Instance);

		// A property value (not a field) so that the commands see the element's DataContext.
		private static readonly DependencyPropertyKey CommandsKey =
			DependencyProperty.RegisterReadOnly("Commands", typeof(FreezableCollection<InvokeCommandAction>), typeof(EventTrigger), new PropertyMetadata(null));

		private EventInfo _hookedEvent;
		private Delegate _listener;

		public EventTrigger()
		{
			SetValue(CommandsKey, new FreezableCollection<InvokeCommandAction>());
		}

		public string EventName { get; set; }

		public FreezableCollection<InvokeCommandAction> Commands
		{
			get { return (FreezableCollection<InvokeCommandAction>)GetValue(CommandsKey.DependencyProperty); }
		}

		protected override void OnAttached()
		{
			// Any CLR event, routed or not, whose handler takes (object, some EventArgs).
			_hookedEvent = Element.GetType().GetEvent(EventName)
				?? throw new ArgumentException(Element.GetType().Name + " has no event " + EventName + ".");
			_listener = Delegate.CreateDelegate(_hookedEvent.EventHandlerType, this, RaisedMethod);
			_hookedEvent.AddEventHandler(Element, _listener);
		}

		protected override void OnDetaching()
		{
			_hookedEvent?.RemoveEventHandler(Element, _listener);
			_hookedEvent = null;
			_listener = null;
		}

		private void Raised(object sender, EventArgs e)
		{
			foreach (var command in Commands)
				command.Run();
		}
	}
}

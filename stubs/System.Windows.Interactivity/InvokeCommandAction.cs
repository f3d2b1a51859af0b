// Stand-in for System.Windows.Interactivity (InvokeCommandAction), written from the project's own calls.
using System.Windows.Input;

namespace System.Windows.Interactivity
{
	/// <summary>Executes Command with CommandParameter when its trigger fires.</summary>
	public sealed class InvokeCommandAction : TriggerAction
	{
		public static readonly DependencyProperty CommandProperty =
			DependencyProperty.Register("Command", typeof(ICommand), typeof(InvokeCommandAction), new FrameworkPropertyMetadata(null));

		public static readonly DependencyProperty CommandParameterProperty =
			DependencyProperty.Register("CommandParameter", typeof(object), typeof(InvokeCommandAction), new FrameworkPropertyMetadata(null));

		public ICommand Command
		{
			get { return (ICommand)GetValue(CommandProperty); }
			set { SetValue(CommandProperty, value); }
		}

		public object CommandParameter
		{
			get { return GetValue(CommandParameterProperty); }
			set { SetValue(CommandParameterProperty, value); }
		}

		protected override void Invoke(object parameter)
		{
			var command = Command;
			var commandParameter = CommandParameter;
			if (command != null && command.CanExecute(commandParameter))
				command.Execute(commandParameter);
		}
	}
}

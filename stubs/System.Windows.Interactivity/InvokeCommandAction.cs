// Stand-in for System.Windows.Interactivity (InvokeCommandAction), written from the project's own calls:
// 007 MapGUI_UserControl.xaml binds Command and CommandParameter.
using System.Windows.Input;

namespace System.Windows.Interactivity
{
	/// <summary>Executes Command with CommandParameter (when it can) each time its EventTrigger fires.</summary>
	public sealed class InvokeCommandAction : Freezable
	{
		public static readonly DependencyProperty CommandProperty =
			DependencyProperty.Register("Command", typeof(ICommand), typeof(InvokeCommandAction), new PropertyMetadata(null));

		public static readonly DependencyProperty CommandParameterProperty =
			DependencyProperty.Register("CommandParameter", typeof(object), typeof(InvokeCommandAction), new PropertyMetadata(null));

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

		internal void Run()
		{
			var command = Command;
			var parameter = CommandParameter;
			if (command != null && command.CanExecute(parameter))
				command.Execute(parameter);
		}

		protected override Freezable CreateInstanceCore()
		{
			return new InvokeCommandAction();
		}
	}
}

// Stand-in for Xceed.Wpf.Toolkit (MessageBox), written from the project's own calls.
using System.Windows;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>Asks the user through the WPF message box and returns the answer.</summary>
	public static class MessageBox
	{
		public static MessageBoxResult Show(string messageText, string caption, MessageBoxButton button, MessageBoxImage icon)
		{
			var owner = Application.Current?.MainWindow;
			if (owner != null && owner.IsVisible)
				return System.Windows.MessageBox.Show(owner, messageText, caption, button, icon);
			return System.Windows.MessageBox.Show(messageText, caption, button, icon);
		}
	}
}

// Stand-in for Xceed.Wpf.Toolkit (BusyIndicator), written from the project's own XAML.
using System.Windows;
using System.Windows.Controls;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>Shows its content; while IsBusy, covers it and shows BusyContent with a running bar.</summary>
	public class BusyIndicator : ContentControl
	{
		public static readonly DependencyProperty IsBusyProperty =
			DependencyProperty.Register("IsBusy", typeof(bool), typeof(BusyIndicator), new FrameworkPropertyMetadata(false));

		public static readonly DependencyProperty BusyContentProperty =
			DependencyProperty.Register("BusyContent", typeof(object), typeof(BusyIndicator), new FrameworkPropertyMetadata("Please wait..."));

		static BusyIndicator()
		{
			DefaultStyleKeyProperty.OverrideMetadata(typeof(BusyIndicator), new FrameworkPropertyMetadata(typeof(BusyIndicator)));
		}

		public bool IsBusy
		{
			get { return (bool)GetValue(IsBusyProperty); }
			set { SetValue(IsBusyProperty, value); }
		}

		public object BusyContent
		{
			get { return GetValue(BusyContentProperty); }
			set { SetValue(BusyContentProperty, value); }
		}
	}
}

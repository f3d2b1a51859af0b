// Stand-in for Xceed.Wpf.Toolkit (DateTimePicker), written from the project's own calls (003 preview code).
using System.Windows;

namespace Xceed.Wpf.Toolkit
{
	/// <summary>
	/// A date/time box. This stand-in has no drop-down, so TimePickerVisibility and
	/// TimePickerShowButtonSpinner are only kept.
	/// </summary>
	public class DateTimePicker : DateTimeUpDown
	{
		public Visibility TimePickerVisibility { get; set; } = Visibility.Visible;

		public bool TimePickerShowButtonSpinner { get; set; } = true;
	}
}

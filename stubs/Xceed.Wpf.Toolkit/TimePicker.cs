// Stand-in for Xceed.Wpf.Toolkit (TimePicker), written from the project's own calls (003 preview code).
namespace Xceed.Wpf.Toolkit
{
	/// <summary>A box for a time of day (a DateTime value written with FormatString).</summary>
	public class TimePicker : DateTimeUpDown
	{
	}
}

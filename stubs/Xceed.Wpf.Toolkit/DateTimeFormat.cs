// Stand-in for Xceed.Wpf.Toolkit (DateTimeFormat), written from the project's own calls.
namespace Xceed.Wpf.Toolkit
{
	/// <summary>How a date/time box writes its value: FullDateTime ("F") or FormatString (Custom).</summary>
	public enum DateTimeFormat
	{
		FullDateTime,
		Custom
	}
}

// Stand-in for Xceed.Wpf.Toolkit (WindowState), written from the project's own calls.
namespace Xceed.Wpf.Toolkit
{
	/// <summary>Whether a ChildWindow is shown.</summary>
	public enum WindowState
	{
		Closed,
		Open
	}
}

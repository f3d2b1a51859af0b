// Stand-in for Fluent.Ribbon (RibbonWindow), written from the project's own calls.
using System.Windows;

namespace Fluent
{
	/// <summary>The main window of a ribbon application; it keeps the look of a plain Window.</summary>
	public class RibbonWindow : Window
	{
	}
}

// Stand-in for System.Windows.Interactivity (Behavior<T>), written from the project's own calls:
// 007 EditCellOnSingleClickBehavior derives from Behavior<DataGrid>.
namespace System.Windows.Interactivity
{
	/// <summary>Adds behaviour to an element of type T, put in Interaction.Behaviors.</summary>
	public abstract class Behavior<T> : ElementHook where T : DependencyObject
	{
		protected T AssociatedObject
		{
			get { return (T)Element; }
		}

		internal override bool Fits(DependencyObject element)
		{
			return element is T;
		}
	}
}

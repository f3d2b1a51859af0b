// Stand-in for GongSolutions.Wpf.DragDrop (IDragInfo), written from the project's own calls: 003
// DropHandlers and MyDefaultDropHandler read and replace the dragged data.
using System.Collections;
using System.Windows;

namespace GongSolutions.Wpf.DragDrop
{
	/// <summary>What is being dragged and from where.</summary>
	public interface IDragInfo
	{
		/// <summary>The dragged data; the item under the mouse unless StartDrag sets another.</summary>
		object Data { get; set; }

		/// <summary>The effects the drag allows.</summary>
		DragDropEffects Effects { get; set; }

		UIElement VisualSource { get; }

		object SourceItem { get; }

		int SourceIndex { get; }
	}

	/// <summary>A drag pressed on a drag source: the element, the item pressed and its list.</summary>
	internal sealed class DragStart : IDragInfo
	{
		public DragStart(UIElement element, object item, int index, IEnumerable list)
		{
			VisualSource = element;
			SourceItem = item;
			SourceIndex = index;
			List = list;
			Data = item;
		}

		public object Data { get; set; }

		public DragDropEffects Effects { get; set; }

		public UIElement VisualSource { get; }

		public object SourceItem { get; }

		public int SourceIndex { get; }

		/// <summary>The items of the source (its ItemsSource, else its Items); null off a list.</summary>
		public IEnumerable List { get; }
	}
}

// Stand-in for GongSolutions.Wpf.DragDrop (IDragInfo, DragInfo), written from the project's own calls.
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

		IEnumerable SourceCollection { get; }
	}

	public class DragInfo : IDragInfo
	{
		public DragInfo(UIElement visualSource, object sourceItem, int sourceIndex, IEnumerable sourceCollection)
		{
			VisualSource = visualSource;
			SourceItem = sourceItem;
			SourceIndex = sourceIndex;
			SourceCollection = sourceCollection;
			Data = sourceItem;
		}

		public object Data { get; set; }

		public DragDropEffects Effects { get; set; }

		public UIElement VisualSource { get; }

		public object SourceItem { get; }

		public int SourceIndex { get; }

		public IEnumerable SourceCollection { get; }
	}
}
